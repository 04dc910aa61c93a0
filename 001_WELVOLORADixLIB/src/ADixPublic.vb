''' <summary>
''' Holds product identity, shared folder paths, connection credentials and lookup lists for the
''' library. Each string property keeps one StringBuilder for the object's whole life. Its setter
''' empties and refills that builder, so the getter always returns a new String.
''' </summary>
Public Class ADixPublic

#Region "Fields"

    Private _ProductName As New Text.StringBuilder
    Private _ProductShortName As New Text.StringBuilder
    Private _ProductVersion As New Text.StringBuilder
    Private _ProductShortVersion As New Text.StringBuilder
    Private _ProductMajorVersion As New Text.StringBuilder
    Private _ProductLicenseState As New Text.StringBuilder
    Private _ProductLicenseFile As New Text.StringBuilder
    Private _LicensePath As New Text.StringBuilder
    Private _HelpFilePath As New Text.StringBuilder
    Private _ADixCfgPath As New Text.StringBuilder
    Private _ADixCachePath As New Text.StringBuilder
    Private _ActiveTimeBias As Long
    Private _ConnectAsUser As New Text.StringBuilder
    Private _ConnectAsPassword As New Text.StringBuilder
    Private _SearchMenuItems As Array
    Private _DCdNSHostNames As Array
    Private _AccEVERYONE As New Text.StringBuilder
    Private _AccSELF As New Text.StringBuilder
    Private _ADixStartupErrors As Boolean
    Private _AttributeDisplayNames As Array

#End Region

#Region "Methods"

    ''' <summary>
    ''' A new instance has empty strings, zero, False and Nothing arrays until ResetToDefault runs.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Restores every scalar value. The three Array properties are not touched here and keep
    ''' whatever was last assigned.
    ''' </summary>
    Public Sub ResetToDefault()

        Me.ProductName = My.Application.Info.ProductName.ToString()
        ' Substring(0, 4) throws ArgumentOutOfRangeException when the assembly name is shorter
        ' than four characters, so the name must stay at least that long.
        Me.ProductShortName = My.Application.Info.AssemblyName.Substring(0, 4).ToString()
        Me.ProductVersion = My.Application.Info.Version.Major.ToString() & "." & _
                            My.Application.Info.Version.Minor.ToString() & "." & _
                            My.Application.Info.Version.Build.ToString() & "." & _
                            My.Application.Info.Version.Revision.ToString()
        Me.ProductShortVersion = My.Application.Info.Version.Major.ToString() & "." & _
                                 My.Application.Info.Version.Minor.ToString() & "." & _
                                 My.Application.Info.Version.Build.ToString()
        Me.ProductMajorVersion = My.Application.Info.Version.Major.ToString()
        Me.ProductLicenseState = ""
        Me.ProductLicenseFile = ""
        ' These three folders sit under the all-users application data folder. They end in a
        ' backslash, so callers append file names without adding one.
        Me.LicensePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\WELVOLOR\ADix3\License\"
        Me.HelpFilePath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\WELVOLOR\ADix3\Help\"
        Me.ADixCfgPath = Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData) & "\WELVOLOR\ADix3\ADixCfg\"
        ' The cache lives beside the executable rather than in application data, so it moves with
        ' the install directory.
        Me.ADixCachePath = My.Application.Info.DirectoryPath & "\Cache\"
        Me.ActiveTimeBias = 0
        Me.ConnectAsUser = ""
        Me.ConnectAsPassword = ""
        Me.AccEVERYONE = ""
        Me.AccSELF = ""
        Me.ADixStartupErrors = False

    End Sub

#End Region

#Region "Properties"

    Public Property ProductName() As String
        Get
            Return _ProductName.ToString()
        End Get
        Set(ByVal Value As String)
            ' Append of Nothing adds no characters, so assigning Nothing reads back as an empty
            ' string rather than Nothing.
            If _ProductName.Length > 0 Then _ProductName.Remove(0, _ProductName.Length)
            _ProductName.Append(Value)
        End Set
    End Property

    Public Property ProductShortName() As String
        Get
            Return _ProductShortName.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductShortName.Length > 0 Then _ProductShortName.Remove(0, _ProductShortName.Length)
            _ProductShortName.Append(Value)
        End Set
    End Property

    Public Property ProductVersion() As String
        Get
            Return _ProductVersion.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductVersion.Length > 0 Then _ProductVersion.Remove(0, _ProductVersion.Length)
            _ProductVersion.Append(Value)
        End Set
    End Property

    Public Property ProductShortVersion() As String
        Get
            Return _ProductShortVersion.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductShortVersion.Length > 0 Then _ProductShortVersion.Remove(0, _ProductShortVersion.Length)
            _ProductShortVersion.Append(Value)
        End Set
    End Property

    Public Property ProductMajorVersion() As String
        Get
            Return _ProductMajorVersion.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductMajorVersion.Length > 0 Then _ProductMajorVersion.Remove(0, _ProductMajorVersion.Length)
            _ProductMajorVersion.Append(Value)
        End Set
    End Property

    Public Property ProductLicenseState() As String
        Get
            Return _ProductLicenseState.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductLicenseState.Length > 0 Then _ProductLicenseState.Remove(0, _ProductLicenseState.Length)
            _ProductLicenseState.Append(Value)
        End Set
    End Property

    Public Property ProductLicenseFile() As String
        Get
            Return _ProductLicenseFile.ToString()
        End Get
        Set(ByVal Value As String)
            If _ProductLicenseFile.Length > 0 Then _ProductLicenseFile.Remove(0, _ProductLicenseFile.Length)
            _ProductLicenseFile.Append(Value)
        End Set
    End Property

    Public Property LicensePath() As String
        Get
            Return _LicensePath.ToString()
        End Get
        Set(ByVal Value As String)
            If _LicensePath.Length > 0 Then _LicensePath.Remove(0, _LicensePath.Length)
            _LicensePath.Append(Value)
        End Set
    End Property

    Public Property HelpFilePath() As String
        Get
            Return _HelpFilePath.ToString()
        End Get
        Set(ByVal Value As String)
            If _HelpFilePath.Length > 0 Then _HelpFilePath.Remove(0, _HelpFilePath.Length)
            _HelpFilePath.Append(Value)
        End Set
    End Property

    Public Property ADixCfgPath() As String
        Get
            Return _ADixCfgPath.ToString()
        End Get
        Set(ByVal Value As String)
            If _ADixCfgPath.Length > 0 Then _ADixCfgPath.Remove(0, _ADixCfgPath.Length)
            _ADixCfgPath.Append(Value)
        End Set
    End Property

    Public Property ADixCachePath() As String
        Get
            Return _ADixCachePath.ToString()
        End Get
        Set(ByVal Value As String)
            If _ADixCachePath.Length > 0 Then _ADixCachePath.Remove(0, _ADixCachePath.Length)
            _ADixCachePath.Append(Value)
        End Set
    End Property

    Public Property ActiveTimeBias() As Long
        Get
            Return _ActiveTimeBias
        End Get
        Set(ByVal Value As Long)
            _ActiveTimeBias = Value
        End Set
    End Property

    Public Property ConnectAsUser() As String
        Get
            Return _ConnectAsUser.ToString()
        End Get
        Set(ByVal Value As String)
            If _ConnectAsUser.Length > 0 Then _ConnectAsUser.Remove(0, _ConnectAsUser.Length)
            _ConnectAsUser.Append(Value)
        End Set
    End Property

    Public Property ConnectAsPassword() As String
        Get
            Return _ConnectAsPassword.ToString()
        End Get
        Set(ByVal Value As String)
            If _ConnectAsPassword.Length > 0 Then _ConnectAsPassword.Remove(0, _ConnectAsPassword.Length)
            _ConnectAsPassword.Append(Value)
        End Set
    End Property

    ''' <summary>
    ''' The array is stored and returned by reference, so changes a caller makes to its elements are
    ''' seen through this property.
    ''' </summary>
    Public Property SearchMenuItems() As Array
        Get
            Return _SearchMenuItems
        End Get
        Set(ByVal Value As Array)
            _SearchMenuItems = Value
        End Set
    End Property

    Public Property DCdNSHostNames() As Array
        Get
            Return _DCdNSHostNames
        End Get
        Set(ByVal Value As Array)
            _DCdNSHostNames = Value
        End Set
    End Property

    Public Property AccEVERYONE() As String
        Get
            Return _AccEVERYONE.ToString()
        End Get
        Set(ByVal Value As String)
            If _AccEVERYONE.Length > 0 Then _AccEVERYONE.Remove(0, _AccEVERYONE.Length)
            _AccEVERYONE.Append(Value)
        End Set
    End Property

    Public Property AccSELF() As String
        Get
            Return _AccSELF.ToString()
        End Get
        Set(ByVal Value As String)
            If _AccSELF.Length > 0 Then _AccSELF.Remove(0, _AccSELF.Length)
            _AccSELF.Append(Value)
        End Set
    End Property

    Public Property ADixStartupErrors() As Boolean
        Get
            Return _ADixStartupErrors
        End Get
        Set(ByVal Value As Boolean)
            _ADixStartupErrors = Value
        End Set
    End Property

    Public Property AttributeDisplayNames() As Array
        Get
            Return _AttributeDisplayNames
        End Get
        Set(ByVal Value As Array)
            _AttributeDisplayNames = Value
        End Set
    End Property

#End Region

End Class
