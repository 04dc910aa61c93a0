Imports System.Text

''' <summary>
''' Object class entry holding Id, Name and MA as strings plus the Sibling list. ResetToDefault
''' empties all four.
''' </summary>
Public Class ADixObjectClassDef
	Private _Sibling As New ArrayList					'	Liste der Objekt-IDs
	Private _Id As New StringBuilder						'	Eindeutige GUID
	Private _Name As New StringBuilder					'	Object Class Bezeichnung
	Private _MA As New StringBuilder						'	Mandatory Attributes


	''' <summary>
	''' The setter copies Value's elements into the existing list. They are copied before the
	''' list is cleared, so assigning this object's own list back keeps its elements.
	''' </summary>
	Public Property Sibling() As System.Collections.ArrayList
		Get
			Return _Sibling
		End Get
		Set(ByVal Value As System.Collections.ArrayList)
			Dim alValue As New ArrayList(Value)
			If Sibling.Count > 0 Then
				Sibling.Clear()
			End If
			_Sibling.AddRange(alValue)
		End Set
	End Property

	Public Property Id() As String
		Get
			Return _Id.ToString
		End Get
		Set(ByVal Value As String)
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

	Public Property MA() As String
		Get
			Return _MA.ToString
		End Get
		Set(ByVal Value As String)
			If _MA.Length > 0 Then
				_MA.Remove(0, _MA.Length)
			End If
			_MA.Append(Value)
		End Set
	End Property

	Public Sub ResetToDefault()
		Sibling.Clear()
		Id = ""
		Name = ""
		MA = ""
	End Sub


End Class
