' Stand-in for ExchangeStore (see README.md): filled by its issue.
