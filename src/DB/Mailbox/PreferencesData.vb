' Carries a user's mailbox settings as the XML stored in one Preferences row. Passwords are kept
' only in their crypted form: MasterPass and UserPass convert on every get and set and are left
' out of the XML, so MasterPassCrypted and UserPassCrypted are the ones serialised. AppliedPatches
' is serialised together with the other settings.
Imports System.Xml.Serialization
Imports GALVENO.Archive.SecurityCI

Namespace DB.Mailbox
<Serializable>
Public Class PreferencesData
	Private _id As Integer = -1
	Private _masterPass As String = CryptString("")
	Private _userPass As String = CryptString("")
	Private _isClosed As Boolean = False
	Private _displayName As String = String.Empty
	Private _email As String = String.Empty
	Private _isRechecked As Boolean = False
	''' <summary>
	''' A list of patch names that XmlSerializer writes and reads along with the rest of the object,
	''' so it is stored whenever the preferences are saved.
	''' </summary>
	Private _appliedPatches As New List(Of String)

	''' <summary>
	''' Left out of the XML because the table keeps the id in its own column and sets it after
	''' deserialising.
	''' </summary>
	<XmlIgnore>
	Public Property Id As Integer
		Get
			Return _id
		End Get
		Set(value As Integer)
			_id = value
		End Set
	End Property

	Public Property MasterPassCrypted As String
		Get
			Return _masterPass
		End Get
		Set(value As String)
			_masterPass = value
		End Set
	End Property

	<XmlIgnore>
	Public Property MasterPass As String
		Get
			' Reading passes the stored text through EnCryptString, and writing stores the result
			' of CryptString, never the plain value.
			Return EnCryptString(MasterPassCrypted)
		End Get
		Set(value As String)
			MasterPassCrypted = CryptString(value)
		End Set
	End Property

	Public Property UserPassCrypted As String
		Get
			Return _userPass
		End Get
		Set(value As String)
			_userPass = value
		End Set
	End Property

	<XmlIgnore>
	Public Property UserPass As String
		Get
			Return EnCryptString(UserPassCrypted)
		End Get
		Set(value As String)
			UserPassCrypted = CryptString(value)
		End Set
	End Property

	Public Property IsClosed As Boolean
		Get
			Return _isClosed
		End Get
		Set(value As Boolean)
			_isClosed = value
		End Set
	End Property

	Public Property DisplayName As String
		Get
			Return _displayName
		End Get
		Set(value As String)
			_displayName = value
		End Set
	End Property

	Public Property EMail As String
		Get
			Return _email
		End Get
		Set(value As String)
			_email = value
		End Set
	End Property

	Public Property IsRechecked As Boolean
		Get
			Return _isRechecked
		End Get
		Set(value As Boolean)
			_isRechecked = value
		End Set
	End Property

	Public Property AppliedPatches As List(Of String)
		Get
			Return _appliedPatches
		End Get
		Set(value As List(Of String))
			_appliedPatches = value
		End Set
	End Property

End Class
End Namespace
