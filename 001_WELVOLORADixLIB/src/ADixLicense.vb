Imports System.Security.Cryptography
Imports System.Text
Imports System.IO

''' <summary>
''' Reads a license text file and checks that a stored hash line matches hashes recomputed from
''' chosen lines. Only after that match are the parsed fields exposed, through properties whose
''' setters are private. Callers run CheckTrialLicenseFile or CheckUserLicenseFile, test the
''' Boolean, then read the properties.
''' </summary>
Public Class ADixLicense

    ''' <summary>
    ''' Appended to every partial hash before the partial hashes are combined; changing it changes
    ''' every expected final hash, so existing files would stop matching.
    ''' </summary>
    Private Const GenHash1 As String = ",Kd8(kasxl=#.a"

#Region "Public Properties"
    ' --- License Info ---
    Private _LicenseProductName As New System.Text.StringBuilder()
    Private _LicenseProductVersion As New System.Text.StringBuilder()
    Private _LicenseType As New System.Text.StringBuilder()
    Private _LicenseID As New System.Text.StringBuilder()
    Private _LicenseIssueDate As New System.Text.StringBuilder()
    Private _LicenseKey As New System.Text.StringBuilder()
    Private _LicenseGUID As New System.Text.StringBuilder()
    Private _LicenseName As New System.Text.StringBuilder()
    Private _LicenseCompany As New System.Text.StringBuilder()
    Private _LicenseEMail As New System.Text.StringBuilder()
    ''' <summary>
    ''' Byte limits the value to 0..255; the trial check clamps negative remainders to 0, and a
    ''' remainder above 255 overflows CByte and is caught as a failed check.
    ''' </summary>
    Private _TrialDaysLeft As Byte

    ' --- License File ---
    Private _LicenseFileData As New System.Text.StringBuilder()
    ''' <summary>
    ''' MD5Hash0 holds the hash read from the file, and MD5Hash1 to MD5Hash5 hold recomputed partial
    ''' hashes, each ending in GenHash1. They keep their values after a failed check until the next
    ''' ResetToDefault.
    ''' </summary>
    Private _MD5Hash0 As New System.Text.StringBuilder()
    Private _MD5Hash1 As New System.Text.StringBuilder()
    Private _MD5Hash2 As New System.Text.StringBuilder()
    Private _MD5Hash3 As New System.Text.StringBuilder()
    Private _MD5Hash4 As New System.Text.StringBuilder()
    Private _MD5Hash5 As New System.Text.StringBuilder()
    Private _LicenseFile As New System.Text.StringBuilder()

    ' --- License Validation ---
    Private _LicenseState As New System.Text.StringBuilder()
    Private _LicenseStateIcon As New System.Text.StringBuilder()

    ' --- License Info ---
    Public Property LicenseProductName() As String
        Get
            Return _LicenseProductName.ToString()
        End Get
        Private Set(ByVal value As String)
            ' The setter is private, so outside code sees values only as parsed from a file whose
            ' hash matched, or empty.
            If _LicenseProductName.Length > 0 Then _LicenseProductName.Remove(0, _LicenseProductName.Length)
            _LicenseProductName.Append(value)
        End Set
    End Property

    Public Property LicenseProductVersion() As String
        Get
            Return _LicenseProductVersion.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseProductVersion.Length > 0 Then _LicenseProductVersion.Remove(0, _LicenseProductVersion.Length)
            _LicenseProductVersion.Append(value)
        End Set
    End Property

    Public Property LicenseType() As String
        Get
            Return _LicenseType.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseType.Length > 0 Then _LicenseType.Remove(0, _LicenseType.Length)
            _LicenseType.Append(value)
        End Set
    End Property

    Public Property LicenseID() As String
        Get
            Return _LicenseID.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseID.Length > 0 Then _LicenseID.Remove(0, _LicenseID.Length)
            _LicenseID.Append(value)
        End Set
    End Property

    Public Property LicenseIssueDate() As String
        Get
            Return _LicenseIssueDate.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseIssueDate.Length > 0 Then _LicenseIssueDate.Remove(0, _LicenseIssueDate.Length)
            _LicenseIssueDate.Append(value)
        End Set
    End Property

    Public Property LicenseKey() As String
        Get
            Return _LicenseKey.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseKey.Length > 0 Then _LicenseKey.Remove(0, _LicenseKey.Length)
            _LicenseKey.Append(value)
        End Set
    End Property

    Public Property LicenseGUID() As String
        Get
            Return _LicenseGUID.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseGUID.Length > 0 Then _LicenseGUID.Remove(0, _LicenseGUID.Length)
            _LicenseGUID.Append(value)
        End Set
    End Property

    Public Property LicenseName() As String
        Get
            Return _LicenseName.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseName.Length > 0 Then _LicenseName.Remove(0, _LicenseName.Length)
            _LicenseName.Append(value)
        End Set
    End Property

    Public Property LicenseCompany() As String
        Get
            Return _LicenseCompany.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseCompany.Length > 0 Then _LicenseCompany.Remove(0, _LicenseCompany.Length)
            _LicenseCompany.Append(value)
        End Set
    End Property

    Public Property LicenseEMail() As String
        Get
            Return _LicenseEMail.ToString()
        End Get
        Private Set(ByVal value As String)
            If _LicenseEMail.Length > 0 Then _LicenseEMail.Remove(0, _LicenseEMail.Length)
            _LicenseEMail.Append(value)
        End Set
    End Property

    Public Property TrialDaysLeft() As Byte
        Get
            Return _TrialDaysLeft
        End Get
        Private Set(ByVal value As Byte)
            _TrialDaysLeft = value
        End Set
    End Property

    ' --- License File ---
    Private Property LicenseFileData() As String
        Get
            ' Accumulates the whole file as read, with one vbNewLine after each line; the checks
            ' split it back into lines.
            Return _LicenseFileData.ToString()
        End Get
        Set(ByVal value As String)
            If _LicenseFileData.Length > 0 Then _LicenseFileData.Remove(0, _LicenseFileData.Length)
            _LicenseFileData.Append(value)
        End Set
    End Property

    Private Property MD5Hash0() As String
        Get
            Return _MD5Hash0.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash0.Length > 0 Then _MD5Hash0.Remove(0, _MD5Hash0.Length)
            _MD5Hash0.Append(value)
        End Set
    End Property

    Private Property MD5Hash1() As String
        Get
            Return _MD5Hash1.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash1.Length > 0 Then _MD5Hash1.Remove(0, _MD5Hash1.Length)
            _MD5Hash1.Append(value)
        End Set
    End Property

    Private Property MD5Hash2() As String
        Get
            Return _MD5Hash2.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash2.Length > 0 Then _MD5Hash2.Remove(0, _MD5Hash2.Length)
            _MD5Hash2.Append(value)
        End Set
    End Property

    Private Property MD5Hash3() As String
        Get
            Return _MD5Hash3.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash3.Length > 0 Then _MD5Hash3.Remove(0, _MD5Hash3.Length)
            _MD5Hash3.Append(value)
        End Set
    End Property

    Private Property MD5Hash4() As String
        Get
            Return _MD5Hash4.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash4.Length > 0 Then _MD5Hash4.Remove(0, _MD5Hash4.Length)
            _MD5Hash4.Append(value)
        End Set
    End Property

    Private Property MD5Hash5() As String
        Get
            Return _MD5Hash5.ToString()
        End Get
        Set(ByVal value As String)
            If _MD5Hash5.Length > 0 Then _MD5Hash5.Remove(0, _MD5Hash5.Length)
            _MD5Hash5.Append(value)
        End Set
    End Property

    Public Property LicenseFile() As String
        Get
            ' LicenseFile, LicenseState and LicenseStateIcon are publicly writable, but nothing in
            ' this class reads them. Every check clears them through ResetToDefault, so a caller
            ' must set them after a check, not before.
            Return _LicenseFile.ToString()
        End Get
        Set(ByVal value As String)
            If _LicenseFile.Length > 0 Then _LicenseFile.Remove(0, _LicenseFile.Length)
            _LicenseFile.Append(value)
        End Set
    End Property

    ' --- License Validation ---
    Public Property LicenseState() As String
        Get
            Return _LicenseState.ToString()
        End Get
        Set(ByVal value As String)
            If _LicenseState.Length > 0 Then _LicenseState.Remove(0, _LicenseState.Length)
            _LicenseState.Append(value)
        End Set
    End Property

    Public Property LicenseStateIcon() As String
        Get
            Return _LicenseStateIcon.ToString()
        End Get
        Set(ByVal value As String)
            If _LicenseStateIcon.Length > 0 Then _LicenseStateIcon.Remove(0, _LicenseStateIcon.Length)
            _LicenseStateIcon.Append(value)
        End Set
    End Property

#End Region

#Region "Public Functions"

#Region "Trial-File"
    ' --- Status: Complete ---
    ' --- Exceptions: Yes ---
    Public Function CheckTrialLicenseFile(ByVal fileName As String) As Boolean

        Dim CheckTrialLicenseFileReturn As Boolean = False
        Dim LicenseDetails As String()
        Dim SeperateHash As String()
        Dim ProductVersion As String()
        Dim ValidUntil As Date
        Dim LicIssueDateDT As Date
        Dim DaysLeftTS As TimeSpan

        Dim LicFileRead As IO.StreamReader

        'Read and save file data
        LicFileRead = New IO.StreamReader(fileName, System.Text.Encoding.Default)
        ' Runs only after the file opens, so a failed open leaves earlier results in place, while
        ' any opened file clears them first.
        ResetToDefault()
        ' Peek returns -1 at end of stream; ReadLine drops each line ending and vbNewLine re-adds
        ' one, so N lines split back into N+1 elements, the last empty.
        While LicFileRead.Peek <> -1
            LicenseFileData = LicenseFileData & LicFileRead.ReadLine & vbNewLine
        End While
        LicFileRead.Close()

        'Split the data
        Try

            LicenseDetails = Split(LicenseFileData, vbNewLine)
            SeperateHash = Split(LicenseDetails(4).Substring(12, LicenseDetails(4).Length - 12), "-")
            ProductVersion = Split(LicenseDetails(5).Substring(15, LicenseDetails(5).Length - 15), " ")
            ' CDate parses the first space-separated token using the current culture, so the same
            ' file can parse differently under other date settings.
            LicIssueDateDT = CDate(ProductVersion(0))
            ValidUntil = LicIssueDateDT.AddDays(CDbl(SeperateHash(4)))
            ' Example: an issue date 10 days before today with 30 in that segment gives ValidUntil
            ' 20 days ahead and TotalDays of 20; Date.Today has no time part.
            DaysLeftTS = ValidUntil.Subtract(Date.Today)

            'Generate a hash of the important license data
            MD5Hash1 = GenerateHash(LicenseDetails(3)) & GenHash1
            MD5Hash2 = GenerateHash(LicenseDetails(4)) & GenHash1
            MD5Hash3 = GenerateHash(LicenseDetails(5)) & GenHash1
            MD5Hash4 = GenerateHash(LicenseDetails(6)) & GenHash1
            MD5Hash5 = GenerateHash(MD5Hash1 & MD5Hash2 & MD5Hash3 & MD5Hash4) & GenHash1

            ' Read the file hash
            MD5Hash0 = LicenseDetails(8)

            'Compare the hash within the file to generated hash
            If MD5Hash0 = GenerateHash(MD5Hash1 & MD5Hash2 & MD5Hash3 & MD5Hash4 & MD5Hash5) Then
                LicenseProductName = LicenseDetails(1).Substring(9, LicenseDetails(1).Length - 9)
                LicenseProductVersion = LicenseDetails(2).Substring(17, LicenseDetails(2).Length - 17)
                LicenseType = LicenseDetails(3).Substring(14, LicenseDetails(3).Length - 14)
                LicenseID = LicenseDetails(4).Substring(12, LicenseDetails(4).Length - 12)
                LicenseIssueDate = LicenseDetails(5).Substring(15, LicenseDetails(5).Length - 15)
                LicenseGUID = LicenseDetails(6).Substring(14, LicenseDetails(6).Length - 14)
                ' An expired trial is clamped to 0 days yet the method still returns True, so
                ' callers must test TrialDaysLeft themselves.
                If DaysLeftTS.TotalDays < 0 Then
                    TrialDaysLeft = 0
                Else
                    ' CByte rounds to the nearest whole number and throws above 255, which the
                    ' Catch turns into False.
                    TrialDaysLeft = CByte(DaysLeftTS.TotalDays)
                End If

                CheckTrialLicenseFileReturn = True
            Else
                CheckTrialLicenseFileReturn = False
            End If

        Catch ex As Exception
            CheckTrialLicenseFileReturn = False
        End Try

        Return CheckTrialLicenseFileReturn

    End Function

#End Region

#Region "Full-File"
    ' --- Status: Complete ---
    ' --- Exceptions: Yes ---
    Public Function CheckUserLicenseFile(ByVal fileName As String) As Boolean

        Dim CheckUserLicenseFileReturn As Boolean = False
        Dim LicenseDetails As String()
        Dim SeperateHash As String()
        Dim ProductName As String()


        Dim LicFileRead As IO.StreamReader

        'Read and save file data
        LicFileRead = New IO.StreamReader(fileName, System.Text.Encoding.Default)
        ResetToDefault()
        While LicFileRead.Peek <> -1
            LicenseFileData = LicenseFileData & LicFileRead.ReadLine & vbNewLine
        End While
        LicFileRead.Close()

        'Split the data
        Try

            LicenseDetails = Split(LicenseFileData, vbNewLine)
            SeperateHash = Split(LicenseDetails(4).Substring(12, LicenseDetails(4).Length - 12), "-")
            ProductName = Split(LicenseDetails(6), " ")

            'Generate a hash of the important license data
            MD5Hash1 = GenerateHash(LicenseDetails(4)) & GenHash1
            MD5Hash2 = GenerateHash(LicenseDetails(5)) & GenHash1
            MD5Hash3 = GenerateHash(LicenseDetails(6)) & GenHash1
            MD5Hash4 = GenerateHash(LicenseDetails(7)) & GenHash1
            MD5Hash5 = GenerateHash(LicenseDetails(10) & LicenseDetails(11) & LicenseDetails(12)) & GenHash1

            ' Read the hash from the file
            MD5Hash0 = LicenseDetails(14)

            ' Compare the hash from the file with the generated hash 
            If MD5Hash0 = GenerateHash(MD5Hash1 & MD5Hash2 & MD5Hash3 & MD5Hash4 & MD5Hash5) Then
                ' These are filled before CheckLicenseKey because it reads the properties, not
                ' parameters. On a hash match with a key mismatch they stay filled while the
                ' method returns False.
                LicenseProductName = LicenseDetails(1).Substring(9, LicenseDetails(1).Length - 9)
                LicenseProductVersion = LicenseDetails(2).Substring(17, LicenseDetails(2).Length - 17)
                LicenseType = LicenseDetails(3).Substring(14, LicenseDetails(3).Length - 14)
                LicenseID = LicenseDetails(4).Substring(12, LicenseDetails(4).Length - 12)
                LicenseIssueDate = LicenseDetails(5).Substring(15, LicenseDetails(5).Length - 15)
                LicenseKey = LicenseDetails(6).Substring(13, LicenseDetails(6).Length - 13)
                LicenseGUID = LicenseDetails(7).Substring(14, LicenseDetails(7).Length - 14)

                LicenseName = LicenseDetails(10)
                LicenseCompany = LicenseDetails(11)
                LicenseEMail = LicenseDetails(12)


                ' Check the lic number
                If CheckLicenseKey() Then
                    CheckUserLicenseFileReturn = True
                Else
                    CheckUserLicenseFileReturn = False
                End If
            Else
                CheckUserLicenseFileReturn = False
            End If

        Catch ex As Exception
            CheckUserLicenseFileReturn = False
        End Try

        Return CheckUserLicenseFileReturn

    End Function

#End Region

#End Region

#Region "Private Functions"
    ' --- Status: Complete ---
    ' --- Exceptions: No ---
    Private Function CheckLicenseKey() As Boolean

        ' Die Funktion prüft ob der Lizenzschlüssel (LicenseKey) mit den anderen Lizenzoptionen (LicenseName, LicenseCompany, Name etc.) übereinstimmt

        Dim CheckLicenseKeyReturn As Boolean

        ' Rebuilds the expected key from four hexadecimal pieces and compares it case-sensitively
        ' with LicenseKey; Hex yields upper-case digits. Val takes a string's leading number, so
        ' version "2.1" counts as 2.1 and a name without a leading number counts as 0. An empty
        ' email, company, name or product name, or an email lacking '@' or a later '.', or ending
        ' in either, passes an empty string to Asc, which throws; the caller's Try turns that into
        ' False.
        Dim n As Integer
        Dim CA1 As String
        Dim photo1 As String = ""
        Dim company1 As String = ""
        Dim license1 As String = ""
        Dim imshop1 As String = ""

        CA1 = ""
        n = 1
        CheckLicenseKeyReturn = False

        ' Ermittlung der Email-Keys
        photo1 = Hex(Asc(LCase(Left(LicenseEMail, 1))) - Val(LicenseProductVersion) * 3) & Hex(Asc(LCase(Right(LicenseEMail, 1))) + Len(LicenseProductName) - Val(LicenseProductVersion) * 2)
        While CA1 <> "@"
            CA1 = Mid(LicenseEMail, n, 1)
            n = n + 1
            If n > Len(LicenseEMail) Then Exit While
        End While
        company1 = Hex(Asc(LCase(Mid(LicenseEMail, n, 1))) + Val(LicenseProductVersion) * 4) & Hex(Asc(LCase(Right(LicenseCompany, 1))) - Val(LicenseProductVersion) * 5) & Hex(Asc(LCase(Right(LicenseProductName, 1))))

        ' CA1 still holds "@" here, so this loop enters at once and searches only after the '@'.
        While CA1 <> "."
            CA1 = Mid(LicenseEMail, n, 1)
            n = n + 1
            If n > Len(LicenseEMail) Then Exit While
        End While
        license1 = Hex(Asc(LCase(Mid(LicenseEMail, n, 1))) - Val(LicenseProductVersion) + 7) & Hex(Asc(LCase(Right(LicenseName, 1))) - Val(LicenseProductName) + Val(LicenseProductVersion) - 6) & Hex(Asc(LCase(Left(LicenseProductName, 1))))
        ' Combined length in hex: lengths 12, 8 and 5 give 25, written "19".
        imshop1 = Hex(Len(LicenseEMail) + Len(LicenseName) + Len(LicenseCompany))

        If LicenseKey = photo1 & company1 & license1 & imshop1 Then
            CheckLicenseKeyReturn = True
        Else
            CheckLicenseKeyReturn = False
        End If

        Return CheckLicenseKeyReturn

    End Function

    ''' <summary>
    ''' Hashes the UTF-16 little-endian bytes of the text, not the file's own encoding, giving 16
    ''' bytes written as a 24-character Base64 string ending in "==". The same text always yields
    ''' the same value, which the comparisons rely on.
    ''' </summary>
    Private Function GenerateHash(ByVal sourceText As String) As String
        ' Create a UnicodeEncoder to convert between byte arrays and string.
        Dim ue As New UnicodeEncoding()

        ' Create byte arrays to hold the source data and its hash.
        Dim dataToEncrypt As Byte() = ue.GetBytes(sourceText)
        Dim encryptedData As Byte()

        ' Create a new MD5CryptoServiceProvider object to generate hash for data.
        Dim md5 As New MD5CryptoServiceProvider()

        ' Hash the text to produce a shorter string.
        encryptedData = md5.ComputeHash(dataToEncrypt)

        ' Convert binary data into a base64 string
        Return Convert.ToBase64String(encryptedData)
    End Function

    ''' <summary>
    ''' LicenseFileData must be emptied here because the read loops append to it.
    ''' </summary>
    Private Sub ResetToDefault()
        LicenseProductName = ""
        LicenseProductVersion = ""
        LicenseType = ""
        LicenseID = ""
        LicenseIssueDate = ""
        LicenseKey = ""
        LicenseGUID = ""
        LicenseName = ""
        LicenseCompany = ""
        LicenseEMail = ""
        TrialDaysLeft = 0

        LicenseFileData = ""

        MD5Hash0 = ""
        MD5Hash1 = ""
        MD5Hash2 = ""
        MD5Hash3 = ""
        MD5Hash4 = ""
        MD5Hash5 = ""

        LicenseFile = ""

        LicenseState = ""
        LicenseStateIcon = ""

    End Sub

#End Region

End Class
