' Records the progress and outcome of one export run: start and end times; counters for objects
' seen, prepared, exported, warned about and skipped; and text for the end reason, a log entry,
' and the current object's data and state. The counters are plain Int32 fields with no bounds
' checks, so callers own their arithmetic. Text values use the clear-then-append StringBuilder
' pattern, so they read back as "" rather than Nothing.
Imports System.Text

Public Class ADixExportOp
	Private _ExportStartTime As DateTime
	Private _ExportEndTime As DateTime
	''' <summary>
	''' ResetToDefault sets this to -1 while the other counters go to 0, so after N increments it
	''' reads N - 1, e.g. 0 after one.
	''' </summary>
	Private _ObjCounter As Int32
	Private _ObjPrepared As Int32
	Private _ObjExported As Int32
	Private _ObjWarnings As Int32
	Private _ObjSkipped As Int32
	Private _EndReason As New StringBuilder
	Private _LogEntry As New StringBuilder
	Private _ObjData As New StringBuilder
	Private _ObjState As New StringBuilder

	Public Property ExportStartTime() As DateTime
		Get
			Return _ExportStartTime
		End Get
		Set(ByVal Value As DateTime)
			_ExportStartTime = Value
		End Set
	End Property
	
	Public Property ExportEndTime() As DateTime
		Get
			Return _ExportEndTime
		End Get
		Set(ByVal Value As DateTime)
			_ExportEndTime = Value
		End Set
	End Property

	Public Property ObjCounter() As Int32
		Get
			Return _ObjCounter
		End Get
		Set(ByVal Value As Int32)
			_ObjCounter = Value
		End Set
	End Property
	
	Public Property ObjPrepared() As Int32
		Get
			Return _ObjPrepared
		End Get
		Set(ByVal Value As Int32)
			_ObjPrepared = Value
		End Set
	End Property
	
	Public Property ObjExported() As Int32
		Get
			Return _ObjExported
		End Get
		Set(ByVal Value As Int32)
			_ObjExported = Value
		End Set
	End Property
	
	Public Property ObjWarnings() As Int32
		Get
			Return _ObjWarnings
		End Get
		Set(ByVal Value As Int32)
			_ObjWarnings = Value
		End Set
	End Property
	
	Public Property ObjSkipped() As Int32
		Get
			Return _ObjSkipped
		End Get
		Set(ByVal Value As Int32)
			_ObjSkipped = Value
		End Set
	End Property

	Public Property EndReason() As String
		Get
			Return _EndReason.ToString
		End Get
		Set(ByVal Value As String)
			' Emptying first makes the assignment a replace, not an append; a Nothing Value leaves
			' it empty.
			If _EndReason.Length > 0 Then _EndReason.Remove(0, _EndReason.Length)
			_EndReason.Append(Value)
		End Set
	End Property

	Public Property LogEntry() As String
		Get
			Return _LogEntry.ToString
		End Get
		Set(ByVal Value As String)
			If _LogEntry.Length > 0 Then _LogEntry.Remove(0, _LogEntry.Length)
			_LogEntry.Append(Value)
		End Set
	End Property
		
	Public Property ObjData() As String
		Get
			Return _ObjData.ToString
		End Get
		Set(ByVal Value As String)
			If _ObjData.Length > 0 Then _ObjData.Remove(0, _ObjData.Length)
			_ObjData.Append(Value)
		End Set
	End Property
	
	Public Property ObjState() As String
		Get
			Return _ObjState.ToString
		End Get
		Set(ByVal Value As String)
			If _ObjState.Length > 0 Then _ObjState.Remove(0, _ObjState.Length)
			_ObjState.Append(Value)
		End Set
	End Property
			
	Public Sub ResetToDefault()
		' Writes the counter fields directly. The start and end times are not reset and keep the
		' previous run's values.
		_ObjCounter = -1
		_ObjPrepared = 0
		_ObjExported = 0
		_ObjWarnings = 0
		_ObjSkipped = 0
		EndReason = ""
		LogEntry = ""
		ObjData = ""
		ObjState = ""
	End Sub

End Class
