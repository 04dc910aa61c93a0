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
    ''' type and job id.
    ''' </summary>
    Public Function NewRunner(Optional typeOfOp As String = "", Optional jobId As String = "") As Object
        ADix.objADixPublic.ResetToDefault()
        ADix.objADixGeneralSettings.ResetToDefault()
        ADix.objADixExportSettings.ResetToDefault()
        ADix.objADixImportSettings.ResetToDefault()
        ADix.objADixADCon.ResetToDefault()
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
