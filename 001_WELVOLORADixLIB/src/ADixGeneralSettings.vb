''' <summary>
''' Keeps file and folder locations plus a stack-trace flag, with each string in a StringBuilder
''' that its setter empties and refills, so every value reads empty until ResetToDefault runs. The
''' reset puts the configuration file under the machine-wide CommonApplicationData folder and all
''' other locations under the per-user ApplicationData folder. Every folder value ends in a
''' backslash so a file name can be appended directly; for example, AttribFilePath &amp;
''' "AllAttributes.att" gives the same string as AttribFile. WebLookupString ends in a query
''' parameter with an equals sign, so a search term appended to it completes the request.
''' ADixStackTrace resets to False.
''' </summary>
Public Class ADixGeneralSettings

#Region "Fields"

    Private _ADixCfgFile As New Text.StringBuilder
    Private _AttribFile As New Text.StringBuilder
    Private _WebLookupString As New Text.StringBuilder
    Private _AttribFilePath As New Text.StringBuilder
    Private _QFPath As New Text.StringBuilder
    Private _EJDPath As New Text.StringBuilder
    Private _IJDPath As New Text.StringBuilder
    Private _ADixStackTrace As Boolean

#End Region

#Region "Methods"

    Public Sub ResetToDefault()
        Me.ADixCfgFile = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\WELVOLOR\ADix3\ADixCfg\ADixCfg.xml"
        Me.AttribFile = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WELVOLOR\ADix3\AttributeFiles\AllAttributes.att"
        Me.WebLookupString = "http://search.microsoft.com/search/results.aspx?qu="
        Me.AttribFilePath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WELVOLOR\ADix3\AttributeFiles\"
        Me.QFPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WELVOLOR\ADix3\QueryFilters\"
        Me.EJDPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WELVOLOR\ADix3\ExportJobDefs\"
        Me.IJDPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & "\WELVOLOR\ADix3\ImportJobDefs\"
        Me.ADixStackTrace = False
    End Sub

#End Region

#Region "Properties"

    Public Property ADixCfgFile() As String
        Get
            Return _ADixCfgFile.ToString()
        End Get
        Set(ByVal value As String)
            If _ADixCfgFile.Length > 0 Then _ADixCfgFile.Remove(0, _ADixCfgFile.Length)
            _ADixCfgFile.Append(value)
        End Set
    End Property

    Public Property AttribFile() As String
        Get
            Return _AttribFile.ToString()
        End Get
        Set(ByVal value As String)
            If _AttribFile.Length > 0 Then _AttribFile.Remove(0, _AttribFile.Length)
            _AttribFile.Append(value)
        End Set
    End Property

    Public Property WebLookupString() As String
        Get
            Return _WebLookupString.ToString()
        End Get
        Set(ByVal value As String)
            If _WebLookupString.Length > 0 Then _WebLookupString.Remove(0, _WebLookupString.Length)
            _WebLookupString.Append(value)
        End Set
    End Property

    Public Property AttribFilePath() As String
        Get
            Return _AttribFilePath.ToString()
        End Get
        Set(ByVal value As String)
            If _AttribFilePath.Length > 0 Then _AttribFilePath.Remove(0, _AttribFilePath.Length)
            _AttribFilePath.Append(value)
        End Set
    End Property

    Public Property QFPath() As String
        Get
            Return _QFPath.ToString()
        End Get
        Set(ByVal value As String)
            If _QFPath.Length > 0 Then _QFPath.Remove(0, _QFPath.Length)
            _QFPath.Append(value)
        End Set
    End Property

    Public Property EJDPath() As String
        Get
            Return _EJDPath.ToString()
        End Get
        Set(ByVal value As String)
            If _EJDPath.Length > 0 Then _EJDPath.Remove(0, _EJDPath.Length)
            _EJDPath.Append(value)
        End Set
    End Property

    Public Property IJDPath() As String
        Get
            Return _IJDPath.ToString()
        End Get
        Set(ByVal value As String)
            If _IJDPath.Length > 0 Then _IJDPath.Remove(0, _IJDPath.Length)
            _IJDPath.Append(value)
        End Set
    End Property

    Public Property ADixStackTrace() As Boolean
        Get
            Return _ADixStackTrace
        End Get
        Set(ByVal value As Boolean)
            _ADixStackTrace = value
        End Set
    End Property

#End Region

End Class
