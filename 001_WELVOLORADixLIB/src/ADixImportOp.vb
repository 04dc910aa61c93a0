Imports System.Text

''' <summary>
''' Counters, header positions and text for one import run, the twin of ADixExportOp. The header
''' positions are -1 while the column is absent from the import file.
''' </summary>
Public Class ADixImportOp
	''' <summary>
	''' A fresh instance starts every counter and every HPos_ position at 0, and 0 would read as the
	''' first column. ResetToDefault therefore has to run before the header positions are filled or
	''' compared with -1.
	''' </summary>
	Private _ImportStartTime As DateTime
	Private _ImportEndTime As DateTime
	Private _ObjCounter As Int32
	Private _ObjPrepared As Int32
	Private _ObjImported As Int32
	Private _ObjWarnings As Int32
	Private _ObjSkipped As Int32
	Private _ObjDelayed As Int32
	''' <summary>
	''' One builder serves the instance for its whole life. The EndReason setter empties and refills
	''' it, so callers only ever get strings from it, never the builder.
	''' </summary>
	Private _EndReason As New StringBuilder
	Private _isImpFileValid As Boolean
	Private _isImpAttribPresent As Boolean
	Private _HPos_Path As Integer
	Private _HPos_Class As Integer
	Private _HPos_UpdKeyAttrib As Integer
	Private _HPos_DelAttrib As Integer
	''' <summary>
	''' The list is created with the instance and ResetToDefault clears it in place. The Header
	''' setter swaps in another list, and a later reset clears that list instead.
	''' </summary>
	Private _Header As New ArrayList
	Private _ObjClassDefs As New Hashtable

	Public Property ImportStartTime() As DateTime
		Get
			Return _ImportStartTime
		End Get
		Set(ByVal Value As DateTime)
			_ImportStartTime = Value
		End Set
	End Property

	Public Property ImportEndTime() As DateTime
		Get
			Return _ImportEndTime
		End Get
		Set(ByVal Value As DateTime)
			_ImportEndTime = Value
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

	Public Property ObjImported() As Int32
		Get
			Return _ObjImported
		End Get
		Set(ByVal Value As Int32)
			_ObjImported = Value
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

	Public Property ObjDelayed() As Int32
		Get
			Return _ObjDelayed
		End Get
		Set(ByVal Value As Int32)
			_ObjDelayed = Value
		End Set
	End Property

	Public Property EndReason() As String
		Get
			Return _EndReason.ToString
		End Get
		Set(ByVal Value As String)
			' A Nothing value appends nothing, so EndReason then reads as an empty string rather
			' than Nothing.
			If _EndReason.Length > 0 Then _EndReason.Remove(0, _EndReason.Length)
			_EndReason.Append(Value)
		End Set
	End Property

	Public Property isImpFileValid() As Boolean
		Get
			Return _isImpFileValid
		End Get
		Set(ByVal Value As Boolean)
			_isImpFileValid = Value
		End Set
	End Property

	''' <summary>
	''' ImportTests expects False when the header names no column besides path, class and the update
	''' key, so there is nothing left to write.
	''' </summary>
	Public Property isImpAttribPresent() As Boolean
		Get
			Return _isImpAttribPresent
		End Get
		Set(ByVal Value As Boolean)
			_isImpAttribPresent = Value
		End Set
	End Property

	''' <summary>
	''' A zero-based index into a row's fields, found with case ignored. In ImportTests the header
	''' mail;"Path";... gives 1.
	''' </summary>
	Public Property HPos_Path() As Integer
		Get
			Return _HPos_Path
		End Get
		Set(ByVal Value As Integer)
			_HPos_Path = Value
		End Set
	End Property

	Public Property HPos_Class() As Integer
		Get
			Return _HPos_Class
		End Get
		Set(ByVal Value As Integer)
			_HPos_Class = Value
		End Set
	End Property

	Public Property HPos_UpdKeyAttrib() As Integer
		Get
			Return _HPos_UpdKeyAttrib
		End Get
		Set(ByVal Value As Integer)
			_HPos_UpdKeyAttrib = Value
		End Set
	End Property

	Public Property HPos_DelAttrib() As Integer
		Get
			Return _HPos_DelAttrib
		End Get
		Set(ByVal Value As Integer)
			_HPos_DelAttrib = Value
		End Set
	End Property

	''' <summary>
	''' The named columns of the import file's header, trimmed and in upper case.
	''' </summary>
	Public Property Header() As ArrayList
		Get
			Return _Header
		End Get
		Set(ByVal Value As ArrayList)
			_Header = Value
		End Set
	End Property

	''' <summary>
	''' Object class definitions: upper-case class name to its ';'-separated mandatory attributes.
	''' </summary>
	Public Property ObjClassDefs() As Hashtable
		Get
			Return _ObjClassDefs
		End Get
		Set(ByVal Value As Hashtable)
			_ObjClassDefs = Value
		End Set
	End Property

	''' <summary>
	''' The reset leaves ImportStartTime and ImportEndTime unchanged, as ADixExportOp does.
	''' </summary>
	Public Sub ResetToDefault()
		' ObjCounter restarts at -1: the import threads increment it before they use it.
		_ObjCounter = -1
		_ObjPrepared = 0
		_ObjImported = 0
		_ObjWarnings = 0
		_ObjSkipped = 0
		_ObjDelayed = 0
		' Goes through the property, so the same builder is emptied rather than replaced.
		EndReason = ""
		_isImpFileValid = False
		_isImpAttribPresent = False
		' -1 marks a column as absent. For example, HPos_DelAttrib stays -1 for a header without
		' an ADIXDEL column.
		_HPos_Path = -1
		_HPos_Class = -1
		_HPos_UpdKeyAttrib = -1
		_HPos_DelAttrib = -1
		' Clear empties the existing objects. Any reference taken from Header or ObjClassDefs
		' before the reset sees them empty too.
		_Header.Clear()
		_ObjClassDefs.Clear()
	End Sub

End Class
