' Runs one Active Directory export or import job, read from an XML configuration file, and reports
' the result on the console, in a per-job log file, in the Windows Application event log and as
' the process exit code. Main creates an ADixRunner and calls StartADixCMD, which runs a fixed
' chain of startup checks; each check runs only if the one before it succeeded. ExportOp or
' ImportOp then prepares the files and data and starts a coordinating thread that runs one to four
' worker threads. Workers claim items through a shared counter under SyncLock Me, and they report
' cancellation and failure back through shared flags.
Imports WELVOLOR.ADixLIB
Imports System.DirectoryServices
Imports System.IO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' Holds the entry point and the nested runner and exception classes. All run state lives in one
''' ADixRunner instance, except the exit code, which is a shared field so Main can read it after the
''' instance method returns.
''' </summary>
Module ADixCMD

    ''' <summary>
    ''' STAThread puts the main thread in a single-threaded apartment. The worker threads the runner
    ''' starts are separate Thread objects and do not inherit this attribute.
    ''' </summary>
    <STAThread()>
    Function Main() As Integer

        Dim objADix As New ADixRunner
        Console.Title = "ADixCMDv3"
        ' With TreatControlCAsInput False, Ctrl-C raises Console.CancelKeyPress instead of
        ' arriving as a key in the input buffer. OnCancelKeyPress depends on this to turn Ctrl-C
        ' into a cancel request.
        Console.TreatControlCAsInput = False

        ' StartADixCMD does all the work and returns only after the chosen export or import has
        ' fully finished. The coordinating thread is polled to the end inside ExportOp or
        ' ImportOp.
        objADix.StartADixCMD()

        ' The value becomes the process exit code. The codes are 20 to 29 for startup failures,
        ' 40, 41 and 42 for an export that succeeded, was canceled or failed, and 50, 51 and 52
        ' for the same import outcomes. It stays 10 only if no step assigns a code.
        Return ADixRunner._ErrorLevel

    End Function

    ''' <summary>
    ''' Carries all state for one invocation: the parsed arguments, message buffers, job
    ''' definitions, operation counters, stream writers and the thread objects. The thread fields
    ''' are built when the instance is constructed, and a .NET Thread can be started only once. So
    ''' an instance can run at most one export pass and one import pass.
    ''' </summary>
    Public Class ADixRunner

        ' general variables
        Private _JobID As String = ""
        ''' <summary>
        ''' Holds "X" or "I" once ParseParameters accepts the -o argument. It stays empty otherwise.
        ''' LoadJobDef and StartADixCMD both select on its upper-case form.
        ''' </summary>
        Private _TypeOfOp As String = ""
        ''' <summary>
        ''' Set only by a "-v" third argument. True prints one descriptive line per object. False
        ''' prints a single dot per object, so progress fits on one console line.
        ''' </summary>
        Private _Verbose As Boolean = False
        ''' <summary>
        ''' The colors are captured when the runner is constructed, before the logo step changes
        ''' them. The Finally block of StartADixCMD and the parameter-error branches put them back,
        ''' so the user's console keeps its original look on every exit path.
        ''' </summary>
        Private _ConsoleForeGroundColor As ConsoleColor = Console.ForegroundColor
        Private _ConsoleBackGroundColor As ConsoleColor = Console.BackgroundColor
        Private _ConsoleLogoColor As ConsoleColor = ConsoleColor.Blue
        Private _ConsoleOutputColor As ConsoleColor = ConsoleColor.Cyan
        Private _ConsoleOKColor As ConsoleColor = ConsoleColor.Green
        Private _ConsoleWarningColor As ConsoleColor = ConsoleColor.Yellow
        Private _ConsoleErrorColor As ConsoleColor = ConsoleColor.Red
        Private _ConsoleTaskColor As ConsoleColor = ConsoleColor.White
        ''' <summary>
        ''' Scratch buffer for the current startup step only. Each step empties it with Remove(0,
        ''' Length) before use, so earlier step text is not printed again.
        ''' </summary>
        Private _ConsoleMessage As New StringBuilder
        ''' <summary>
        ''' Collects the startup transcript so that one event-log entry holds every step up to the
        ''' first failure or the success message. ExportOp and ImportOp empty it and start a new
        ''' transcript for the job itself.
        ''' </summary>
        Private _EventLogMessage As New StringBuilder
        ''' <summary>
        ''' Shared, so Main can return it after the instance method ends. It is overwritten by
        ''' whichever step finishes last, on the startup thread or on the coordinating thread.
        ''' </summary>
        Public Shared _ErrorLevel As Integer = 10

        ''' <summary>
        ''' Set by CheckLicenseData: 1021 when no matching license file exists, and 1022 when files
        ''' exist but none passes every check. StartADixCMD maps 1022 to exit code 22 and any other
        ''' value to 21.
        ''' </summary>
        Private _LicenseError As Integer = 0
        ''' <summary>
        ''' Text summary of the operation that ends up in the log file. Each step Appends its label
        ''' without a line break, and a later AppendLine("OK") completes that line. The stats
        ''' methods add the final status and counters, and the Finalize methods write the whole
        ''' buffer to the log.
        ''' </summary>
        Private _OpSum As New StringBuilder
        Private _isFinished As Boolean = False

        ' export related variables
        Private _ADixExportJobDef As New ADixExportJobDef
        ''' <summary>
        ''' Shared counters (ObjPrepared, ObjCounter, ObjExported, ObjWarnings, ObjSkipped), start
        ''' and end times, and EndReason for the export. Worker threads change the counters only
        ''' inside SyncLock Me.
        ''' </summary>
        Private _ADixExportOp As New ADixExportOp
        ''' <summary>
        ''' Search results returned by ADExport.GetExportData. Workers read them by position. The
        ''' field stays Nothing when the query step failed, and AddADExportStats uses that to report
        ''' zero prepared objects.
        ''' </summary>
        Private _SRC As SearchResultCollection
        ''' <summary>
        ''' Log writer, opened in append mode right after CreateExportLog has produced the file. All
        ''' workers share it, and each write happens under SyncLock Me. FinalizeExpLogFile closes
        ''' it.
        ''' </summary>
        Private _swExpLog As StreamWriter
        ''' <summary>
        ''' Export data writer, opened only once at least one object is to be exported. It is shared
        ''' by all workers and is closed by the coordinator after every worker has stopped.
        ''' </summary>
        Private _swExpFile As StreamWriter
        ''' <summary>
        ''' Set when GetExportData throws. Its only effect is to stop AddADExportStats from
        ''' appending the pending "OK" to the summary line.
        ''' </summary>
        Private _isExecuteQueryError As Boolean = False
        ''' <summary>
        ''' Set only by OnCancelKeyPress. Workers read it after each item and abort, and the
        ''' coordinator reads it in its polling loop to write the canceled summary.
        ''' </summary>
        Private _isExecuteExportCanceled As Boolean = False
        ''' <summary>
        ''' Set by a worker when a write to the log or the export file throws. The coordinator polls
        ''' these flags to stop the run, and AddADExportStats uses them to choose the failure text.
        ''' </summary>
        Private _isExpLogError As Boolean = False
        Private _isExpFileError As Boolean = False
        ''' <summary>
        ''' Hold the exception a worker caught before it aborted. Without them the coordinator,
        ''' running on another thread, would have no message to put into EndReason and the summary.
        ''' </summary>
        Private _exExpFile As Exception
        Private _exExpLog As Exception
        ''' <summary>
        ''' _ExportOp runs StartADExport as the coordinator. The four data threads all run
        ''' ExportThread and compete for items. Threads that are never started report IsAlive as
        ''' False, so the coordinator's loop also works when only the first worker runs.
        ''' </summary>
        Private _ExportOp As New System.Threading.Thread(AddressOf StartADExport)
        Private _ExportData1 As New System.Threading.Thread(AddressOf ExportThread)
        Private _ExportData2 As New System.Threading.Thread(AddressOf ExportThread)
        Private _ExportData3 As New System.Threading.Thread(AddressOf ExportThread)
        Private _ExportData4 As New System.Threading.Thread(AddressOf ExportThread)

        ' import related variables
        Private _ADixImportJobDef As New ADixImportJobDef
        ''' <summary>
        ''' Header column positions (HPos_*), counters, object class definitions and times for the
        ''' import. ImportOp replaces the whole object with the one that ValidateImportFile returns.
        ''' </summary>
        Private _ADixImportOp As New ADixImportOp
        ''' <summary>
        ''' Data lines from ADImport.GetImportData, read by position. The same string elements are
        ''' passed to ImportData and stored in _DelayedObjects when an object has to wait.
        ''' </summary>
        Private _ImportData As ArrayList
        ''' <summary>
        ''' Data lines whose first import attempt returned "DELAYED". Workers add to it under
        ''' SyncLock Me. ProcessDelayedObjectsThread then drains it, and StartADImport logs whatever
        ''' remains as skipped.
        ''' </summary>
        Private _DelayedObjects As New ArrayList

        ''' <summary>
        ''' Import log writer, opened in append mode after CreateImportLog. Workers write to it
        ''' under SyncLock Me, and FinalizeImpLogFile closes it.
        ''' </summary>
        Private _swImpLog As StreamWriter
        Private _swImpFile As StreamWriter
        ''' <summary>
        ''' Set only when validation of the import file fails. It stops AddADImportStats from
        ''' appending the pending "OK".
        ''' </summary>
        Private _isGetImportDataError As Boolean = False
        Private _isExecuteImportCanceled As Boolean = False
        ''' <summary>
        ''' The only import failure the coordinator watches for. A worker sets it, together with
        ''' _exImpLog, when a log write throws.
        ''' </summary>
        Private _isImpLogError As Boolean = False
        Private _isProcessingDelayedObjects As Boolean = False
        Private _exImpLog As Exception
        ''' <summary>
        ''' _ImportOp runs StartADImport as the coordinator, and the four data threads run
        ''' ImportThread.
        ''' </summary>
        Private _ImportOp As New System.Threading.Thread(AddressOf StartADImport)
        Private _ImportData1 As New System.Threading.Thread(AddressOf ImportThread)
        Private _ImportData2 As New System.Threading.Thread(AddressOf ImportThread)
        Private _ImportData3 As New System.Threading.Thread(AddressOf ImportThread)
        Private _ImportData4 As New System.Threading.Thread(AddressOf ImportThread)
        ''' <summary>
        ''' A single thread that retries delayed objects one at a time. It starts only after every
        ''' import worker has ended, so its counter updates face no other writer.
        ''' </summary>
        Private _ProcessDelayedObjects As New System.Threading.Thread(AddressOf ProcessDelayedObjectsThread)

        ' ADixCMD routine
        Public Sub StartADixCMD()

            ' general variables
            Dim intReturn As Integer = 0
            ' Each step below runs only while boolReturn is True. The first step that fails prints
            ' a red message, writes the transcript as an error event with ID 102x and sets exit
            ' code 2x. The order matters: the registry must be loaded before the configuration
            ' path is read and verified. The job definition is read from that verified file using
            ' the type and ID parsed from the arguments. Any unexpected exception lands in the
            ' Catch block and produces event 1020 and exit code 20.
            Dim strCommand As String = ""
            Dim boolReturn As Boolean = True

            Try

                ' initializing public variables
                ADix.objADixPublic.ResetToDefault()

                ' initializing general settings variables
                ADix.objADixGeneralSettings.ResetToDefault()

                ' initializing export settings variables
                ADix.objADixExportSettings.ResetToDefault()

                ' initializing import settings variables
                ADix.objADixImportSettings.ResetToDefault()

                ' initializing connection state variables
                ADix.objADixADCon.ResetToDefault()

                ' initializing export operation variables
                _ADixExportOp.ResetToDefault()
                ' Start times are taken here, during startup. The duration in the operation
                ' summary therefore also covers license, connection and configuration checks.
                ' ImportOp later replaces _ADixImportOp, so the import start time survives only if
                ' ValidateImportFile supplies it.
                _ADixExportOp.ExportStartTime = DateTime.Now

                ' initializing import operation variables
                _ADixImportOp.ResetToDefault()
                _ADixImportOp.ImportStartTime = DateTime.Now

                ' displaying logo
                _ConsoleMessage.AppendLine("WELVOLOR ADix - Active Directory(R) Import/Export Tool")
                _ConsoleMessage.AppendLine(My.Application.Info.AssemblyName & " v" & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Build & "." & My.Application.Info.Version.Revision)
                _ConsoleMessage.AppendLine(My.Application.Info.Copyright & vbNewLine)

                ' The header is copied into the event-log transcript before the console buffer is
                ' reused. This way every event entry begins with the same product and version
                ' lines.
                _EventLogMessage.Append(_ConsoleMessage)

                Console.ForegroundColor = _ConsoleLogoColor
                Console.BackgroundColor = ConsoleColor.Black
                ' Clear runs after the background is set to black, so the whole window is
                ' repainted black, not only the text written afterwards.
                Console.Clear()
                Console.WriteLine(_ConsoleMessage.ToString)
                Console.ForegroundColor = _ConsoleOutputColor

                ' writing command line arguments
                Dim k As Byte = 0

                ' Joins the arguments with a trailing space, for display and for the event log
                ' only. ParseParameters reads the arguments separately, and quotes the shell
                ' removed are not restored here.
                If My.Application.CommandLineArgs.Count > 0 Then
                    For k = 0 To My.Application.CommandLineArgs.Count - 1
                        strCommand &= My.Application.CommandLineArgs(k) & " "
                    Next
                End If

                Console.WriteLine("Command: ADixCMD.exe " & strCommand)
                _EventLogMessage.AppendLine("Command: ADixCMD.exe " & strCommand)

                ' setting license status
                Console.ForegroundColor = _ConsoleTaskColor
                Console.WriteLine(" Determining License status - please wait...")

                _EventLogMessage.AppendLine(" License status:")

                ' CheckLicenseData returns False for a missing or invalid license. Any exception
                ' it throws skips the remaining steps and reaches the outer Catch.
                If Not CheckLicenseData() Then

                    Console.ForegroundColor = _ConsoleErrorColor
                    ' A value of 1022 means license files were found but rejected, which gives
                    ' exit code 22. Anything else, in practice 1021 for no file, gives exit code
                    ' 21.
                    Select Case _LicenseError
                        Case 1022
                            Console.WriteLine("  Inavlid license data or eval period is over.")
                            _EventLogMessage.AppendLine("  Inavlid license data or eval period is over.")
                            _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1022")
                            _ErrorLevel = 22
                        Case Else
                            Console.WriteLine("  No valid license file available.")
                            _EventLogMessage.AppendLine("  No valid license file available.")
                            _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1021")
                            _ErrorLevel = 21
                    End Select

                    boolReturn = False

                Else

                    Console.ForegroundColor = _ConsoleOKColor
                    ' A positive number of remaining trial days is the only thing that selects the
                    ' trial message. Any other valid license is reported as activated.
                    If ADix.objADixLicense.TrialDaysLeft > 0 Then
                        ADix.objADixPublic.ProductLicenseState = "Trial License. " & ADix.objADixLicense.TrialDaysLeft & " day(s) left for evaluation."
                        Console.WriteLine("  " & ADix.objADixPublic.ProductLicenseState)
                        _EventLogMessage.AppendLine("  " & ADix.objADixPublic.ProductLicenseState)
                    Else
                        ADix.objADixPublic.ProductLicenseState = "License activated."
                        Console.WriteLine("  " & ADix.objADixPublic.ProductLicenseState)
                        _EventLogMessage.AppendLine("  " & ADix.objADixPublic.ProductLicenseState)
                    End If
                    boolReturn = True

                End If

                ' checking command line parameters for consistency
                If boolReturn Then
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Parsing parameters - please wait...")
                    _EventLogMessage.AppendLine(" Parameters:")

                    ' Empties the shared console buffer so that the error text built below holds
                    ' only this step's message.
                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' checking command line parameters for consistency
                    intReturn = ParseParameters()

                    ' ParseParameters returns 0 for valid arguments, 1 for fewer than two
                    ' arguments and 2 for a bad option or value. It returns 3 when an exception
                    ' occurred, and that value falls into Case Else.
                    Select Case intReturn
                        Case 0
                            boolReturn = True
                        Case 1
                            _ConsoleMessage.AppendLine("  Wrong number of parameters submitted!" & vbNewLine)
                            Console.ForegroundColor = _ConsoleErrorColor
                            Console.WriteLine(_ConsoleMessage.ToString)
                            ' On every parameter error the usage text follows the message. The
                            ' colors are restored at once, although the Finally block restores
                            ' them again later.
                            ShowUsage()
                            Console.ForegroundColor = _ConsoleForeGroundColor
                            Console.BackgroundColor = _ConsoleBackGroundColor
                            _EventLogMessage.AppendLine("  Wrong number of parameters submitted!")
                            _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1023")
                            boolReturn = False
                            _ErrorLevel = 23
                        Case 2
                            _ConsoleMessage.AppendLine("  Invalid parameters submitted!" & vbNewLine)
                            Console.ForegroundColor = _ConsoleErrorColor
                            Console.WriteLine(_ConsoleMessage.ToString)
                            ShowUsage()
                            Console.ForegroundColor = _ConsoleForeGroundColor
                            Console.BackgroundColor = _ConsoleBackGroundColor
                            _EventLogMessage.AppendLine("  Invalid parameters submitted!")
                            _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1024")
                            boolReturn = False
                            _ErrorLevel = 24
                        Case Else
                            _ConsoleMessage.AppendLine("  An unknown error has occurred during parameter parsing!" & vbNewLine)
                            Console.ForegroundColor = _ConsoleErrorColor
                            Console.WriteLine(_ConsoleMessage.ToString)
                            ShowUsage()
                            Console.ForegroundColor = _ConsoleForeGroundColor
                            Console.BackgroundColor = _ConsoleBackGroundColor
                            _EventLogMessage.AppendLine("  An unknown error has occurred during parameter parsing!")
                            _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1020")
                            boolReturn = False
                            _ErrorLevel = 20
                    End Select

                End If

                If boolReturn Then
                    ' connecting to active directory
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Connecting to Active Directory - please wait...")
                    _EventLogMessage.AppendLine(" Active Directory Connection:")

                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' Connect2AD also stores the online or offline state and the logon server in
                    ' the shared connection object. Later steps need the RootDSE data it loads.
                    If Connect2AD() Then

                        Console.ForegroundColor = _ConsoleOKColor
                        _ConsoleMessage.AppendLine("  Connection to Active Directory successfully established.")
                        ' The identity printed is the Windows account of the running process,
                        ' which is the account every directory operation below uses.
                        _ConsoleMessage.AppendLine("  User account: " & System.Security.Principal.WindowsIdentity.GetCurrent.Name)
                        Console.Write(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Connection to Active Directory successfully established.")
                        _EventLogMessage.AppendLine("  User account: " & System.Security.Principal.WindowsIdentity.GetCurrent.Name)
                        boolReturn = True

                    Else

                        Console.ForegroundColor = _ConsoleErrorColor
                        _ConsoleMessage.AppendLine("  Connection to Active Directory could not be established.")
                        Console.WriteLine(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Connection to Active Directory could not be established.")
                        _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1025")
                        boolReturn = False
                        _ErrorLevel = 25

                    End If

                End If

                If boolReturn Then
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Loading registry settings - please wait...")
                    _EventLogMessage.AppendLine(" Registry settings:")

                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' Loading registry settings
                    If isADixFirstStart() Then

                        Console.ForegroundColor = _ConsoleErrorColor
                        _ConsoleMessage.AppendLine("  Registry settings could not be loaded, because ADixGUI was not started before ADixCMD.")
                        _ConsoleMessage.AppendLine("  Please start ADixGUI (using the current user account) before your are running ADixCMD.")
                        Console.WriteLine(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Registry settings could not be loaded, because ADixGUI was not started before ADixCMD for the current user account.")
                        _EventLogMessage.AppendLine("  Please start ADixGUI (using the current user account) before your are running ADixCMD.")
                        _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1026")
                        boolReturn = False
                        _ErrorLevel = 26

                    Else

                        ' LoadReg runs only after the ADixCfgFile value is known to exist for the
                        ' current user.
                        ADix.LoadReg()
                        Console.ForegroundColor = _ConsoleOKColor
                        _ConsoleMessage.AppendLine("  Registry settings successfully loaded.")
                        Console.Write(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Registry settings successfully loaded.")
                        boolReturn = True

                    End If

                End If

                ' setting public items
                If boolReturn Then
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Setting public items - please wait...")
                    _EventLogMessage.AppendLine(" Public items:")

                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' Setting public items
                    If GetPublicItems() Then

                        Console.ForegroundColor = _ConsoleOKColor
                        _ConsoleMessage.AppendLine("  Public items successfully set.")
                        Console.Write(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Public items successfully set.")
                        boolReturn = True

                    Else

                        Console.ForegroundColor = _ConsoleErrorColor
                        _ConsoleMessage.AppendLine("  Some or all public items could not be set.")
                        Console.WriteLine(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Some or all public items could not be set.")
                        _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1027")
                        boolReturn = False
                        _ErrorLevel = 27

                    End If

                End If

                If boolReturn Then
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Verifying configuration file - please wait...")
                    _EventLogMessage.AppendLine(" Configuration file:")

                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' Verifying XML configuration file
                    If ADix.VerifyADixCfg(ADix.objADixGeneralSettings.ADixCfgFile) Then

                        Console.ForegroundColor = _ConsoleOKColor
                        _ConsoleMessage.AppendLine("  Configuration file successfully verified.")
                        _ConsoleMessage.AppendLine("  ADixCfg file: " & ADix.objADixGeneralSettings.ADixCfgFile)
                        Console.Write(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Configuration file successfully verified.")
                        _EventLogMessage.AppendLine("  ADixCfg file: " & ADix.objADixGeneralSettings.ADixCfgFile)
                        boolReturn = True

                    Else

                        Console.ForegroundColor = _ConsoleErrorColor
                        _ConsoleMessage.AppendLine("  Configuration file could not be verified.")
                        _ConsoleMessage.AppendLine("  ADixCfg file: " & ADix.objADixGeneralSettings.ADixCfgFile)
                        Console.WriteLine(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Configuration file could not be verified.")
                        _EventLogMessage.AppendLine("  ADixCfg file: " & ADix.objADixGeneralSettings.ADixCfgFile)
                        _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1028")
                        boolReturn = False
                        _ErrorLevel = 28

                    End If

                End If

                If boolReturn Then
                    Console.ForegroundColor = _ConsoleTaskColor
                    Console.WriteLine(" Loading job definition - please wait...")
                    _EventLogMessage.AppendLine(" Job definition:")

                    If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)

                    ' load ADix configuration from XML file
                    If LoadJobDef() Then

                        Console.ForegroundColor = _ConsoleOKColor
                        _ConsoleMessage.AppendLine("  Job definition successfully loaded.")
                        _EventLogMessage.AppendLine("  Job definition successfully loaded.")
                        ' Only the job definition that matches the operation type was filled, so
                        ' the name is read from that object.
                        Select Case _TypeOfOp.ToUpper
                            Case "X"
                                _ConsoleMessage.AppendLine("  Job definition id:   " & _JobID & " (" & _TypeOfOp & ")")
                                _ConsoleMessage.AppendLine("  Job definition name: " & _ADixExportJobDef.Name)
                                _EventLogMessage.AppendLine("  Job definition id:   " & _JobID & " (" & _TypeOfOp & ")")
                                _EventLogMessage.AppendLine("  Job definition name: " & _ADixExportJobDef.Name)
                            Case "I"
                                _ConsoleMessage.AppendLine("  Job definition id:   " & _JobID & " (" & _TypeOfOp & ")")
                                _ConsoleMessage.AppendLine("  Job definition name: " & _ADixImportJobDef.Name)
                                _EventLogMessage.AppendLine("  Job definition id:   " & _JobID & " (" & _TypeOfOp & ")")
                                _EventLogMessage.AppendLine("  Job definition name: " & _ADixImportJobDef.Name)
                        End Select
                        Console.Write(_ConsoleMessage.ToString)
                        boolReturn = True

                    Else

                        Console.ForegroundColor = _ConsoleErrorColor
                        _ConsoleMessage.AppendLine("  Job definition could not be loaded.")
                        _ConsoleMessage.AppendLine("  Job definition id: " & _JobID & " (" & _TypeOfOp & ")")
                        Console.Write(_ConsoleMessage.ToString)

                        _EventLogMessage.AppendLine("  Job definition could not be loaded.")
                        _EventLogMessage.AppendLine("  Job definition id: " & _JobID & " (" & _TypeOfOp & ")")
                        _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1029")
                        boolReturn = False
                        _ErrorLevel = 29

                    End If

                End If

                If boolReturn Then
                    Console.ForegroundColor = _ConsoleOutputColor
                    Console.WriteLine("ADixCMD environment has been successfully initialized!")
                    _EventLogMessage.AppendLine("ADixCMD environment has been successfully initialized!")

                    ' The successful startup is recorded as one Information event, ID 1010, that
                    ' carries the whole transcript.
                    ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Information, "Application", "1010")
                End If

                ' check operation type (export or import)
                If boolReturn Then
                    ' Only "X" or "I" can reach this point, because ParseParameters rejects every
                    ' other operation value. Both calls run to completion before StartADixCMD
                    ' returns.
                    Select Case _TypeOfOp.ToUpper
                        Case "X"
                            ExportOp()
                        Case "I"
                            ImportOp()
                    End Select

                End If

            Catch ex As Exception

                ' Catches anything thrown by the steps above, including exceptions that
                ' CheckLicenseData rethrows. The message is appended to whatever transcript was
                ' collected so far.
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine("  Error: " & ex.Message)
                _EventLogMessage.AppendLine("Error: " & ex.Message)
                _EventLogMessage.AppendLine("Error while starting ADixCMD.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1020")
                _ErrorLevel = 20

            Finally

                ' Runs on every path, including after a job has run. It returns the console to the
                ' colors captured when the runner was constructed.
                Console.ForegroundColor = _ConsoleForeGroundColor
                Console.BackgroundColor = _ConsoleBackGroundColor

            End Try

        End Sub

        ' ADixCMD environment functions
        Private Function ParseParameters() As Integer

            ' Accepts "-o:<x|i> -j:<id> [-v]" in that fixed order, with case-insensitive option
            ' names. For example, "-o:X" "-j:abc" "-v" sets _TypeOfOp "X", _JobID "abc" and
            ' _Verbose True, and returns 0. A single argument returns 1. "-o:y" returns 2. "-j"
            ' without a colon leaves a one-element array, and reading element 1 throws, so the
            ' result is 3. For "-j:a:b" only "a" is kept. The function keeps checking after a
            ' failure, so it can print the operation lines even when it returns 2.
            ParseParameters = 0
            Dim arrOp As Array
            Dim arrJob As Array

            Try

                If My.Application.CommandLineArgs.Count >= 2 Then

                    ' split first parameter
                    ' check if value of the first item (option) = "-O" (Option); if not, return 2; if yes
                    ' check if second item (value) of first array contains a valid value ("X" or "I"); if no, return 2
                    arrOp = Split(My.Application.CommandLineArgs.Item(0), ":")
                    ' Split on ":" gives, for "-o:x", the parts "-o" and "x". The option name is
                    ' compared in upper case, so "-o" and "-O" are both accepted.
                    If UCase(arrOp(0)) <> "-O" Then
                        ParseParameters = 2
                    Else
                        ' Both branches compare in upper case, so "x" and "X" select export, and
                        ' "i" and "I" select import.
                        If arrOp(1).ToString.ToUpper = "X" Then
                            _TypeOfOp = "X"
                        ElseIf UCase(arrOp(1)) = "I" Then
                            _TypeOfOp = "I"
                        Else
                            ParseParameters = 2
                        End If
                    End If

                    ' split second parameter
                    ' check if value of the second item (option) = "-J" (JobID); if not, return 2
                    ' check if second item (value) of second array contains a value; if no, return 2; if yes, set _JobID
                    arrJob = Split(My.Application.CommandLineArgs.Item(1), ":")
                    ' The second argument must be the job option. An argument such as "-v" in this
                    ' position returns 2.
                    If arrJob(0).ToString.ToUpper() <> "-J" Then
                        ParseParameters = 2
                    Else
                        ' Only empty text is rejected here. The ID is stored as typed, without
                        ' trimming or case change, and must match the id attribute of the job in
                        ' the configuration file.
                        If arrJob(1).ToString.ToUpper <> "" Then
                            Console.ForegroundColor = _ConsoleOKColor
                            ' The ID is accepted only when the operation type was valid. If the -o
                            ' value was bad, _TypeOfOp is still empty and the result stays 2.
                            If _TypeOfOp = "X" Then
                                _JobID = arrJob(1)
                                Console.WriteLine("  Type of operation: ADExport")
                                Console.WriteLine("  Job definition id: " & arrJob(1))
                                _EventLogMessage.AppendLine("  Type of operation: ADExport")
                                _EventLogMessage.AppendLine("  Job definition id:    " & arrJob(1))
                            Else
                                If _TypeOfOp = "I" Then
                                    _JobID = arrJob(1)
                                    Console.WriteLine("  Type of operation: ADImport")
                                    Console.WriteLine("  Job definition id: " & arrJob(1))
                                    _EventLogMessage.AppendLine("  Type of operation: ADImport")
                                    _EventLogMessage.AppendLine("  Job definition id:    " & arrJob(1))
                                Else
                                    ParseParameters = 2
                                End If
                            End If
                        Else
                            ParseParameters = 2
                        End If
                    End If

                    ' evaluate if third parameter "-V" (Verbose output) is set; if not, ignore; if yes, _Verbose is set to TRUE
                    If My.Application.CommandLineArgs.Count = 3 Then
                        If My.Application.CommandLineArgs.Item(2).ToUpper = "-V" Then
                            _Verbose = True
                        End If
                    End If

                Else
                    ' Fewer than two arguments gives 1, which makes the caller print "Wrong number
                    ' of parameters".
                    ParseParameters = 1
                End If

            Catch ex As Exception
                ' Covers index errors from a missing colon and any other exception. The caller
                ' reports this as an unknown parsing error with exit code 20.
                ParseParameters = 3
            End Try

        End Function

        ''' <summary>
        ''' Prints the fixed usage text in white. The caller restores the original colors
        ''' afterwards.
        ''' </summary>
        Private Sub ShowUsage()

            Console.ForegroundColor = ConsoleColor.White
            Console.WriteLine(" ADixCMD usage: ADixCMD -o:<TypeofOperation> -j:<job definition id> [-v]")
            Console.WriteLine("")
            Console.WriteLine(" ADixCMD parameters:")
            Console.WriteLine("  -o:<TypeOfOperation> -> x=eXport, i=Import")
            Console.WriteLine("  -j:<job id>          -> ID of the job definition to execute")
            Console.WriteLine("  -v                   -> verbose output (optional)")
            Console.WriteLine("")
            Console.WriteLine(" Example: ADixCMD -o:x -j:""3b5567f2-43ca-459f-9f36-95231e3f55a0""")
            Console.WriteLine("")

        End Sub

        ''' <summary>
        ''' Looks for license files in the license directory and checks production licenses first,
        ''' newest to oldest. Only if none passes does it check trial licenses the same way. A
        ''' production file must pass its checksum and match the product name and major version. A
        ''' trial file must also match a machine registry value and have a valid number of days
        ''' left. It returns True on the first file that passes every check. Exceptions are rethrown
        ''' and never turned into False.
        ''' </summary>
        Private Function CheckLicenseData() As Boolean
            ' Source: https://msdn.microsoft.com/de-de/library/d183dd4x(vs.90).aspx

            ' variable declaration
            Dim slTrialLicense As New SortedList
            Dim slLicense As New SortedList
            ' If the license directory does not exist, GetFiles throws DirectoryNotFoundException.
            ' That exception is rethrown and ends startup with exit code 20.
            Dim diLicenseDir As New System.IO.DirectoryInfo(ADix.objADixPublic.LicensePath)
            Dim fiLicenseFile As System.IO.FileInfo
            Dim boolLicense As Boolean = False

            Try

                ' retrieving all license files with the extension .lic, adding LastWriteTime and filename to both SortedLists depending on the file name
                For Each fiLicenseFile In diLicenseDir.GetFiles("ADix3-*.lic", IO.SearchOption.TopDirectoryOnly)
                    ' The test is case-insensitive: any name containing "ADIX3-TRIAL" goes to the
                    ' trial list, and every other match goes to the production list.
                    If fiLicenseFile.Name.ToUpper.Contains("ADIX3-TRIAL") Then
                        slTrialLicense.Add(fiLicenseFile.LastWriteTimeUtc, fiLicenseFile.Name)
                    Else
                        slLicense.Add(fiLicenseFile.LastWriteTimeUtc, fiLicenseFile.Name)
                    End If
                Next

                ' setting file variable with the most current license file if available
                If slLicense.Count > 0 Then
                    ADix.objADixPublic.ProductLicenseFile = slLicense.GetByIndex(slLicense.Count - 1).ToString
                ElseIf slTrialLicense.Count > 0 Then
                    ADix.objADixPublic.ProductLicenseFile = slTrialLicense.GetByIndex(slTrialLicense.Count - 1).ToString
                Else
                    ADix.objADixPublic.ProductLicenseFile = ""
                End If

                ' verifying if a license file is available
                If ADix.objADixPublic.ProductLicenseFile = "" Then

                    ' no license file available
                    boolLicense = False
                    _LicenseError = 1021

                Else

                    ' With intLicenseCount from 1 upward, the index Count - intLicenseCount walks
                    ' from newest to oldest. With 3 files it reads indexes 2, 1 and 0. When only
                    ' trial files exist the range is 1 To 0, so this loop does not run.
                    ' ProductLicenseFile ends as the last file that was tried.
                    For intLicenseCount As Byte = 1 To slLicense.Count

                        ' updating license file information
                        ADix.objADixPublic.ProductLicenseFile = slLicense.GetByIndex(slLicense.Count - intLicenseCount).ToString

                        ' read license file and verify checksum
                        If ADix.objADixLicense.CheckUserLicenseFile(diLicenseDir.FullName & "\" & ADix.objADixPublic.ProductLicenseFile) Then

                            ' checking software name
                            If ADix.objADixLicense.LicenseProductName <> ADix.objADixPublic.ProductShortName Then
                                boolLicense = False
                                Continue For
                            End If

                            ' checking software version
                            If ADix.objADixLicense.LicenseProductVersion <> ADix.objADixPublic.ProductMajorVersion Then
                                boolLicense = False
                                Continue For
                            End If

                            ' reaching this point all needed checks to verify the license are done
                            boolLicense = True
                            Exit For

                        Else
                            ' wrong checksum in license file
                            boolLicense = False
                            Continue For
                        End If

                    Next intLicenseCount

                    ' no production license data available
                    If boolLicense = False Then

                        ' Runs only when no production file passed. It checks trial files newest
                        ' first, exactly like the production loop.
                        For intTrialCount As Byte = 1 To slTrialLicense.Count

                            ' updating license file information
                            ADix.objADixPublic.ProductLicenseFile = slTrialLicense.GetByIndex(slTrialLicense.Count - intTrialCount).ToString

                            ' read license file and verify checksum
                            If ADix.objADixLicense.CheckTrialLicenseFile(diLicenseDir.FullName & "\" & ADix.objADixPublic.ProductLicenseFile) Then

                                ' checking license GUID
                                If UCase(ADix.ConvertHexStringGUIDToStringGUID(My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\CLSID\{E9695F8B-B186-4a08-8014-4F01ED7A6C40}", "LID", ""))) <> UCase(ADix.objADixLicense.LicenseGUID) And UCase(ADix.ConvertHexStringGUIDToStringGUID(My.Computer.Registry.GetValue("HKEY_CLASSES_ROOT\Wow6432Node\CLSID\{E9695F8B-B186-4a08-8014-4F01ED7A6C40}", "LID", ""))) <> UCase(ADix.objADixLicense.LicenseGUID) Then
                                    boolLicense = False
                                    Continue For
                                End If

                                ' checking software name
                                If ADix.objADixLicense.LicenseProductName <> ADix.objADixPublic.ProductShortName Then
                                    boolLicense = False
                                    Continue For
                                End If

                                ' checking software version
                                If ADix.objADixLicense.LicenseProductVersion <> ADix.objADixPublic.ProductMajorVersion Then
                                    boolLicense = False
                                    Continue For
                                End If

                                ' verifies if the current trial phase is valid
                                If ADix.objADixLicense.TrialDaysLeft <= 0 Or ADix.objADixLicense.TrialDaysLeft > Split(ADix.objADixLicense.LicenseID, "-").GetValue(4) Then
                                    boolLicense = False
                                    Continue For
                                End If

                                ' reaching this point all needed checks to verify the license are done
                                boolLicense = True
                                Exit For

                            Else
                                ' wrong checksum in license file
                                boolLicense = False
                                Continue For
                            End If

                        Next intTrialCount

                    End If

                    ' Files existed but none passed, so the caller reports an invalid license or
                    ' an expired evaluation.
                    If boolLicense = False Then
                        _LicenseError = 1022
                    End If

                End If

            Catch ex As Exception
                ' The new exception keeps the original message and inner exception but not the
                ' original type. StartADixCMD's Catch prints that message and sets exit code 20.
                Throw New Exception(ex.Message, ex.InnerException)
            Finally
                ' Sets the return value on every path. It matters only when the Try completes,
                ' because a rethrown exception leaves the function without a result.
                CheckLicenseData = boolLicense
            End Try

        End Function

        ''' <summary>
        ''' Loads the RootDSE data and treats an empty dnsHostName as no connection. The online or
        ''' offline state, the logon server and the current user are stored in the shared connection
        ''' object, which later code reads. Any exception also gives False and the offline state.
        ''' Exit Function returns the function's own value, which is still False at that point.
        ''' </summary>
        Private Function Connect2AD() As Boolean

            Dim boolReturn As Boolean = False

            Try

                ADix.objADixADRootDSE.GetRootDSEData()

                If ADix.objADixADRootDSE.dnsHostName = "" Then
                    ADix.objADixADCon.ADConState = False
                    ADix.objADixADCon.ADConStateText = "Offline"
                    ADix.objADixADCon.CurrentUser = System.Security.Principal.WindowsIdentity.GetCurrent.Name
                    boolReturn = False
                    Exit Function
                Else
                    ADix.objADixADCon.ADConState = True
                    ADix.objADixADCon.ADConStateText = "Online"
                    ADix.objADixADCon.LogonServer = ADix.objADixADRootDSE.dnsHostName
                    ADix.objADixADCon.CurrentUser = System.Security.Principal.WindowsIdentity.GetCurrent.Name
                    boolReturn = True
                End If

            Catch ex As Exception
                boolReturn = False
                ADix.objADixADCon.ADConState = False
                ADix.objADixADCon.ADConStateText = "Offline"
            End Try

            Return boolReturn

        End Function

        ''' <summary>
        ''' Returns True, and so blocks the run, unless the per-user General subkey exists and has
        ''' an ADixCfgFile value. When the subkey is missing, OpenSubKey returns Nothing and
        ''' GetValue throws NullReferenceException, which the Catch turns into True. A Using block
        ''' on Nothing skips disposal, so only GetValue throws.
        ''' </summary>
        Private Function isADixFirstStart() As Boolean

            ' general variables
            isADixFirstStart = True

            Try
                ' Reading the first ADix Reg Entry (ADixCfgFile) - if this value does not exist -> first time ADixCMD is executed for the current user
                Using keys As RegistryKey = My.Computer.Registry.CurrentUser.OpenSubKey("SOFTWARE\WELVOLOR\ADix3\General")
                    If keys.GetValue("ADixCfgFile") Is Nothing Then
                        isADixFirstStart = True
                    Else
                        isADixFirstStart = False
                    End If
                End Using

            Catch ex As Exception
                isADixFirstStart = True
                ADix.objADixExportSettings.BaseDN = "LDAP://" & ADix.objADixADRootDSE.defaultNamingContext
            End Try

        End Function

        ''' <summary>
        ''' Resolves two well-known SIDs to account names and collects the DNS host names of all
        ''' domain controllers into the shared public object. Each domain controller has an nTDSDSA
        ''' object in the configuration partition, and its parent server object holds dNSHostName.
        ''' So the method searches for nTDSDSA objects and reads the attribute from their parents.
        ''' It returns True only when the whole search completes. Any exception gives False, which
        ''' ends startup with exit code 27.
        ''' </summary>
        Private Function GetPublicItems() As Boolean

            ' variable declaration
            Dim drResult As DirectoryEntry
            Dim boolReturn As Boolean
            Dim intDNSHostNamesCounter As Integer = 0

            Try

                ' getting group ids for SID's defined in security policy - (well known sids are linked to OS versions etc. https://msdn.microsoft.com/de-de/library/cc980032.aspx
                ADix.objADixPublic.AccEVERYONE = ADix.GetAccountNameFromSID("S-1-1-0")
                ADix.objADixPublic.AccSELF = ADix.GetAccountNameFromSID("S-1-5-10")

                ' getting a list of all DC's and save it in the array DCdNSHostNames
                Using drConfigNamingContext As New DirectoryEntry("LDAP://" & ADix.objADixADRootDSE.configurationNamingContext)
                    Using dsrConfigNamingContext As New DirectorySearcher(drConfigNamingContext)

                        boolReturn = False

                        dsrConfigNamingContext.SearchRoot = drConfigNamingContext
                        dsrConfigNamingContext.Filter = "(objectClass=nTDSDSA)"
                        dsrConfigNamingContext.SearchScope = SearchScope.Subtree
                        Using srcDCList As SearchResultCollection = dsrConfigNamingContext.FindAll
                            ' The array is sized from the result count. With zero results the
                            ' upper bound is -1, which gives an empty array, and the method still
                            ' returns True.
                            Dim arrDNSHostNames(srcDCList.Count - 1) As String

                            For Each srResult As SearchResult In srcDCList
                                ' The parent entry is taken before the child entry is disposed.
                                ' RefreshCache loads only dNSHostName, and the parent is disposed
                                ' once the value has been copied.
                                Using drEntry As DirectoryEntry = srResult.GetDirectoryEntry
                                    drResult = drEntry.Parent
                                End Using
                                drResult.RefreshCache(New String() {"dNSHostName"})
                                arrDNSHostNames(intDNSHostNamesCounter) = drResult.Properties("dNSHostName").Value
                                drResult.Dispose()
                                intDNSHostNamesCounter += 1
                            Next

                            ADix.objADixPublic.DCdNSHostNames = arrDNSHostNames
                            boolReturn = True
                        End Using

                    End Using
                End Using

            Catch ex As Exception
                ' Any failure leaves the previous DCdNSHostNames value in place and returns False.
                boolReturn = False
            Finally
                GetPublicItems = boolReturn
            End Try

        End Function

        ''' <summary>
        ''' Reads the job definition for _TypeOfOp and _JobID from the configuration file into the
        ''' matching job definition object. GetXMLItemObject returns a status at index 0, the job
        ''' name at index 1 and then the requested child values in the order asked for. So the
        ''' export property at position n in the list lands at index n + 2. The method returns True
        ''' only when that status is "1". A lookup failure or a failed assignment returns False, and
        ''' StartADixCMD turns that into exit code 29.
        ''' </summary>
        Private Function LoadJobDef() As Boolean

            ' variable declaration
            Dim alADixProperties As ArrayList
            Dim alADixPropertiesValues As New ArrayList
            Dim boolReturn As Boolean = False

            Try

                Select Case _TypeOfOp.ToUpper
                    Case "X"
                        ' There are 17 child element names, which come back at indexes 2 to 18. A
                        ' property added here must also get an assignment, and every assignment
                        ' after the new name moves up one index.
                        alADixProperties = New ArrayList({"Description", "ExpFile", "ExpLog", "ExpDel", "ExpMValDel", "ExpTextQual", "ExpSam", "ExpClass", "ExpPath", "ExpGUIDPath", "EnabExpMT", "BaseDN", "QueryString", "Scope", "IncludeDelObj", "RefChasingOpt", "Attributes"})
                        alADixPropertiesValues = GetXMLItemObject("descendant::ExportJobDef[@id='" & _JobID & "']", alADixProperties)

                        ' The status is 1 only when the job node and every listed child element
                        ' were found. A partial list comes back with status 0 and is ignored.
                        If alADixPropertiesValues(0) = "1" Then
                            _ADixExportJobDef.Id = _JobID
                            ' Values arrive as text from InnerText and are assigned to the job
                            ' definition properties, so any conversion to a non-text property type
                            ' happens on assignment.
                            _ADixExportJobDef.Name = alADixPropertiesValues(1)
                            _ADixExportJobDef.Description = alADixPropertiesValues(2)
                            _ADixExportJobDef.ExpFile = alADixPropertiesValues(3)
                            _ADixExportJobDef.ExpLog = alADixPropertiesValues(4)
                            _ADixExportJobDef.ExpDel = alADixPropertiesValues(5)
                            _ADixExportJobDef.ExpMValDel = alADixPropertiesValues(6)
                            _ADixExportJobDef.ExpTextQual = alADixPropertiesValues(7)
                            _ADixExportJobDef.ExpSam = alADixPropertiesValues(8)
                            _ADixExportJobDef.ExpClass = alADixPropertiesValues(9)
                            _ADixExportJobDef.ExpPath = alADixPropertiesValues(10)
                            _ADixExportJobDef.ExpGUIDPath = alADixPropertiesValues(11)
                            _ADixExportJobDef.EnabExpMT = alADixPropertiesValues(12)
                            _ADixExportJobDef.BaseDN = alADixPropertiesValues(13)
                            _ADixExportJobDef.QueryString = alADixPropertiesValues(14)
                            _ADixExportJobDef.Scope = alADixPropertiesValues(15)
                            _ADixExportJobDef.IncludeDelObj = alADixPropertiesValues(16)
                            _ADixExportJobDef.RefChasingOpt = alADixPropertiesValues(17)
                            _ADixExportJobDef.Attributes = alADixPropertiesValues(18)
                            boolReturn = True
                        End If

                    Case "I"
                        ' There are 13 child element names, which come back at indexes 2 to 14, in
                        ' the same order as the assignments below.
                        alADixProperties = New ArrayList({"Description", "ImpFile", "ImpLog", "ImpDel", "ImpMValDel", "ImpTextQual", "UpdKeyAttrib", "CreateNewObj", "EnabNewAcc", "ImpSam", "ClrMemberOf", "ClrMember", "EnabImpMT"})
                        alADixPropertiesValues = GetXMLItemObject("descendant::ImportJobDef[@id='" & _JobID & "']", alADixProperties)

                        If alADixPropertiesValues(0) = "1" Then
                            _ADixImportJobDef.Id = _JobID
                            _ADixImportJobDef.Name = alADixPropertiesValues(1)
                            _ADixImportJobDef.Description = alADixPropertiesValues(2)
                            _ADixImportJobDef.ImpFile = alADixPropertiesValues(3)
                            _ADixImportJobDef.ImpLog = alADixPropertiesValues(4)
                            _ADixImportJobDef.ImpDel = alADixPropertiesValues(5)
                            _ADixImportJobDef.ImpMValDel = alADixPropertiesValues(6)
                            _ADixImportJobDef.ImpTextQual = alADixPropertiesValues(7)
                            _ADixImportJobDef.UpdKeyAttrib = alADixPropertiesValues(8)
                            _ADixImportJobDef.CreateNewObj = alADixPropertiesValues(9)
                            _ADixImportJobDef.EnabNewAcc = alADixPropertiesValues(10)
                            _ADixImportJobDef.ImpSam = alADixPropertiesValues(11)
                            _ADixImportJobDef.ClrMemberOf = alADixPropertiesValues(12)
                            _ADixImportJobDef.ClrMember = alADixPropertiesValues(13)
                            _ADixImportJobDef.EnabImpMT = alADixPropertiesValues(14)
                            boolReturn = True
                        End If
                End Select

            Catch ex As Exception
                ' An assignment that cannot convert a value, or any other error, returns False
                ' without a partial success.
                boolReturn = False
            Finally
                LoadJobDef = boolReturn
            End Try

        End Function

        ' ADixCMD operation functions
        Private Sub ExportOp()

            ' defining general variables
            Dim objRandom As New Random

            ' creating export summary and add operation details 
            _OpSum.AppendLine("Software:       " & ADix.objADixPublic.ProductShortName & ADix.objADixPublic.ProductMajorVersion & " (" & My.Application.Info.AssemblyName & ")")
            ' Runs the export in fixed steps: create the log, create the export file, query the
            ' objects, then export them on threads. Each step has its own Try. A failure records
            ' statistics and an end reason, finalizes the log if one is open, writes event 1042
            ' and sets exit code 42. With zero objects the job ends with exit code 40 without
            ' starting any thread. Otherwise the method starts the coordinating thread and waits
            ' until it has ended.
            _OpSum.AppendLine("Version:        " & ADix.objADixPublic.ProductShortVersion)
            _OpSum.AppendLine("Operation type: ADExport")
            _OpSum.AppendLine("User context:   " & System.Security.Principal.WindowsIdentity.GetCurrent.Name & vbNewLine)
            _OpSum.AppendLine("Starting export operation...")

            ' write export job name
            Console.ForegroundColor = _ConsoleOutputColor
            ' Both buffers are emptied, so the event entry for this job carries only the job's own
            ' steps and not the startup transcript.
            If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)
            If _EventLogMessage.Length > 0 Then _EventLogMessage.Remove(0, _EventLogMessage.Length)
            Console.WriteLine()
            Console.WriteLine("Starting export job """ & _ADixExportJobDef.Name & """ (" & _JobID & ")")
            _EventLogMessage.AppendLine("Starting export job """ & _ADixExportJobDef.Name & """ (" & _JobID & ")")

            ' initializing log file and verifying if log file was created properly
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Creating log file...")
                _OpSum.Append(" Creating log file...")
                _EventLogMessage.AppendLine(" Creating log file...")
                ' The log writer is opened right after CreateExportLog, in append mode, so entries
                ' follow whatever that call placed in the file. If either call throws there is no
                ' open writer, which is why this Catch skips FinalizeExpLogFile.
                ADExport.CreateExportLog(_ADixExportJobDef)
                _swExpLog = File.AppendText(_ADixExportJobDef.ExpLog)
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  Log file " & _ADixExportJobDef.ExpLog & " successfully created.")
            Catch ex As Exception
                ' Stats must come before EndADExport, and both use the exception's message. The
                ' ERROR path therefore always needs a non-null exception.
                AddADExportStats("ERROR", ex)
                EndADExport("ERROR", ex)
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                _ErrorLevel = 42
                Exit Sub
            End Try

            ' initializing export file and verifying if file was created properly
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Creating export file...")
                _OpSum.Append(" Creating export file...")
                _EventLogMessage.AppendLine(" Creating export file...")
                ' A failure here sets _isExpFileError, so the summary reports it as an error
                ' writing to the export file. The log is already open, so it is finalized.
                ADExport.CreateExportFile(_ADixExportJobDef)
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  Export file " & _ADixExportJobDef.ExpFile & " successfully created.")
            Catch ex As Exception
                _isExpFileError = True
                AddADExportStats("ERROR", ex)
                EndADExport("ERROR", ex)
                FinalizeExpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                _ErrorLevel = 42
                Exit Sub
            End Try

            ' getting objects for export and verifying if objects to export are available
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Retrieving objects to export...")
                _OpSum.Append(" Retrieving objects to export...")
                _EventLogMessage.AppendLine(" Retrieving objects to export...")
                ' The result count becomes ObjPrepared, which sizes the work for the threads. If
                ' the query throws, _SRC stays Nothing and the summary reports 0 prepared objects.
                _SRC = ADExport.GetExportData(_ADixExportJobDef)
                _ADixExportOp.ObjPrepared = _SRC.Count
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  " & _ADixExportOp.ObjPrepared & " object(s) for export retrieved.")
            Catch ex As Exception
                _isExecuteQueryError = True
                AddADExportStats("ERROR", ex)
                EndADExport("ERROR", ex)
                FinalizeExpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                _ErrorLevel = 42
                Exit Sub
            End Try

            ' exporting objects to file
            Try

                Console.ForegroundColor = _ConsoleTaskColor
                If _Verbose Then
                    Console.WriteLine(" Exporting " & _ADixExportOp.ObjPrepared & " object(s) to file (press CTRL-C to cancel to current operation)...")
                Else
                    Console.Write(" Exporting " & _ADixExportOp.ObjPrepared & " object(s) to file (press CTRL-C to cancel to current operation) ")
                End If
                _OpSum.Append(" Exporting objects to file...")
                _EventLogMessage.AppendLine(" Exporting " & _ADixExportOp.ObjPrepared & " object(s) to file...")

                ' end export operation successfully if there are no objects for export and finalize log file
                If _ADixExportOp.ObjPrepared = 0 Then
                    AddADExportStats("OK", Nothing)
                    EndADExport("OK", Nothing)
                    FinalizeExpLogFile()
                    Console.ForegroundColor = _ConsoleOutputColor
                    If Not _Verbose Then Console.WriteLine("")
                    Console.WriteLine("AD Export successfully executed. View the log file for more details.")
                    _EventLogMessage.AppendLine("AD Export successfully executed. View the log file for more details.")
                    ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Information, "Application", "1040")
                    _ErrorLevel = 40
                    Exit Sub
                End If

                ' exporting data - using multi-threading if enabled and more than four objects for export are available
                ' initializing stream object according to the list order
                If ADix.objADixExportSettings.ExpFileUNI Then
                    _swExpFile = New StreamWriter(_ADixExportJobDef.ExpFile, True, System.Text.Encoding.Unicode)
                Else
                    _swExpFile = New StreamWriter(_ADixExportJobDef.ExpFile, True, System.Text.Encoding.Default)
                End If

                ' initializing threads and waiting until the export operation is finished
                _ExportOp.Name = "ExportOp_" & objRandom.Next.ToString
                _ExportOp.Start()
                Do
                Loop While _ExportOp.IsAlive

            Catch ex As Exception
                ' Reached only if opening the writer or starting the thread throws. Failures
                ' inside the coordinator are handled on its own thread.
                If _swExpFile IsNot Nothing Then _swExpFile.Close()
                AddADExportStats("ERROR", ex)
                EndADExport("ERROR", ex)
                FinalizeExpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                _ErrorLevel = 42
            End Try
        End Sub

        ''' <summary>
        ''' Coordinator for the export threads. It registers OnCancelKeyPress, so Ctrl-C pressed
        ''' before this point still ends the process the default way. It starts one worker, or four
        ''' when there are more than four objects and multithreading is on. It then polls the shared
        ''' flags until every worker has ended. It handles cancellation and file or log write errors
        ''' inside the loop, and reports success only after the loop when no flag is set.
        ''' </summary>
        Private Sub StartADExport()

            ' variable declaration
            Dim objRandom As New Random 'We only need one Random object!

            'redefining console cancel Key press event handler
            AddHandler Console.CancelKeyPress, AddressOf Me.OnCancelKeyPress

            ' starting export operation
            Try

                ' initializing threads
                _ExportData1.Name = "ExportData1_" & objRandom.Next.ToString
                ' Each name gets its own random suffix. The names serve only as labels, for
                ' example in a debugger.
                _ExportData2.Name = "ExportData2_" & objRandom.Next.ToString
                _ExportData3.Name = "ExportData3_" & objRandom.Next.ToString
                _ExportData4.Name = "ExportData4_" & objRandom.Next.ToString

                ' starting multiple threads depending on configuration
                _ExportData1.Start()
                ' Four objects run on one thread and five run on four. And evaluates both
                ' operands, which has no side effect here.
                If _ADixExportOp.ObjPrepared > 4 And _ADixExportJobDef.EnabExpMT Then
                    _ExportData2.Start()
                    _ExportData3.Start()
                    _ExportData4.Start()
                End If

                ' Threads that were never started report IsAlive as False. So with a single worker
                ' the loop waits only for the first one.
                Do While (_ExportData1.IsAlive Or _ExportData2.IsAlive Or _ExportData3.IsAlive Or _ExportData4.IsAlive)

                    ' checks for canceled operation
                    If _isExecuteExportCanceled Then

                        ' wait until all threads are finished and close writer object (stream)
                        _ExportData1.Join()
                        If _ADixExportOp.ObjPrepared > 4 And _ADixExportJobDef.EnabExpMT Then
                            _ExportData2.Join()
                            _ExportData3.Join()
                            _ExportData4.Join()
                        End If
                        ' The writer is closed only after every worker has stopped, so no worker
                        ' writes to a closed stream.
                        If _swExpFile IsNot Nothing Then _swExpFile.Close()

                        ' set status to CANCELED and use function to end operation
                        AddADExportStats("CANCELED", Nothing)
                        ' The order is fixed: stats first, so the summary holds the counters, then
                        ' the end reason, then FinalizeExpLogFile, which writes the summary and
                        ' closes the log.
                        EndADExport("CANCELED", Nothing)

                        ' write log file and summary
                        FinalizeExpLogFile()
                        Console.ForegroundColor = _ConsoleOutputColor
                        If Not _Verbose Then Console.WriteLine("")
                        Console.WriteLine("AD Export canceled by user interaction.")
                        _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                        _EventLogMessage.AppendLine("AD Export canceled by user interaction.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Warning, "Application", "1041")
                        ' Once the joins return, every worker is dead, so the loop ends. The
                        ' success block after it is skipped because the cancel flag is set.
                        _ErrorLevel = 41

                    End If

                    ' added to provide a clean shutdown if an exception was thrown by a thread
                    ' check for an exception during file export
                    If _isExpFileError Then
                        ' A worker set this flag after a failed write to the export file and then
                        ' aborted itself. The other workers abort at their next check of the flag,
                        ' so the joins return.
                        _ExportData1.Join()
                        If _ADixExportOp.ObjPrepared > 4 And _ADixExportJobDef.EnabExpMT Then
                            _ExportData2.Join()
                            _ExportData3.Join()
                            _ExportData4.Join()
                        End If
                        If _swExpFile IsNot Nothing Then _swExpFile.Close()
                        ' The exception comes from the worker that failed, so its message reaches
                        ' EndReason and the summary.
                        AddADExportStats("ERROR", _exExpFile)
                        EndADExport("ERROR", _exExpFile)
                        ' finalize log file - only if no error occured while writing to the log file
                        If Not _isExpLogError Then FinalizeExpLogFile()
                        Console.ForegroundColor = _ConsoleErrorColor
                        If Not _Verbose Then Console.WriteLine("")
                        Console.WriteLine(_ADixExportOp.EndReason)
                        _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                        _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                        _ErrorLevel = 42
                    End If

                    ' After a log write has failed, the log writer is closed directly and
                    ' FinalizeExpLogFile is skipped, so nothing more is written to it.
                    If _isExpLogError Then
                        _ExportData1.Join()
                        If _ADixExportOp.ObjPrepared > 4 And _ADixExportJobDef.EnabExpMT Then
                            _ExportData2.Join()
                            _ExportData3.Join()
                            _ExportData4.Join()
                        End If
                        If _swExpFile IsNot Nothing Then _swExpFile.Close()
                        If _swExpLog IsNot Nothing Then _swExpLog.Close()
                        AddADExportStats("ERROR", _exExpLog)
                        EndADExport("ERROR", _exExpLog)
                        Console.ForegroundColor = _ConsoleErrorColor
                        If Not _Verbose Then Console.WriteLine("")
                        Console.WriteLine(_ADixExportOp.EndReason)
                        _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                        _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                        _ErrorLevel = 42
                    End If

                Loop

                ' write log file and summary
                If _swExpFile IsNot Nothing Then
                    _swExpFile.Close()
                End If

                ' Success is reported only when no flag is set. The cancel and error cases have
                ' already been reported inside the loop, so they must not be reported twice.
                If Not _isExecuteExportCanceled And Not _isExpFileError And Not _isExpLogError Then

                    AddADExportStats("OK", Nothing)
                    EndADExport("OK", Nothing)
                    FinalizeExpLogFile()
                    Console.ForegroundColor = _ConsoleOutputColor
                    If Not _Verbose Then Console.WriteLine("")
                    Console.WriteLine("AD Export successfully executed. View the log file for more details.")
                    _EventLogMessage.AppendLine("AD Export successfully executed. View the log file for more details.")
                    ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Information, "Application", "1040")
                    _ErrorLevel = 40

                End If

            Catch ex As Exception
                ' Catches exceptions thrown in the coordinator itself, for example while starting
                ' a thread. It ends the export with exit code 42.
                If _swExpFile IsNot Nothing Then _swExpFile.Close()
                AddADExportStats("ERROR", ex)
                EndADExport("ERROR", ex)
                FinalizeExpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixExportOp.EndReason)
                _EventLogMessage.AppendLine("AD Export was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1042")
                _ErrorLevel = 42
            End Try

        End Sub

        ''' <summary>
        ''' Worker loop run by one to four threads at once. Each pass claims the next item index
        ''' under the lock and exports that search result through ADExport. It then writes the
        ''' export line and the log entry under one lock and updates the counters. The index and the
        ''' result are kept in named thread data slots, which are per-thread storage, so workers do
        ''' not see each other's values although they share the slot names. The thread ends when the
        ''' counter reaches ObjPrepared, or it aborts on a shared error or cancel flag.
        ''' </summary>
        Private Sub ExportThread()

            ' start export operation
            Do While _ADixExportOp.ObjCounter < _ADixExportOp.ObjPrepared

                Dim arrExportData As Array

                ' thread synchronization block
                SyncLock Me
                    ' The claim happens inside the lock; the While test outside it is only a
                    ' pre-check. With ObjPrepared 3, indexes 1 and 2 are handed out, and the
                    ' thread that raises the counter to 3 leaves the loop. Exit Do inside SyncLock
                    ' still releases the lock. The index is stored as text and converted back when
                    ' _SRC is indexed.
                    _ADixExportOp.ObjCounter += 1
                    If _ADixExportOp.ObjCounter >= _ADixExportOp.ObjPrepared Then
                        Exit Do
                    Else
                        ' assign item index to thread data slot
                        Thread.SetData(Thread.GetNamedDataSlot("itemIndex"), _ADixExportOp.ObjCounter.ToString)
                    End If
                End SyncLock

                ' exporting the object
                If _ADixExportJobDef.IncludeDelObj Then
                    ' With deleted objects included, a result marked isDeleted "TRUE" goes to
                    ' ExportData2 as the search result itself. Every other result is exported by
                    ' its Path through ExportData. The returned array holds the log entry at 0,
                    ' the export line at 1 and the status at 2.
                    Dim curSearchResult As SearchResult = _SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex")))
                    If curSearchResult.Properties.Contains("isDeleted") Then
                        If curSearchResult.Properties("isDeleted").Item(0).ToString.ToUpper = "TRUE" Then
                            Thread.SetData(Thread.GetNamedDataSlot("itemExportData"), ADExport.ExportData2(curSearchResult, _ADixExportJobDef))
                        Else
                            Thread.SetData(Thread.GetNamedDataSlot("itemExportData"), ADExport.ExportData(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, _ADixExportJobDef))
                        End If
                    Else
                        Thread.SetData(Thread.GetNamedDataSlot("itemExportData"), ADExport.ExportData(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, _ADixExportJobDef))
                    End If

                Else
                    Thread.SetData(Thread.GetNamedDataSlot("itemExportData"), ADExport.ExportData(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, _ADixExportJobDef))
                End If

                arrExportData = Thread.GetData(Thread.GetNamedDataSlot("itemExportData"))

                ' check if errors occured during log or export file
                If _isExpLogError Or _isExpFileError Then
                    ' If another thread already failed, this one aborts before writing its item.
                    ' The item was claimed but is not counted as exported, warned or skipped.
                    System.Threading.Thread.CurrentThread.Abort()
                End If

                ' write to export file and log file and handle related exceptions
                ' thread synchronization block
                SyncLock Me

                    ' The export line and its log entry are written under one lock, so lines from
                    ' different threads are never interleaved and the log follows the order of the
                    ' export file.
                    Try
                        _swExpFile.WriteLine(arrExportData(1))
                    Catch exExpFile As Exception
                        ' The exception is stored before the abort so the coordinator can report
                        ' its message after this thread has ended.
                        _isExpFileError = True
                        _exExpFile = exExpFile
                        System.Threading.Thread.CurrentThread.Abort()
                    End Try

                    Try
                        ADix.WriteLogEntry(arrExportData(0), _swExpLog)
                    Catch exExpLog As Exception
                        _isExpLogError = True
                        _exExpLog = exExpLog
                        System.Threading.Thread.CurrentThread.Abort()
                    End Try
                End SyncLock

                ' evaluate the export result and set value for ObjExported, ObjWarnings or ObjSkipped
                Select Case arrExportData(2).ToString.ToUpper
                    ' "WARNING" counts the object both as exported and as warned, while any status
                    ' other than OK or WARNING counts it as skipped. The counter change, the color
                    ' change and the write share one lock, so another thread cannot change the
                    ' color between them.
                    Case "OK"

                        ' thread synchronization block
                        SyncLock Me

                            _ADixExportOp.ObjExported += 1
                            Console.ForegroundColor = _ConsoleOKColor
                            If _Verbose Then
                                ' Line breaks inside the object path are removed so that each
                                ' verbose message stays on one console line.
                                Console.WriteLine("  OK """ & Text.RegularExpressions.Regex.Replace(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, "\r|\n", "") & """ Object successfully exported.")
                            Else
                                Console.Write(".")
                            End If

                        End SyncLock

                    Case "WARNING"

                        ' thread synchronization block
                        SyncLock Me

                            _ADixExportOp.ObjExported += 1
                            _ADixExportOp.ObjWarnings += 1
                            Console.ForegroundColor = _ConsoleWarningColor
                            If _Verbose Then
                                Console.WriteLine("  Warning """ & Text.RegularExpressions.Regex.Replace(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, "\r|\n", "") & """ Some attributes/attribute values were not exported.")
                            Else
                                Console.Write(".")
                            End If

                        End SyncLock

                    Case Else

                        ' thread synchronization block
                        SyncLock Me

                            _ADixExportOp.ObjSkipped += 1
                            Console.ForegroundColor = _ConsoleErrorColor
                            If _Verbose Then
                                Console.WriteLine("  Error """ & Text.RegularExpressions.Regex.Replace(_SRC.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))).Path, "\r|\n", "") & """ Object skipped due to an error.")
                            Else
                                Console.Write(".")
                            End If

                        End SyncLock

                End Select

                ' check for canceled operation
                If _isExecuteExportCanceled Then
                    ' Cancellation is checked only after an item is complete, so an object that is
                    ' already being exported is still written and counted.
                    System.Threading.Thread.CurrentThread.Abort()
                End If

            Loop

        End Sub

        ''' <summary>
        ''' Records the final state. "CANCELED" gives "Canceled", "ERROR" gives "Failed
        ''' (&lt;message&gt;)", and any other value gives "Succeeded". The ERROR case reads
        ''' ex.Message, so callers must pass a non-null exception there.
        ''' </summary>
        Private Sub EndADExport(ByVal endReason As String, ByRef ex As Exception)

            _isFinished = True

            If endReason = "CANCELED" Then
                _ADixExportOp.EndReason = "Canceled"
            ElseIf endReason = "ERROR" Then
                _ADixExportOp.EndReason = "Failed (" & ex.Message & ")"
            Else
                _ADixExportOp.EndReason = "Succeeded"
            End If

        End Sub

        ''' <summary>
        ''' Completes the summary for the log. It appends "OK" to the pending step label when no
        ''' failure or cancel flag is set, then the end status and the statistics block. The flags
        ''' decide which failure text is used, so they must be set before this call, as the callers
        ''' do. The end time is taken here, so the reported duration stops when the statistics are
        ''' written.
        ''' </summary>
        Private Sub AddADExportStats(ByVal endReason As String, ByRef ex As Exception)

            ' On the normal path this turns " Exporting objects to file..." into " Exporting
            ' objects to file...OK" before the success text.
            If Not _isExecuteExportCanceled And Not _isExpFileError And Not _isExpLogError And Not _isExecuteQueryError Then
                _OpSum.AppendLine("OK")
            End If

            If endReason = "CANCELED" Then
                _OpSum.Append("Canceled" & vbNewLine & vbNewLine & "AD Export canceled by user interaction.")
            ElseIf endReason = "ERROR" Then
                If _isExpFileError Then
                    _OpSum.Append("Failed (" & ex.Message & "). An error occured while writing to the export file." & vbNewLine & vbNewLine & "AD Export was unsuccessful.")
                ElseIf _isExpLogError Then
                    _OpSum.Append("Failed (" & ex.Message & "). An error occured while writing to the export log file." & vbNewLine & vbNewLine & "AD Export was unsuccessful.")
                Else
                    _OpSum.Append("Failed (" & ex.Message & ")" & vbNewLine & vbNewLine & "AD Export was unsuccessful.")
                End If
            Else
                _OpSum.Append(vbNewLine & "AD Export successfully executed. View the log file for more details.")
            End If

            ' set export end time
            _ADixExportOp.ExportEndTime = DateTime.Now

            ' Export operation summary
            _OpSum.AppendLine(vbNewLine & vbNewLine & "Export statistics:")
            ' _SRC is Nothing only when the query step never returned, and in that case the count
            ' shows 0 rather than a stale ObjPrepared value.
            If _SRC Is Nothing Then
                _OpSum.AppendLine(" Total number of objects prepared for export:     0")
            Else
                _OpSum.AppendLine(" Total number of objects prepared for export:     " & _ADixExportOp.ObjPrepared)
            End If
            _OpSum.AppendLine(" Total number of successfully exported objects:   " & _ADixExportOp.ObjExported)
            _OpSum.AppendLine(" Total number of objects exported with warnings:  " & _ADixExportOp.ObjWarnings)
            _OpSum.AppendLine(" Total number of objects skipped due to an error: " & _ADixExportOp.ObjSkipped)
            _OpSum.AppendLine(" Operation start time:                            " & _ADixExportOp.ExportStartTime.ToShortDateString & " " & _ADixExportOp.ExportStartTime.ToLongTimeString)
            _OpSum.AppendLine(" Operation end time:                              " & _ADixExportOp.ExportEndTime.ToShortDateString & " " & _ADixExportOp.ExportEndTime.ToLongTimeString)
            ' Uses the TimeSpan components without padding, so 1 hour, 2 minutes and 5 seconds
            ' prints as "1:2:5". Hours runs from 0 to 23, so a run of 25 hours shows as "1:0:0".
            _OpSum.Append(" Operation duration (h:m:s):                      " & _ADixExportOp.ExportEndTime.Subtract(_ADixExportOp.ExportStartTime).Hours & ":" & _ADixExportOp.ExportEndTime.Subtract(_ADixExportOp.ExportStartTime).Minutes & ":" & _ADixExportOp.ExportEndTime.Subtract(_ADixExportOp.ExportStartTime).Seconds)

        End Sub

        ''' <summary>
        ''' Appends the end marker, the summary buffer and the summary markers to the export log,
        ''' then closes the writer in Finally. Because it closes the log it must be the last log
        ''' step, after AddADExportStats has completed the summary. A failure while writing is only
        ''' printed and still closes the log.
        ''' </summary>
        Private Sub FinalizeExpLogFile()

            Try

                ' add export summary to log file
                ADix.WriteLogEntry("########################################## END OF LOG DATA ##########################################" & vbNewLine, _swExpLog)
                ADix.WriteLogEntry("########################################## TOP OF SUMMARY ###########################################", _swExpLog)
                ADix.WriteLogEntry(_OpSum.ToString, _swExpLog)
                ADix.WriteLogEntry("########################################## END OF SUMMARY ###########################################", _swExpLog)

            Catch ex As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
                ' The When filters pick one of two messages from the ADixStackTrace setting.
                ' Err.Number and Err.Description are filled from the exception that was just
                ' caught.
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine("Error " & Err.Number & ": " & Err.Description)
            Catch ex As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine("Error " & Err.Number & ": " & Err.Description & ex.StackTrace)
            Finally

                ' close log file
                If _swExpLog IsNot Nothing Then _swExpLog.Close()

                ' set operation status
                _isFinished = True

            End Try

        End Sub

        ''' <summary>
        ''' Mirrors ExportOp for imports: create the log, validate the import file header, load
        ''' object class definitions, load the data lines, then import them on threads. Each failure
        ''' ends the job with event 1052 and exit code 52. An empty data set ends it with event 1050
        ''' and exit code 50. The import writes no output file of its own; its results go to the
        ''' directory and the log.
        ''' </summary>
        Private Sub ImportOp()

            ' defining general variables
            Dim objRandom As New Random

            ' creating import summary and add operation details 
            _OpSum.AppendLine("Software:       " & ADix.objADixPublic.ProductShortName & ADix.objADixPublic.ProductMajorVersion)
            _OpSum.AppendLine("Version:        " & ADix.objADixPublic.ProductShortVersion)
            _OpSum.AppendLine("Operation type: ADImport")
            _OpSum.AppendLine("User context:   " & System.Security.Principal.WindowsIdentity.GetCurrent.Name & vbNewLine)
            _OpSum.AppendLine("Starting import operation...")

            ' write import job name
            Console.ForegroundColor = _ConsoleOutputColor
            If _ConsoleMessage.Length > 0 Then _ConsoleMessage.Remove(0, _ConsoleMessage.Length)
            If _EventLogMessage.Length > 0 Then _EventLogMessage.Remove(0, _EventLogMessage.Length)
            Console.WriteLine()
            Console.WriteLine("Starting import job """ & _ADixImportJobDef.Name & """ (" & _JobID & ")")
            _EventLogMessage.AppendLine("Starting import job """ & _ADixImportJobDef.Name & """ (" & _JobID & ")")

            ' initializing log file and verifying if the log file was created properly
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Creating log file...")
                _OpSum.Append(" Creating log file...")
                _EventLogMessage.AppendLine(" Creating log file...")
                ADImport.CreateImportLog(_ADixImportJobDef)
                ' The log is opened in append mode after CreateImportLog. If either call throws,
                ' there is no writer, so this Catch does not finalize the log.
                _swImpLog = File.AppendText(_ADixImportJobDef.ImpLog)
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  Log file " & _ADixImportJobDef.ImpLog & " successfully created.")
            Catch ex As Exception
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52

                Exit Sub
            End Try

            ' validating the import file and verifying if validation was successful
            ' condition if user enabled object deletion - verify that the deletion attribute and update key attribute are in the header; whereas, all other attributes are ignored.
            ' condition if user does not uses object deletion - verify if at least one importable attribute (all except SPath, SClass, DelAttrib, CreateAsMbr, DelAsMbr) and the update key attribute are in the header
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Validating import file...")
                _OpSum.Append(" Validating import file...")
                _EventLogMessage.AppendLine(" Validating import file...")
                ' The result replaces the whole operation object. Header positions of -1 mean the
                ' column is absent. If a delete column is present, the update key column is
                ' required and the other columns are ignored. Without a delete column, a path
                ' column is required. A missing class column means no objects are created, and a
                ' missing update key falls back to path.
                _ADixImportOp = ADImport.ValidateImportFile(_ADixImportJobDef.ImpFile, _ADixImportJobDef.UpdKeyAttrib, _ADixImportJobDef.ImpDel, _ADixImportJobDef.ImpTextQual)

                ' basic import file validity check
                If _ADixImportOp.isImpFileValid And _ADixImportOp.isImpAttribPresent Then

                    ' evaluating deletion attribute
                    If _ADixImportOp.HPos_DelAttrib > -1 Then

                        ' evaluating update key attribute
                        If _ADixImportOp.HPos_UpdKeyAttrib = -1 Then

                            ' raise error message if update key attribute is missing in the import file
                            Throw New InvalidImpFileException("Update key attribute '" & _ADixImportJobDef.UpdKeyAttrib & " 'is not present.")
                        Else

                            ' log validation result and add note that other attributes are irrelevant
                            Console.ForegroundColor = _ConsoleOKColor
                            ' Delete mode passes validation only here, after the update key column
                            ' has also been found.
                            Console.WriteLine("OK")
                            _OpSum.AppendLine("OK")
                            _EventLogMessage.AppendLine("  Import file " & _ADixImportJobDef.ImpFile & " successfully validated.")
                            ' add a warning to the console that other attributes will be ignored if the deletion attribute is present
                            Console.ForegroundColor = _ConsoleWarningColor
                            Console.WriteLine("  Warning: Objects in the import file are subject for deletion. Other attributes in the import file will be ignored.")
                            ' add a warning to the summary that other attributes will be ignored if the deletion attribute is present
                            _OpSum.AppendLine("  Warning: Objects in the import file are subject for deletion. Other attributes in the import file will be ignored.")
                            ' add a warning to the event log that other attributes will be ignored if the deletion attribute is present
                            _EventLogMessage.AppendLine("  Warning: Objects in the import file are subject for deletion. Other attributes in the import file will be ignored.")
                        End If

                    Else

                        ' evaluating object path attribute
                        If _ADixImportOp.HPos_Path > -1 Then

                            ' log validation result if attribute path is available
                            Console.ForegroundColor = _ConsoleOKColor
                            ' Without a delete column, the path column alone makes the header
                            ' valid. For example, a header with path and description but no class
                            ' and no update key passes, with two warnings.
                            Console.WriteLine("OK")
                            _OpSum.AppendLine("OK")
                            _EventLogMessage.AppendLine("  Import file " & _ADixImportJobDef.ImpFile & " successfully validated.")

                            ' evaluating objectClass attribute
                            If _ADixImportOp.HPos_Class = -1 Then

                                ' log warning that objects can not be created if attribute class is missing
                                Console.ForegroundColor = _ConsoleWarningColor
                                ' Only a warning: existing objects can still be updated, but new
                                ' objects cannot get a class.
                                Console.WriteLine("  Warning: Attribute 'class' is not present. New objects will not be created.")
                                _OpSum.AppendLine("  Warning: Attribute 'class' is not present. New objects will not be created.")
                                _EventLogMessage.AppendLine("  Warning: Attribute 'class' is not present. New objects will not be created.")

                            End If

                            ' continue operation if update key attribute is not available
                            If _ADixImportOp.HPos_UpdKeyAttrib = -1 Then

                                ' log warning if update key attribute is missing in the import file
                                Console.ForegroundColor = _ConsoleWarningColor
                                ' Only a warning: objects are then matched by the path column
                                ' instead.
                                Console.WriteLine("  Warning: Update key attribute '" & _ADixImportJobDef.UpdKeyAttrib & "' is not present. Using attribute 'path' instead.")
                                _OpSum.AppendLine("  Warning: Update key attribute '" & _ADixImportJobDef.UpdKeyAttrib & "' is not present. Using attribute 'path' instead.")
                                _EventLogMessage.AppendLine("  Warning: Update key attribute '" & _ADixImportJobDef.UpdKeyAttrib & "' is not present. Using attribute 'path' instead.")
                            End If

                        Else

                            ' raise error message if attribute path is missing in the import file resulting in an invalid import file
                            Throw New InvalidImpFileException("Attribute 'path' is not present.")
                        End If

                    End If

                    ' check if any valid import attributes are available in the import file
                ElseIf Not _ADixImportOp.isImpAttribPresent Then

                    ' raise error message if no attributes are present in the import file
                    Throw New InvalidImpFileException("The import file does not contain any valid attributes to import.")
                Else

                    ' raise error message if the number of columns in the header is different from the number of columns in the datalines
                    Throw New InvalidImpFileException("The number of items in the header is not equal to the number of items in the datalines.")
                End If

            Catch ex As Exception
                ' Every InvalidImpFileException thrown above lands here, and its message becomes
                ' "Failed (<message>)". The flag stops AddADImportStats from appending "OK" to the
                ' pending validation label.
                _isGetImportDataError = True
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                FinalizeImpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52

                Exit Sub
            End Try

            ' get object class definitions
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Retrieving object class definitions...")
                _OpSum.Append(" Retrieving object class definitions...")
                _EventLogMessage.AppendLine(" Retrieving object class definitions...")
                ' An empty list is only a warning. Updates still run, but no new objects can be
                ' created.
                _ADixImportOp.ObjClassDefs = ADImport.GetObjectClassDefs
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  Object class definitions successfully retrieved.")

                ' checking if list with object class definitions is empty
                If _ADixImportOp.ObjClassDefs.Count = 0 Then
                    Console.ForegroundColor = _ConsoleWarningColor
                    Console.WriteLine("  Warning: No object class definitions are available. New objects will not be created.")
                    _OpSum.AppendLine("  Warning: No object class definitions are available. New objects will not be created.")
                    _EventLogMessage.AppendLine("  No object class definitions are available. New objects will not be created.")
                End If

            Catch ex As Exception
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                FinalizeImpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52
                Exit Sub
            End Try

            ' getting objects for import and verifying if objects to import are available
            Try
                Console.ForegroundColor = _ConsoleTaskColor
                Console.Write(" Retrieving objects to import...")
                _OpSum.Append(" Retrieving objects to import...")
                _EventLogMessage.AppendLine(" Retrieving objects to import...")
                ' The line count becomes ObjPrepared and sets the range of indexes the workers
                ' hand out.
                _ImportData = ADImport.GetImportData(_ADixImportJobDef)
                _ADixImportOp.ObjPrepared = _ImportData.Count
                Console.ForegroundColor = _ConsoleOKColor
                Console.WriteLine("OK")
                _OpSum.AppendLine("OK")
                _EventLogMessage.AppendLine("  Objects to import successfully retrieved.")
            Catch ex As Exception
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                FinalizeImpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52
                Exit Sub
            End Try

            ' importing objects
            Try

                Console.ForegroundColor = _ConsoleTaskColor
                If _Verbose Then
                    Console.WriteLine(" Importing " & _ADixImportOp.ObjPrepared & " object(s) from file (press CTRL-C to cancel to current operation)...")
                Else
                    Console.Write(" Importing " & _ADixImportOp.ObjPrepared & " object(s) from file (press CTRL-C to cancel to current operation) ")
                End If
                _OpSum.Append(" Importing objects to file...")
                _EventLogMessage.AppendLine(" Importing " & _ADixImportOp.ObjPrepared & " object(s) from file...")

                ' end import operation successfully if there are no objects for import and finalize log file
                If _ADixImportOp.ObjPrepared = 0 Then
                    AddADImportStats("OK", Nothing)
                    EndADImport("OK", Nothing)
                    FinalizeImpLogFile()
                    Console.ForegroundColor = _ConsoleOutputColor
                    If Not _Verbose Then Console.WriteLine("")
                    Console.WriteLine("AD Import successfully executed. View the log file for more details.")
                    _EventLogMessage.AppendLine("AD Import successfully executed. View the log file for more details.")
                    ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Information, "Application", "1050")
                    _ErrorLevel = 50
                    Exit Sub
                End If

                ' importing data - using multi-threading if enabled and more than four objects for import are available
                ' initializing threads and waiting until the import operation is finished
                _ImportOp.Name = "ImportOp_" & objRandom.Next.ToString
                ' As in ExportOp, the empty loop polls IsAlive with no pause, so control returns
                ' to StartADixCMD only after StartADImport has ended.
                _ImportOp.Start()
                Do
                Loop While _ImportOp.IsAlive

            Catch ex As Exception
                ' Reached only if starting the coordinating thread throws. It ends the import with
                ' exit code 52.
                If _swImpFile IsNot Nothing Then _swImpFile.Close()
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                FinalizeImpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52
            End Try
        End Sub

        ''' <summary>
        ''' Coordinator for the import. It starts the workers under the same rule as the export and
        ''' polls for cancellation or a log write failure. Once the workers have ended cleanly, it
        ''' retries delayed objects on one thread until a full pass makes no progress. It logs any
        ''' objects still left as skipped, then reports success if no flag was set. The Ctrl-C
        ''' handler is registered here, so the import can be canceled only from this point on.
        ''' </summary>
        Private Sub StartADImport()

            ' variable declaration
            Dim objRandom As New Random 'We only need one Random object!

            'redefining console cancel Key press event handler
            AddHandler Console.CancelKeyPress, AddressOf Me.OnCancelKeyPress

            ' starting import operation
            Try

                ' initializing threads
                _ImportData1.Name = "ImportData1_" & objRandom.Next.ToString
                _ImportData2.Name = "ImportData2_" & objRandom.Next.ToString
                _ImportData3.Name = "ImportData3_" & objRandom.Next.ToString
                _ImportData4.Name = "ImportData4_" & objRandom.Next.ToString

                ' starting multiple threads depending on configuration
                _ImportData1.Start()
                ' More than four lines and EnabImpMT together start all four workers. Otherwise
                ' only the first one runs.
                If _ADixImportOp.ObjPrepared > 4 And _ADixImportJobDef.EnabImpMT Then
                    _ImportData2.Start()
                    _ImportData3.Start()
                    _ImportData4.Start()
                End If

                ' As in the export, threads that were never started report IsAlive as False, so
                ' only running workers keep the loop going.
                Do While (_ImportData1.IsAlive Or _ImportData2.IsAlive Or _ImportData3.IsAlive Or _ImportData4.IsAlive)

                    ' checks for canceled operation
                    If _isExecuteImportCanceled Then

                        ' wait until all threads are finished and close writer object (stream)
                        _ImportData1.Join()
                        ' Only threads that were started are joined, because Join on a thread that
                        ' was never started throws. Each worker checks the cancel flag after
                        ' finishing its current object.
                        If _ADixImportOp.ObjPrepared > 4 And _ADixImportJobDef.EnabImpMT Then
                            _ImportData2.Join()
                            _ImportData3.Join()
                            _ImportData4.Join()
                        End If
                        If _swImpFile IsNot Nothing Then _swImpFile.Close()

                        ' set status to CANCELED and use function to end operation
                        AddADImportStats("CANCELED", Nothing)
                        EndADImport("CANCELED", Nothing)

                        ' write log file and summary
                        FinalizeImpLogFile()
                        Console.ForegroundColor = _ConsoleOutputColor
                        If Not _Verbose Then Console.WriteLine("")
                        Console.WriteLine("AD Import canceled by user interaction.")
                        _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                        _EventLogMessage.AppendLine("AD Import canceled by user interaction.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Warning, "Application", "1051")
                        _ErrorLevel = 51

                    End If

                    ' added to provide a clean shutdown if an exception was thrown by a thread
                    ' check for an exception while writing to the log file
                    If _isImpLogError Then
                        ' A worker set this flag after a log write failed and then aborted itself.
                        ' Once the joins return, the other workers have also stopped.
                        _ImportData1.Join()
                        If _ADixImportOp.ObjPrepared > 4 And _ADixImportJobDef.EnabImpMT Then
                            _ImportData2.Join()
                            _ImportData3.Join()
                            _ImportData4.Join()
                        End If
                        If _swImpLog IsNot Nothing Then _swImpLog.Close()
                        AddADImportStats("ERROR", _exImpLog)
                        EndADImport("ERROR", _exImpLog)
                        ' finalize log file - only if no error occured while writing to the log file
                        If Not _isImpLogError Then FinalizeImpLogFile()
                        Console.ForegroundColor = _ConsoleErrorColor
                        If Not _Verbose Then Console.WriteLine("")
                        Console.WriteLine(_ADixImportOp.EndReason)
                        _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                        _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                        ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                        _ErrorLevel = 52
                    End If

                Loop

                ' processing delayed import objects
                If Not _isExecuteImportCanceled And Not _isImpLogError Then
                    ' Delayed objects are retried only after every worker has ended without a
                    ' cancel or a log error.
                    If _DelayedObjects.Count > 0 Then

                        ' ObjDelayed keeps the count before any retry. ObjCounter is reset to -1
                        ' and raised once for each delayed object that gets processed, so it
                        ' counts them from 0.
                        _ADixImportOp.ObjDelayed = _DelayedObjects.Count
                        _ADixImportOp.ObjCounter = (-1)
                        _isProcessingDelayedObjects = True

                        Console.ForegroundColor = _ConsoleTaskColor

                        If _Verbose Then
                            Console.WriteLine(" Processing " & _DelayedObjects.Count & " delayed object(s) (press CTRL-C to cancel to current operation)...")
                        Else
                            Console.WriteLine()
                            Console.Write(" Processing " & _DelayedObjects.Count & " delayed object(s) (press CTRL-C to cancel to current operation) ")
                        End If

                        _OpSum.Append(" Processing delayed object(s)...")
                        _EventLogMessage.AppendLine(" Processing " & _DelayedObjects.Count & " delayed object(s)...")

                        ' initializing delayed object thread
                        _ProcessDelayedObjects.Name = "_ProcessDelayedObjects" & objRandom.Next.ToString
                        ' A single thread is used so that retries run one at a time and each can
                        ' depend on objects imported before it.
                        _ProcessDelayedObjects.Start()

                        ' wait until the thread is canceled or finished
                        Do While _ProcessDelayedObjects.IsAlive

                            ' checks for canceled operation
                            If _isExecuteImportCanceled Then

                                ' wait until the thread is finished and close writer object (stream)
                                _ProcessDelayedObjects.Join()
                                ' Joining first means the thread has stopped before the summary is
                                ' written.
                                If _swImpFile IsNot Nothing Then _swImpFile.Close()

                                ' set status to CANCELED and use function to end operation
                                AddADImportStats("CANCELED", Nothing)
                                EndADImport("CANCELED", Nothing)

                                ' write log file and summary
                                FinalizeImpLogFile()
                                Console.ForegroundColor = _ConsoleOutputColor
                                If Not _Verbose Then Console.WriteLine("")
                                Console.WriteLine("AD Import canceled by user interaction.")
                                _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                                _EventLogMessage.AppendLine("AD Import canceled by user interaction.")
                                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Warning, "Application", "1051")
                                _ErrorLevel = 51

                            End If

                            ' check for an exception
                            If _isImpLogError Then
                                ' The retry thread set the flag and aborted, so Join returns
                                ' promptly. The log writer is closed directly, without a summary.
                                _ProcessDelayedObjects.Join()
                                If _swImpLog IsNot Nothing Then _swImpLog.Close()
                                AddADImportStats("ERROR", _exImpLog)
                                EndADImport("ERROR", _exImpLog)
                                ' finalize log file - only if no error occured while writing to the log file
                                If Not _isImpLogError Then FinalizeImpLogFile()
                                Console.ForegroundColor = _ConsoleErrorColor
                                If Not _Verbose Then Console.WriteLine("")
                                Console.WriteLine(_ADixImportOp.EndReason)
                                _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                                _ErrorLevel = 52
                            End If

                        Loop

                        ' After the retry thread has ended without a cancel or an error, any line
                        ' still in the list could not be processed on the last pass. Each of them
                        ' is logged as skipped.
                        If Not _isExecuteImportCanceled And Not _isImpLogError Then
                            If _DelayedObjects.Count > 0 Then

                                ' initializing local variables
                                Dim sbImportData As New StringBuilder
                                Dim arrDelayedItems As New ArrayList
                                Dim objGuid As Guid
                                Dim intSubItem As Integer

                                ' Each leftover gets two log lines that share one new GUID.
                                ' Sub-item 0 reads "Importing object..." and sub-item 1 carries
                                ' the Error status and the reason. Quotes are removed from the
                                ' path so the quoted field stays balanced. An example line: <date>
                                ' <time>,<guid>,1,"<path>",Error,"Object could not be created,
                                ' ...",,,
                                For Each delDataLine As String In _DelayedObjects
                                    ' get line from the delayed list and split fields
                                    arrDelayedItems = ADImport.ParseDatarow(_ADixImportJobDef.ImpDel, _ADixImportJobDef.ImpTextQual, delDataLine)

                                    If sbImportData.Length > 0 Then sbImportData.Remove(0, sbImportData.Length)
                                    objGuid = Guid.NewGuid
                                    intSubItem = 0

                                    ' write to log file and handle related exceptions
                                    Try
                                        sbImportData.AppendLine(DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & "," & objGuid.ToString & "," & intSubItem & ",""" & Text.RegularExpressions.Regex.Replace(arrDelayedItems(_ADixImportOp.HPos_Path).ToString, """", "") & """,-,""Importing object..."",,,")
                                        intSubItem += 1
                                        sbImportData.Append(DateTime.Now.ToShortDateString & " " & DateTime.Now.ToLongTimeString & "," & objGuid.ToString & "," & intSubItem & ",""" & Text.RegularExpressions.Regex.Replace(arrDelayedItems(_ADixImportOp.HPos_Path).ToString, """", "") & """,Error,""Object could not be created, because the parent path could not be found. Object will be skipped."",,,")

                                        ADix.WriteLogEntry(sbImportData.ToString, _swImpLog)
                                        ' Leftovers count as processed and skipped, never as
                                        ' imported.
                                        _ADixImportOp.ObjCounter += 1
                                        _ADixImportOp.ObjSkipped += 1

                                        Console.ForegroundColor = _ConsoleErrorColor
                                        If Not _Verbose Then
                                            Console.Write(".")
                                        Else
                                            Console.WriteLine("  Error """ & Text.RegularExpressions.Regex.Replace(arrDelayedItems(_ADixImportOp.HPos_Path).ToString, "\r|\n", "") & """ Object could not be created, because the parent path could not be found. Object will be skipped.")
                                        End If

                                        ' check for canceled operation
                                        If _isExecuteImportCanceled Then

                                            ' set status to CANCELED and use function to end operation
                                            AddADImportStats("CANCELED", Nothing)
                                            ' Cancellation is checked after each leftover has been
                                            ' logged. Exit For stops logging the rest, and the
                                            ' success block below is skipped because the flag is
                                            ' set.
                                            EndADImport("CANCELED", Nothing)

                                            ' write log file and summary
                                            FinalizeImpLogFile()
                                            Console.ForegroundColor = _ConsoleOutputColor
                                            If Not _Verbose Then Console.WriteLine("")
                                            Console.WriteLine("AD Import canceled by user interaction.")
                                            _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                                            _EventLogMessage.AppendLine("AD Import canceled by user interaction.")
                                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Warning, "Application", "1051")
                                            _ErrorLevel = 51
                                            Exit For

                                        End If

                                        ' check for related exceptions
                                        If _isImpLogError Then
                                            If _swImpLog IsNot Nothing Then _swImpLog.Close()
                                            AddADImportStats("ERROR", _exImpLog)
                                            EndADImport("ERROR", _exImpLog)
                                            ' finalize log file - only if no error occured while writing to the log file
                                            If Not _isImpLogError Then FinalizeImpLogFile()
                                            Console.ForegroundColor = _ConsoleErrorColor
                                            If Not _Verbose Then Console.WriteLine("")
                                            Console.WriteLine(_ADixImportOp.EndReason)
                                            _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                                            _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                                            ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                                            _ErrorLevel = 52
                                        End If

                                    Catch exImpLog As Exception
                                        ' A write failure here aborts the coordinating thread
                                        ' itself. The outer Catch receives the
                                        ' ThreadAbortException and records an ERROR result, then
                                        ' the runtime raises the exception again and the thread
                                        ' ends. ImportOp's polling loop then sees the thread has
                                        ' died.
                                        _isImpLogError = True
                                        _exImpLog = exImpLog
                                        System.Threading.Thread.CurrentThread.Abort()
                                    End Try
                                Next
                            End If

                        End If

                    End If
                End If

                ' write log file and summary
                If Not _isExecuteImportCanceled And Not _isImpLogError Then

                    ' Success is reported only when no cancel or log error occurred during the
                    ' workers, the retries or the logging of leftovers.
                    AddADImportStats("OK", Nothing)
                    EndADImport("OK", Nothing)
                    FinalizeImpLogFile()
                    Console.ForegroundColor = _ConsoleOutputColor
                    If Not _Verbose Then Console.WriteLine("")
                    Console.WriteLine("AD Import successfully executed. View the log file for more details.")
                    _EventLogMessage.AppendLine("AD Import successfully executed. View the log file for more details.")
                    ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Information, "Application", "1050")
                    _ErrorLevel = 50

                End If

            Catch ex As Exception
                ' Catches exceptions thrown in the coordinator, including the abort described
                ' above. It ends the import with exit code 52.
                If _swImpFile IsNot Nothing Then _swImpFile.Close()
                AddADImportStats("ERROR", ex)
                EndADImport("ERROR", ex)
                FinalizeImpLogFile()
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine(_ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("  " & _ADixImportOp.EndReason)
                _EventLogMessage.AppendLine("AD Import was unsuccessful.")
                ADix.WriteToEventLog(_EventLogMessage.ToString, "ADix3", EventLogEntryType.Error, "Application", "1052")
                _ErrorLevel = 52
            End Try

        End Sub

        ''' <summary>
        ''' Import worker loop, run by one to four threads. Each pass claims the next line index
        ''' under the lock and passes the line to ADImport.ImportData together with the job and the
        ''' shared operation object. A "DELAYED" result is saved for the retry phase. Any other
        ''' result is logged under the lock and counted as imported, warned or skipped. The thread
        ''' ends when the counter reaches ObjPrepared, or aborts on a log error or a cancel.
        ''' </summary>
        Private Sub ImportThread()

            ' start import operation
            Do While _ADixImportOp.ObjCounter < _ADixImportOp.ObjPrepared

                Dim arrImportData As Array

                ' sync block
                SyncLock Me
                    ' The increment and the comparison share the lock, so no two workers get the
                    ' same index. The thread that raises the counter to ObjPrepared leaves the
                    ' loop, and the lock is released on exit.
                    _ADixImportOp.ObjCounter += 1

                    If _ADixImportOp.ObjCounter >= _ADixImportOp.ObjPrepared Then
                        Exit Do
                    Else
                        ' assign item index to thread data slot
                        Thread.SetData(Thread.GetNamedDataSlot("itemIndex"), _ADixImportOp.ObjCounter.ToString)
                    End If
                End SyncLock

                ' importing the object and updating thread data slot
                Thread.SetData(Thread.GetNamedDataSlot("itemImportData"), ADImport.ImportData(_ImportData.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))), _ADixImportJobDef, _ADixImportOp))
                ' The result array holds the log entry at 0, the status at 1 and the object name
                ' shown on the console at 2.
                arrImportData = Thread.GetData(Thread.GetNamedDataSlot("itemImportData"))

                ' check for related exceptions
                If _isImpLogError Then
                    ' If another worker's log write failed, this one aborts before logging its
                    ' result, so its object is neither counted nor logged.
                    System.Threading.Thread.CurrentThread.Abort()
                End If

                ' A delayed object is neither logged nor counted now. Its original line is kept
                ' for the single retry thread.
                If arrImportData(1).ToString.ToUpper = "DELAYED" Then
                    SyncLock Me
                        ' adding object to the temporary delayed objects list
                        _DelayedObjects.Add(_ImportData.Item(Thread.GetData(Thread.GetNamedDataSlot("itemIndex"))))
                    End SyncLock
                Else
                    ' write to log file and handle related exceptions
                    ' sync block
                    SyncLock Me
                        Try
                            ' All workers share one log writer, so writes are serialized. A
                            ' failure records the exception for the coordinator and ends this
                            ' thread.
                            ADix.WriteLogEntry(arrImportData(0), _swImpLog)
                        Catch exImpLog As Exception
                            _isImpLogError = True
                            _exImpLog = exImpLog
                            System.Threading.Thread.CurrentThread.Abort()
                        End Try
                    End SyncLock

                    ' evaluate the import result and set value for ObjImported, ObjWarnings or ObjSkipped
                    Select Case arrImportData(1).ToString.ToUpper
                        ' The wording depends on whether the header has a delete column. "WARNING"
                        ' counts both as imported and as warned, while any other status counts as
                        ' skipped. The counter, the color and the write share one lock so colors
                        ' do not mix between threads.
                        Case "OK"

                            ' sync block
                            SyncLock Me
                                _ADixImportOp.ObjImported += 1
                                Console.ForegroundColor = _ConsoleOKColor
                                If _Verbose Then
                                    If _ADixImportOp.HPos_DelAttrib > -1 Then
                                        Console.WriteLine("  OK """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object successfully deleted.")
                                    Else
                                        Console.WriteLine("  OK """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object successfully imported.")
                                    End If
                                Else
                                    Console.Write(".")
                                End If
                            End SyncLock

                        Case "WARNING"
                            ' sync block
                            SyncLock Me
                                _ADixImportOp.ObjImported += 1
                                _ADixImportOp.ObjWarnings += 1
                                Console.ForegroundColor = _ConsoleWarningColor
                                If _Verbose Then
                                    Console.WriteLine("  Warning """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object successfully imported, but some attributes/attribute values were not updated.")
                                Else
                                    Console.Write(".")
                                End If
                            End SyncLock

                        Case Else
                            ' sync block
                            SyncLock Me
                                _ADixImportOp.ObjSkipped += 1
                                Console.ForegroundColor = _ConsoleErrorColor
                                If _Verbose Then
                                    If _ADixImportOp.HPos_DelAttrib > -1 Then
                                        Console.WriteLine("  Error deleting object """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """. Object skipped due to an error.")
                                    Else
                                        Console.WriteLine("  Error """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object skipped due to an error.")
                                    End If
                                Else
                                    Console.Write(".")
                                End If
                            End SyncLock

                    End Select

                End If

                ' check for canceled operation
                If _isExecuteImportCanceled Then
                    ' Checked once the current object is finished, so a started import is not cut
                    ' off halfway.
                    System.Threading.Thread.CurrentThread.Abort()
                End If

            Loop

        End Sub

        ''' <summary>
        ''' Retries delayed lines until none remain or a pass makes no progress. Each pass imports
        ''' the first line that is no longer delayed, then logs, counts and removes it. For example,
        ''' with [A, B, C] where A waits for B and B for C: pass 1 processes C, pass 2 B, pass 3 A,
        ''' and the list empties. A line that never succeeds leaves the count unchanged, which
        ''' aborts the thread.
        ''' </summary>
        Private Sub ProcessDelayedObjectsThread()

            Do While _DelayedObjects.Count > 0

                ' The count before the pass is compared with the count after it to detect a pass
                ' that processed nothing.
                Dim intDelObjCount As Integer = _DelayedObjects.Count

                ' Removing an item from the ArrayList invalidates this enumerator, so the loop
                ' leaves right after Remove. Each pass therefore processes at most one object.
                For Each stDelObj As String In _DelayedObjects

                    Dim arrImportData As Array

                    ' importing the object
                    arrImportData = ADImport.ImportData(stDelObj, _ADixImportJobDef, _ADixImportOp)

                    ' check for related exceptions
                    If _isImpLogError Then
                        ' A log write failure stops the retries at once, before another object is
                        ' imported.
                        System.Threading.Thread.CurrentThread.Abort()
                    End If

                    ' check if object could be processed this time
                    If arrImportData(1).ToString.ToUpper <> "DELAYED" Then

                        ' write to log file and handle related exceptions
                        Try
                            ' no sync block needed because this thread runs a single instance only
                            _ADixImportOp.ObjCounter += 1
                            ADix.WriteLogEntry(arrImportData(0), _swImpLog)
                        Catch ex As Exception
                            _isImpLogError = True
                            _exImpLog = ex
                            System.Threading.Thread.CurrentThread.Abort()
                        End Try

                        ' evaluate the import result and set value for ObjImported, ObjWarnings or ObjSkipped
                        Select Case arrImportData(1).ToString.ToUpper
                            ' The same mapping as in the workers: OK counts as imported, WARNING
                            ' as imported and warned, and anything else as skipped. No lock is
                            ' taken, because no other thread writes to these fields now.
                            Case "OK"

                                _ADixImportOp.ObjImported += 1
                                Console.ForegroundColor = _ConsoleOKColor
                                If _Verbose Then
                                    Console.WriteLine("  OK """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object successfully imported.")
                                Else
                                    Console.Write(".")
                                End If

                            Case "WARNING"
                                _ADixImportOp.ObjImported += 1
                                _ADixImportOp.ObjWarnings += 1
                                Console.ForegroundColor = _ConsoleWarningColor
                                If _Verbose Then
                                    Console.WriteLine("  Warning """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object successfully imported, but some attributes/attribute values were not updated.")
                                Else
                                    Console.Write(".")
                                End If

                            Case Else
                                _ADixImportOp.ObjSkipped += 1
                                Console.ForegroundColor = _ConsoleErrorColor
                                If _Verbose Then
                                    Console.WriteLine("  Error """ & Text.RegularExpressions.Regex.Replace(arrImportData(2), "\r|\n", "") & """ Object skipped due to an error.")
                                Else
                                    Console.Write(".")
                                End If
                        End Select
                        ' Removes the first element equal to this line. The loop below then
                        ' rescans from the start of the shortened list.
                        _DelayedObjects.Remove(stDelObj)

                        Exit For

                    End If

                Next

                ' check if number of delayed objects has changed, abort thread if nothing has changed
                If intDelObjCount = _DelayedObjects.Count Then System.Threading.Thread.CurrentThread.Abort()

                ' The cancel flag is checked once per pass, after the no-progress test, so a pass
                ' that removes an item can still be followed by a cancel stop.
                If _isExecuteImportCanceled Then System.Threading.Thread.CurrentThread.Abort()

            Loop

        End Sub

        ''' <summary>
        ''' Sets EndReason just as EndADExport does. For "ERROR" the exception must be non-null
        ''' because its message is read.
        ''' </summary>
        Private Sub EndADImport(ByVal endReason As String, ByRef ex As Exception)

            _isFinished = True

            If endReason = "CANCELED" Then
                _ADixImportOp.EndReason = "Canceled"
            ElseIf endReason = "ERROR" Then
                _ADixImportOp.EndReason = "Failed (" & ex.Message & ")"
            Else
                _ADixImportOp.EndReason = "Succeeded"
            End If

        End Sub

        ''' <summary>
        ''' Completes the import summary: the pending "OK", the end status, the end time and the
        ''' statistics. The prepared count includes delayed objects. Those that were retried
        ''' successfully appear under imported or warnings, and leftovers appear under skipped.
        ''' Durations use unpadded hours, minutes and seconds, as in the export summary.
        ''' </summary>
        Private Sub AddADImportStats(ByVal endReason As String, ByRef ex As Exception)

            ' add stats if operation was succesfull
            If Not _isExecuteImportCanceled And Not _isImpLogError And Not _isGetImportDataError Then
                _OpSum.AppendLine("OK")
            End If

            If endReason = "CANCELED" Then
                _OpSum.Append("Canceled" & vbNewLine & vbNewLine & "AD Import canceled by user interaction.")
            ElseIf endReason = "ERROR" Then
                If _isImpLogError Then
                    _OpSum.Append("Failed (" & ex.Message & "). An error occured while writing to the import log file." & vbNewLine & vbNewLine & "AD Import was unsuccessful.")
                Else
                    _OpSum.Append("Failed (" & ex.Message & ")" & vbNewLine & vbNewLine & "AD Import was unsuccessful.")
                End If
            Else
                _OpSum.Append(vbNewLine & "AD Import successfully executed. View the log file for more details.")
            End If

            ' set import end time
            _ADixImportOp.ImportEndTime = DateTime.Now

            ' import operation summary
            _OpSum.AppendLine(vbNewLine & vbNewLine & "Import statistics:")
            _OpSum.AppendLine(" Total number of objects prepared for import:     " & _ADixImportOp.ObjPrepared)
            _OpSum.AppendLine(" Total number of successfully imported objects:   " & _ADixImportOp.ObjImported)
            _OpSum.AppendLine(" Total number of objects imported with warnings:  " & _ADixImportOp.ObjWarnings)
            _OpSum.AppendLine(" Total number of objects skipped due to an error: " & _ADixImportOp.ObjSkipped)
            _OpSum.AppendLine(" Operation start time:                            " & _ADixImportOp.ImportStartTime.ToShortDateString & " " & _ADixImportOp.ImportStartTime.ToLongTimeString)
            _OpSum.AppendLine(" Operation end time:                              " & _ADixImportOp.ImportEndTime.ToShortDateString & " " & _ADixImportOp.ImportEndTime.ToLongTimeString)
            _OpSum.AppendLine(" Operation duration (h:m:s):                      " & _ADixImportOp.ImportEndTime.Subtract(_ADixImportOp.ImportStartTime).Hours & ":" & _ADixImportOp.ImportEndTime.Subtract(_ADixImportOp.ImportStartTime).Minutes & ":" & _ADixImportOp.ImportEndTime.Subtract(_ADixImportOp.ImportStartTime).Seconds)

        End Sub

        ''' <summary>
        ''' Writes the end marker, the summary and the summary markers to the import log, then
        ''' closes the writer in Finally. It must come after AddADImportStats so the summary is
        ''' complete. Write errors are printed and not rethrown.
        ''' </summary>
        Private Sub FinalizeImpLogFile()

            Try

                ' add import summary to log file
                ADix.WriteLogEntry("########################################## END OF LOG DATA ##########################################" & vbNewLine, _swImpLog)
                ADix.WriteLogEntry("########################################## TOP OF SUMMARY ###########################################", _swImpLog)
                ADix.WriteLogEntry(_OpSum.ToString, _swImpLog)
                ADix.WriteLogEntry("########################################## END OF SUMMARY ###########################################", _swImpLog)

            Catch ex As Exception When ADix.objADixGeneralSettings.ADixStackTrace = False
                ' The ADixStackTrace setting decides whether the printed error also includes the
                ' stack trace.
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine("Error " & Err.Number & ": " & Err.Description)
            Catch ex As Exception When ADix.objADixGeneralSettings.ADixStackTrace = True
                Console.ForegroundColor = _ConsoleErrorColor
                Console.WriteLine("Error " & Err.Number & ": " & Err.Description & ex.StackTrace)
            Finally

                ' close log file
                If _swImpLog IsNot Nothing Then _swImpLog.Close()

                ' set operation status
                _isFinished = True

            End Try

        End Sub

        ' ADixWelcome interface functions
        Public Function GetXMLItemObject(ByVal xPath As String, ByVal itemProperties As ArrayList) As ArrayList

            ' variable declaration
            Dim alReturn As New ArrayList({"0"})
            ' Loads the configuration file on each call and selects one node by XPath, relative to
            ' the root element. It returns a list holding a status, the node's name attribute and
            ' the inner text of each requested child element, in request order. For example,
            ' properties ("Description", "ExpFile") give [1, name, description text, file path].
            ' If the node, its name attribute or any child is missing, or loading fails, the
            ' status is 0 and the list holds only what was collected before the failure.
            Dim xpReturn As Xml.XmlNode
            Dim xpItem As Xml.XmlNode
            Dim xdd As New Xml.XmlDataDocument()
            Dim rootNode As Xml.XmlElement

            Try
                ' With XmlResolver set to Nothing, external DTDs and entities referenced by the
                ' file are not fetched during Load.
                xdd.XmlResolver = Nothing
                xdd.Load(ADix.objADixGeneralSettings.ADixCfgFile)
                rootNode = xdd.DocumentElement
                ' A "descendant::" step matches the first element with that id at any depth.
                ' SelectSingleNode returns Nothing when there is no match, and reading Attributes
                ' from Nothing then throws, which gives status 0.
                xpReturn = rootNode.SelectSingleNode(xPath)
                alReturn.AddRange(New String() {xpReturn.Attributes("name").Value})
                For propertyIndex As Byte = 0 To itemProperties.Count - 1
                    ' Item(name) returns the first child element with that name. InnerText also
                    ' includes the text of any nested elements.
                    xpItem = xpReturn.Item(itemProperties.Item(propertyIndex))
                    If xpItem Is Nothing Then
                        Throw New Xml.XmlException
                    Else
                        alReturn.AddRange(New String() {xpItem.InnerText})
                    End If
                Next
                ' The status is set last, so a 1 means every lookup above succeeded.
                alReturn(0) = 1

            Catch ex As Exception
                ' Any error sets the status to 0, and callers check that slot before reading the
                ' other entries.
                alReturn(0) = 0
            Finally
                GetXMLItemObject = alReturn
            End Try

        End Function

        ' Console functions
        Private Sub OnCancelKeyPress(ByVal sender As Object, ByVal e As ConsoleCancelEventArgs)

            ' Both flags are set because only one operation runs per invocation, and the handler
            ' does not know which one it is. Setting e.Cancel keeps the process alive, so the
            ' workers can finish their current item and the coordinator can write the canceled
            ' summary and exit code 41 or 51.
            _isExecuteExportCanceled = True
            _isExecuteImportCanceled = True
            e.Cancel = True

        End Sub

    End Class

    ''' <summary>
    ''' Carries a validation message from the header checks in ImportOp to that method's Catch
    ''' block. There the message becomes part of EndReason and the summary.
    ''' </summary>
    Private Class InvalidImpFileException
        Inherits System.SystemException
        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

    End Class

End Module
