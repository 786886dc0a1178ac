' Stand-in for EAGetMail (see README.md): filled by its issue.
