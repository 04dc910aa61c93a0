' Stand-in for the TSUSEREXLib COM interop assembly (the Remote Desktop Services user extension of
' ADSI), which no package registry serves. It declares only the properties that the library reads
' and sets; the directory's own user objects implement them (DirectoryEntry.NativeObject), so
' nothing here has a body.
Namespace TSUSEREXLib

    Public Interface IADsTSUserEx
        Property AllowLogon As Integer
        Property BrokenConnectionAction As Integer
        Property ConnectClientDrivesAtLogon As Integer
        Property ConnectClientPrintersAtLogon As Integer
        Property DefaultToMainPrinter As Integer
        Property EnableRemoteControl As Integer
        Property MaxConnectionTime As Integer
        Property MaxDisconnectionTime As Integer
        Property MaxIdleTime As Integer
        Property ReconnectionAction As Integer
        Property TerminalServicesHomeDirectory As String
        Property TerminalServicesHomeDrive As String
        Property TerminalServicesInitialProgram As String
        Property TerminalServicesProfilePath As String
        Property TerminalServicesWorkDirectory As String
    End Interface

    Public Interface ADsTSUserEx
        Inherits IADsTSUserEx
    End Interface

End Namespace
