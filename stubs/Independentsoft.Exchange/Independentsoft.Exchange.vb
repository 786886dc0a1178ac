' Stand-in for Independentsoft.Exchange (see README.md): filled by its issue.
