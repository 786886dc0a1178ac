' Stand-in for Telerik.Web.UI (see README.md): filled by its issue.
