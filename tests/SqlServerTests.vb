''' <summary>
''' MSSQLCollector through the real SqlClient, against the SQL Server stand-in run in this process
''' over a folder with one SQLite database.
''' </summary>
Public Class SqlServerTests

    <Fact>
    Public Sub MSSQLCollectorWritesEveryRowAndGoesOnAfterErrors()
        Dim folder As String = NewFolder()
        ' An empty file is an empty SQLite database.
        IO.File.WriteAllBytes(IO.Path.Combine(folder, "inventory.db"), New Byte() {})
        ' The server is given port 0, and the test reads server.Port after Start to build the
        ' address SqlClient connects to.
        Dim server As New SystemInfoReporter.Stubs.TdsServer(0, folder)
        server.Start()
        Try
            ' The server is written "host,port" for SqlClient; {0} is the database and {1} the
            ' query.
            Dim entry As String = "<MSSQLServer><DatabaseServer>127.0.0.1," & server.Port & "</DatabaseServer><Instance></Instance>" &
                "<Database>{0}</Database><UseIntegratedSecurity>false</UseIntegratedSecurity><UserID>report</UserID><Password>secret</Password>" &
                "<SQLQuery>{1}</SQLQuery></MSSQLServer>"
            ' Three runs: a two-row query on the empty database, a query on a table that does not
            ' exist, and a database with no file in the folder.
            Dim lines As String() = RunCollector(New MSSQLCollector(),
                String.Format(entry, "inventory", "SELECT 'SystemInformation' AS content, 'HOST' AS Name, NULL AS Edition " +
                                                  "UNION ALL SELECT 'TableInfo', 'Items', 3") +
                String.Format(entry, "inventory", "SELECT * FROM NoSuchTable") +
                String.Format(entry, "missing", "SELECT 1"))

            ' Each row becomes a section named from its content column, spaced out as "System
            ' Information" or "Table Information". Its other columns become entries named after
            ' the first SELECT's columns, so 3 appears under Edition and NULL is shown as
            ' "<null>". The underline is reduced to "=" because its length depends on the port.
            Assert.Equal({"127.0.0.1," & server.Port & ", inventory", "=", "",
                          "   System Information",
                          "   Name                           HOST",
                          "   Edition                        <null>", "",
                          "   Table Information",
                          "   Name                           Items",
                          "   Edition                        3", "", ""},
                         lines.Skip(3).Take(12).Select(Function(l) If(l.StartsWith("==="), "=", l)))
            ' Only the two failing runs are expected to produce indented error lines.
            Dim errors As String() = lines.Where(Function(l) l.StartsWith("   *** ")).ToArray()
            Assert.Equal(2, errors.Length)
            Assert.StartsWith("   *** Error retrieving MSSQL information for database (", errors(0))
            Assert.Contains("no such table: NoSuchTable", String.Join(vbLf, lines))
            Assert.Equal("   *** Error retrieving MSSQL information for database (Cannot open database ""missing"" requested by the login. The login failed.", errors(1))
        Finally
            server.Stop()
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

End Class
