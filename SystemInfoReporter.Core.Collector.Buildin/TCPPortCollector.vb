' Reads name, address and port triples from an XML file at Startup, and on Run tries a TCP
' connection to each one. It writes only whether the connection was established; no data is sent.
' Startup must come first, since Run uses the writers, entries and m_error that it sets. A
' configuration error is written once under the category in place of all port checks. Each target
' gets a section with a success entry or an error, then a blank line.
Imports System.Net.Sockets
Imports SystemInfoReporter.Core.Writer

Public Class TCPPortCollector
    Implements ICollector

#Region "Implementation of the ICollector interface"

    Public Sub Cleanup() Implements ICollector.Cleanup
    End Sub

    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("TCP Port Information", m_writers)
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
            Return
        End If
        For Each entry As TCPPortEntry In m_entries
            ' tcp starts as Nothing so that Finally can tell whether a client was created before
            ' an exception.
            Dim tcp As TcpClient = Nothing
            Try
                WritersHelper.WriteSection( _
                  entry.Name + " (" + entry.Address + ":" + entry.Port.ToString + ")", _
                  m_writers)
                tcp = New TcpClient()
                ' Connect blocks until it connects or fails, with no timeout set here. A refused
                ' connection, an unresolvable host, or a port outside 0 to 65535 throws, and the
                ' Catch writes the message as a section error.
                tcp.Connect(entry.Address, entry.Port)
                WritersHelper.WriteEntry("Connection established", m_writers)
            Catch e As Exception
                WritersHelper.WriteSectionError( _
                  "Error connecting to port (" + e.Message + ")", _
                  m_writers)
            Finally
                ' The socket is closed as soon as reachability is known, whether or not it connected.
                If tcp IsNot Nothing Then tcp.Close()
                ' Clearing the variable keeps the next iteration from seeing this target's client.
                tcp = Nothing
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
    ''' Expects a ServerPort table with Name, Address and Port columns. A Port text that is not an
    ''' integer makes Convert.ToInt32 throw, which fails the whole configuration and stores the
    ''' exception text in m_error.
    ''' </summary>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ds.ReadXml(fName)
            m_entries = New List(Of TCPPortEntry)
            For row As Integer = 0 To ds.Tables("ServerPort").Rows.Count - 1
                With ds.Tables("ServerPort").Rows(row)
                    m_entries.Add( _
                      New TCPPortEntry( _
                        Convert.ToString(.Item("Name")), _
                        Convert.ToString(.Item("Address")), _
                        Convert.ToInt32(.Item("Port"))))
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
    Protected m_entries As List(Of TCPPortEntry)
    Protected m_error As String

#End Region

End Class

''' <summary>
''' Holds one configured TCP target: a display name, a host name or address, and the port to connect
''' to.
''' </summary>
Public Class TCPPortEntry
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

    Public Property Port() As Integer
        Get
            Return m_port
        End Get
        Set(ByVal Value As Integer)
            m_port = Value
        End Set
    End Property

    Public Sub New(ByVal name As String, ByVal address As String, ByVal port As Integer)

        m_name = name
        m_address = address
        m_port = port

    End Sub

    Protected m_name As String
    Protected m_address As String
    Protected m_port As Integer

End Class
