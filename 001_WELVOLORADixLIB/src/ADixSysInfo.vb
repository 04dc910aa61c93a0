' Collects operating system details through WMI and keeps them as display strings. GetSysInfo must
' be called first, because until then OSName, OSLanguage and both memory values read empty, and
' their private setters let only this class fill them. It runs four separate queries of the
' Win32_OperatingSystem class, each reading one property from every returned instance and joining
' the values with "; ". A failure in one query stores that exception's message in its property,
' and the remaining queries still run. OSVersion and OSServicePack ignore GetSysInfo and read
' Environment.OSVersion afresh on each access.
Imports System.Management

Public Class ADixSysInfo

#Region "Fields"

    Private _OSName As String = ""
    Private _OSVersion As String = ""
    Private _OSServicePack As String = ""
    Private _OSLanguage As String = ""
    Private _TotalPhysicalMemory As String = ""
    Private _AvailablePhysicalMemory As String = ""

#End Region

#Region "Properties"

    Public Property OSName() As String
        Get
            Return _OSName
        End Get
        Private Set(ByVal Value As String)
            _OSName = Value
        End Set
    End Property

    Public ReadOnly Property OSVersion() As String
        Get
            Return Environment.OSVersion.Version.ToString()
        End Get
    End Property

    Public ReadOnly Property OSServicePack() As String
        Get
            Return Environment.OSVersion.ServicePack
        End Get
    End Property

    Public Property OSLanguage() As String
        Get
            Return _OSLanguage
        End Get
        Private Set(ByVal Value As String)
            _OSLanguage = Value
        End Set
    End Property

    Public Property TotalPhysicalMemory() As String
        Get
            Return _TotalPhysicalMemory
        End Get
        Private Set(ByVal Value As String)
            _TotalPhysicalMemory = Value
        End Set
    End Property

    Public Property AvailablePhysicalMemory() As String
        Get
            Return _AvailablePhysicalMemory
        End Get
        Private Set(ByVal Value As String)
            _AvailablePhysicalMemory = Value
        End Set
    End Property

#End Region

#Region "Methods"

    Public Sub GetSysInfo()

        ' Read Operating-System-Name
        Try
            Dim WMIOperatingSystem As New ManagementClass("Win32_OperatingSystem")
            Dim WMIQueueProductResult As ManagementObjectCollection = WMIOperatingSystem.GetInstances()
            Dim QueueProduct As String = ""
            For Each Product As ManagementObject In WMIQueueProductResult
                ' A missing property value makes ToString throw NullReferenceException, which the
                ' Catch below turns into the stored text.
                QueueProduct = QueueProduct & Product("Caption").ToString() & "; "
            Next
            ' Drops the trailing "; " added after the last instance: one instance gives "X; "
            ' (length 3), which keeps 1 character and yields "X", and two instances give "A; B".
            ' With no instances the length is -2, so Mid throws ArgumentException and its message
            ' becomes the value.
            OSName = Mid(QueueProduct, 1, Len(QueueProduct) - 2)
        Catch ex As Exception
            OSName = ex.Message
        End Try

        ' Read Operating-System-Language
        Try
            Dim WMIOperatingSystem As New ManagementClass("Win32_OperatingSystem")
            Dim WMIQueueProductResult As ManagementObjectCollection = WMIOperatingSystem.GetInstances()
            Dim QueueProduct As String = ""
            For Each Product As ManagementObject In WMIQueueProductResult
                ' OSLanguage arrives as a numeric language code, so the stored text is a number
                ' and not a language name.
                QueueProduct = QueueProduct & Product("OSLanguage").ToString() & "; "
            Next
            OSLanguage = Mid(QueueProduct, 1, Len(QueueProduct) - 2)
        Catch ex As Exception
            OSLanguage = ex.Message
        End Try

        ' Read Operating-System-Total-Physical-Memory
        Try
            Dim WMIOperatingSystem As New ManagementClass("Win32_OperatingSystem")
            Dim WMIQueueProductResult As ManagementObjectCollection = WMIOperatingSystem.GetInstances()
            Dim QueueProduct As String = ""
            For Each Product As ManagementObject In WMIQueueProductResult
                ' WMI reports TotalVisibleMemorySize and FreePhysicalMemory in kilobytes, and the
                ' text keeps that unit without conversion.
                QueueProduct = QueueProduct & Product("TotalVisibleMemorySize").ToString() & "; "
            Next
            TotalPhysicalMemory = Mid(QueueProduct, 1, Len(QueueProduct) - 2)
        Catch ex As Exception
            TotalPhysicalMemory = ex.Message
        End Try

        ' Read Operating-System-Available-Physical-Memory
        Try
            Dim WMIOperatingSystem As New ManagementClass("Win32_OperatingSystem")
            Dim WMIQueueProductResult As ManagementObjectCollection = WMIOperatingSystem.GetInstances()
            Dim QueueProduct As String = ""
            For Each Product As ManagementObject In WMIQueueProductResult
                ' The free-memory figure is a snapshot taken when GetSysInfo ran, and it does not
                ' change until GetSysInfo is called again.
                QueueProduct = QueueProduct & Product("FreePhysicalMemory").ToString() & "; "
            Next
            AvailablePhysicalMemory = Mid(QueueProduct, 1, Len(QueueProduct) - 2)
        Catch ex As Exception
            AvailablePhysicalMemory = ex.Message
        End Try

    End Sub

#End Region

End Class
