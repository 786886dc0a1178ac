' Stand-in for Independentsoft.Webdav (see README.md): filled by its issue.
