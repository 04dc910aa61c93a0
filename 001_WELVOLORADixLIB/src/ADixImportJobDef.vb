' Holds one import job's settings: the input file and log names, the field and multi-value
' delimiters, the text qualifier, the update-key attribute text, the attribute list that by its
' own comment fixes the column order of the input file, and several Boolean import options. Each
' setter empties its StringBuilder and refills it, so the getters never return Nothing. Sibling
' hands out its internal list and refills it in place. ResetToDefault leaves the delimiters and
' qualifier empty, unlike ADixImportSettings.ResetToDefault, which fills them.
Imports System.Text

Public Class ADixImportJobDef
	''' <summary>
	''' One list object for the job's lifetime; the getter returns this instance itself, not a copy.
	''' </summary>
	Private _Sibling As New ArrayList					'	Liste der Objekt-IDs

	Private _Id As New StringBuilder						'	Eindeutige GUID
	Private _Name As New StringBuilder					'	Anzeigename / Alias
	Private _Description As New StringBuilder			'	ausführliche Beschreibung des Importjobs
	Private _ImpFile As New StringBuilder				'	Importdateiname
	Private _ImpLog As New StringBuilder					'	Importlogfile
	Private _ImpDel As New StringBuilder					'	Trennzeichen in der Importdatei
	Private _ImpMValDel As New StringBuilder				'	Trennzeichen für Eigenschaftswerte
	Private _ImpTextQual As New StringBuilder			'	Anführungsstriche " für die Wertübergabe muss definiert werden
	Private _UpdKeyAttrib As New StringBuilder			'	UpdateKey Attributes
	Private _CreateNewObj As Boolean						'	Neues Objekt anlegen 
	Private _EnabNewAcc As Boolean						'	Neues Objekt aktivieren
	Private _ImpSam As Boolean							'	SamAccountName zulassen
	Private _ClrMemberOf As Boolean						'	Erst löschen und dann empfangen "mit vorheriger Bereinigung" MemberOf 	Default = False
	Private _ClrMember As Boolean						'	Erst löschen und dann empfangen "mit vorheriger Bereinigung" Member 	Default = False
	Private _EnabImpMT As Boolean						'	Import im Multithreading
	''' <summary>
	''' Held as one string; how it is split into attribute names is left to the caller.
	''' </summary>
	Private _Attributes As New StringBuilder				'	Liste der Attribute zur Bestimmung der Feldreihenfolge der Importdatei


	Public Property Sibling() As System.Collections.ArrayList
		Get
			Return _Sibling
		End Get
		Set(ByVal Value As System.Collections.ArrayList)
			' Keeps the same list instance and refills it with Value's elements. A Nothing Value
			' raises ArgumentNullException from AddRange after the clear has run.
			If Sibling.Count > 0 Then
				Sibling.Clear()
			End If
			_Sibling.AddRange(Value)
		End Set
	End Property

	Public Property Id() As String
		Get
			Return _Id.ToString
		End Get
		Set(ByVal Value As String)
			' Tests the length through the getter, which gives the same result as _Id.Length.
			If Id.Length > 0 Then
				_Id.Remove(0, _Id.Length)
			End If
			_Id.Append(Value)
		End Set
	End Property

	Public Property Name() As String
		Get
			Return _Name.ToString
		End Get
		Set(ByVal Value As String)
			If _Name.Length > 0 Then
				_Name.Remove(0, _Name.Length)
			End If
			_Name.Append(Value)
		End Set
	End Property

	Public Property Description() As String
		Get
			Return _Description.ToString
		End Get
		Set(ByVal Value As String)
			If _Description.Length > 0 Then
				_Description.Remove(0, _Description.Length)
			End If
			_Description.Append(Value)
		End Set
	End Property

	Public Property ImpFile() As String
		Get
			Return _ImpFile.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpFile.Length > 0 Then
				_ImpFile.Remove(0, _ImpFile.Length)
			End If
			_ImpFile.Append(Value)
		End Set
	End Property

	Public Property ImpLog() As String
		Get
			Return _ImpLog.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpLog.Length > 0 Then
				_ImpLog.Remove(0, _ImpLog.Length)
			End If
			_ImpLog.Append(Value)
		End Set
	End Property

	Public Property ImpDel() As String
		Get
			Return _ImpDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpDel.Length > 0 Then
				_ImpDel.Remove(0, _ImpDel.Length)
			End If
			_ImpDel.Append(Value)
		End Set
	End Property

	Public Property ImpMValDel() As String
		Get
			Return _ImpMValDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpMValDel.Length > 0 Then
				_ImpMValDel.Remove(0, _ImpMValDel.Length)
			End If
			_ImpMValDel.Append(Value)
		End Set
	End Property

	Public Property ImpTextQual() As String
		Get
			Return _ImpTextQual.ToString
		End Get
		Set(ByVal Value As String)
			If _ImpTextQual.Length > 0 Then
				_ImpTextQual.Remove(0, _ImpTextQual.Length)
			End If
			_ImpTextQual.Append(Value)
		End Set
	End Property

	Public Property UpdKeyAttrib() As String
		Get
			Return _UpdKeyAttrib.ToString
		End Get
		Set(ByVal Value As String)
			If _UpdKeyAttrib.Length > 0 Then
				_UpdKeyAttrib.Remove(0, _UpdKeyAttrib.Length)
			End If
			' Appending a Nothing Value adds nothing, so UpdKeyAttrib then reads back as "".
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

	Public Property Attributes() As String
		Get
			Return _Attributes.ToString
		End Get
		Set(ByVal Value As String)
			If _Attributes.Length > 0 Then
				_Attributes.Remove(0, _Attributes.Length)
			End If
			_Attributes.Append(Value)
		End Set
	End Property

	Public Sub ResetToDefault()
		' Clears the live list that the getter hands out, so holders of that reference see it
		' empty.
		Sibling.Clear()
		Id = ""
		Name = ""
		Description = ""
		ImpFile = ""
		ImpLog = ""
		' Delimiters and text qualifier become empty here, whereas
		' ADixImportSettings.ResetToDefault sets ";", "|" and a double quote.
		ImpDel = ""
		ImpMValDel = ""
		ImpTextQual = ""
		UpdKeyAttrib = ""
		' CreateNewObj and EnabNewAcc default to True; ImpSam, ClrMemberOf, ClrMember and
		' EnabImpMT default to False.
		CreateNewObj = True
		EnabNewAcc = True
		ImpSam = False
		ClrMemberOf = False
		ClrMember = False
		EnabImpMT = False
		Attributes = ""
	End Sub
End Class
