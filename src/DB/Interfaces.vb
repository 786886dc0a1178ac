' Defines the generic database contract: a disposable database that reports and upgrades its
' schema version and applies named patches, and typed tables offering keyed lookup, insert,
' update, delete, record counts and enumeration.
Namespace DB

    Public Interface IDb
        Inherits IDisposable
        Function GetDbVersion() As Integer
        Sub UpdateDb()
        Property CompactOnClose() As Boolean
        Sub ApplyPatch(patchName As String)
        Property Logger() As ILog
    End Interface

    Public Interface IDbTable(Of entryType)
        Inherits IEnumerable(Of entryType)
        Function GetItem(id As Object) As entryType
        Sub InsertItem(item As entryType)
        Sub UpdateItem(item As entryType)
        Sub DeleteItem(id As Object)
        Function GetRecordsCount() As Integer
        Function TableHasRecordsMoreThan(count As Integer) As Boolean
    End Interface

End Namespace
