' Holds configurable default settings for imports. These cover the folders and file names for data
' and logs, the delimiters, the text qualifier, the update key, the same Boolean import options as
' ADixImportJobDef, and two lists of attribute names marked for GUID and OctetString conversion.
' Every setter empties its StringBuilder before appending, so a property holds exactly the last
' value assigned, and a Nothing assignment leaves it empty. ResetToDefault writes the default
' values. A newly created instance has empty text and all flags False until ResetToDefault is
' called.
Imports System.Text

Public Class ADixImportSettings
	'	Folgende Einstellungen für den Import lassen sich als Default konfigurieren.

	Private _ImpDataPath As New StringBuilder		'	Pfad Speicherort für Importdateien
	Private _ImpFile As New StringBuilder			'	Importdateiname 	Default = ImportData.csv
	Private _ImpLogPath As New StringBuilder		'	globaler Pfad Speicherort für Logdateien
	Private _ImpLog As New StringBuilder			'	Importlogfile 	Default = ImportLog.log
	Private _ImpDel As New StringBuilder			'	Trennzeichen in der Importdatei Default = ;
	Private _ImpMValDel As New StringBuilder		'	Trennzeichen für Eigenschaftswerte Default = |
	Private _ImpTextQual As New StringBuilder		'	Anführungsstriche " für die Wertübergabe muss definiert werden
	Private _UpdKeyAttrib As New StringBuilder		'	UpdateKey Attributes				 Default lautet path
	Private _CreateNewObj As Boolean				'	Neues Objekt anlegen 
	Private _EnabNewAcc As Boolean					'	Neues Objekt aktivieren
	Private _ImpSam As Boolean						'	SamAccountName zulassen
	Private _ClrMemberOf As Boolean					'	Erst löschen und dann empfangen "mit vorheriger Bereinigung" MemberOf 	Default = False
	Private _ClrMember As Boolean					'	Erst löschen und dann empfangen "mit vorheriger Bereinigung" Member 	Default = False
	Private _EnabImpMT As Boolean					'	Import im Multithreading
	''' <summary>
	''' Semicolon-separated attribute names, as the value set in ResetToDefault shows; splitting the
	''' names is left to the caller.
	''' </summary>
	Private _ConvStr2GUIDAttrib As New StringBuilder			'	Attribute für GUID-Konvertierung
	Private _ConvStr2OctetStrAttrib As New StringBuilder		'	Attribute für OctetString-Konvertierung

	Public Property ImpDataPath() As String
		Get
			Return _ImpDataPath.ToString
		End Get
		Set(ByVal Value As String)
			' Single-line form of the clear-then-append pattern. Remove(0, Length) empties the
			' builder, so the new Value replaces the old one instead of extending it.
			If _ImpDataPath.Length > 0 Then _ImpDataPath.Remove(0, _ImpDataPath.Length)
			_ImpDataPath.Append(Value)
		End Set
	End Property

	Public Property ImpFile() As String
		Get
			Return _ImpFile.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpFile.Length > 0 Then _ImpFile.Remove(0, _ImpFile.Length)
			_ImpFile.Append(Value)
		End Set
	End Property

	Public Property ImpLogPath() As String
		Get
			Return _ImpLogPath.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpLogPath.Length > 0 Then _ImpLogPath.Remove(0, _ImpLogPath.Length)
			_ImpLogPath.Append(Value)
		End Set
	End Property

	Public Property ImpLog() As String
		Get
			Return _ImpLog.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpLog.Length > 0 Then _ImpLog.Remove(0, _ImpLog.Length)
			_ImpLog.Append(Value)
		End Set
	End Property

	Public Property ImpDel() As String
		Get
			Return _ImpDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpDel.Length > 0 Then _ImpDel.Remove(0, _ImpDel.Length)
			_ImpDel.Append(Value)
		End Set
	End Property

	Public Property ImpMValDel() As String
		Get
			Return _ImpMValDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpMValDel.Length > 0 Then _ImpMValDel.Remove(0, _ImpMValDel.Length)
			_ImpMValDel.Append(Value)
		End Set
	End Property

	Public Property ImpTextQual() As String
		Get
			Return _ImpTextQual.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpTextQual.Length > 0 Then _ImpTextQual.Remove(0, _ImpTextQual.Length)
			_ImpTextQual.Append(Value)
		End Set
	End Property

	Public Property UpdKeyAttrib() As String
		Get
			Return _UpdKeyAttrib.ToString
		End Get
		Set(ByVal Value As String)
			If _UpdKeyAttrib.Length > 0 Then _UpdKeyAttrib.Remove(0, _UpdKeyAttrib.Length)
			_UpdKeyAttrib.Append(Value)
		End Set
	End Property

	Public Property CreateNewObj() As Boolean
		Get
			Return _CreateNewObj
		End Get
		Set(ByVal Value As Boolean)
			_CreateNewObj = Value
		End Set
	End Property

	Public Property EnabNewAcc() As Boolean
		Get
			Return _EnabNewAcc
		End Get
		Set(ByVal Value As Boolean)
			_EnabNewAcc = Value
		End Set
	End Property

	Public Property ImpSam() As Boolean
		Get
			Return _ImpSam
		End Get
		Set(ByVal Value As Boolean)
			_ImpSam = Value
		End Set
	End Property

	Public Property ClrMemberOf() As Boolean
		Get
			Return _ClrMemberOf
		End Get
		Set(ByVal Value As Boolean)
			_ClrMemberOf = Value
		End Set
	End Property

	Public Property ClrMember() As Boolean
		Get
			Return _ClrMember
		End Get
		Set(ByVal Value As Boolean)
			_ClrMember = Value
		End Set
	End Property

	Public Property EnabImpMT() As Boolean
		Get
			Return _EnabImpMT
		End Get
		Set(ByVal Value As Boolean)
			_EnabImpMT = Value
		End Set
	End Property

	Public Property ConvStr2GUIDAttrib() As String
		Get
			Return _ConvStr2GUIDAttrib.ToString
		End Get
		Set(ByVal Value As String)
			If _ConvStr2GUIDAttrib.Length > 0 Then _ConvStr2GUIDAttrib.Remove(0, _ConvStr2GUIDAttrib.Length)
			_ConvStr2GUIDAttrib.Append(Value)
		End Set
	End Property

	Public Property ConvStr2OctetStrAttrib() As String
		Get
			Return _ConvStr2OctetStrAttrib.ToString
		End Get
		Set(ByVal Value As String)
			If _ConvStr2OctetStrAttrib.Length > 0 Then _ConvStr2OctetStrAttrib.Remove(0, _ConvStr2OctetStrAttrib.Length)
			_ConvStr2OctetStrAttrib.Append(Value)
		End Set
	End Property

	Public Sub ResetToDefault()
		' Both folders are built from the current user's Personal (Documents) folder plus a fixed
		' subfolder and end in a backslash. Appending a file name such as ImportData.csv therefore
		' gives a path inside that folder.
		ImpDataPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\WELVOLOR\ADix3\ImportData\"
		ImpFile = "ImportData.csv"
		ImpLogPath = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal) & "\WELVOLOR\ADix3\ImportLogs\"
		ImpLog = "ImportLog.log"
		' Field delimiter ";" and multi-value delimiter "|"; unlike the job-level reset, these
		' defaults are not empty.
		ImpDel = ";"
		ImpMValDel = "|"
		' The VB literal """" is a string holding one double-quote character.
		ImpTextQual = """"
		' The update key defaults to the single attribute name "path".
		UpdKeyAttrib = "path"
		' The flag defaults match ADixImportJobDef.ResetToDefault: CreateNewObj and EnabNewAcc are
		' True, and the other four flags are False.
		CreateNewObj = True
		EnabNewAcc = True
		ImpSam = False
		ClrMemberOf = False
		ClrMember = False
		EnabImpMT = False
		' Each list is one string with names separated by ";": the GUID list holds two names and
		' the OctetString list holds one.
		ConvStr2GUIDAttrib = "netbootGUID;msExchMailboxGUID"
		ConvStr2OctetStrAttrib = "logonHours"
	End Sub
End Class
