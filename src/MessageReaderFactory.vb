' Chooses and configures the IMessageReader that reads a user's mailbox or public folders. The
' UserPreferencesData overload routes Office 365 users to WebserviceMailbox and IMAP users to
' ImapMessageReader. On-premises mailboxes are resolved in Active Directory and passed to the User
' overload, and public folders go to CreatePublicFolderMessageReader. An AD server version string,
' falling back to the configured ExchangeServerVersion, picks WebDAV for 2003 or the web service
' for 2007, 2010 and 2013. All methods share myADcontroller, and each returns Nothing when no
' reader fits.
Imports GALVENO.Archive.MessageReaders

Public Class MessageReaderFactory
	Private Sub New()

	End Sub
	Public Shared Function CreateMessageReader(user As DB.Master.UserPreferencesData) As IMessageReader
		' The shared AD controller is created once, from the configured Exchange domain, account
		' and server. The other methods here use it without creating it, except the second-mailbox
		' branch.
		If myADcontroller Is Nothing Then myADcontroller = New ADController(MasterDB.Preferences.Instance.ExchangeDomain, MasterDB.Preferences.Instance.ExchangeUser, MasterDB.Preferences.Instance.ExchangePassword, MasterDB.Preferences.Instance.ExchangeServer, "")
		If user.UserType = UserType.Mailbox Then
			' Lookup tries the email address first and falls back to sAMAccountName; ADuser stays
			' Nothing if both miss.
			Dim ADuser As User = myADcontroller.GetUserByEmailAddress(user.EmailAddress)
			If ADuser Is Nothing Then
				ADuser = myADcontroller.GetUserBysAMAccountName(user.sAMAccountName)
			End If
			If user.IsCloud = True AndAlso user.CloudOptions.CloudType = CloudOptions.CloudTypeEnum.Office365 Then
				' ExchangeTimeout is in seconds, as the readers take it (they scale it to milliseconds).
				Return New WebserviceMailbox() With {.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout, .User = ADuser, .UserPref = user, .Server = user.CloudOptions.CloudServer, .Username = user.CloudOptions.Username, .UserMail = New clsReplacement().ReplaceTxTVariable(ADuser, user.CloudOptions.EmailLogic), .Password = user.CloudOptions.Password, .Domain = "", .UseSSL = user.CloudOptions.UseSSL, .UseFBA = user.CloudOptions.UseFBA}
			ElseIf user.IsCloud AndAlso user.CloudOptions.CloudType = CloudOptions.CloudTypeEnum.Imap Then
				' IMAP readers take only server and credentials from CloudOptions and get no AD
				' user, so this path does not depend on the lookup above.
				Return New ImapMessageReader() With {.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout, .Server = user.CloudOptions.CloudServer, .Username = user.CloudOptions.Username, .Password = user.CloudOptions.Password, .UseSSL = user.CloudOptions.UseSSL, .UseFBA = user.CloudOptions.UseFBA}
			Else
				' On-premises mailboxes need an AD user; without one no reader is created.
				If ADuser Is Nothing Then Return Nothing
				Return CreateMessageReader(ADuser, user)
			End If
		ElseIf user.UserType = UserType.PublicFolder Then
			Return CreatePublicFolderMessageReader(user)
		End If
		' Any other UserType yields Nothing.
		Return Nothing
	End Function
	Public Shared Function CreateMessageReader(user As User, Optional up As DB.Master.UserPreferencesData = Nothing) As IMessageReader
		Dim prefs As DB.Master.PreferencesData
		prefs = MasterDB.Preferences.Instance
		If up IsNot Nothing Then
			Dim up_updated As Boolean = False
			' Keeps the stored address in step with AD. A failed database update is swallowed, so
			' creation continues with the new address held only in memory.
			If up.EmailAddress <> user.Mail Then
				up.EmailAddress = user.Mail
				up_updated = True
			End If
			Try
				If up_updated = True Then
					MasterDB.UserPreferences.UpdateItem(up)
				End If
			Catch ex As Exception
			End Try
			If up.IsJournalMailbox = False Then
				' A normal mailbox whose Filter1 matches a journal mailbox set up without
				' structure is read through that journal. The first such journal returns a
				' JournalMessageReader, and the Exchange version lookup below is skipped.
				For Each upj As DB.Master.UserPreferencesData In MasterDB.UserPreferences.GetJournalMailboxes(up.Filter1)
					If upj.JournalMailboxOptions.JournalWithStructure = False Then
						Return New JournalMessageReader() With {.UserMail = up.EmailAddress, .JournalUserPreferences = upj}
					End If
				Next
			End If
		End If
		' A missing home server is taken from a root-level AD search by mail, or else from the
		' configured Exchange server. This changes the User object passed in.
		If String.IsNullOrEmpty(user.ExchangeHomeMDB) = True Then
			Log.Info("User-HomeMDB Nothing. Start...")
			Dim user2 As User = myADcontroller.GetUserByEmailAddressInROOT(user.Mail)
			If user2 IsNot Nothing Then
				Log.Info("UserAD2 found. Start...")
				user.ExchangeHomeMDB = user2.ExchangeHomeMDB
			Else
				Log.Info(String.Format("USERAD2 nothing, User-HomeMDB Nothing. Change to: {0}", MasterDB.Preferences.Instance.ExchangeServer))
				user.ExchangeHomeMDB = MasterDB.Preferences.Instance.ExchangeServer
			End If


		End If

		Dim exVersion As String = String.Empty
		' A version from AD overrides the configured one. For example, "14.3" starts with "14" and
		' gives "2010", while a non-empty string matching none of 8, 14 or 15 gives "2003". An
		' empty result keeps the configured value.
		Dim version As String = myADcontroller.GetExchangeServerVersionbyServername(user.ExchangeHomeMDB)
		exVersion = MasterDB.Preferences.Instance.ExchangeServerVersion
		If String.IsNullOrEmpty(version) = False Then
			If version.StartsWith("8") Then
				exVersion = "2007"
			ElseIf version.StartsWith("14") Then
				exVersion = "2010"
			ElseIf version.StartsWith("15") Then
				exVersion = "2013"
			Else
				exVersion = "2003"

			End If
		End If

		' A configured version string other than these four falls to Case Else and produces no
		' reader.
		Select Case exVersion
			Case "2003"
				Return New WebdavMailbox() With {.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout, .ExchangeFolder = prefs.Exchange2003Ext, .Username = prefs.ExchangeUser, .Password = prefs.ExchangePassword, .Domain = prefs.ExchangeDomain, .UseSSL = prefs.UseSSL, .Server = user.ExchangeHomeMDB, .UseFBA = prefs.FBA2003, .User = user}
			Case "2007", "2010", "2013"
				Dim cMailbox As New WebserviceMailbox()
				If up IsNot Nothing Then cMailbox.IsJournalMailbox = up.IsJournalMailbox
				cMailbox.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout
				cMailbox.User = user

				' With second-mailbox archiving on, the reader targets SecondEmailAddress after
				' variable replacement. A value without "@" is taken as an sAMAccountName and
				' resolved to its mail, or cleared if unresolved. If the flag is on but no second
				' address is set, UserMail is left unassigned.
				If myAppArchiveSecondMailbox Then
					If String.IsNullOrEmpty(up.SecondEmailAddress) = False Then
						cMailbox.UserMail = New clsReplacement().ReplaceTxTVariable(user, up.SecondEmailAddress)
						If cMailbox.UserMail.IndexOf("@") = -1 Then
							If myADcontroller Is Nothing Then myADcontroller = New ADController(MasterDB.Preferences.Instance.ExchangeDomain, MasterDB.Preferences.Instance.ExchangeUser, MasterDB.Preferences.Instance.ExchangePassword, MasterDB.Preferences.Instance.ExchangeServer, "")
							Dim user2 As User = Nothing
							Try
								user2 = myADcontroller.GetUserBysAMAccountName(cMailbox.UserMail)
							Catch ex As Exception
							End Try
							If user2 Is Nothing Then
								Log.Info("Second USER IS NOTHING")
								cMailbox.UserMail = String.Empty
							Else
								cMailbox.UserMail = user2.Mail
							End If
						End If
						Log.Info(String.Format("Second Mail: {0}", cMailbox.UserMail))
					End If
				Else
					cMailbox.UserMail = user.Mail
				End If

				cMailbox.Server = user.ExchangeHomeMDB
				cMailbox.Username = prefs.ExchangeUser
				cMailbox.Password = prefs.ExchangePassword
				cMailbox.Domain = prefs.ExchangeDomain
				' 2007 uses UseSSL2007, while 2010 and 2013 both use UseSSL2010.
				cMailbox.UseSSL = IIf(exVersion = "2007", prefs.UseSSL2007, prefs.UseSSL2010)
				Return cMailbox
			Case Else
				prefs = Nothing
				Return Nothing
		End Select
	End Function
	Public Shared Function CreatePublicFolderMessageReader(user As DB.Master.UserPreferencesData) As IMessageReader
		Dim prefs As DB.Master.PreferencesData
		prefs = MasterDB.Preferences.Instance
		' Public folders take their version from the configured Exchange server, not from any
		' user's home server.
		Dim version As String = myADcontroller.GetExchangeServerVersionbyServername(prefs.ExchangeServer)
		' In VB, Nothing also equals String.Empty here: a version AD does not give keeps the
		' configured ExchangeServerVersion, as for mailboxes.
		If version = String.Empty Then
			Log.Info("No version from AD, configured: " & prefs.ExchangeServerVersion)
			' Reassigning turns a Nothing result into a real empty string, so the StartsWith calls
			' below cannot fail on Nothing.
			version = String.Empty
		End If
		Log.Info("CreatePublicFolderMessageReader version:" & version)

		Dim exVersion As String = MasterDB.Preferences.Instance.ExchangeServerVersion
		If version.StartsWith("8") Then
			exVersion = "2007"
		ElseIf version.StartsWith("14") Then
			exVersion = "2010"
		ElseIf version.StartsWith("15") Then
			exVersion = "2013"
		ElseIf version <> String.Empty Then
			exVersion = "2003"

		End If
		Log.Info("CreatePublicFolderMessageReader exVersion:" & exVersion)
		Select Case exVersion
			Case "2003"
				Return New WebdavPublicFolder() With {.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout, .Username = prefs.ExchangeUser, .Password = prefs.ExchangePassword, .Domain = prefs.ExchangeDomain, .UseSSL = prefs.UseSSL, .Server = prefs.ExchangeServer, .UseFBA = prefs.FBA2003, .RootFolder = user.RootPublicFolder, .Folders = user.PublicSubFolders}
			Case "2007", "2010", "2013"
				Dim m As New WebservicePublicFolder()
				Log.Info("webservice...")
				m.Timeout = MasterDB.Preferences.Instance.ExchangeTimeout
				m.Server = prefs.ExchangeServer
				Log.Info("SERVER: " & m.Server)
				m.UserPref = user
				' Cloud public folders use the global CloudOptions credentials and set no Domain;
				' on-premises ones use the Exchange account with its domain.
				If user.IsCloud = True Then
					m.Username = prefs.CloudOptions.Username
					m.Password = prefs.CloudOptions.Password
				Else
					m.Username = prefs.ExchangeUser
					m.Password = prefs.ExchangePassword
					m.Domain = prefs.ExchangeDomain
				End If

				' As for mailboxes, only 2007 reads UseSSL2007; 2010 and 2013 share UseSSL2010.
				m.UseSSL = IIf(exVersion = "2007", prefs.UseSSL2007, prefs.UseSSL2010)
				m.RootFolder = user.RootPublicFolder
				m.Folders = user.PublicSubFolders
				Return m
			Case Else
				prefs = Nothing
				Return Nothing
		End Select
	End Function
End Class
