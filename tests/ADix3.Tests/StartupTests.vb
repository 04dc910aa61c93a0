Imports System.IO
Imports Microsoft.Win32
Imports WELVOLOR.ADixLIB
Imports Xunit

''' <summary>
''' The start behind the licence check: connection, registry settings, public items,
''' configuration file and job definition, each step called as StartADixCMD calls it.
''' </summary>
Public Class StartupTests

    <Fact>
    Public Sub LoadJobDefTakesTheDefinitionFromTheConfigurationFile()
        Dim folder As String = NewTempFolder()
        ' Three jobs are written: export x1 with attributes cn;mail, export x2 without its Scope
        ' element, and import i1 reading import.csv.
        Dim cfgFile As String = WriteConfig(folder, ExportJob("x1", folder, "cn;mail"), ExportJob("x2", folder, skip:="Scope"), ImportJob("i1", Path.Combine(folder, "import.csv")))

        ' NewRunner resets the shared settings, sets ErrorLevel to 10 and points ADixCfgFile at
        ' this file. "X" selects an export.
        Dim runner As Object = NewRunner("X", "x1", cfgFile)
        Assert.True(CallStep(runner, "LoadJobDef"))
        Dim exportJobDef As ADixExportJobDef = GetField(runner, "_ADixExportJobDef")
        Assert.Equal("x1", exportJobDef.Id)
        ' JobXml builds the name attribute as kind plus id, so x1 reads back as "ExportJobDef x1".
        Assert.Equal("ExportJobDef x1", exportJobDef.Name)
        Assert.Equal(Path.Combine(folder, "export.csv"), exportJobDef.ExpFile)
        ' JobXml escapes the single double quote as an entity, and LoadJobDef hands it back as one
        ' quote character.
        Assert.Equal("""", exportJobDef.ExpTextQual)
        ' Elements holding "True" or "False" come back as Booleans.
        Assert.True(exportJobDef.ExpGUIDPath)
        Assert.False(exportJobDef.EnabExpMT)
        Assert.Equal("(objectClass=user)", exportJobDef.QueryString)
        Assert.Equal("cn;mail", exportJobDef.Attributes)

        runner = NewRunner("I", "i1", cfgFile)
        Assert.True(CallStep(runner, "LoadJobDef"))
        Dim importJobDef As ADixImportJobDef = GetField(runner, "_ADixImportJobDef")
        Assert.Equal(Path.Combine(folder, "import.csv"), importJobDef.ImpFile)
        Assert.Equal("sAMAccountName", importJobDef.UpdKeyAttrib)
        Assert.True(importJobDef.CreateNewObj)
        Assert.False(importJobDef.ClrMember)

        ' An unknown id, an id of the other operation type and a definition lacking one element.
        Assert.False(CallStep(NewRunner("X", "unknown", cfgFile), "LoadJobDef"))
        ' x1 is stored as an ExportJobDef, so a runner asking for an import does not find it.
        Assert.False(CallStep(NewRunner("I", "x1", cfgFile), "LoadJobDef"))
        ' x2 has every element except Scope, and that one missing element is enough to make
        ' LoadJobDef return False.
        Assert.False(CallStep(NewRunner("X", "x2", cfgFile), "LoadJobDef"))
    End Sub

    <Fact>
    Public Sub VerifyADixCfgAcceptsOnlyAnADixCfgDocument()
        Dim folder As String = NewTempFolder()
        ' Four inputs are tried: a valid file, a missing file, a document with another root, and
        ' an unclosed element.
        Dim cfgFile As String = WriteConfig(folder, ExportJob("x1", folder))
        Dim otherRoot As String = Path.Combine(folder, "other.xml")
        File.WriteAllText(otherRoot, "<Settings><ADixCfg/></Settings>")
        Dim broken As String = Path.Combine(folder, "broken.xml")
        File.WriteAllText(broken, "<ADixCfg>")

        Assert.True(ADix.VerifyADixCfg(cfgFile))
        Assert.False(ADix.VerifyADixCfg(Path.Combine(folder, "missing.xml")))
        ' An ADixCfg element nested under another root is refused, so the test rests on the
        ' document's root element.
        Assert.False(ADix.VerifyADixCfg(otherRoot))
        ' A document that is not well formed yields False instead of an exception.
        Assert.False(ADix.VerifyADixCfg(broken))
    End Sub

    <Fact>
    Public Sub RegistrySettingsDecideFirstStartAndReplaceDefaults()
        Const keyPath As String = "SOFTWARE\WELVOLOR\ADix3"
        Dim keyExisted As Boolean = Registry.CurrentUser.OpenSubKey(keyPath) IsNot Nothing
        ' The Finally block deletes the whole key tree, so the test stops here rather than remove
        ' settings it did not create.
        Assert.False(keyExisted, "HKCU\" & keyPath & " already exists on this machine")
        Dim runner As Object = NewRunner()
        Try
            ' Without HKCU\SOFTWARE\WELVOLOR\ADix3, the start counts as the first one.
            Assert.True(CallStep(runner, "isADixFirstStart"))

            Using general As RegistryKey = Registry.CurrentUser.CreateSubKey(keyPath & "\General")
                general.SetValue("ADixCfgFile", "/tmp/ADixCfg.xml")
                general.SetValue("ADixStackTrace", "True")
            End Using
            Using export As RegistryKey = Registry.CurrentUser.CreateSubKey(keyPath & "\Export")
                export.SetValue("ExpDel", ",")
                ' The value 64 is stored as a DWORD and later read back into a Byte property.
                export.SetValue("RefChasingOpt", 64)
            End Using
            ' Once the key and its General and Export subkeys exist, the start is no longer the
            ' first one.
            Assert.False(CallStep(runner, "isADixFirstStart"))

            ' LoadReg copies the registry values into the shared module settings objects that the
            ' next lines read.
            ADix.LoadReg()
            Assert.Equal("/tmp/ADixCfg.xml", ADix.objADixGeneralSettings.ADixCfgFile)
            Assert.True(ADix.objADixGeneralSettings.ADixStackTrace)
            Assert.Equal(",", ADix.objADixExportSettings.ExpDel)
            Assert.Equal(CByte(64), ADix.objADixExportSettings.RefChasingOpt)
            ' Values and keys that are absent keep their defaults.
            Assert.Equal("|", ADix.objADixExportSettings.ExpMValDel)
            Assert.Equal("http://search.microsoft.com/search/results.aspx?qu=", ADix.objADixGeneralSettings.WebLookupString)
            Assert.Equal(";", ADix.objADixImportSettings.ImpDel)
        Finally
            ' Passing False lets the delete pass quietly if the key is already gone. General
            ' settings are reset here because LoadReg changed them; the other objects are reset by
            ' the next NewRunner.
            Registry.CurrentUser.DeleteSubKeyTree(keyPath, False)
            ADix.objADixGeneralSettings.ResetToDefault()
        End Try
    End Sub

    <Fact>
    Public Sub Connect2ADFailsOfflineWithoutADirectory()
        Dim runner As Object = NewRunner()
        ' With no reachable directory, Connect2AD returns False and leaves the shared connection
        ' object in its offline state.
        Assert.False(CallStep(runner, "Connect2AD"))
        Assert.False(ADix.objADixADCon.ADConState)
        Assert.Equal("Offline", ADix.objADixADCon.ADConStateText)
    End Sub

    <Fact>
    Public Sub GetAccountNameFromSIDNamesEveryone()
        ' S-1-1-0 is the well-known SID of the Everyone group, and the test asks only that some
        ' name comes back.
        Assert.NotEqual("", ADix.GetAccountNameFromSID("S-1-1-0"))
    End Sub

    <Fact>
    Public Sub GetSysInfoFillsEveryValue()
        Dim sysInfo As New ADixSysInfo
        ' GetSysInfo fills the four properties checked below.
        sysInfo.GetSysInfo()
        ' WMI is not in Mono, so here the values are the failure messages the class keeps.
        Assert.NotEqual("", sysInfo.OSName)
        Assert.NotEqual("", sysInfo.OSLanguage)
        Assert.NotEqual("", sysInfo.TotalPhysicalMemory)
        Assert.NotEqual("", sysInfo.AvailablePhysicalMemory)
    End Sub

End Class
