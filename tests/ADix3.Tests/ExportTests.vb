Imports System.IO
Imports WELVOLOR.ADixLIB
Imports Xunit

''' <summary>
''' The export job (ADixCMD -o:x) behind the licence check, and the conversions it rests on.
''' </summary>
Public Class ExportTests

    ''' <summary>
    ''' With no directory to query, the job still gets as far as the log header and the export
    ''' file's column line before it fails. The test pins down both.
    ''' </summary>
    <Fact>
    Public Sub ExportJobWritesLogAndHeaderThenFailsAtTheQuery()
        Dim folder As String = NewTempFolder()
        Dim runner As Object = NewRunner("X", "x1", WriteConfig(folder, ExportJob("x1", folder)))
        ' The configuration written above has to load as job x1. Otherwise the test stops here,
        ' before ExportOp runs.
        Assert.True(CallStep(runner, "LoadJobDef"))

        CallStep(runner, "ExportOp")

        Assert.Equal(42, ErrorLevel)
        ' The fixed columns class, path and gUIDPath come first. The job's attributes follow in
        ' the order they are listed.
        Assert.Equal("class;path;gUIDPath;cn;mail;lastLogon;member", File.ReadAllLines(Path.Combine(folder, "export.csv"))(0))
        Dim log As String = File.ReadAllText(Path.Combine(folder, "export.log"))
        Assert.Contains("Operation type: ADExport", log)
        Assert.Contains("Export job definition name:                ExportJobDef x1", log)
        Assert.Contains("Export attribute 'GUIDpath':               True", log)
        Assert.Contains("Attributes to export:                      cn;mail;lastLogon;member", log)
        ' The column line for per-object entries. ExportDataReportsAnObjectNoDirectoryAnswers
        ' checks entries in this same comma-separated layout.
        Assert.Contains("date-time,transaction-id,sequence-id,object-name,object-state,object-state-text,attribute-name,attribute-state,attribute-state-text", log)
        Assert.Contains("########################################## TOP OF SUMMARY ###########################################", log)
        ' The query cannot run here (no directory), so the job ends at the third step.
        Assert.Contains(" Retrieving objects to export...Failed (", log)
        ' No object was retrieved, so the count stays at 0.
        Assert.Contains(" Total number of objects prepared for export:     0", log)
        Assert.Contains("AD Export was unsuccessful.", log)
    End Sub

    ''' <summary>
    ''' An empty attribute list and one made only of delimiters are refused alike. Empty names
    ''' between delimiters therefore do not count as columns.
    ''' </summary>
    <Fact>
    Public Sub CreateExportFileRefusesAJobWithoutColumns()
        NewRunner()
        Dim folder As String = NewTempFolder()
        For Each attributes As String In {"", ";;"}
            Dim jobDef As New ADixExportJobDef
            jobDef.ExpFile = Path.Combine(folder, "export.csv")
            jobDef.ExpDel = ";"
            jobDef.Attributes = attributes
            Dim ex As Exception = Assert.ThrowsAny(Of Exception)(Sub() ADExport.CreateExportFile(jobDef))
            Assert.Equal("Error 1101: No attributes selected for export, operation aborted.", ex.Message)
        Next
        ' The refusal comes before the export file is created.
        Assert.False(File.Exists(Path.Combine(folder, "export.csv")))
    End Sub

    <Fact>
    Public Sub CTypeADSType2StringConvertsBySyntaxAndSettings()
        NewRunner()
        ' The lists are ';'-separated and IsInAttribList compares names with case ignored. That is
        ' why "PWDLASTSET" below matches pwdLastSet.
        ADix.objADixExportSettings.ConvLargeInt2DateStrAttrib = "lastLogon;pwdLastSet"
        ADix.objADixExportSettings.ConvGUID2StrAttrib = "msExchMailboxGuid"
        ADix.objADixExportSettings.ConvOctetStr2StrAttrib = "userCertificate"
        ADix.objADixExportSettings.ConvSID2StrAttrib = "objectSid"
        ' ToFileTime and DateTime.FromFileTime both work in local time, so the date text parses
        ' back to the same moment.
        Dim fileTime As Long = New DateTime(2024, 5, 17, 8, 30, 0).ToFileTime()

        ' Int64 (7): a date text for the listed names (case ignored), the number for the others.
        Assert.Equal(New DateTime(2024, 5, 17, 8, 30, 0), CDate(ADix.CTypeADSType2String(fileTime, 7, "PWDLASTSET", Nothing)))
        ' accountExpires is in none of the lists, so the Int64 comes back as its number text.
        Assert.Equal(fileTime.ToString(), ADix.CTypeADSType2String(fileTime, 7, "accountExpires", Nothing))

        ' OctetString (4): GUID text and hex text that the import reads back into the same bytes.
        Dim bytes As Byte() = {&H33, &H22, &H11, &H0, &H55, &H44, &H77, &H66, &H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}
        ' Guid(Byte()) reverses the first four bytes and each of the next two pairs, and keeps the
        ' last eight in order. So 33 22 11 00 reads as 00112233.
        Dim guidText As String = ADix.CTypeADSType2String(bytes, 4, "msExchMailboxGuid", Nothing)
        Assert.Equal("00112233-4455-6677-8899-aabbccddeeff", guidText)
        ' GetGUIDfromString undoes that reordering, so exporting and then importing keeps the
        ' stored bytes.
        Assert.Equal(bytes, ADImport.GetGUIDfromString(guidText))
        Dim hexText As String = ADix.CTypeADSType2String(bytes, 4, "userCertificate", Nothing)
        ' BitConverter.ToString gives 33-22-...; with the dashes removed the bytes stay in stored
        ' order, without the GUID reordering.
        Assert.Equal("33221100554477668899AABBCCDDEEFF", hexText)
        Assert.Equal(bytes, ADImport.GetOctetStringfromString(hexText))

        ' Sid (18): S-1-... text for the listed names.
        Dim sid As New Security.Principal.SecurityIdentifier("S-1-5-21-1004336348-1177238915-682003330-512")
        ' A VB array is declared by its upper bound, hence BinaryLength - 1.
        Dim sidBytes(sid.BinaryLength - 1) As Byte
        sid.GetBinaryForm(sidBytes, 0)
        Assert.Equal("S-1-5-21-1004336348-1177238915-682003330-512", ADix.CTypeADSType2String(sidBytes, 18, "objectSid", Nothing))

        ' Boolean (8) as ImportData writes booleans back; other syntaxes as plain text.
        Assert.Equal("$True", ADix.CTypeADSType2String(True, 8, "isCriticalSystemObject", Nothing))
        Assert.Equal("$False", ADix.CTypeADSType2String(False, 8, "isCriticalSystemObject", Nothing))
        ' Syntax 3 matches no Case, so the value is returned through ToString.
        Assert.Equal("Ann", ADix.CTypeADSType2String("Ann", 3, "cn", Nothing))
    End Sub

    <Fact>
    Public Sub ObjectGUIDAndBindingStringFormTheGUIDPath()
        Dim bytes As Byte() = {&H33, &H22, &H11, &H0, &H55, &H44, &H77, &H66, &H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}
        Assert.Equal("00112233-4455-6677-8899-aabbccddeeff", ADix.CTypeObjectGUID2String(bytes))
        ' The text between :// and the first slash has no '=', so it counts as a server and is
        ' returned with the trailing slash.
        Assert.Equal("LDAP://dc1.adix.test/", ADix.GetBindingStringFromADsPath("LDAP://dc1.adix.test/CN=Ann,OU=Staff,DC=adix,DC=test"))
        ' After :// there is no slash at all, so no server is found.
        Assert.Equal("", ADix.GetBindingStringFromADsPath("LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"))
        ' The first slash is the escaped one inside CN=A\/B. The text before it contains '=', so
        ' it is not taken as a server.
        Assert.Equal("", ADix.GetBindingStringFromADsPath("LDAP://CN=A\/B,OU=Staff,DC=adix,DC=test"))
    End Sub

    ''' <summary>
    ''' The first case shows that the escaped \0A in a deleted object's name does not end its RDN.
    ''' The second shows that a server in the path stays in front of the parent.
    ''' </summary>
    <Fact>
    Public Sub GetParentPath2DropsTheFirstRDN()
        ' ExportData2 takes it for deleted objects, which live in a CN container.
        Assert.Equal("LDAP://CN=Deleted Objects,DC=adix,DC=test", ADExport.GetParentPath2("LDAP://CN=Ann\0ADEL:1234,CN=Deleted Objects,DC=adix,DC=test"))
        Assert.Equal("LDAP://dc1/CN=Users,DC=adix,DC=test", ADExport.GetParentPath2("LDAP://dc1/CN=Ann,CN=Users,DC=adix,DC=test"))
        ' A deleted organizational unit, and an object whose parent is one.
        Assert.Equal("LDAP://CN=Deleted Objects,DC=adix,DC=test", ADExport.GetParentPath2("LDAP://OU=Staff\0ADEL:5678,CN=Deleted Objects,DC=adix,DC=test"))
        Assert.Equal("LDAP://OU=Staff,DC=adix,DC=test", ADExport.GetParentPath2("LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"))
    End Sub

    <Fact>
    Public Sub ExportDataReportsAnObjectNoDirectoryAnswers()
        Dim folder As String = NewTempFolder()
        Dim runner As Object = NewRunner("X", "x1", WriteConfig(folder, ExportJob("x1", folder)))
        Assert.True(CallStep(runner, "LoadJobDef"))
        Dim jobDef As ADixExportJobDef = GetField(runner, "_ADixExportJobDef")

        ' The object cannot be bound without a directory, so ExportData reports the failure in its
        ' result instead of throwing.
        Dim result As String() = ADExport.ExportData("LDAP://CN=Ann,OU=Staff,DC=adix,DC=test", jobDef)

        Assert.StartsWith("Error ", result(2))
        ' The split covers both newline forms. A count of 2 also shows there is no trailing line
        ' break, which would add an empty third entry.
        Dim logLines As String() = result(0).Split({vbCrLf, vbLf}, StringSplitOptions.None)
        Assert.Equal(2, logLines.Length)
        ' Sequence 0 announces the object. Its three attribute columns are empty and its
        ' object-state is a dash.
        Assert.EndsWith(",0,""LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"",-,""Exporting object..."",,,", logLines(0))
        Assert.Contains(",1,""LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"",Error,""Error ", logLines(1))
    End Sub

End Class
