' Stand-in for SolFS (see README.md): filled by its issue.
