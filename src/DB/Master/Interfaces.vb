' Declares the master database contract. IMasterDb extends the generic database with one typed
' table for each configuration area: preferences, user preferences, mail merge, a second
' preferences set, storages, calendars, security, rules, rule actions and the update log. Every
' table interface below adds no members and only fixes its record type, so all of them share the
' same lookup, insert, update, delete, count and enumeration operations.
Imports GALVENO.Archive.DB.Master
Imports GALVENO.Archive.EWS
Imports GALVENO.Archive.DB

Namespace DB.Master

    Public Interface IMasterDb
        Inherits DB.IDb
        ReadOnly Property Preferences() As IPreferencesTable
        ReadOnly Property UserPreferences() As IUserPreferencesTable
        ReadOnly Property MailMerge() As IMailMergeTable
        ReadOnly Property Preferences2() As IPreferences2Table
        ReadOnly Property Storages() As IStoragesTable
        ReadOnly Property Calendars() As ICalendarsTable
        ReadOnly Property Security() As ISecurityTable
        ReadOnly Property Rules() As IRulesTable
        ReadOnly Property RuleActions() As IRuleActionsTable
        ReadOnly Property UpdateLogTable() As IUpdateLog
    End Interface

    Public Interface IMasterViewModel
        ''' <summary>
        ''' Returns the concrete CategoriesTable class rather than a table interface.
        ''' </summary>
        ReadOnly Property CategoriesTable() As CategoriesTable
    End Interface

    ''' <summary>
    ''' Separate from the mailbox namespace's IPreferencesTable of the same name; this one is a full
    ''' generic table.
    ''' </summary>
    Public Interface IPreferencesTable
        Inherits IDbTable(Of PreferencesData)
    End Interface

    Public Interface IPreferences2Table
        Inherits IDbTable(Of Preferences2Data)
    End Interface

    Public Interface IUserPreferencesTable
        Inherits IDbTable(Of Master.UserPreferencesData)
    End Interface

    Public Interface IStoragesTable
        Inherits IDbTable(Of StoragesData)
    End Interface

    Public Interface ICalendarsTable
        Inherits IDbTable(Of CalendarsData)
    End Interface

    Public Interface IMailMergeTable
        Inherits IDbTable(Of MailMergeData)
    End Interface

    Public Interface ISecurityTable
        Inherits IDbTable(Of SecurityData)
    End Interface

    Public Interface IRulesTable
        Inherits IDbTable(Of RulesData)
    End Interface

    Public Interface IUpdateLog
        Inherits IDbTable(Of UpdateLogData)
    End Interface

    Public Interface IRuleActionsTable
        Inherits IDbTable(Of RuleActionsData)
    End Interface

End Namespace
