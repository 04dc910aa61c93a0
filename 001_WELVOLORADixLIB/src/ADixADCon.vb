''' <summary>
''' Holds a Boolean state flag and three text values. Each string is kept in a private StringBuilder
''' that its setter empties and refills, so one builder instance serves the object for its whole
''' life. Before ResetToDefault runs, the flag reads False and every string reads empty; after it
''' runs, the strings read "Unknown". Because Append ignores Nothing, assigning Nothing to any
''' string property makes it read back as an empty string.
''' </summary>
Public Class ADixADCon

#Region "Fields"

    Private _ADConState As Boolean
    Private _ADConStateText As New Text.StringBuilder
    Private _CurrentUser As New Text.StringBuilder
    Private _LogonServer As New Text.StringBuilder

#End Region

#Region "Methods"

    Public Sub ResetToDefault()
        Me.ADConState = False
        Me.ADConStateText = "Unknown"
        Me.CurrentUser = "Unknown"
        Me.LogonServer = "Unknown"
    End Sub

#End Region

#Region "Properties"

    Public Property ADConState() As Boolean
        Get
            Return _ADConState
        End Get
        Set(ByVal value As Boolean)
            _ADConState = value
        End Set
    End Property

    Public Property ADConStateText() As String
        Get
            Return _ADConStateText.ToString()
        End Get
        Set(ByVal value As String)
            If _ADConStateText.Length > 0 Then _ADConStateText.Remove(0, _ADConStateText.Length)
            _ADConStateText.Append(value)
        End Set
    End Property

    Public Property CurrentUser() As String
        Get
            Return _CurrentUser.ToString()
        End Get
        Set(ByVal value As String)
            If _CurrentUser.Length > 0 Then _CurrentUser.Remove(0, _CurrentUser.Length)
            _CurrentUser.Append(value)
        End Set
    End Property

    Public Property LogonServer() As String
        Get
            Return _LogonServer.ToString()
        End Get
        Set(ByVal value As String)
            If _LogonServer.Length > 0 Then _LogonServer.Remove(0, _LogonServer.Length)
            _LogonServer.Append(value)
        End Set
    End Property

#End Region

End Class
