' Reads named network addresses from an XML file at Startup, and on Run pings each one and writes
' either the round-trip time or the failure status. Startup must come first, since Run relies on
' the writers, entries and m_error that it sets. A configuration error replaces all per-address
' output with a single category error. Each address gets a section with one result line and a
' trailing blank.
Imports SystemInfoReporter.Core.Writer

Public Class PingCollector
    Implements ICollector

#Region "Implementation of the ICollector interface"

    Public Sub Cleanup() Implements ICollector.Cleanup
    End Sub

    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("Ping Information", m_writers)
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
            Return
        End If
        For Each entry As PingEntry In m_entries
            ' A new Ping is used for each address and disposed in Finally, even when Send throws.
            Dim ping As New Net.NetworkInformation.Ping()
            Try
                WritersHelper.WriteSection(entry.Name + " (" + entry.Address + ")", m_writers)
                ' A reply that is not Success, such as TimedOut, is not an exception. It is
                ' reported through the status name in the Else branch. Errors such as an
                ' unresolvable name throw and reach the Catch.
                Dim reply As Net.NetworkInformation.PingReply = ping.Send(entry.Address)
                If reply.Status = Net.NetworkInformation.IPStatus.Success Then
                    WritersHelper.WriteEntry( _
                      "Ping succeeded, roundtrip=" + reply.RoundtripTime.ToString + " ms", _
                      m_writers)
                Else
                    WritersHelper.WriteSectionError( _
                      "Ping failed (" + reply.Status.ToString + ")", _
                      m_writers)
                End If
            Catch e As Exception
                WritersHelper.WriteSectionError( _
                  "Error sending ping (" + e.Message + ")", _
                  m_writers)
            Finally
                ping.Dispose()
                ping = Nothing
            End Try
            WritersHelper.WriteBlank(m_writers)
        Next
    End Sub

    Public Sub Startup( _
        ByVal cfgFile As String, _
        ByVal writers As List(Of IWriter)) _
        Implements ICollector.Startup

        m_writers = writers
        ReadConfiguration(cfgFile)

    End Sub

#End Region

#Region "Private and implementation routines"

    ''' <summary>
    ''' Expects a PingAddress table with Name and Address columns. Any read or lookup failure stores
    ''' the exception text in m_error, and Run then writes only that text.
    ''' </summary>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ds.ReadXml(fName)
            m_entries = New List(Of PingEntry)
            For row As Integer = 0 To ds.Tables("PingAddress").Rows.Count - 1
                With ds.Tables("PingAddress").Rows(row)
                    m_entries.Add( _
                      New PingEntry( _
                        Convert.ToString(.Item("Name")), _
                        Convert.ToString(.Item("Address"))))
                End With
            Next
            ds.Dispose()
            ds = Nothing
            m_error = ""
        Catch e As Exception
            m_error = e.ToString
        End Try
    End Sub

#End Region

#Region "Private member data"

    Protected m_writers As List(Of IWriter)
    Protected m_entries As List(Of PingEntry)
    Protected m_error As String

#End Region

End Class

''' <summary>
''' Holds one configured ping target: a display name and the host name or IP address passed to
''' Ping.Send.
''' </summary>
Public Class PingEntry
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property Address() As String
        Get
            Return m_address
        End Get
        Set(ByVal Value As String)
            m_address = Value
        End Set
    End Property

    Public Sub New(ByVal name As String, ByVal address As String)

        m_name = name
        m_address = address

    End Sub

    Protected m_name As String
    Protected m_address As String

End Class
