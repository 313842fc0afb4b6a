' Stand-in for SQL Server: speaks as much TDS 7.4 as System.Data.SqlClient uses (PRELOGIN
' without encryption, LOGIN7, SQL batches) and runs each batch on SQLite through
' Mono.Data.Sqlite. The login's database NAME is the file NAME.db of the served folder.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Mono.Data.Sqlite

Public Class TdsServer

    ' Packet types
    Private Const SQLBATCH As Byte = &H1
    Private Const REPLY As Byte = &H4
    Private Const LOGIN7 As Byte = &H10
    Private Const PRELOGIN As Byte = &H12

    ' Replies are cut into packets no larger than the client's smallest packet size.
    Private Const PACKET_SIZE As Integer = 4096

    ' DONE status bits
    Private Const DONE_MORE As UShort = &H1
    Private Const DONE_ERROR As UShort = &H2
    Private Const DONE_COUNT As UShort = &H10

    Private ReadOnly m_listener As TcpListener
    Private ReadOnly m_folder As String

    Public Sub New(ByVal port As Integer, ByVal folder As String)
        m_listener = New TcpListener(IPAddress.Loopback, port)
        m_folder = folder
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(m_listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    ''' <summary>
    ''' Listens, and serves each connection on its own thread until the client closes it.
    ''' </summary>
    Public Sub Start()
        m_listener.Start()
        Dim accepting As New Threading.Thread(AddressOf Accept) With {.IsBackground = True}
        accepting.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Stop()
    End Sub

    Private Sub Accept()
        Try
            Do
                Dim client As TcpClient = m_listener.AcceptTcpClient()
                Dim serving As New Threading.Thread(Sub() Serve(client)) With {.IsBackground = True}
                serving.Start()
            Loop
        Catch ex As Exception
            ' The listener was stopped.
        End Try
    End Sub

    Private Sub Serve(ByVal client As TcpClient)
        Dim db As SqliteConnection = Nothing
        Try
            Dim stream As NetworkStream = client.GetStream()
            Do
                Dim type As Byte
                Dim message As Byte() = ReadMessage(stream, type)
                If message Is Nothing Then Exit Do
                Select Case type
                    Case PRELOGIN
                        Send(stream, PreLoginReply())
                    Case LOGIN7
                        Send(stream, Login(message, db))
                    Case SQLBATCH
                        Send(stream, Batch(message, db))
                End Select
            Loop
        Catch ex As IOException
            ' The client went away.
        Finally
            If db IsNot Nothing Then db.Dispose()
            client.Close()
        End Try
    End Sub

#Region "Messages"

    ''' <summary>
    ''' Version 16.0, and encryption "not supported", so that no TLS is used.
    ''' </summary>
    Private Shared Function PreLoginReply() As Byte()
        Return {&H0, 0, 11, 0, 6, &H1, 0, 17, 0, 1, &HFF, 16, 0, 0, 0, 0, 0, &H2}
    End Function

    ''' <summary>
    ''' Opens the database the login names, or answers error 4060 when it has no file (SqlClient
    ''' counts 4060 as transient and tries the login once more after its retry interval).
    ''' </summary>
    Private Function Login(ByVal message As Byte(), ByRef db As SqliteConnection) As Byte()
        Dim name As String = Encoding.Unicode.GetString(message, BitConverter.ToUInt16(message, 68), BitConverter.ToUInt16(message, 70) * 2)
        Dim fName As String = Path.Combine(m_folder, name + ".db")
        Dim reply As New BinaryWriter(New MemoryStream())
        If Not File.Exists(fName) Then
            WriteError(reply, 4060, 11, "Cannot open database """ + name + """ requested by the login. The login failed.")
            WriteDone(reply, DONE_ERROR, 0)
        Else
            db = New SqliteConnection("Data Source=" + fName)
            db.Open()
            WriteToken(reply, &HE3, Sub(w)
                                        w.Write(CByte(1))
                                        WriteBVarChar(w, name)
                                        WriteBVarChar(w, "master")
                                    End Sub)
            WriteToken(reply, &HAD, Sub(w)
                                        w.Write(CByte(1))
                                        w.Write(New Byte() {&H74, 0, 0, &H4})
                                        WriteBVarChar(w, "SQL Server stand-in")
                                        w.Write(New Byte() {16, 0, 0, 0})
                                    End Sub)
            WriteDone(reply, 0, 0)
        End If
        Return CType(reply.BaseStream, MemoryStream).ToArray()
    End Function

    ''' <summary>
    ''' Runs the batch text on SQLite and answers every result set as NVARCHAR columns; an
    ''' SQLite error is answered with its message.
    ''' </summary>
    Private Function Batch(ByVal message As Byte(), ByVal db As SqliteConnection) As Byte()
        ' The text follows ALL_HEADERS, whose first four bytes hold its length.
        Dim headers As Integer = BitConverter.ToInt32(message, 0)
        Dim sql As String = Encoding.Unicode.GetString(message, headers, message.Length - headers)
        Dim reply As New BinaryWriter(New MemoryStream())
        Try
            Using command As New SqliteCommand(sql, db), reader As SqliteDataReader = command.ExecuteReader()
                Do
                    If reader.FieldCount > 0 Then
                        WriteColumns(reply, reader)
                        Dim rows As Long = 0
                        While reader.Read()
                            WriteRow(reply, reader)
                            rows += 1
                        End While
                        WriteDone(reply, DONE_MORE Or DONE_COUNT, rows)
                    End If
                Loop While reader.NextResult()
            End Using
            WriteDone(reply, 0, 0)
        Catch ex As Exception
            WriteError(reply, 50000, 16, ex.Message)
            WriteDone(reply, DONE_ERROR, 0)
        End Try
        Return CType(reply.BaseStream, MemoryStream).ToArray()
    End Function

#End Region

#Region "Tokens"

    ''' <summary>
    ''' COLMETADATA: every column nullable NVARCHAR(4000), named as SQLite names it.
    ''' </summary>
    Private Shared Sub WriteColumns(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader)
        w.Write(CByte(&H81))
        w.Write(CUShort(reader.FieldCount))
        For i As Integer = 0 To reader.FieldCount - 1
            w.Write(0UI)
            w.Write(CUShort(&H1))
            w.Write(CByte(&HE7))
            w.Write(CUShort(8000))
            w.Write(New Byte() {&H9, &H4, &HD0, &H0, &H34})
            WriteBVarChar(w, reader.GetName(i))
        Next
    End Sub

    Private Shared Sub WriteRow(ByVal w As BinaryWriter, ByVal reader As SqliteDataReader)
        w.Write(CByte(&HD1))
        For i As Integer = 0 To reader.FieldCount - 1
            If reader.IsDBNull(i) Then
                w.Write(UShort.MaxValue)
            Else
                Dim value As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(reader.GetValue(i), Globalization.CultureInfo.InvariantCulture))
                w.Write(CUShort(value.Length))
                w.Write(value)
            End If
        Next
    End Sub

    Private Shared Sub WriteError(ByVal w As BinaryWriter, ByVal number As Integer, ByVal severity As Byte, ByVal text As String)
        WriteToken(w, &HAA, Sub(t)
                                t.Write(number)
                                t.Write(CByte(1))
                                t.Write(severity)
                                t.Write(CUShort(text.Length))
                                t.Write(Encoding.Unicode.GetBytes(text))
                                WriteBVarChar(t, "")
                                WriteBVarChar(t, "")
                                t.Write(1)
                            End Sub)
    End Sub

    Private Shared Sub WriteDone(ByVal w As BinaryWriter, ByVal status As UShort, ByVal rows As Long)
        w.Write(CByte(&HFD))
        w.Write(status)
        w.Write(CUShort(&HC1))
        w.Write(rows)
    End Sub

    ''' <summary>
    ''' A token whose body follows its two-byte length.
    ''' </summary>
    Private Shared Sub WriteToken(ByVal w As BinaryWriter, ByVal token As Byte, ByVal body As Action(Of BinaryWriter))
        Dim buffer As New MemoryStream()
        body(New BinaryWriter(buffer))
        w.Write(token)
        w.Write(CUShort(buffer.Length))
        w.Write(buffer.ToArray())
    End Sub

    Private Shared Sub WriteBVarChar(ByVal w As BinaryWriter, ByVal text As String)
        w.Write(CByte(text.Length))
        w.Write(Encoding.Unicode.GetBytes(text))
    End Sub

#End Region

#Region "Packets"

    ''' <summary>
    ''' Reads the packets of one message up to the one marked end of message. Nothing when the
    ''' client has closed the connection.
    ''' </summary>
    Private Shared Function ReadMessage(ByVal stream As Stream, ByRef type As Byte) As Byte()
        Dim message As New MemoryStream()
        Do
            Dim header As Byte() = ReadBytes(stream, 8)
            If header Is Nothing Then Return Nothing
            type = header(0)
            Dim payload As Byte() = ReadBytes(stream, (header(2) * 256 + header(3)) - 8)
            If payload Is Nothing Then Return Nothing
            message.Write(payload, 0, payload.Length)
            If (header(1) And 1) = 1 Then Return message.ToArray()
        Loop
    End Function

    Private Shared Function ReadBytes(ByVal stream As Stream, ByVal count As Integer) As Byte()
        Dim data(count - 1) As Byte
        Dim done As Integer = 0
        While done < count
            Dim n As Integer = stream.Read(data, done, count - done)
            If n = 0 Then Return Nothing
            done += n
        End While
        Return data
    End Function

    Private Shared Sub Send(ByVal stream As Stream, ByVal message As Byte())
        Dim offset As Integer = 0
        Dim packet As Byte = 1
        Do
            Dim size As Integer = Math.Min(PACKET_SIZE - 8, message.Length - offset)
            Dim last As Boolean = offset + size = message.Length
            Dim header As Byte() = {REPLY, CByte(If(last, 1, 0)), CByte((size + 8) \ 256), CByte((size + 8) Mod 256), 0, 0, packet, 0}
            stream.Write(header, 0, 8)
            stream.Write(message, offset, size)
            offset += size
            packet = CByte((packet + 1) Mod 256)
            If last Then Exit Do
        Loop
        stream.Flush()
    End Sub

#End Region

End Class
