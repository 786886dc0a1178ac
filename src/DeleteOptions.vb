' Serializable settings for deleting items in an archive job. They hold a DeleteOptionsEnum mode
' that defaults to Never, an auto-close flag, and an age threshold kept both as a day count (60)
' and as a cutoff date.
Imports System.Xml.Serialization

''' <summary>
''' Class describing deleting options for archive job
''' </summary>
''' <remarks></remarks>
<Serializable()>
Public Class DeleteOptions
    Private _DeleteMode As DeleteOptionsEnum = DeleteOptionsEnum.Never
    Private _closeAfter As Boolean = False
    Private _olderThanDays As Integer = 60
    ''' <summary>
    ''' The default cutoff is read from the clock when the instance is built. It is not recomputed
    ''' when OlderThanDays changes, so the two can disagree.
    ''' </summary>
    Private _olderThan As DateTime = DateTime.Now.Subtract(TimeSpan.FromDays(60))

    Public Property Mode As DeleteOptionsEnum
        Get
            Return _DeleteMode
        End Get
        Set(value As DeleteOptionsEnum)
            _DeleteMode = value
        End Set
    End Property

    Public Property CloseAutomatic As Boolean
        Get
            Return _closeAfter
        End Get
        Set(value As Boolean)
            _closeAfter = value
        End Set
    End Property

    Public Property OlderThanDays As Integer
        Get
            Return _olderThanDays
        End Get
        Set(value As Integer)
            _olderThanDays = value
        End Set
    End Property

    Public Property OlderThan As DateTime
        Get
            Return _olderThan
        End Get
        Set(value As DateTime)
            _olderThan = value
        End Set
    End Property
End Class
