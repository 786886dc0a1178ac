' Stand-in for Independentsoft.Pst (see README.md): filled by its issue.
