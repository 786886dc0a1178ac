''' <summary>
''' Carries one trace entry's event type, timestamp and text as event data. The constructor fills
''' all three, and because each property has a public setter, any handler that receives the instance
''' can change them.
''' </summary>
Public Class LogEventArgs
	Inherits EventArgs

       Private _time As DateTime
       Private _eventType As TraceEventType
       Private _message As String

       ''' <summary>
       ''' Assigns through the public properties, so any setter logic added later also runs here.
       ''' </summary>
       Public Sub New(eventType As TraceEventType, time As DateTime, message As String)
           Me.EventType = eventType
           Me.DateTime = time
           Me.Message = message
       End Sub

	Public Property DateTime() As DateTime
		Get
			Return Me._time
		End Get

		Set
			Me._time = Value
		End Set
	End Property

	Public Property EventType() As TraceEventType
		Get
			Return Me._eventType
		End Get

		Set
			Me._eventType = Value
		End Set
	End Property

	''' <summary>
	''' No null check is made, so Message can be Nothing and readers must allow for that.
	''' </summary>
	Public Property Message() As String
		Get
			Return Me._message
		End Get

		Set
			Me._message = Value
		End Set
	End Property
   End Class
