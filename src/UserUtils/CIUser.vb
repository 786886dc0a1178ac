Imports System.Reflection
Imports Newtonsoft.Json.Linq

Namespace UserUtils

    ''' <summary>
    ''' A directory user as the portal hands it over (JSON), with the directory attribute names.
    ''' Text fields start empty, lists empty. xData(1) to xData(15) are the extension attributes;
    ''' the default property, so user(i) is user.xData(i). InfoArr holds the lines of info.
    ''' </summary>
    Public Class CIUser

        ''' <summary>
        ''' Every text field starts as "", so readers need no Nothing check; FetchJsonUser fills
        ''' each one by reflection from the JSON member with the same name in any case, so renaming
        ''' a property changes which member fills it.
        ''' </summary>
        Public Property givenName As String = String.Empty
        Public Property initials As String = String.Empty
        Public Property middleName As String = String.Empty
        Public Property division As String = String.Empty
        Public Property sn As String = String.Empty
        Public Property DisplayName As String = String.Empty
        Public Property Description As String = String.Empty
        Public Property PhysicalDeliveryOfficeName As String = String.Empty
        Public Property TelephoneNumber As String = String.Empty
        Public Property otherTelephone As String = String.Empty
        Public Property Mail As String = String.Empty
        Public Property MailNickName As String = String.Empty
        Public Property wWWHomepage As String = String.Empty
        Public Property url As String = String.Empty
        ''' <summary>
        ''' The JSON member read for this field is "streetAdress" as spelled here, in any case.
        ''' </summary>
        Public Property streetAdress As String = String.Empty
        Public Property postOfficeBox As String = String.Empty
        Public Property l As String = String.Empty
        Public Property st As String = String.Empty
        Public Property postalCode As String = String.Empty
        Public Property CO As String = String.Empty
        Public Property C As String = String.Empty
        Public Property UserPrincipalName As String = String.Empty
        Public Property sAMAccountName As String = String.Empty
        Public Property Login As String = String.Empty
        Public Property logonWorkstations As String = String.Empty
        Public Property profilePath As String = String.Empty
        Public Property scriptPath As String = String.Empty
        Public Property homeDirectory As String = String.Empty
        Public Property homeDrive As String = String.Empty
        Public Property homePhone As String = String.Empty
        Public Property otherHomePhone As String = String.Empty
        Public Property pager As String = String.Empty
        Public Property otherPager As String = String.Empty
        Public Property mobile As String = String.Empty
        Public Property otherMobile As String = String.Empty
        Public Property FacsimileTelephoneNumber As String = String.Empty
        Public Property otherFacsimileTelephoneNumber As String = String.Empty
        Public Property ipPhone As String = String.Empty
        Public Property otherIpPhone As String = String.Empty
        ''' <summary>
        ''' When the JSON has no infoArr, FetchJsonUser splits this text into InfoArr.
        ''' </summary>
        Public Property info As String = String.Empty
        Public Property title As String = String.Empty
        Public Property department As String = String.Empty
        Public Property departmentNumber As String = String.Empty
        Public Property destinationIndicator As String = String.Empty
        Public Property thumbnailPhoto As String = String.Empty
        Public Property jpegPhoto As String = String.Empty
        Public Property msExchHomeServerName As String = String.Empty
        Public Property company As String = String.Empty
        Public Property manager As String = String.Empty
        Public Property cn As String = String.Empty
        Public Property DistinguishedName As String = String.Empty
        Public Property personalTitle As String = String.Empty
        Public Property extensionName As String = String.Empty
        Public Property employeeType As String = String.Empty
        Public Property msExchAssistantName As String = String.Empty

        ''' <summary>
        ''' The reflection loop skips this array, because only String properties are filled there;
        ''' infoArr or info fills it instead.
        ''' </summary>
        Public Property InfoArr As String() = New String() {}

        ''' <summary>
        ''' Not a String, so the reflection loop skips it; the memberOf member replaces the whole
        ''' list.
        ''' </summary>
        Public Property MemberOf As New List(Of String)

        ''' <summary>
        ''' (15) gives 16 slots, 0 to 15; FetchJsonUser fills only 1 to 15, so slot 0 is set only by
        ''' callers.
        ''' </summary>
        Private ReadOnly _xData(15) As String

        ''' <summary>
        ''' Indexes 0 to 15; any other index throws IndexOutOfRangeException.
        ''' </summary>
        Default Public Property xData(ByVal i As Integer) As String
            Get
                ' An unset slot holds Nothing and reads as "", which matches the other text
                ' fields.
                Return If(_xData(i), String.Empty)
            End Get
            Set(value As String)
                ' Nothing is stored as given, and the getter still returns "" for it.
                _xData(i) = value
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Reads a CIUser from the portal's JSON.
    ''' </summary>
    Public NotInheritable Class CIUserHelper

        ''' <summary>
        ''' Only shared members, so no instance is made.
        ''' </summary>
        Private Sub New()
        End Sub

        ''' <summary>
        ''' Fills target (a new CIUser when Nothing) from a JSON object (a JObject or its text).
        ''' Each text field is read from the member of the same name, in any case; an array
        ''' member gives its values joined by ";". memberOf and infoArr may be arrays or single
        ''' values; extensionAttribute1 to 15 fill xData(1) to xData(15). Members the JSON lacks
        ''' or holds as null leave the field as it was. InfoArr, when the JSON has none, is info
        ''' split into lines.
        ''' </summary>
        Public Shared Function FetchJsonUser(ByVal jsonObject As Object, ByVal target As CIUser) As CIUser
            ' A JObject is used as it is; a String is parsed, and text that is not a JSON object
            ' makes JObject.Parse throw.
            Dim json As JObject = TryCast(jsonObject, JObject)
            If json Is Nothing AndAlso TypeOf jsonObject Is String Then json = JObject.Parse(CStr(jsonObject))
            If json Is Nothing Then Throw New ArgumentException("The user is not a JSON object.", "jsonObject")
            ' A given target is filled in place and returned, so its fields that the JSON lacks
            ' keep their earlier values.
            Dim user As CIUser = If(target, New CIUser)

            For Each p As PropertyInfo In GetType(CIUser).GetProperties(BindingFlags.Public Or BindingFlags.Instance)
                ' The index check leaves out xData, which gets its own loop below.
                If p.PropertyType Is GetType(String) AndAlso p.CanWrite AndAlso p.GetIndexParameters().Length = 0 Then
                    Dim token As JToken = Member(json, p.Name)
                    ' TextOf turns any value to text: 42 gives "42", true gives "True", and
                    ' ["a","b"] gives "a;b".
                    If token IsNot Nothing Then p.SetValue(user, TextOf(token), Nothing)
                End If
            Next

            Dim memberOf As JToken = Member(json, "memberOf")
            If memberOf IsNot Nothing Then user.MemberOf = ValuesOf(memberOf)

            Dim infoArr As JToken = Member(json, "infoArr")
            If infoArr IsNot Nothing Then
                ' Values come in JSON order, and a single string gives a one-item array.
                user.InfoArr = ValuesOf(infoArr).ToArray
            ElseIf Not String.IsNullOrEmpty(user.info) Then
                ' This runs after the text fields, so it uses info from the JSON or, failing that,
                ' the target's earlier info; "a\r\nb" gives {"a","b"}, with CRLF matched before
                ' LF, and empty lines are kept.
                user.InfoArr = user.info.Split({vbCrLf, vbLf}, StringSplitOptions.None)
            End If

            ' Slot 0 is never read from the JSON; extensionAttribute7, in any case, fills
            ' xData(7).
            For i As Integer = 1 To 15
                Dim token As JToken = Member(json, "extensionAttribute" & i)
                If token IsNot Nothing Then user.xData(i) = TextOf(token)
            Next
            Return user
        End Function

        Private Shared Function Member(json As JObject, name As String) As JToken
            Dim token As JToken = json.GetValue(name, StringComparison.OrdinalIgnoreCase)
            ' Null and undefined count as absent, so they never overwrite a field with "".
            If token Is Nothing OrElse token.Type = JTokenType.Null OrElse token.Type = JTokenType.Undefined Then Return Nothing
            Return token
        End Function

        Private Shared Function TextOf(token As JToken) As String
            ' Array items are joined by ";" without a trailing separator, and a nested array is
            ' joined the same way inside.
            If token.Type = JTokenType.Array Then Return String.Join(";", ValuesOf(token))
            Dim value As JValue = TryCast(token, JValue)
            ' Objects and other non-value tokens become their compact JSON text.
            If value Is Nothing Then Return token.ToString(Newtonsoft.Json.Formatting.None)
            ' A JValue with no value gives "".
            Return If(value.Value Is Nothing, String.Empty, value.Value.ToString)
        End Function

        Private Shared Function ValuesOf(token As JToken) As List(Of String)
            Dim values As New List(Of String)
            If token.Type = JTokenType.Array Then
                For Each item As JToken In token.Children
                    ' Null items are dropped, so ["a",null,"b"] gives {"a","b"} and "a;b" in
                    ' TextOf.
                    If item.Type <> JTokenType.Null Then values.Add(TextOf(item))
                Next
            Else
                ' Any non-array token gives a one-item list, so a single memberOf string still
                ' makes a list.
                values.Add(TextOf(token))
            End If
            Return values
        End Function

    End Class

End Namespace
