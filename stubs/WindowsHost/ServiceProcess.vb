' Stand-in for the Windows service manager (System.ServiceProcess), which Mono does not
' implement: the services are the rows of the host data file's table Service (HostData.vb).
' Only the members the collectors call are here.

Namespace Global.System.ServiceProcess

    Public Enum ServiceControllerStatus
        Stopped = 1
        StartPending = 2
        StopPending = 3
        Running = 4
        ContinuePending = 5
        PausePending = 6
        Paused = 7
    End Enum

    <Flags>
    Public Enum ServiceType
        KernelDriver = 1
        FileSystemDriver = 2
        Adapter = 4
        RecognizerDriver = 8
        Win32OwnProcess = 16
        Win32ShareProcess = 32
        InteractiveProcess = 256
    End Enum

    ''' <summary>
    ''' One service: a row with DisplayName, ServiceName, Status and ServiceType, the last two
    ''' by their enum names.
    ''' </summary>
    Public Class ServiceController
        Inherits ComponentModel.Component

        Private ReadOnly m_row As DataRow

        Private Sub New(ByVal row As DataRow)
            m_row = row
        End Sub

        Public Shared Function GetServices() As ServiceController()
            Return HostData.Read().Tables("Service").Rows.Cast(Of DataRow)().Select(Function(r) New ServiceController(r)).ToArray()
        End Function

        Public ReadOnly Property DisplayName As String
            Get
                Return Convert.ToString(m_row("DisplayName"))
            End Get
        End Property

        Public ReadOnly Property ServiceName As String
            Get
                Return Convert.ToString(m_row("ServiceName"))
            End Get
        End Property

        Public ReadOnly Property Status As ServiceControllerStatus
            Get
                Return CType([Enum].Parse(GetType(ServiceControllerStatus), Convert.ToString(m_row("Status"))), ServiceControllerStatus)
            End Get
        End Property

        Public ReadOnly Property ServiceType As ServiceType
            Get
                Return CType([Enum].Parse(GetType(ServiceType), Convert.ToString(m_row("ServiceType"))), ServiceType)
            End Get
        End Property

    End Class

End Namespace
