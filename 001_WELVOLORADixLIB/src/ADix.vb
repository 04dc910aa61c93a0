Imports System.DirectoryServices
Imports System.IO
Imports System.Security.Principal
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports Microsoft.Win32
Imports WELVOLOR.ADixCHelper

''' <summary>
''' The library's shared objects, one each for the whole process, and the helpers that the export,
''' the import and ADixCMD share: event log and log file writing, registry settings, the
''' configuration file check, and the conversions between directory values and text.
''' </summary>
Public Module ADix

#Region "Shared objects"

    Public objADixPublic As New ADixPublic
    Public objADixGeneralSettings As New ADixGeneralSettings
    Public objADixExportSettings As New ADixExportSettings
    Public objADixImportSettings As New ADixImportSettings
    Public objADixADCon As New ADixADCon
    Public objADixLicense As New ADixLicense
    Public objADixADRootDSE As New ADixADRootDSE

#End Region

#Region "Logging"

    ''' <summary>
    ''' Writes one entry to the event log logName, creating the source there when it is missing.
    ''' Callers use it inside Catch blocks, so it never throws: a failure returns False.
    ''' </summary>
    Public Function WriteToEventLog(ByVal entry As String, ByVal source As String, ByVal type As EventLogEntryType, ByVal logName As String, ByVal eventID As String) As Boolean
        Try
            If Not EventLog.SourceExists(source) Then EventLog.CreateEventSource(source, logName)
            EventLog.WriteEntry(source, entry, type, CInt(eventID))
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Writes the entry as one line and flushes it. Write errors reach the caller, which marks the
    ''' log as failed.
    ''' </summary>
    Public Sub WriteLogEntry(ByVal entry As String, ByVal sw As StreamWriter)
        sw.WriteLine(entry)
        sw.Flush()
    End Sub

#End Region

#Region "Settings"

    ''' <summary>
    ''' Reads HKCU\SOFTWARE\WELVOLOR\ADix3\General, \Export and \Import into the general, export
    ''' and import settings: each value named like a property replaces that property's default.
    ''' Absent keys and values leave the defaults as they are.
    ''' </summary>
    Public Sub LoadReg()
        LoadRegKey("General", objADixGeneralSettings)
        LoadRegKey("Export", objADixExportSettings)
        LoadRegKey("Import", objADixImportSettings)
    End Sub

    Private Sub LoadRegKey(ByVal keyName As String, ByVal settings As Object)
        Using regKey As RegistryKey = Registry.CurrentUser.OpenSubKey("SOFTWARE\WELVOLOR\ADix3\" & keyName)
            If regKey Is Nothing Then Exit Sub
            For Each pi As Reflection.PropertyInfo In settings.GetType().GetProperties()
                Dim regValue As Object = regKey.GetValue(pi.Name)
                If regValue IsNot Nothing AndAlso pi.CanWrite Then
                    pi.SetValue(settings, Convert.ChangeType(regValue, pi.PropertyType), Nothing)
                End If
            Next
        End Using
    End Sub

    ''' <summary>
    ''' True when the file exists, loads as XML and has the root element ADixCfg; False otherwise.
    ''' </summary>
    Public Function VerifyADixCfg(ByVal fileName As String) As Boolean
        Try
            If Not File.Exists(fileName) Then Return False
            Dim xdCfg As New XmlDocument()
            xdCfg.XmlResolver = Nothing
            xdCfg.Load(fileName)
            Return xdCfg.DocumentElement.Name = "ADixCfg"
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region

#Region "Conversions"

    ''' <summary>
    ''' The account name that a SID in text form (S-1-...) translates to.
    ''' </summary>
    Public Function GetAccountNameFromSID(ByVal sid As String) As String
        Return New SecurityIdentifier(sid).Translate(GetType(NTAccount)).Value
    End Function

    ''' <summary>
    ''' Turns a GUID held as 32 hex digits in byte order into GUID text. Nothing, an empty value or
    ''' anything else gives an empty string.
    ''' </summary>
    Public Function ConvertHexStringGUIDToStringGUID(ByVal value As Object) As String
        Dim arrGUID(15) As Byte
        If value Is Nothing OrElse Not Regex.IsMatch(value.ToString(), "^[0-9A-Fa-f]{32}$") Then Return ""
        For i As Integer = 0 To 15
            arrGUID(i) = Convert.ToByte(value.ToString().Substring(i * 2, 2), 16)
        Next
        Return New Guid(arrGUID).ToString()
    End Function

    ''' <summary>
    ''' The objectGUID bytes as GUID text, the form that LDAP://&lt;GUID=...&gt; paths take.
    ''' </summary>
    Public Function CTypeObjectGUID2String(ByVal value As Object) As String
        Return New Guid(CType(value, Byte())).ToString()
    End Function

    ''' <summary>
    ''' "LDAP://server/" when the ADsPath names a server before the distinguished name, and an
    ''' empty string for a serverless path such as LDAP://CN=...
    ''' </summary>
    Public Function GetBindingStringFromADsPath(ByVal path As String) As String
        Dim intProvider As Integer = path.IndexOf("://")
        If intProvider < 0 Then Return ""
        Dim strRest As String = path.Substring(intProvider + 3)
        Dim intServer As Integer = strRest.IndexOf("/")
        If intServer > 0 AndAlso Not strRest.Substring(0, intServer).Contains("=") Then
            Return path.Substring(0, intProvider + 3) & strRest.Substring(0, intServer + 1)
        End If
        Return ""
    End Function

    ''' <summary>
    ''' A directory value as export text. syntax is an ActiveDirectorySyntax number. Int64 values
    ''' become a date text for the attributes named in ConvLargeInt2DateStrAttrib and the number
    ''' otherwise; OctetString values become GUID text (ConvGUID2StrAttrib) or hex digits
    ''' (ConvOctetStr2StrAttrib); Sid values become S-1-... text (ConvSID2StrAttrib); Boolean
    ''' values become $True or $False. Anything else is the value as text.
    ''' </summary>
    Public Function CTypeADSType2String(ByVal value As Object, ByVal syntax As Byte, ByVal attribute As String, ByVal de As DirectoryEntry) As String
        If value Is Nothing Then Return ""
        Select Case CType(syntax, ActiveDirectory.ActiveDirectorySyntax)
            Case ActiveDirectory.ActiveDirectorySyntax.Int64
                Dim lngValue As Long
                If TypeOf value Is Long Then
                    lngValue = CLng(value)
                Else
                    ' ADSI hands large integers out as an object with HighPart and LowPart.
                    lngValue = ADixHelper.LongFromHighLowPart(CInt(value.HighPart), CInt(value.LowPart))
                End If
                If IsInAttribList(objADixExportSettings.ConvLargeInt2DateStrAttrib, attribute) Then
                    Return DateTime.FromFileTime(lngValue).ToString()
                End If
                Return lngValue.ToString()
            Case ActiveDirectory.ActiveDirectorySyntax.OctetString
                If IsInAttribList(objADixExportSettings.ConvGUID2StrAttrib, attribute) Then
                    Return CTypeObjectGUID2String(value)
                ElseIf IsInAttribList(objADixExportSettings.ConvOctetStr2StrAttrib, attribute) Then
                    Return BitConverter.ToString(CType(value, Byte())).Replace("-", "")
                End If
            Case ActiveDirectory.ActiveDirectorySyntax.Sid
                If IsInAttribList(objADixExportSettings.ConvSID2StrAttrib, attribute) Then
                    Return New SecurityIdentifier(CType(value, Byte()), 0).ToString()
                End If
            Case ActiveDirectory.ActiveDirectorySyntax.Bool
                If CBool(value) Then Return "$True" Else Return "$False"
        End Select
        Return value.ToString()
    End Function

    ''' <summary>
    ''' True when attribute is one of the names in the ';'-separated list, case ignored.
    ''' </summary>
    Private Function IsInAttribList(ByVal attribList As String, ByVal attribute As String) As Boolean
        For Each strName As String In Split(attribList, ";")
            If String.Compare(strName, attribute, True) = 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' The name without the characters that file names may not hold.
    ''' </summary>
    Public Function RemoveInvalidFileNameChars(ByVal name As String) As String
        Dim sbName As New StringBuilder
        For Each chrName As Char In name
            If Array.IndexOf(Path.GetInvalidFileNameChars(), chrName) < 0 Then sbName.Append(chrName)
        Next
        Return sbName.ToString()
    End Function

    ''' <summary>
    ''' Reads one line from reader and returns its fields with the text qualifiers removed. Inside
    ''' qualifiers the delimiter is text, and a doubled quote or escape followed by quote is one
    ''' quote. ChrW(0) as escape or comment means none; a line starting with comment gives no
    ''' fields. An unterminated qualifier throws.
    ''' </summary>
    Public Function CTypeCSV2ArryList(ByVal reader As TextReader, ByVal delimiter As Char, ByVal quote As Char, ByVal escape As Char, ByVal comment As Char) As ArrayList
        Dim alFields As New ArrayList
        Dim sbField As New StringBuilder
        Dim boolQuoted As Boolean = False
        Dim strLine As String = reader.ReadLine()
        Dim i As Integer = 0

        If strLine Is Nothing OrElse (comment <> ChrW(0) AndAlso strLine.StartsWith(comment)) Then Return alFields

        Do While i < strLine.Length
            Dim chrCur As Char = strLine(i)
            Dim boolNextIsQuote As Boolean = i + 1 < strLine.Length AndAlso strLine(i + 1) = quote
            If boolQuoted Then
                If (chrCur = quote Or (escape <> ChrW(0) And chrCur = escape)) And boolNextIsQuote Then
                    sbField.Append(quote)
                    i += 1
                ElseIf chrCur = quote Then
                    boolQuoted = False
                Else
                    sbField.Append(chrCur)
                End If
            ElseIf chrCur = delimiter Then
                alFields.Add(sbField.ToString())
                sbField.Length = 0
            ElseIf quote <> ChrW(0) And chrCur = quote Then
                boolQuoted = True
            Else
                sbField.Append(chrCur)
            End If
            i += 1
        Loop

        If boolQuoted Then Throw New FormatException("Unterminated text qualifier in line: " & strLine)
        alFields.Add(sbField.ToString())
        Return alFields
    End Function

    ''' <summary>
    ''' The text with each double quote doubled, for values written inside "..." in log lines.
    ''' Nothing gives an empty string.
    ''' </summary>
    Public Function EscapeDoubleQuote(ByVal text As String) As String
        If text Is Nothing Then Return ""
        Return text.Replace("""", """""")
    End Function

    ''' <summary>
    ''' Splits a PATH value into {RDN, parent} after removing LDAP://. An escaped comma (\,) stays in
    ''' its RDN, a server named in the path stays in front of the parent, and the parent is empty
    ''' when the path has none.
    ''' </summary>
    Public Function GetRDNFromDN(ByVal path As String) As String()
        Dim strDN As String = path
        Dim strServer As String = ""
        If strDN.ToUpper().StartsWith("LDAP://") Then strDN = strDN.Substring(7)
        Dim intServer As Integer = strDN.IndexOf("/")
        If intServer > 0 AndAlso Not strDN.Substring(0, intServer).Contains("=") Then
            strServer = strDN.Substring(0, intServer + 1)
            strDN = strDN.Substring(intServer + 1)
        End If
        Dim i As Integer = 0
        Do While i < strDN.Length
            If strDN(i) = "\"c Then
                i += 1
            ElseIf strDN(i) = ","c Then
                Return New String() {strDN.Substring(0, i), strServer & strDN.Substring(i + 1)}
            End If
            i += 1
        Loop
        Return New String() {strDN, ""}
    End Function

    ''' <summary>
    ''' The distinguished name of the Domain Computers group of the domain that path lies in.
    ''' </summary>
    Public Function GetDomainComputersGroupDN(ByVal path As String) As String
        Return "CN=Domain Computers,CN=Users," & Regex.Match(path, "(?<=^|,|/)DC=.*$", RegexOptions.IgnoreCase).Value
    End Function

#End Region

End Module
