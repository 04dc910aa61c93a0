' Holds the parameters of one directory search: base DN, LDAP filter string, scope, deleted-object
' and referral-chasing options, and the user name and password for the connection. Text values are
' kept in StringBuilders that each setter empties and refills, so the getters return "" rather
' than Nothing. ResetToDefault empties every text value and sets the options to False and 0.
Imports System.Text

Public Class ADixQuery
	Private _BaseDN As New StringBuilder					'	BaseDN
	Private _QueryString As New StringBuilder			'	Querystring gemäß LDAP 
	Private _Scope As New StringBuilder					'	Scope onelevel - subtree  (U - DS)
	Private _IncludeDelObj As Boolean					'	Gelöschte Objekte ausgeben (DS) 
	Private _RefChasingOpt As Byte						'	ReferralChasing Option (U) 
	Private _UserName As New StringBuilder				'	Username für die Verbindung
	Private _Password As New StringBuilder				'	Password für die Verbindung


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
			' Stores the value upper-cased, e.g. "onelevel" reads back as "ONELEVEL". A Nothing
			' Value fails at ToUpper, so clear the scope with "".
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

	''' <summary>
	''' Any Byte value from 0 to 255 is stored unchanged, with no check.
	''' </summary>
	Public Property RefChasingOpt() As Byte
		Get
			Return _RefChasingOpt
		End Get
		Set(ByVal Value As Byte)
			_RefChasingOpt = Value
		End Set
	End Property

	Public Property UserName() As String
		Get
			Return _UserName.ToString
		End Get
		Set(ByVal Value As String)
			If _UserName.Length > 0 Then
				_UserName.Remove(0, _UserName.Length)
			End If
			_UserName.Append(Value)
		End Set
	End Property

	Public Property Password() As String
		Get
			Return _Password.ToString
		End Get
		Set(ByVal Value As String)
			If _Password.Length > 0 Then
				_Password.Remove(0, _Password.Length)
			End If
			_Password.Append(Value)
		End Set
	End Property

	Public Sub ResetToDefault()
		BaseDN = ""
		QueryString = ""
		' "" rather than Nothing, because the Scope setter calls ToUpper on the value.
		Scope = ""
		IncludeDelObj = False
		RefChasingOpt = 0
		' The credentials are emptied along with the query, so a reset object carries no user name
		' or password.
		UserName = ""
		Password = ""
	End Sub

End Class
