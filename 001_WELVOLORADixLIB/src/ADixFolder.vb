''' <summary>
''' Carries an Id, a Name and a Description plus a Sibling list, with each string held in a
''' StringBuilder that its setter clears and refills. The Sibling getter hands out the internal
''' ArrayList itself, so callers can add or remove items on it directly. The setter instead copies
''' the elements of the given list into that same internal list, so later adds or removes on the
''' passed list do not show up here, and passing Nothing makes AddRange throw ArgumentNullException.
''' ResetToDefault empties the list and sets every string to empty.
''' </summary>
Public Class ADixFolder

#Region "Fields"

    Private _Sibling As New Collections.ArrayList
    Private _Id As New Text.StringBuilder
    Private _Name As New Text.StringBuilder
    Private _Description As New Text.StringBuilder

#End Region

#Region "Methods"

    Public Sub ResetToDefault()

        Me.Sibling.Clear()
        Me.Id = ""
        Me.Name = ""
        Me.Description = ""

    End Sub

#End Region

#Region "Properties"

    Public Property Sibling() As Collections.ArrayList
        Get
            Return _Sibling
        End Get
        Set(ByVal Value As Collections.ArrayList)
            If Me.Sibling.Count > 0 Then Me.Sibling.Clear()
            _Sibling.AddRange(Value)
        End Set
    End Property

    Public Property Id() As String
        Get
            Return _Id.ToString()
        End Get
        Set(ByVal Value As String)
            If _Id.Length > 0 Then _Id.Remove(0, _Id.Length)
            _Id.Append(Value)
        End Set
    End Property

    Public Property Name() As String
        Get
            Return _Name.ToString()
        End Get
        Set(ByVal Value As String)
            If _Name.Length > 0 Then _Name.Remove(0, _Name.Length)
            _Name.Append(Value)
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description.ToString()
        End Get
        Set(ByVal Value As String)
            If _Description.Length > 0 Then _Description.Remove(0, _Description.Length)
            _Description.Append(Value)
        End Set
    End Property

#End Region

End Class
