' Holds one export job's settings in memory: the output file and log names, the delimiters and
' text qualifier, flags for which extra values to write, and the LDAP search (base DN, filter,
' scope, attribute list) that selects the objects. Each text setting lives in its own
' StringBuilder that every set empties and refills, so the getters return a new String and never
' Nothing. The two ArrayList properties hand out the internal list itself, and their setters
' refill that same list instead of replacing it. ResetToDefault puts the job into its baseline
' state. Until it runs, the field initializers leave every flag False and every text empty.
Imports System.Text

Public Class ADixExportJobDef
	''' <summary>
	''' Stays the same list object for the life of the job, so a caller holding the reference from
	''' the getter sees every later change, including clears.
	''' </summary>
	Private _Sibling As New ArrayList					'	Liste der Objekt-IDs

	Private _Id As New StringBuilder						'	Eindeutige ID
	Private _Name As New StringBuilder					'	Anzeigename / Alias
	Private _Description As New StringBuilder			'	ausführliche Beschreibung des Exportjobs
	Private _ExpFile As New StringBuilder				'	Exportdateiname 
	Private _ExpLog As New StringBuilder					'	Exportlogfile 
	Private _ExpDel As New StringBuilder					'	Trennzeichen in der Exportdatei
	Private _ExpMValDel As New StringBuilder				'	Trennzeichen für Werte mehrwertiger Eigenschaften
	Private _ExpTextQual As New StringBuilder			'	Anführungszeichen (") to identify every begin and end of an attribut value
	Private _ExpSam As Boolean							'	SamAccountname exportieren 
	Private _ExpClass As Boolean							'	ObjectClass exportieren 
	Private _ExpPath As Boolean							'	Path exportieren 
	Private _EnabExpMT As Boolean						'	Export im Multithreading
	Private _BaseDN As New StringBuilder					'	BaseDN
	Private _QueryString As New StringBuilder			'	Querystring gemäß LDAP 
	Private _Scope As New StringBuilder					'	Scope onelevel - subtree  (U - DS)
	Private _Attributes As New StringBuilder				'	liste der Attributnamen 
	Private _IncludeDelObj As Boolean					'	Gelöschte Objekte ausgeben (DS) 
	''' <summary>
	''' Being a Byte, any value from 0 to 255 is stored as given, with no check; ResetToDefault sets
	''' 0.
	''' </summary>
	Private _RefChasingOpt As Byte						'	ReferralChasing Option (U) 
	Private _ExpGUIDPath As Boolean						'	GuidPath exportieren 

	''' <summary>
	''' ResetToDefault does not touch this list, so its entries remain after a reset unless the
	''' setter or Clear is used.
	''' </summary>
	Private _AttributeSyntax As New ArrayList			'	liste der Attributsyntax 

	Public Property Sibling() As System.Collections.ArrayList
		Get
			Return _Sibling
		End Get
		Set(ByVal Value As System.Collections.ArrayList)
			' Empties the existing list and copies Value's elements into it, so the list instance
			' is kept. A Nothing Value makes AddRange raise ArgumentNullException after the list
			' has already been emptied.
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
			' Tests the length through the Id getter, which builds a String; the result is the
			' same as testing _Id.Length. Appending a Nothing Value adds no characters, so Id then
			' reads back as "".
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

	Public Property ExpFile() As String
		Get
			Return _ExpFile.ToString
		End Get
		Set(ByVal Value As String)
			If _ExpFile.Length > 0 Then
				_ExpFile.Remove(0, _ExpFile.Length)
			End If
			_ExpFile.Append(Value)
		End Set
	End Property

	Public Property ExpLog() As String
		Get
			Return _ExpLog.ToString
		End Get
		Set(ByVal Value As String)
			If _ExpLog.Length > 0 Then
				_ExpLog.Remove(0, _ExpLog.Length)
			End If
			_ExpLog.Append(Value)
		End Set
	End Property

	Public Property ExpDel() As String
		Get
			Return _ExpDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ExpDel.Length > 0 Then
				_ExpDel.Remove(0, _ExpDel.Length)
			End If
			_ExpDel.Append(Value)
		End Set
	End Property

	Public Property ExpMValDel() As String
		Get
			Return _ExpMValDel.ToString
		End Get
		Set(ByVal Value As String)
			If _ExpMValDel.Length > 0 Then
				_ExpMValDel.Remove(0, _ExpMValDel.Length)
			End If
			_ExpMValDel.Append(Value)
		End Set
	End Property

	Public Property ExpTextQual() As String
		Get
			Return _ExpTextQual.ToString
		End Get
		Set(ByVal Value As String)
			If _ExpTextQual.Length > 0 Then
				_ExpTextQual.Remove(0, _ExpTextQual.Length)
			End If
			_ExpTextQual.Append(Value)
		End Set
	End Property

	Public Property ExpSam() As Boolean
		Get
			Return _ExpSam
		End Get
		Set(ByVal Value As Boolean)
			_ExpSam = Value
		End Set
	End Property

	Public Property ExpClass() As Boolean
		Get
			Return _ExpClass
		End Get
		Set(ByVal Value As Boolean)
			_ExpClass = Value
		End Set
	End Property

	Public Property ExpPath() As Boolean
		Get
			Return _ExpPath
		End Get
		Set(ByVal Value As Boolean)
			_ExpPath = Value
		End Set
	End Property

	Public Property EnabExpMT() As Boolean
		Get
			Return _EnabExpMT
		End Get
		Set(ByVal Value As Boolean)
			_EnabExpMT = Value
		End Set
	End Property

	Public Property BaseDN() As String
		Get
			Return _BaseDN.ToString
		End Get
		Set(ByVal Value As String)
			If _BaseDN.Length > 0 Then
				_BaseDN.Remove(0, _BaseDN.Length)
			End If
			_BaseDN.Append(Value)
		End Set
	End Property

	Public Property QueryString() As String
		Get
			Return _QueryString.ToString
		End Get
		Set(ByVal Value As String)
			If _QueryString.Length > 0 Then
				_QueryString.Remove(0, _QueryString.Length)
			End If
			_QueryString.Append(Value)
		End Set
	End Property

	Public Property Scope() As String
		Get
			Return _Scope.ToString
		End Get
		Set(ByVal Value As String)
			If _Scope.Length > 0 Then
				_Scope.Remove(0, _Scope.Length)
			End If
			' Stores the value upper-cased, e.g. "subtree" reads back as "SUBTREE", so comparisons
			' against Scope must use upper-case text. ToUpper is called on Value itself, so a
			' Nothing Value raises NullReferenceException, and "" is the way to clear it.
			_Scope.Append(Value.ToUpper)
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

	Public Property IncludeDelObj() As Boolean
		Get
			Return _IncludeDelObj
		End Get
		Set(ByVal Value As Boolean)
			_IncludeDelObj = Value
		End Set
	End Property

	Public Property RefChasingOpt() As Byte
		Get
			Return _RefChasingOpt
		End Get
		Set(ByVal Value As Byte)
			_RefChasingOpt = Value
		End Set
	End Property

	Public Property ExpGUIDPath() As Boolean
		Get
			Return _ExpGUIDPath
		End Get
		Set(ByVal Value As Boolean)
			_ExpGUIDPath = Value
		End Set
	End Property

	Public Property AttributeSyntax() As System.Collections.ArrayList
		Get
			Return _AttributeSyntax
		End Get
		Set(ByVal Value As System.Collections.ArrayList)
			' Same refill pattern as Sibling: the list object is kept, and only its contents are
			' replaced by Value's elements.
			If AttributeSyntax.Count > 0 Then
				AttributeSyntax.Clear()
			End If
			_AttributeSyntax.AddRange(Value)
		End Set
	End Property

	Public Sub ResetToDefault()
		' Clears the live list through the getter. Going through the setter would only copy
		' elements into it.
		Sibling.Clear()
		Id = ""
		Name = ""
		Description = ""
		ExpFile = ""
		ExpLog = ""
		ExpDel = ""
		ExpMValDel = ""
		ExpTextQual = ""
		' ExpClass, ExpPath, EnabExpMT and ExpGUIDPath default to True, and ExpSam and
		' IncludeDelObj to False. All text settings, including the delimiters and the text
		' qualifier, become empty.
		ExpSam = False
		ExpClass = True
		ExpPath = True
		EnabExpMT = True
		BaseDN = ""
		QueryString = ""
		' Must be "" rather than Nothing, because the Scope setter calls ToUpper on the value.
		Scope = ""
		Attributes = ""
		IncludeDelObj = False
		RefChasingOpt = 0
		ExpGUIDPath = True
	End Sub

End Class
