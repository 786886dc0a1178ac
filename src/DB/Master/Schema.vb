' Adds to UserPreferencesData a routine that resets a record to notification-only defaults;
' UpdateLogData is declared here as an empty partial.
Namespace DB.Master
Partial Public Class Schema


    Partial Public Class UserPreferencesData
        Inherits MetaData

        ''' <summary>
        ''' Switches off deletion, local or server copies of the databases and custom cleanup, and
        ''' switches on notification and warning mails, sent separately and never when empty.
        ''' </summary>
        Public Sub InitAsNotificationDefault()
            DeleteOption = Archive.DeleteOptionsEnum.Never
            Exchange2003 = False
            ArchiveTo = ""
            ArchiveMode = Archive.ArchiveMode.Year
            DeleteOption = CInt(Archive.DeleteOptionsEnum.Never)

            CopyDBsToLocal = False
            UseLocalArchiveDBs = False
            SendDBsToServer = False

            useCleanupCustom = False
            useDeletePrivateCleanup = False

            SendNotification = True
            SendWarning = True
            PoolmailboxName = ""
            ListInChklistBox = Nothing
            sendNotificationAndWarningInOne = False
            sendEmptyNotifications = False
        End Sub


    End Class


    Partial Public Class UpdateLogData

    End Class



End Class
End Namespace
