' Reads a list of SQL Server targets from an XML file at Startup, and on Run sends each target's
' query and writes the returned rows to every writer. Startup must come first: it stores the
' writer list and calls ReadConfiguration, which fills m_entries or puts the exception text in
' m_error. Run checks that error before touching any entry. Each MSSQLEntry carries one target's
' settings and builds its own connection string. Failures are written as section or entry errors,
' and the loop then moves on to the next target.
Imports SystemInfoReporter.Core.Writer

Public Class MSSQLCollector
    Implements ICollector

#Region "Implementation of the ICollector interface"

    Public Sub Cleanup() Implements ICollector.Cleanup
    End Sub

    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("MSSQL Information", m_writers)
        ' When the configuration could not be read, the error is written once under the category
        ' and no server is contacted.
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
            Return
        End If
        ' Each target gets a section header, its rows or an error, and a trailing blank line. A
        ' failure on one target does not stop the others.
        For Each entry As MSSQLEntry In m_entries

            Try
                WritersHelper.WriteSection(entry.Server + ", " + entry.Database, m_writers)
                Dim connection As SqlClient.SqlConnection = Nothing
                Dim adapter As SqlClient.SqlDataAdapter = Nothing
                ' Errors from connecting, querying or reading rows are written under the current
                ' section. Rows that were already written stay in the output.
                Try
                    connection = _
                      New SqlClient.SqlConnection(entry.getConnectionString)
                    connection.Open()

                    Dim ds As New DataSet
                    adapter = _
                      New SqlClient.SqlDataAdapter(entry.SQLQuery, connection)
                    adapter.Fill(ds)
                    ' Fill has already copied the results into ds, so the adapter and connection
                    ' are released here, before any output is written.
                    adapter.Dispose()
                    adapter = Nothing
                    connection.Close()
                    connection.Dispose()
                    connection = Nothing

                    Dim i As Integer

                    ' Every table the query returns is walked. Each table needs a "content"
                    ' column, because Item("content") throws otherwise and the inner Catch reports
                    ' the error.
                    For j As Integer = 0 To ds.Tables.Count - 1
                        For i = 0 To ds.Tables(j).Rows.Count - 1
                            Dim section As String = Convert.ToString(ds.Tables(j).Rows(i).Item("content"))
                            ' Only these three content values write a heading. Any other value,
                            ' including DBNull, which Convert.ToString turns into "", writes no
                            ' heading, but the row's other columns are still written.
                            Select Case section
                                Case "SystemInformation"
                                    WritersHelper.WriteEntry("System Information", m_writers)
                                Case "DatabaseInformation"
                                    WritersHelper.WriteEntry("Database Information", m_writers)
                                Case "TableInfo"
                                    WritersHelper.WriteEntry("Table Information", m_writers)
                            End Select

                            For c As Integer = 0 To ds.Tables(j).Columns.Count - 1
                                ' The name is lower-cased before comparing, so a column named
                                ' "Content" or "CONTENT" is also kept out of the name/value
                                ' output.
                                If ds.Tables(j).Columns(c).ColumnName.ToLower() <> "content" Then
                                    WritersHelper.WriteEntry( _
                                      ds.Tables(j).Columns(c).ColumnName, _
                                      StringOrNull(ds.Tables(j).Rows(i).Item(c)), _
                                      m_writers)
                                End If
                            Next
                            ' A blank entry separates one row from the next.
                            WritersHelper.WriteBlankEntry(m_writers)
                        Next
                    Next

                Catch e As Exception
                    WritersHelper.WriteEntryError( _
                      "Error retrieving MSSQL information for database (" + e.Message + ")", _
                      m_writers)
                Finally
                    ' A failed query leaves these set; on success they were disposed above.
                    If adapter IsNot Nothing Then adapter.Dispose()
                    If connection IsNot Nothing Then connection.Dispose()
                End Try

            Catch e As Exception
                WritersHelper.WriteSectionError( _
                  "Error retrieving MSSQL information (" + e.Message + ")", _
                  m_writers)
            End Try

            ' The blank line is written for failed targets too, so sections stay separated.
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
    ''' The file must contain an MSSQLServer table whose rows have DatabaseServer, Instance,
    ''' Database, UseIntegratedSecurity, UserID, Password and SQLQuery columns. A missing file, a
    ''' missing table (Tables returns Nothing), a missing column or a bad boolean throws. The Catch
    ''' then stores the full exception text in m_error, which makes Run skip all targets.
    ''' </summary>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ds.ReadXml(fName)
            m_entries = New List(Of MSSQLEntry)
            For row As Integer = 0 To ds.Tables("MSSQLServer").Rows.Count - 1
                With ds.Tables("MSSQLServer").Rows(row)
                    ' ReadXml without a schema loads values as strings, so UseIntegratedSecurity
                    ' must read "true" or "false" in any case. A value such as "1" makes
                    ' Convert.ToBoolean throw, and the whole configuration counts as failed.
                    m_entries.Add( _
                      New MSSQLEntry( _
                      Convert.ToString(.Item("DatabaseServer")), _
                      Convert.ToString(.Item("Instance")), _
                      Convert.ToString(.Item("Database")), _
                      Convert.ToBoolean(.Item("UseIntegratedSecurity")), _
                      Convert.ToString(.Item("UserID")), _
                      Convert.ToString(.Item("Password")), _
                      Convert.ToString(.Item("SQLQuery"))))
                End With
            Next
            ds.Dispose()
            ds = Nothing
            m_error = ""
        Catch e As Exception
            m_error = e.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Null cells print as "&lt;null&gt;" instead of the empty string that Convert.ToString would
    ''' give for DBNull. This keeps a null apart from a real empty value.
    ''' </summary>
    Protected Function StringOrNull(ByVal o As Object) As String
        If IsDBNull(o) OrElse o Is Nothing Then
            Return "<null>"
        End If
        Return Convert.ToString(o)
    End Function

#End Region

#Region "Private member data"

    Protected m_writers As List(Of IWriter)
    Protected m_entries As List(Of MSSQLEntry)
    ''' <summary>
    ''' Holds "" after a successful read and the exception text after a failed one. Run treats any
    ''' non-empty value as a reason to report only the error.
    ''' </summary>
    Protected m_error As String

#End Region

End Class

Public Class MSSQLEntry

    Public Property Server() As String
        Get
            Return m_server
        End Get
        Set(ByVal Value As String)
            m_server = Value
        End Set
    End Property

    Public Property Instance() As String
        Get
            Return m_instance
        End Get
        Set(ByVal Value As String)
            m_instance = Value
        End Set
    End Property

    Public Property Database() As String
        Get
            Return m_database
        End Get
        Set(ByVal Value As String)
            m_database = Value
        End Set
    End Property

    Public Property UseIntegratedSecurity() As Boolean
        Get
            Return m_useIntegratedSecurity
        End Get
        Set(ByVal Value As Boolean)
            m_useIntegratedSecurity = Value
        End Set
    End Property

    Public Property UserID() As String
        Get
            Return m_userID
        End Get
        Set(ByVal Value As String)
            m_userID = Value
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_password
        End Get
        Set(ByVal Value As String)
            m_password = Value
        End Set
    End Property

    Public Property SQLQuery() As String
        Get
            Return m_sqlQuery
        End Get
        Set(ByVal Value As String)
            m_sqlQuery = Value
        End Set
    End Property

    Public Sub New( _
      ByVal server As String, _
      ByVal instance As String, _
      ByVal database As String, _
      ByVal useIntegratedSecurity As Boolean, _
      ByVal userID As String, _
      ByVal password As String, _
      ByVal sqlQuery As String)

        m_server = server
        m_instance = instance
        m_database = database
        m_useIntegratedSecurity = useIntegratedSecurity
        m_userID = userID
        m_password = password
        m_sqlQuery = sqlQuery
    End Sub

    ''' <summary>
    ''' Example: server "db1", instance "SQLEXPRESS", database "Sales" with integrated security
    ''' gives "Server=db1\SQLEXPRESS;Database=Sales;Trusted_Connection=Yes;". Without integrated
    ''' security, Uid and Pwd are appended in place of Trusted_Connection.
    ''' </summary>
    Public Function getConnectionString() As String

        If m_useIntegratedSecurity Then
            Return "Server=" + m_server + getInstance() + ";Database=" + m_database + ";Trusted_Connection=Yes;"
        End If
        Return _
          "Server=" + m_server + getInstance() + ";Database=" + m_database + ";Uid=" + m_userID + ";Pwd=" + m_password + ";"

    End Function

    ''' <summary>
    ''' An empty or Nothing instance adds nothing, so the server's default instance is addressed.
    ''' Otherwise the result is "\" followed by the instance name.
    ''' </summary>
    Protected Function getInstance() As String
        If IsDBNull(m_instance) OrElse (m_instance Is Nothing OrElse m_instance = "") Then
            Return ""
        End If
        Return "\" + m_instance
    End Function

    Protected m_server As String
    Protected m_instance As String
    Protected m_database As String
    Protected m_useIntegratedSecurity As Boolean
    Protected m_userID As String
    Protected m_password As String
    Protected m_sqlQuery As String

End Class
