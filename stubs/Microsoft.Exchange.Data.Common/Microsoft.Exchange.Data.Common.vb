' Stand-in for Microsoft.Exchange.Data.Common (see README.md): filled by its issue.
