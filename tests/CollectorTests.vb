Imports System.Globalization
Imports System.Net
Imports System.Net.Sockets
Imports Microsoft.Win32

Public Class CollectorTests

    ''' <summary>
    ''' Pads the id to 25 characters and adds six spaces, so the value starts 31 characters in; for
    ''' example, Entry("Size", "3") is "Size", then 27 spaces, then "3", which is an entry line
    ''' without its three-space indent.
    ''' </summary>
    Private Shared Function Entry(ByVal id As String, ByVal value As String) As String
        Return id.PadRight(25) + "      " + value
    End Function

    Private Shared Function Entries(ByVal lines As String()) As String()
        ' Keeps only the indented lines and trims them, so headings drop out and results compare
        ' against Entry without the indent; indented error lines stay in as "*** ...".
        Return lines.Where(Function(l) l.StartsWith("   ")).Select(Function(l) l.Trim()).ToArray()
    End Function

    <Fact>
    Public Sub PingCollectorPingsEachAddressAndGoesOnAfterAnError()
        Dim lines As String() = RunCollector(New PingCollector(),
            "<PingAddress><Name>Loopback</Name><Address>127.0.0.1</Address></PingAddress>" +
            "<PingAddress><Name>Nowhere</Name><Address>no such host</Address></PingAddress>")

        Assert.Equal("Loopback (127.0.0.1)", lines(3))
        Assert.Matches("^   Ping succeeded, roundtrip=\d+ ms$", lines(6))
        Assert.Equal("Nowhere (no such host)", lines(8))
        Assert.StartsWith("*** Error sending ping (", lines(11))
    End Sub

    <Fact>
    Public Sub TCPPortCollectorTellsOpenFromClosedPorts()
        ' Binding to port 0 lets the system choose a free port; stopping the listener at once
        ' leaves a port number with nothing listening on it.
        Dim closed As New TcpListener(IPAddress.Loopback, 0)
        closed.Start()
        Dim closedPort As Integer = CType(closed.LocalEndpoint, IPEndPoint).Port
        closed.Stop()
        ' This listener stays started until the Finally block, so the connection to the first port
        ' is expected to succeed.
        Dim open As New TcpListener(IPAddress.Loopback, 0)
        open.Start()
        Try
            Dim lines As String() = RunCollector(New TCPPortCollector(),
                "<ServerPort><Name>Open</Name><Address>127.0.0.1</Address><Port>" & CType(open.LocalEndpoint, IPEndPoint).Port & "</Port></ServerPort>" +
                "<ServerPort><Name>Closed</Name><Address>127.0.0.1</Address><Port>" & closedPort & "</Port></ServerPort>")

            Assert.Equal("   Connection established", lines(6))
            Assert.Equal("Closed (127.0.0.1:" & closedPort & ")", lines(8))
            Assert.StartsWith("*** Error connecting to port (", lines(11))
        Finally
            open.Stop()
        End Try
    End Sub

    <Fact>
    Public Sub EventLogCollectorWritesTheNewestEventsOfTheChosenTypes()
        Dim store As String = NewFolder()
        ' The "local:" form makes Mono keep event logs as files under the given folder, so the
        ' test writes its own log without touching the machine's logs.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" + store)
        Try
            ' Four entries are written in this order; the newest is the information entry, which
            ' no section below selects.
            EventLog.CreateEventSource("SirTestSource", "SirTestLog")
            EventLog.WriteEntry("SirTestSource", "first error", EventLogEntryType.Error)
            EventLog.WriteEntry("SirTestSource", "a warning", EventLogEntryType.Warning)
            EventLog.WriteEntry("SirTestSource", "second error", EventLogEntryType.Error)
            EventLog.WriteEntry("SirTestSource", "information", EventLogEntryType.Information)

            ' The first section asks for errors and warnings with at most 2, giving the newest two
            ' of that kind: "second error", then "a warning". The second asks for all errors,
            ' giving "second error", then "first error". The third names a log that does not
            ' exist.
            Dim lines As String() = RunCollector(New EventLogCollector(),
                "<EventLog><Machine></Machine><Name>SirTestLog</Name><Type>Error, Warning</Type><Number>2</Number></EventLog>" +
                "<EventLog><Machine></Machine><Name>SirTestLog</Name><Type>Error</Type><Number>all</Number></EventLog>" +
                "<EventLog><Machine></Machine><Name>NoSuchLog</Name><Type>Error</Type><Number>all</Number></EventLog>")

            ' Offset 34 skips the three-space indent, the 25-character id and the six spaces,
            ' leaving only the value.
            Dim texts As String() = lines.Where(Function(l) l.StartsWith("   Text ")).Select(Function(l) l.Substring(34)).ToArray()
            Assert.Equal({"second error", "a warning", "second error", "first error"}, texts)
            Assert.Equal({"Date/Time", "Type", "Source", "Category", "User", "Text"},
                         lines.Skip(6).Take(6).Select(Function(l) l.Substring(3, 25).Trim()))
            ' After a blank line at 12, the second event starts at 13, so its Type and Source are
            ' at 14 and 15. That second event is the warning.
            Assert.Equal("   " + Entry("Type", "Warning"), lines(14))
            Assert.Equal("   " + Entry("Source", "SirTestSource"), lines(15))
            ' Takes the line before the last one, where the missing log's error is expected.
            Assert.Equal("*** Log does not exist", lines.Reverse().Skip(1).First())
        Finally
            ' Clearing the variable in Finally sends later tests back to the default event log,
            ' even when an assertion failed.
            Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", Nothing)
            IO.Directory.Delete(store, True)
        End Try
    End Sub

    ''' <summary>
    ''' The first key on the path that does not exist yet: deleting it removes all that the test adds.
    ''' </summary>
    Private Shared Function FirstMissingKey(ByVal path As String) As String
        ' Tries ever longer prefixes of the path; for "Software\SirTest" with Software present,
        ' the first pass finds Software and the second returns "Software\SirTest".
        Dim parts As String() = path.Split("\"c)
        For i As Integer = 1 To parts.Length
            Dim key As RegistryKey = Registry.LocalMachine.OpenSubKey(String.Join("\", parts.Take(i)))
            If key Is Nothing Then Return String.Join("\", parts.Take(i))
            key.Close()
        Next
        ' If the whole path already exists, the test stops here rather than later deleting a key
        ' it did not create.
        Throw New InvalidOperationException(path + " exists already")
    End Function

    <Fact>
    Public Sub GACCollectorListsTheRegisteredAssembliesSorted()
        Const gacKey As String = "Software\Microsoft\Fusion\GACChangeNotification\Default"
        Dim added As String = FirstMissingKey(gacKey)
        Assert.Equal("*** Error gathering GAC info.", RunCollector(New GACCollector(), "")(6))

        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey(gacKey)
        Try
            ' The names are not in order, and "Short,1.0" has only two comma-separated parts. Only
            ' the three four-part names are expected back, sorted by name and then by version.
            For Each name As String In {"Beta,2.0.0.0,neutral,k2", "Alpha,1.0.0.0,neutral,k1", "Beta,1.0.0.0,neutral,k3", "Short,1.0"}
                key.SetValue(name, "")
            Next
            key.Close()

            Dim lines As String() = RunCollector(New GACCollector(), "")

            ' The name is padded to 65 before Entry adds its own layout; Substring(3) removes the
            ' indent from each report line.
            Assert.Equal({Entry("Alpha".PadRight(65), "version=1.0.0.0, key=k1"),
                          Entry("Beta".PadRight(65), "version=1.0.0.0, key=k3"),
                          Entry("Beta".PadRight(65), "version=2.0.0.0, key=k2")},
                         lines.Skip(6).Select(Function(l) l.Substring(3)))
        Finally
            ' Deleting the first missing key removes it and every key created beneath it.
            Registry.LocalMachine.DeleteSubKeyTree(added)
        End Try
    End Sub

    <Fact>
    Public Sub AssemblyCollectorNamesEachAssemblyAndReportsOtherFiles()
        Dim folder As String = NewFolder()
        Try
            ' A file that matches the mask but is not an assembly. The collector is expected to
            ' write its File line followed by an error line, then go on to the subfolder.
            IO.File.WriteAllText(IO.Path.Combine(folder, "notes.dll"), "not an assembly")
            IO.Directory.CreateDirectory(IO.Path.Combine(folder, "sub"))
            Dim real As String = IO.Path.Combine(folder, "sub", "writer.dll")
            ' A copy of the assembly holding IWriter is a real assembly whose FullName the test
            ' can predict.
            IO.File.Copy(GetType(IWriter).Assembly.Location, real)

            Dim lines As String() = Entries(RunCollector(New AssemblyCollector(),
                "<AssemblyPath><Name>Libraries</Name><Path>" + folder + "</Path><FileMask>*.dll</FileMask><Recurse>true</Recurse></AssemblyPath>"))

            Assert.Equal(Entry("File", IO.Path.Combine(folder, "notes.dll")), lines(0))
            Assert.StartsWith("*** Error retrieving assembly information (", lines(1))
            Assert.Equal(Entry("File", real), lines(2))
            Assert.Equal(Entry("Assembly Information", GetType(IWriter).Assembly.FullName), lines(3))
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub DirectoryCollectorListsEveryFileAndReportsAMissingFolder()
        Dim folder As String = NewFolder()
        Dim culture As CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        ' The invariant culture makes the size "1.50kb" and the date strings the same as the
        ' collector's, whatever the machine's culture.
        Threading.Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture
        Try
            Dim big As String = IO.Path.Combine(folder, "big.txt")
            ' A VB array bound is the upper index, so this writes 1536 bytes: 1536 / 1024 = 1.5,
            ' shown as "1.50kb".
            IO.File.WriteAllBytes(big, New Byte(1535) {})
            IO.Directory.CreateDirectory(IO.Path.Combine(folder, "sub"))
            Dim small As String = IO.Path.Combine(folder, "sub", "small.txt")
            ' 10 bytes: 10 / 1024 is about 0.0098, which rounds to "0.01kb".
            IO.File.WriteAllBytes(small, New Byte(9) {})

            Dim lines As String() = RunCollector(New DirectoryCollector(),
                "<Directory><Name>Files</Name><Path>" + folder + "</Path><FileMask>*.txt</FileMask><Recurse>true</Recurse></Directory>" +
                "<Directory><Name>Missing</Name><Path>" + IO.Path.Combine(folder, "missing") + "</Path><FileMask>*</FileMask><Recurse>false</Recurse></Directory>")

            Assert.Equal({Entry("File", big), Entry("Size", "1.50kb"),
                          Entry("Created", IO.File.GetCreationTime(big).ToString),
                          Entry("Written", IO.File.GetLastWriteTime(big).ToString),
                          Entry("File", small), Entry("Size", "0.01kb")},
                         Entries(lines).Take(6))
            ' The missing folder's error is expected on the line before the last one.
            Assert.StartsWith("*** Error retrieving directory information (", lines.Reverse().Skip(1).First())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
            IO.Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub RegistryCollectorListsAKeysValues()
        ' Recorded before CreateSubKey so the Finally block removes exactly what this test adds.
        Dim added As String = FirstMissingKey("Software\SirTest")
        Dim key As RegistryKey = Registry.LocalMachine.CreateSubKey("Software\SirTest")
        key.SetValue("Colour", "blue")
        ' An integer value; the collector is expected to write it as "3".
        key.SetValue("Size", 3)
        key.Close()
        Try
            Dim lines As String() = RunCollector(New RegistryCollector(),
                "<RegistrySection><Name>Test key</Name><Location>hklm\Software\SirTest</Location></RegistrySection>" +
                "<RegistrySection><Name>Missing</Name><Location>HKLM\Software\SirNoSuchKey</Location></RegistrySection>" +
                "<RegistrySection><Name>Short</Name><Location>HKL</Location></RegistrySection>")

            ' The entries are sorted, so the order in which the values are listed does not matter;
            ' "No key found" is the indented line for the missing key.
            Assert.Equal({Entry("Colour", "blue"), "No key found", Entry("Size", "3")},
                         Entries(lines).OrderBy(Function(l) l))
            ' "HKL" is too short to name a hive and is expected to give the key error rather than
            ' "No key found".
            Assert.Equal("*** Error gathering info for key Short", lines.Reverse().Skip(1).First())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree(added)
        End Try
    End Sub

    <Fact>
    Public Sub ACollectorWhoseTableIsMissingWritesOnlyTheCategoryError()
        ' The configuration has a ServerPort table but no PingAddress table. Only the category
        ' heading and the exception line are expected, with no section or ping lines.
        Dim lines As String() = RunCollector(New PingCollector(), "<ServerPort><Name>x</Name></ServerPort>")

        Assert.Equal({"Ping Information", "----------------", ""}, lines.Take(3))
        Assert.StartsWith("*** System.NullReferenceException", lines(3))
        Assert.DoesNotContain(lines, Function(l) l.StartsWith("===") OrElse l.StartsWith("   Ping"))
    End Sub

End Class
