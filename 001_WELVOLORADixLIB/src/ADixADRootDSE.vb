''' <summary>
''' Holds the values of the directory's RootDSE that the program needs: the host name of the
''' domain controller it reached and the naming contexts of the domain and the configuration.
''' </summary>
Public Class ADixADRootDSE

#Region "Fields"

    Private _dnsHostName As New Text.StringBuilder
    Private _defaultNamingContext As New Text.StringBuilder
    Private _configurationNamingContext As New Text.StringBuilder

#End Region

#Region "Methods"

    ''' <summary>
    ''' Binds to LDAP://RootDSE and reads the three values; a value the RootDSE lacks reads as an
    ''' empty string. A failed bind throws to the caller.
    ''' </summary>
    Public Sub GetRootDSEData()
        Using deRootDSE As New DirectoryServices.DirectoryEntry("LDAP://RootDSE")
            Me.dnsHostName = CStr(deRootDSE.Properties("dnsHostName").Value)
            Me.defaultNamingContext = CStr(deRootDSE.Properties("defaultNamingContext").Value)
            Me.configurationNamingContext = CStr(deRootDSE.Properties("configurationNamingContext").Value)
        End Using
    End Sub

#End Region

#Region "Properties"

    Public Property dnsHostName() As String
        Get
            Return _dnsHostName.ToString()
        End Get
        Set(ByVal value As String)
            If _dnsHostName.Length > 0 Then _dnsHostName.Remove(0, _dnsHostName.Length)
            _dnsHostName.Append(value)
        End Set
    End Property

    Public Property defaultNamingContext() As String
        Get
            Return _defaultNamingContext.ToString()
        End Get
        Set(ByVal value As String)
            If _defaultNamingContext.Length > 0 Then _defaultNamingContext.Remove(0, _defaultNamingContext.Length)
            _defaultNamingContext.Append(value)
        End Set
    End Property

    Public Property configurationNamingContext() As String
        Get
            Return _configurationNamingContext.ToString()
        End Get
        Set(ByVal value As String)
            If _configurationNamingContext.Length > 0 Then _configurationNamingContext.Remove(0, _configurationNamingContext.Length)
            _configurationNamingContext.Append(value)
        End Set
    End Property

#End Region

End Class
