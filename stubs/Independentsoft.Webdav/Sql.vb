' Stand-in for Independentsoft.Webdav (WebDAV .NET for Exchange), namespace Independentsoft.Webdav.Exchange.Sql:
' the query builder the readers use (Select, From with its Scope, Where, Condition, Operator, LogicalOperator,
' OrderBy, SqlQuery). Each part renders the Exchange store SQL text that a SEARCH request carries; the server
' side of this stand-in (StoreServer.vb) parses that text and runs it over the mailbox store.
Imports System.Globalization
Imports System.Text

Namespace Independentsoft.Webdav.Exchange.Sql

  Public Enum Scope
    Shallow
    Deep
  End Enum

  Public Enum [Operator]
    [Equals]
    GreatThenOrEquals
    LessThen
    IsDefined
  End Enum

  Public Enum LogicalOperator
    [AND]
  End Enum

  Public Enum Order
    Ascending
  End Enum

  Public Class [Select]
    Private ReadOnly _propertyNames As PropertyName()

    Public Sub New(propertyNames As PropertyName())
      _propertyNames = If(propertyNames, New PropertyName() {})
    End Sub

    Public Overrides Function ToString() As String
      Return "SELECT " & String.Join(", ", _propertyNames.Select(Function(p) SqlText.Quote(p.FullName)))
    End Function
  End Class

  Public Class From
    Private ReadOnly _url As String
    Private ReadOnly _scope As Scope
    Private ReadOnly _hasScope As Boolean

    Public Sub New(url As String)
      _url = url
    End Sub

    Public Sub New(url As String, scope As Scope)
      _url = url
      _scope = scope
      _hasScope = True
    End Sub

    Public ReadOnly Property Url As String
      Get
        Return _url
      End Get
    End Property

    Public Overrides Function ToString() As String
      If Not _hasScope Then
        Return "FROM " & SqlText.Quote(_url)
      End If
      Dim depth As String = If(_scope = Scope.Deep, "deep", "shallow")
      Return $"FROM SCOPE('{depth} traversal of ""{_url}""')"
    End Function
  End Class

  Public Class Condition
    Private ReadOnly _propertyName As PropertyName
    Private ReadOnly _operator As [Operator]
    Private ReadOnly _value As Object

    Public Sub New(propertyName As PropertyName, [operator] As [Operator], value As Object)
      _propertyName = propertyName
      _operator = [operator]
      _value = value
    End Sub

    Public Sub New(propertyName As PropertyName, [operator] As [Operator])
      Me.New(propertyName, [operator], Nothing)
    End Sub

    Public Overrides Function ToString() As String
      Dim name As String = SqlText.Quote(_propertyName.FullName)
      Select Case _operator
        Case [Operator].IsDefined
          Return name & " IS NOT NULL"
        Case [Operator].GreatThenOrEquals
          Return name & " >= " & SqlText.Literal(_value)
        Case [Operator].LessThen
          Return name & " < " & SqlText.Literal(_value)
        Case Else
          Return name & " = " & SqlText.Literal(_value)
      End Select
    End Function
  End Class

  Public Class Where
    Private ReadOnly _parts As New List(Of Object)

    Public Sub Add(condition As Condition)
      _parts.Add(condition)
    End Sub

    Public Sub Add(logicalOperator As LogicalOperator)
      _parts.Add(logicalOperator)
    End Sub

    ''' <summary>
    ''' Joins the parts in the order they were added. An operator with no condition before it joins
    ''' nothing and is left out, so a clause never starts with AND.
    ''' </summary>
    Public Overrides Function ToString() As String
      Dim sb As New StringBuilder()
      For Each part As Object In _parts
        If TypeOf part Is LogicalOperator Then
          If sb.Length > 0 Then sb.Append(" AND")
        Else
          sb.Append(" ").Append(part.ToString())
        End If
      Next
      If sb.Length = 0 Then Return String.Empty
      Return "WHERE" & sb.ToString()
    End Function
  End Class

  Public Class OrderBy
    Private ReadOnly _propertyName As PropertyName
    Private ReadOnly _order As Order

    Public Sub New(propertyName As PropertyName, order As Order)
      _propertyName = propertyName
      _order = order
    End Sub

    Public Overrides Function ToString() As String
      ' The order argument is never read, so this stub always writes ASC, although Exchange store
      ' SQL also accepts DESC after ORDER BY.
      Return "ORDER BY " & SqlText.Quote(_propertyName.FullName) & " ASC"
    End Function
  End Class

  Public Class SqlQuery
    Private ReadOnly _text As String
    Private ReadOnly _from As From

    Public Sub New(text As String)
      _text = text
    End Sub

    Public Sub New([select] As [Select], from As From, where As Where)
      Me.New([select], from, where, Nothing)
    End Sub

    Public Sub New([select] As [Select], from As From, where As Where, orderBy As OrderBy)
      _from = from
      Dim parts As New List(Of String) From {[select].ToString(), from.ToString()}
      If where IsNot Nothing Then
        Dim w As String = where.ToString()
        If w.Length > 0 Then parts.Add(w)
      End If
      If orderBy IsNot Nothing Then parts.Add(orderBy.ToString())
      _text = String.Join(" ", parts)
    End Sub

    ''' <summary>The folder the query reads from, when it was built from parts.</summary>
    Friend ReadOnly Property FromUrl As String
      Get
        Return If(_from Is Nothing, Nothing, _from.Url)
      End Get
    End Property

    Public Overrides Function ToString() As String
      Return _text
    End Function
  End Class

  ''' <summary>How names and values are written in Exchange store SQL.</summary>
  Friend NotInheritable Class SqlText
    Private Sub New()
    End Sub

    Friend Shared Function Quote(name As String) As String
      Return """" & name & """"
    End Function

    Friend Shared Function Literal(value As Object) As String
      If value Is Nothing Then Return "NULL"
      If TypeOf value Is Boolean Then Return If(CBool(value), "true", "false")
      If TypeOf value Is Date Then
        Return $"CAST(""{PropertyValues.FormatDate(CDate(value))}"" as 'dateTime')"
      End If
      If TypeOf value Is Integer OrElse TypeOf value Is Long OrElse TypeOf value Is Double OrElse TypeOf value Is Decimal Then
        Return Convert.ToString(value, CultureInfo.InvariantCulture)
      End If
      Return "'" & value.ToString().Replace("'", "''") & "'"
    End Function
  End Class

End Namespace
