' Keeps a table of running named tasks, each represented by a ProcessTicket and stamped with the
' time it was registered. StartProcess builds a ticket, and the ticket's constructor registers it
' through AddProcess. Disposing the ticket removes it through EndProcess, so an entry lasts
' exactly as long as its ticket. Adds and removes take _processTableLock, while RefreshWindow
' walks the table for names and elapsed seconds with _processTableLockBool raised.
Imports System.ComponentModel

Public Class ProcessManager
    Inherits Component

#Region "Component"

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' Runs the parameterless constructor first so the internal container exists before this
        ' component joins the outer one.
        MyClass.New()

        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New()
        MyBase.New()

        InitializeComponent()

        ' Must follow InitializeComponent, which creates the container that Dispose later disposes
        ' along with its contents.
        components.Add(_waitForm)

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            ' Placed in Finally so base disposal still runs if disposing the container throws.
            MyBase.Dispose(disposing)
        End Try
    End Sub

    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
    End Sub

#End Region

    ''' <summary>
    ''' Equals is not overridden, so each ticket is its own table key by reference.
    ''' </summary>
    Public Class ProcessTicket
        Implements IDisposable

        Public Property ProcessName As String
            Get
                Return _processName
            End Get
            Set(value As String)
                _processName = value
            End Set
        End Property

        Public Sub New(ByVal processManager As ProcessManager, ByVal processName As String)
            _processManager = processManager
            Me._processName = processName
            _processManager.AddProcess(Me)
        End Sub

        Private disposedValue As Boolean = False

        Private _processManager As ProcessManager
        Private _processName As String

        ''' <summary>
        ''' disposedValue makes a repeat call skip EndProcess, and a call with disposing False only
        ''' marks the ticket disposed.
        ''' </summary>
        Protected Overridable Sub Dispose(ByVal disposing As Boolean)
            If Not Me.disposedValue Then
                If disposing Then
                    _processManager.EndProcess(Me)
                End If
            End If
            Me.disposedValue = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
    End Class

#Region "Variables"

    Friend WithEvents WaitTimer As Object


    Private _processTableLockBool As Boolean = False
    Private _processTableLock As New Object
    Private _processTable As New Dictionary(Of ProcessTicket, Date)

    Private _waitForm As Object
#End Region

    Public Function StartProcess(ByVal processName As String) As ProcessTicket

        Return New ProcessTicket(Me, processName)

    End Function


    Private Sub AddProcess(ByVal ticket As ProcessTicket)

        SyncLock _processTableLock
            ' Dictionary.Add throws on a duplicate key, but each ticket is added only once, from
            ' its constructor.
            _processTable.Add(ticket, Date.Now)
        End SyncLock

    End Sub

    Private Sub EndProcess(ByVal ticket As ProcessTicket)

        SyncLock _processTableLock
            ' Removing a ticket that is no longer present does nothing.
            _processTable.Remove(ticket)
        End SyncLock

    End Sub

    Private Sub RefreshWindow()

        _processTableLockBool = True
        Try

            If _processTable.Count > 0 Then
                Dim processDetail As New List(Of String)

                For Each process In _processTable
                    processDetail.Add(process.Key.ProcessName)

                    ' Start minus now is negative, so Abs gives the elapsed seconds: a start of
                    ' 10:00:00 read at 10:00:05 gives 5.
                    Dim time = Math.Abs(process.Value.Subtract(Date.Now).TotalSeconds)

                Next

            End If


        Catch ex As Exception

        Finally
            ' Reset in Finally so the flag drops even when the walk fails, because the Catch
            ' swallows the exception.
            _processTableLockBool = False
        End Try

    End Sub


End Class
