' Stand-in for Independentsoft.Email (see README.md): filled by its issue.
