''' <summary>
''' Defaults for exporting directory objects to a delimited text file and its log.
''' </summary>
Public Class ADixExportSettings

#Region "Fields"

    ''' <summary>
    ''' Each string setting lives in one StringBuilder created with the instance. The setters clear
    ''' and refill that same builder and never replace it. Until ResetToDefault or a setter runs,
    ''' every string property reads as an empty string.
    ''' </summary>
    Private _ExpDataPath As New Text.StringBuilder
    Private _ExpFile As New Text.StringBuilder
    Private _ExpLogPath As New Text.StringBuilder
    Private _ExpLog As New Text.StringBuilder
    Private _ExpDel As New Text.StringBuilder
    Private _ExpMValDel As New Text.StringBuilder
    Private _ExpTextQual As New Text.StringBuilder
    Private _BaseDN As New Text.StringBuilder
    Private _Scope As New Text.StringBuilder
    ''' <summary>
    ''' The Boolean and Byte settings are stored directly. Before ResetToDefault runs they read as
    ''' False and 0.
    ''' </summary>
    Private _IncludeDelObj As Boolean
    Private _ExpSam As Boolean
    Private _ExpPath As Boolean
    Private _ExpClass As Boolean
    Private _EnabExpMT As Boolean
    Private _ExpFileUNI As Boolean
    Private _ExcludedDCs4GetLastDomainLogon As New Text.StringBuilder
    Private _ConvLargeInt2DateStrAttrib As New Text.StringBuilder
    Private _ConvGUID2StrAttrib As New Text.StringBuilder
    ''' <summary>
    ''' The three option Bytes and RefChasingOpt are stored as given. This class never interprets
    ''' their numeric values.
    ''' </summary>
    Private _ConvGUID2StrOpt As Byte
    Private _ConvSID2StrAttrib As New Text.StringBuilder
    Private _ConvSID2StrOpt As Byte
    Private _RefChasingOpt As Byte
    Private _ExpGUIDPath As Boolean
    Private _ConvOctetStr2StrAttrib As New Text.StringBuilder
    Private _ConvOctetStr2StrOpt As Byte

#End Region

#Region "Methods"

    ''' <summary>
    ''' Writes all 25 settings through their public setters, so it can be called at any time to
    ''' throw away earlier values. It is the only place in this class that gives non-empty defaults,
    ''' so a new instance is blank until this runs.
    ''' </summary>
    Public Sub ResetToDefault()
        ' Export data and logs go to the user's documents folder. The paths end in a backslash,
        ' and ExpFile and ExpLog hold only the file names.
        Me.ExpDataPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\WELVOLOR\ADix3\ExportData\"
        ' Because the folder ends in a backslash, plain concatenation with the file name gives a
        ' full path, for example the documents folder followed by
        ' "\WELVOLOR\ADix3\ExportData\ExportData.csv".
        Me.ExpFile = "ExportData.csv"
        Me.ExpLogPath = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "\WELVOLOR\ADix3\ExportLogs\"
        ' Joining ExpLogPath and ExpLog the same way gives the documents folder followed by
        ' "\WELVOLOR\ADix3\ExportLogs\ExportLog.log".
        Me.ExpLog = "ExportLog.log"
        ' Field delimiter, delimiter between the values of one multi-valued attribute, and a
        ' double-quote text qualifier. They must differ from each other, or a reader cannot tell
        ' field breaks from value breaks or quoted text.
        Me.ExpDel = ";"
        Me.ExpMValDel = "|"
        Me.ExpTextQual = Chr(34)
        Me.BaseDN = ""
        ' Stored as text rather than a SearchScope value, so nothing in this class checks the
        ' spelling.
        Me.Scope = "SUBTREE"
        Me.IncludeDelObj = False
        Me.ExpSam = False
        ' ExpPath, ExpClass, EnabExpMT and ExpGUIDPath default to True; the other switches default
        ' to False.
        Me.ExpPath = True
        Me.ExpClass = True
        Me.EnabExpMT = True
        Me.ExpFileUNI = False
        ' An empty string here is stored like any other value. The setter adds nothing when given
        ' an empty string.
        Me.ExcludedDCs4GetLastDomainLogon = ""
        ' A semicolon-separated list of attribute names. lastLogonTimeStamp and lastLogon hold
        ' large-integer time values in the directory.
        Me.ConvLargeInt2DateStrAttrib = "lastLogonTimeStamp;lastLogon;lastDomainLogon"
        Me.ConvGUID2StrAttrib = ""
        ' The option values are Bytes, so only 0 to 255 fit. A larger number assigned from an
        ' Integer throws OverflowException.
        Me.ConvGUID2StrOpt = 0
        Me.ConvSID2StrAttrib = ""
        Me.ConvSID2StrOpt = 0
        Me.RefChasingOpt = 0
        ' ExpGUIDPath is set apart from ExpPath, so either can be turned off without changing the
        ' other.
        Me.ExpGUIDPath = True
        Me.ConvOctetStr2StrAttrib = ""
        Me.ConvOctetStr2StrOpt = 0
    End Sub

#End Region

#Region "Properties"

    Public Property ExpDataPath() As String
        Get
            ' Each read builds a fresh string from the builder, so later setter calls do not
            ' change a string a caller already holds.
            Return _ExpDataPath.ToString()
        End Get
        Set(ByVal Value As String)
            ' The Length check skips Remove when the builder is already empty.
            ' StringBuilder.Append with Nothing appends nothing, so setting Nothing reads back as
            ' "" and not Nothing. The same clear-then-append pattern repeats in every string
            ' property below.
            If _ExpDataPath.Length > 0 Then _ExpDataPath.Remove(0, _ExpDataPath.Length)
            _ExpDataPath.Append(Value)
        End Set
    End Property

    Public Property ExpFile() As String
        Get
            Return _ExpFile.ToString()
        End Get
        Set(ByVal Value As String)
            ' The name is stored exactly as given. Nothing here checks for path separators or a
            ' file extension.
            If _ExpFile.Length > 0 Then _ExpFile.Remove(0, _ExpFile.Length)
            _ExpFile.Append(Value)
        End Set
    End Property

    Public Property ExpLogPath() As String
        Get
            Return _ExpLogPath.ToString()
        End Get
        Set(ByVal Value As String)
            ' No trailing backslash is added. A value set without one would no longer join cleanly
            ' with ExpLog.
            If _ExpLogPath.Length > 0 Then _ExpLogPath.Remove(0, _ExpLogPath.Length)
            _ExpLogPath.Append(Value)
        End Set
    End Property

    Public Property ExpLog() As String
        Get
            Return _ExpLog.ToString()
        End Get
        Set(ByVal Value As String)
            If _ExpLog.Length > 0 Then _ExpLog.Remove(0, _ExpLog.Length)
            _ExpLog.Append(Value)
        End Set
    End Property

    Public Property ExpDel() As String
        Get
            Return _ExpDel.ToString()
        End Get
        Set(ByVal Value As String)
            ' Any length is accepted, including several characters or an empty string. The setter
            ' does not compare it with ExpMValDel or ExpTextQual.
            If _ExpDel.Length > 0 Then _ExpDel.Remove(0, _ExpDel.Length)
            _ExpDel.Append(Value)
        End Set
    End Property

    Public Property ExpMValDel() As String
        Get
            Return _ExpMValDel.ToString()
        End Get
        Set(ByVal Value As String)
            If _ExpMValDel.Length > 0 Then _ExpMValDel.Remove(0, _ExpMValDel.Length)
            _ExpMValDel.Append(Value)
        End Set
    End Property

    Public Property ExpTextQual() As String
        Get
            Return _ExpTextQual.ToString()
        End Get
        Set(ByVal Value As String)
            ' Setting Chr(34) stores a one-character string holding the double quote.
            If _ExpTextQual.Length > 0 Then _ExpTextQual.Remove(0, _ExpTextQual.Length)
            _ExpTextQual.Append(Value)
        End Set
    End Property

    Public Property BaseDN() As String
        Get
            Return _BaseDN.ToString()
        End Get
        Set(ByVal Value As String)
            ' The text is stored unparsed. Nothing checks that it is a valid distinguished name.
            If _BaseDN.Length > 0 Then _BaseDN.Remove(0, _BaseDN.Length)
            _BaseDN.Append(Value)
        End Set
    End Property

    Public Property Scope() As String
        Get
            Return _Scope.ToString()
        End Get
        Set(ByVal Value As String)
            ' Case and spelling are kept as given, so "subtree" and "SUBTREE" are stored as
            ' different strings.
            If _Scope.Length > 0 Then _Scope.Remove(0, _Scope.Length)
            _Scope.Append(Value)
        End Set
    End Property

    Public Property IncludeDelObj() As Boolean
        Get
            Return _IncludeDelObj
        End Get
        Set(ByVal Value As Boolean)
            ' The Boolean properties are plain get/set pairs with no side effects. Changing one
            ' never touches another setting.
            _IncludeDelObj = Value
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

    Public Property ExpPath() As Boolean
        Get
            Return _ExpPath
        End Get
        Set(ByVal Value As Boolean)
            _ExpPath = Value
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

    Public Property EnabExpMT() As Boolean
        Get
            Return _EnabExpMT
        End Get
        Set(ByVal Value As Boolean)
            ' Stored like the other switches. Its True default comes only from ResetToDefault.
            _EnabExpMT = Value
        End Set
    End Property

    Public Property ExpFileUNI() As Boolean
        Get
            Return _ExpFileUNI
        End Get
        Set(ByVal Value As Boolean)
            _ExpFileUNI = Value
        End Set
    End Property

    Public Property ExcludedDCs4GetLastDomainLogon() As String
        Get
            Return _ExcludedDCs4GetLastDomainLogon.ToString()
        End Get
        Set(ByVal value As String)
            ' Same clear-then-append pattern. The parameter is named value in lower case, which
            ' makes no difference in Visual Basic.
            If _ExcludedDCs4GetLastDomainLogon.Length > 0 Then _ExcludedDCs4GetLastDomainLogon.Remove(0, _ExcludedDCs4GetLastDomainLogon.Length)
            _ExcludedDCs4GetLastDomainLogon.Append(value)
        End Set
    End Property

    Public Property ConvLargeInt2DateStrAttrib() As String
        Get
            Return _ConvLargeInt2DateStrAttrib.ToString()
        End Get
        Set(ByVal Value As String)
            ' The semicolon-separated list is kept as one string and is not split or trimmed here.
            ' For example, "a;;b" or a trailing semicolon is stored unchanged.
            If _ConvLargeInt2DateStrAttrib.Length > 0 Then _ConvLargeInt2DateStrAttrib.Remove(0, _ConvLargeInt2DateStrAttrib.Length)
            _ConvLargeInt2DateStrAttrib.Append(Value)
        End Set
    End Property

    Public Property ConvGUID2StrAttrib() As String
        Get
            Return _ConvGUID2StrAttrib.ToString()
        End Get
        Set(ByVal Value As String)
            If _ConvGUID2StrAttrib.Length > 0 Then _ConvGUID2StrAttrib.Remove(0, _ConvGUID2StrAttrib.Length)
            ' An empty string, the default, leaves this list with no attribute names.
            _ConvGUID2StrAttrib.Append(Value)
        End Set
    End Property

    Public Property ConvGUID2StrOpt() As Byte
        Get
            Return _ConvGUID2StrOpt
        End Get
        Set(ByVal value As Byte)
            ' The Byte parameter type limits values to 0 to 255. A caller passing a larger Integer
            ' fails at the conversion, before this setter runs.
            _ConvGUID2StrOpt = value
        End Set
    End Property

    Public Property ConvSID2StrAttrib() As String
        Get
            Return _ConvSID2StrAttrib.ToString()
        End Get
        Set(ByVal Value As String)
            If _ConvSID2StrAttrib.Length > 0 Then _ConvSID2StrAttrib.Remove(0, _ConvSID2StrAttrib.Length)
            ' Stored as one string, like the other attribute lists. Separators are not checked.
            _ConvSID2StrAttrib.Append(Value)
        End Set
    End Property

    Public Property ConvSID2StrOpt() As Byte
        Get
            Return _ConvSID2StrOpt
        End Get
        Set(ByVal value As Byte)
            _ConvSID2StrOpt = value
        End Set
    End Property

    Public Property RefChasingOpt() As Byte
        Get
            Return _RefChasingOpt
        End Get
        Set(ByVal Value As Byte)
            ' Any Byte value is kept as given. This class does not limit it to a smaller set.
            _RefChasingOpt = Value
        End Set
    End Property

    Public Property ExpGUIDPath() As Boolean
        Get
            Return _ExpGUIDPath
        End Get
        Set(ByVal Value As Boolean)
            ' Plain Boolean storage. Its True default comes only from ResetToDefault.
            _ExpGUIDPath = Value
        End Set
    End Property

    Public Property ConvOctetStr2StrAttrib() As String
        Get
            Return _ConvOctetStr2StrAttrib.ToString()
        End Get
        Set(ByVal Value As String)
            If _ConvOctetStr2StrAttrib.Length > 0 Then _ConvOctetStr2StrAttrib.Remove(0, _ConvOctetStr2StrAttrib.Length)
            ' Same clear-then-append pattern as the other attribute lists. An empty string leaves
            ' the builder empty.
            _ConvOctetStr2StrAttrib.Append(Value)
        End Set
    End Property

    Public Property ConvOctetStr2StrOpt() As Byte
        Get
            Return _ConvOctetStr2StrOpt
        End Get
        Set(ByVal value As Byte)
            ' Last of the option Bytes. Like the others it is stored without a range check beyond
            ' the Byte type.
            _ConvOctetStr2StrOpt = value
        End Set
    End Property

#End Region

End Class
