' Stand-in for Independentsoft.Msg (see README.md): filled by its issue.
