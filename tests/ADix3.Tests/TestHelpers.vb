Imports System.IO
Imports System.Reflection
Imports WELVOLOR.ADixLIB
Imports Xunit

' The tests share the library's module objects and ADixRunner._ErrorLevel, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches ADixRunner, a class of the program, and its private steps by reflection, the way
''' StartADixCMD calls them once the licence check has passed.
''' </summary>
Public Module TestHelpers

    Public ReadOnly RunnerType As Type = Type.GetType("WELVOLOR.ADixCMD.ADixCMD+ADixRunner, ADixCMD", True)

    ' ADixRunner._ErrorLevel, the exit code that the program returns.
    Public Property ErrorLevel As Integer
        Get
            Return CInt(RunnerType.GetField("_ErrorLevel").GetValue(Nothing))
        End Get
        Set(value As Integer)
            RunnerType.GetField("_ErrorLevel").SetValue(Nothing, value)
        End Set
    End Property

    ''' <summary>
    ''' Resets the shared settings as StartADixCMD does, and makes a runner for the given operation
    ''' type and job id that reads the configuration file cfgFile.
    ''' </summary>
    Public Function NewRunner(Optional typeOfOp As String = "", Optional jobId As String = "", Optional cfgFile As String = "") As Object
        ADix.objADixPublic.ResetToDefault()
        ADix.objADixGeneralSettings.ResetToDefault()
        ADix.objADixExportSettings.ResetToDefault()
        ADix.objADixImportSettings.ResetToDefault()
        ADix.objADixADCon.ResetToDefault()
        If cfgFile <> "" Then ADix.objADixGeneralSettings.ADixCfgFile = cfgFile
        ErrorLevel = 10
        Dim runner As Object = Activator.CreateInstance(RunnerType)
        SetField(runner, "_TypeOfOp", typeOfOp)
        SetField(runner, "_JobID", jobId)
        Return runner
    End Function

    Public Function CallStep(runner As Object, name As String) As Object
        Return RunnerType.GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(runner, Nothing)
    End Function

    Public Sub SetField(runner As Object, name As String, value As Object)
        RunnerType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(runner, value)
    End Sub

    Public Function GetField(runner As Object, name As String) As Object
        Return RunnerType.GetField(name, BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(runner)
    End Function

    ''' <summary>
    ''' A new empty folder under the system's temporary folder.
    ''' </summary>
    Public Function NewTempFolder() As String
        Dim folder As String = Path.Combine(Path.GetTempPath(), "ADix3Tests", Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        Return folder
    End Function

End Module

''' <summary>
''' Writes configuration files with job definitions, the way ADixGUI would.
''' </summary>
Public Module ConfigFiles

    Private Function JobXml(kind As String, id As String, elements As String()) As String
        Dim sb As New Text.StringBuilder
        sb.Append("<" & kind & " id=""" & id & """ name=""" & kind & " " & id & """>")
        For Each element As String In elements
            Dim parts As String() = element.Split(New Char() {"="c}, 2)
            sb.Append("<" & parts(0) & ">" & Security.SecurityElement.Escape(parts(1)) & "</" & parts(0) & ">")
        Next
        Return sb.Append("</" & kind & ">").ToString()
    End Function

    ''' <summary>
    ''' An export job writing export.csv and export.log into folder; skip names one element to
    ''' leave out.
    ''' </summary>
    Public Function ExportJob(id As String, folder As String, Optional attributes As String = "cn;mail;lastLogon;member", Optional skip As String = "") As String
        Dim elements As New List(Of String) From {
            "Description=Test export", "ExpFile=" & Path.Combine(folder, "export.csv"), "ExpLog=" & Path.Combine(folder, "export.log"),
            "ExpDel=;", "ExpMValDel=|", "ExpTextQual=""", "ExpSam=False", "ExpClass=True", "ExpPath=True", "ExpGUIDPath=True",
            "EnabExpMT=False", "BaseDN=LDAP://DC=adix,DC=test", "QueryString=(objectClass=user)", "Scope=SUBTREE",
            "IncludeDelObj=False", "RefChasingOpt=0", "Attributes=" & attributes}
        elements.RemoveAll(Function(e) skip <> "" AndAlso e.StartsWith(skip & "="))
        Return JobXml("ExportJobDef", id, elements.ToArray())
    End Function

    ''' <summary>
    ''' An import job reading importFile, keyed on sAMAccountName, logging to import.log beside it.
    ''' </summary>
    Public Function ImportJob(id As String, importFile As String) As String
        Return JobXml("ImportJobDef", id, {
            "Description=Test import", "ImpFile=" & importFile, "ImpLog=" & Path.Combine(Path.GetDirectoryName(importFile), "import.log"),
            "ImpDel=;", "ImpMValDel=|", "ImpTextQual=""", "UpdKeyAttrib=sAMAccountName", "CreateNewObj=True", "EnabNewAcc=False",
            "ImpSam=False", "ClrMemberOf=False", "ClrMember=False", "EnabImpMT=False"})
    End Function

    ''' <summary>
    ''' Writes ADixCfg.xml with the given job definitions into folder.
    ''' </summary>
    Public Function WriteConfig(folder As String, ParamArray jobs As String()) As String
        Dim cfgFile As String = Path.Combine(folder, "ADixCfg.xml")
        File.WriteAllText(cfgFile, "<?xml version=""1.0""?><ADixCfg><JobDefs>" & String.Join("", jobs) & "</JobDefs></ADixCfg>")
        Return cfgFile
    End Function

End Module
