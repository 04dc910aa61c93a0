' Describes a saved search filter: an identity (Id, Name, Description), a list of related object
' IDs, and the same search parameters as ADixQuery but without connection credentials. The text
' properties follow the clear-then-append StringBuilder pattern, so assigning replaces the old
' value, and Nothing reads back as "". Sibling returns its internal ArrayList, and its setter
' refills that list in place.
Imports System.Text

Public Class ADixQueryFilter
	Private _Sibling As New ArrayList					'	Liste der Objekt-IDs
	Private _Id As New StringBuilder						'	Eindeutige GUID
	Private _Name As New StringBuilder					'	Anzeigename / Alias
	Private _Description As New StringBuilder			'	ausführliche Beschreibung
	Private _BaseDN As New StringBuilder					'	BaseDN
	Private _QueryString As New StringBuilder			'	Querystring gemäß LDAP 
	Private _Scope As New StringBuilder					'	Scope onelevel - subtree  (U - DS)
	Private _IncludeDelObj As Boolean					'	Gelöschte Objekte ausgeben (DS) 
	Private _RefChasingOpt As Byte						'	ReferralChasing Option (U) 


	Public Property Sibling() As System.Collections.ArrayList
		Get
			Return _Sibling
		End Get
		Set(ByVal Value As System.Collections.ArrayList)
			' The list instance is kept and only its contents change. A Nothing Value raises
			' ArgumentNullException from AddRange after the list has already been cleared.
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
			' Upper-cases the value, e.g. "subtree" becomes "SUBTREE". A Nothing Value fails at
			' ToUpper.
			_Scope.Append(Value.ToUpper)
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

	Public Sub ResetToDefault()
		' Empties the live list and all text, and sets IncludeDelObj to False and RefChasingOpt to
		' 0. Scope is assigned "" because its setter cannot take Nothing.
		Sibling.Clear()
		Id = ""
		Name = ""
		Description = ""
		BaseDN = ""
		QueryString = ""
		Scope = ""
		IncludeDelObj = False
		RefChasingOpt = 0
	End Sub

End Class
