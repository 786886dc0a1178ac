' Stand-in for OleDb (see README.md): filled by its issue.
