Imports System.IO
Imports WELVOLOR.ADixLIB
Imports Xunit

''' <summary>
''' The import job (ADixCMD -o:i) behind the licence check, and the parsing and path rules it
''' rests on.
''' </summary>
Public Class ImportTests

    ''' <summary>
    ''' Writes the import file import.csv with the given lines into a new folder and makes a runner
    ''' for an import job reading it.
    ''' </summary>
    Private Function ImportRunner(ParamArray lines As String()) As Object
        ' Each runner gets its own folder, so runs never share an import file or log.
        Dim folder As String = NewTempFolder()
        Dim importFile As String = Path.Combine(folder, "import.csv")
        File.WriteAllLines(importFile, lines)
        Dim runner As Object = NewRunner("I", "i1", WriteConfig(folder, ImportJob("i1", importFile)))
        Assert.True(CallStep(runner, "LoadJobDef"))
        Return runner
    End Function

    ''' <summary>
    ''' The log's location comes from the loaded job definition, not from a fixed name.
    ''' </summary>
    Private Function ImportLog(runner As Object) As String
        Dim jobDef As ADixImportJobDef = GetField(runner, "_ADixImportJobDef")
        Return File.ReadAllText(jobDef.ImpLog)
    End Function

    ''' <summary>
    ''' The five rows fail in different ways. Ann with a quoted path and Bob without one both reach
    ''' the directory lookup, so the qualifier has been removed from Ann's path by then.
    ''' </summary>
    <Fact>
    Public Sub ImportJobLogsEveryRowWithItsReason()
        Dim runner As Object = ImportRunner(
            "path;class;sAMAccountName;mail",
            """LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"";user;ann;ann@adix.test",
            "LDAP://CN=Bob,OU=Staff,DC=adix,DC=test;user;bob;bob@adix.test",
            ";user;carl;carl@adix.test",
            "LDAP://CN=Dora,OU=Staff,DC=adix,DC=test;user;dora",
            """LDAP://CN=Eve,OU=Staff,DC=adix,DC=test;user;eve;eve@adix.test")

        CallStep(runner, "ImportOp")

        Assert.Equal(50, ErrorLevel)
        Dim log As String = ImportLog(runner)
        Assert.Contains("Operation type: ADImport", log)
        Assert.Contains("Key attribute:                             sAMAccountName", log)
        Assert.Contains("Attributes to import:                      mail", log)
        ' The complete rows reach the directory lookup, which fails here.
        Assert.Contains("""LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"",Error,""Error while determining import operation mode: ", log)
        Assert.Contains("""LDAP://CN=Bob,OU=Staff,DC=adix,DC=test"",Error,""Error while determining import operation mode: ", log)
        ' The row has no path, so the whole raw row stands in the object-name column.
        Assert.Contains(""";user;carl;carl@adix.test"",Error,""The attribute 'path' is empty. Object will be skipped.""", log)
        ' Dora's row has three fields against a four-column header.
        Assert.Contains("""LDAP://CN=Dora,OU=Staff,DC=adix,DC=test"",Error,""The number of items in the header is not equal to the number of items in the datarow.", log)
        ' Eve's opening qualifier is never closed. The row yields no fields, as in
        ' ParseDatarowHonoursTextQualifiers, and the raw row is logged as the name.
        Assert.Contains("""LDAP://CN=Eve,OU=Staff,DC=adix,DC=test;user;eve;eve@adix.test"",Error,""Cannot parse the given datarow. Object will be skipped.""", log)
        ' All five rows count as prepared, including those refused before any directory call. The
        ' skipped total of 5 shows that lookup errors count as skips too.
        Assert.Contains(" Total number of objects prepared for import:     5", log)
        Assert.Contains(" Total number of successfully imported objects:   0", log)
        Assert.Contains(" Total number of objects skipped due to an error: 5", log)
    End Sub

    ''' <summary>
    ''' The header gives the fields mail, Path, CLASS, an empty one, adixDel, sAMAccountName and
    ''' des"c. The positions 4 and 5 count the empty field, but Header leaves it out and keeps six
    ''' names.
    ''' </summary>
    <Fact>
    Public Sub ValidateImportFileFindsColumnsAndChecksTheFirstRow()
        Dim folder As String = NewTempFolder()
        Dim importFile As String = Path.Combine(folder, "import.csv")

        ' The header is read with \ as escape character, so \" inside a qualified name is a quote.
        File.WriteAllLines(importFile, {"mail;""Path"";CLASS;;adixDel;sAMAccountName;""des\""c""", "a;b;c;d;e;f"})
        ' The key is given as SAMAccountName and still finds the sAMAccountName column, so names
        ' are matched with case ignored.
        Dim importOp As ADixImportOp = ADImport.ValidateImportFile(importFile, "SAMAccountName", ";"c, """"c)
        Assert.Equal(1, importOp.HPos_Path)
        Assert.Equal(2, importOp.HPos_Class)
        Assert.Equal(5, importOp.HPos_UpdKeyAttrib)
        Assert.Equal(4, importOp.HPos_DelAttrib)
        Assert.Equal(New ArrayList({"MAIL", "PATH", "CLASS", "ADIXDEL", "SAMACCOUNTNAME", "DES""C"}), importOp.Header)
        Assert.True(importOp.isImpAttribPresent)
        ' The first row has six fields, which matches the six names in Header rather than the
        ' seven raw header fields.
        Assert.True(importOp.isImpFileValid)

        ' Only path, class and key: nothing to import; a first row of another length: invalid.
        File.WriteAllLines(importFile, {"path;class;sAMAccountName", "a;b"})
        importOp = ADImport.ValidateImportFile(importFile, "sAMAccountName", ";"c, """"c)
        Assert.False(importOp.isImpAttribPresent)
        Assert.False(importOp.isImpFileValid)
        ' With no ADIXDEL column, the deletion position keeps the -1 from ResetToDefault.
        Assert.Equal(-1, importOp.HPos_DelAttrib)
    End Sub

    <Fact>
    Public Sub ImportOpRefusesFilesWithoutPathOrWithDeletionButNoKey()
        Dim runner As Object = ImportRunner("class;sAMAccountName;mail", "user;ann;ann@adix.test")
        CallStep(runner, "ImportOp")
        ' ImportOp stops on a missing path column and puts the cause in EndReason.
        Assert.Equal(52, ErrorLevel)
        Assert.Equal("Failed (Attribute 'path' is not present.)", CType(GetField(runner, "_ADixImportOp"), ADixImportOp).EndReason)

        ' The file has a deletion column but no column for the job's key, sAMAccountName.
        runner = ImportRunner("path;ADIXDEL", "LDAP://CN=Ann,OU=Staff,DC=adix,DC=test;DELOBJ")
        CallStep(runner, "ImportOp")
        Assert.Equal(52, ErrorLevel)
        Assert.StartsWith("Failed (Update key attribute 'sAMAccountName ", CType(GetField(runner, "_ADixImportOp"), ADixImportOp).EndReason)
    End Sub

    <Fact>
    Public Sub ParseDatarowHonoursTextQualifiers()
        ' The comma inside the qualifier stays in the text, and the empty field between two
        ' delimiters is kept as "". Inside qualifiers a doubled quote becomes one quote.
        Assert.Equal(New ArrayList({"CN=Doe, Ann", "", "say ""hi""", "x"}), ADImport.ParseDatarow(";"c, """"c, """CN=Doe, Ann"";;""say """"hi"""""";x"))
        Assert.Equal(New ArrayList({"a;b", "c"}), ADImport.ParseDatarow(";"c, """"c, """a;b"";c"))
        ' With ChrW(0) as qualifier the quote is plain text, so the delimiter still splits the
        ' row.
        Assert.Equal(New ArrayList({"""a", "b"}), ADImport.ParseDatarow(";"c, ChrW(0), """a;b"))
        ' An unterminated qualifier gives an empty list rather than an exception.
        Assert.Empty(ADImport.ParseDatarow(";"c, """"c, """a;b"))
    End Sub

    <Fact>
    Public Sub ImportDataRefusesDeletionRowsBeforeAnyDirectoryCall()
        Dim folder As String = NewTempFolder()
        Dim importFile As String = Path.Combine(folder, "import.csv")
        File.WriteAllLines(importFile, {"sAMAccountName;ADIXDEL", "ann;DELOBJ"})
        NewRunner()
        ' The file only supplies the header positions. ImportData gets its rows as text.
        Dim importOp As ADixImportOp = ADImport.ValidateImportFile(importFile, "sAMAccountName", ";"c, """"c)
        Dim jobDef As New ADixImportJobDef
        jobDef.ImpDel = ";"
        jobDef.ImpTextQual = """"
        jobDef.UpdKeyAttrib = "sAMAccountName"

        ' With the key empty there is nothing to name the object by, so the log says "Unknown
        ' object".
        Dim result As String() = ADImport.ImportData(";DELOBJ", jobDef, importOp)
        Assert.Equal("Error", result(1))
        Assert.Contains("""Unknown object"",Error,""The update key attribute 'sAMAccountName' is empty. Object will be skipped.""", result(0))

        ' result(2) carries the row's key value, which also names the object in the log line.
        result = ADImport.ImportData("ann;MOVE", jobDef, importOp)
        Assert.Equal("Error", result(1))
        Assert.Equal("ann", result(2))
        Assert.Contains("""ann"",Error,""The object deletion mode 'MOVE' is unknown", result(0))
    End Sub

    <Fact>
    Public Sub GetObjectClassDefsReadsTheConfigurationFile()
        NewRunner()
        ' Reads the ADixCfg.xml placed in the test's output folder.
        ADix.objADixGeneralSettings.ADixCfgFile = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ADixCfg.xml")
        Dim classDefs As Hashtable = ADImport.GetObjectClassDefs()
        Assert.Equal("sAMAccountName", classDefs("USER"))
        Assert.Equal("sAMAccountName", classDefs("INETORGPERSON"))
        Assert.Equal("sAMAccountName", classDefs("COMPUTER"))
        ' Keys are upper-case class names. A class without mandatory attributes maps to "".
        Assert.Equal("", classDefs("ORGANIZATIONALUNIT"))

        ' A definition without a name spoils the whole table.
        Dim folder As String = NewTempFolder()
        ADix.objADixGeneralSettings.ADixCfgFile = Path.Combine(folder, "ADixCfg.xml")
        ' The second definition has an id but no name attribute. Instead of a partial table, the
        ' result below is empty.
        File.WriteAllText(ADix.objADixGeneralSettings.ADixCfgFile, "<ADixCfg><ObjectClassDefs><ObjectClassDef name=""user""><MandatoryAttributes>cn</MandatoryAttributes></ObjectClassDef><ObjectClassDef id=""x""><MandatoryAttributes>cn</MandatoryAttributes></ObjectClassDef></ObjectClassDefs></ADixCfg>")
        Assert.Empty(ADImport.GetObjectClassDefs())
    End Sub

    <Fact>
    Public Sub PathHelpersSplitTheDistinguishedName()
        Assert.Equal({"CN=Ann", "OU=Staff,DC=adix,DC=test"}, ADix.GetRDNFromDN("LDAP://CN=Ann,OU=Staff,DC=adix,DC=test"))
        ' A backslash makes the scan skip the next character, so the comma in Doe\, Ann stays in
        ' the RDN.
        Assert.Equal({"CN=Doe\, Ann", "OU=Staff,DC=adix,DC=test"}, ADix.GetRDNFromDN("LDAP://CN=Doe\, Ann,OU=Staff,DC=adix,DC=test"))
        ' The server dc1.adix.test/ carries no '=', so it is taken off the DN and put back in
        ' front of the parent.
        Assert.Equal({"CN=Ann", "dc1.adix.test/OU=Staff,DC=adix,DC=test"}, ADix.GetRDNFromDN("LDAP://dc1.adix.test/CN=Ann,OU=Staff,DC=adix,DC=test"))
        ' With no unescaped comma, the whole text is the RDN and the parent is empty.
        Assert.Equal({"DC=test", ""}, ADix.GetRDNFromDN("DC=test"))
        ' The regex takes everything from the first DC= that follows the start, a comma or a
        ' slash.
        Assert.Equal("CN=Domain Computers,CN=Users,DC=adix,DC=test", ADix.GetDomainComputersGroupDN("LDAP://CN=PC1,OU=Computers,DC=adix,DC=test"))
    End Sub

    <Fact>
    Public Sub GUIDAndOctetStringTextsBecomeBytes()
        Dim bytes As Byte() = {&H33, &H22, &H11, &H0, &H55, &H44, &H77, &H66, &H88, &H99, &HAA, &HBB, &HCC, &HDD, &HEE, &HFF}
        ' GUID text is reordered into stored byte order, as Guid(Byte()) expects. The 0x list and
        ' the backslash list are taken in the order written.
        Assert.Equal(bytes, ADImport.GetGUIDfromString("{00112233-4455-6677-8899-AABBCCDDEEFF}"))
        Assert.Equal(bytes, ADImport.GetGUIDfromString("0x33 0x22 0x11 0x00 0x55 0x44 0x77 0x66 0x88 0x99 0xAA 0xBB 0xCC 0xDD 0xEE 0xFF"))
        Assert.Equal(bytes, ADImport.GetGUIDfromString("\33\22\11\00\55\44\77\66\88\99\AA\BB\CC\DD\EE\FF"))
        ' Malformed text throws, so UpdateObject logs an error instead of writing a one-byte value.
        Assert.Throws(Of FormatException)(Function() ADImport.GetGUIDfromString("3322110055"))
        Assert.Throws(Of FormatException)(Function() ADImport.GetGUIDfromString("not-a-guid"))

        ' Both the 0x and the backslash byte forms give the same two bytes, and lower-case digits
        ' are accepted.
        Assert.Equal(New Byte() {&H1A, &H2B}, ADImport.GetOctetStringfromString("0x1A 0x2B"))
        Assert.Equal(New Byte() {&H1A, &H2B}, ADImport.GetOctetStringfromString("\1a\2b"))
        ' A certificate is longer than 255 bytes.
        Assert.Equal(Enumerable.Repeat(CByte(&HAB), 1000).ToArray(), ADImport.GetOctetStringfromString(String.Concat(Enumerable.Repeat("AB", 1000))))
        ' An odd number of digits and a non-hex digit both throw FormatException.
        Assert.Throws(Of FormatException)(Function() ADImport.GetOctetStringfromString("1A2"))
        Assert.Throws(Of FormatException)(Function() ADImport.GetOctetStringfromString("1G"))
    End Sub

End Class
