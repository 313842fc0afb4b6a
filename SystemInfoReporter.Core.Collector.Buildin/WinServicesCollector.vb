' Lists every service known to the local machine, writing each one's display name, service name,
' status and type under a single section. Unlike the configured collectors, it reads no file:
' Startup only stores the writers and ignores cfgFile, so Run has no configuration error to check.
Imports System.ServiceProcess
Imports SystemInfoReporter.Core.Writer

Public Class WinServicesCollector
    Implements ICollector

#Region "Implementation of the ICollector interface"

    Public Sub Cleanup() Implements ICollector.Cleanup
    End Sub

    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("Windows Services Information", m_writers)
        WritersHelper.WriteSection("Services", m_writers)
        Try
            ' If the service list cannot be read, the outer Catch writes one section error and
            ' nothing is listed.
            Dim sc() As ServiceController = ServiceController.GetServices()
            For i As Integer = 0 To sc.GetUpperBound(0)
                ' A per-service Try lets a failure on one service write an entry error and
                ' continue. The blank entry and Dispose below still run for that service.
                Try
                    WritersHelper.WriteEntry("Friendly name", sc(i).DisplayName, m_writers)
                    WritersHelper.WriteEntry("Service name", sc(i).ServiceName, m_writers)
                    WritersHelper.WriteEntry("Status", sc(i).Status.ToString, m_writers)
                    WritersHelper.WriteEntry("Type", sc(i).ServiceType.ToString, m_writers)
                Catch e As Exception
                    WritersHelper.WriteEntryError( _
                      "Error retrieving information for service (" + e.Message + ")", _
                      m_writers)
                End Try
                WritersHelper.WriteBlankEntry(m_writers)
                ' Each controller is disposed once its properties have been written.
                sc(i).Dispose()
            Next
        Catch e As Exception
            WritersHelper.WriteSectionError( _
              "Error retrieving information for services (" + e.Message + ")", _
              m_writers)
        End Try
    End Sub

    Public Sub Startup( _
        ByVal cfgFile As String, _
        ByVal writers As List(Of IWriter)) _
        Implements ICollector.Startup

        m_writers = writers

    End Sub

#End Region

#Region "Private and implementation routines"

#End Region

#Region "Private member data"

    Protected m_writers As List(Of IWriter)

#End Region

End Class
