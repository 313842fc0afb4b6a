Imports SystemInfoReporter.Core.Collector.Buildin
Imports SystemInfoReporter.Core.Writer
Imports SystemInfoReporter.Core.Writer.Buildin

''' <summary>
''' Writes a whole report: creates the writer named on the command line and the ten collectors,
''' and issues the report steps in report order.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim writer As IWriter = Nothing
        ' Exactly two arguments are needed. With any other count, or a format name outside the
        ' four cases, writer stays Nothing and the usage message returns exit code 2. ToLower
        ' makes the match case-insensitive, so "HTML" and "html" both pick HTMLWriter.
        If args.Length = 2 Then
            Select Case args(1).ToLower()
                Case "text"
                    writer = New TextWriter()
                Case "html"
                    writer = New HTMLWriter()
                Case "pdf"
                    writer = New PDFWriter()
                Case "debug"
                    writer = New DebugWriter()
            End Select
        End If
        If writer Is Nothing Then
            Console.Error.WriteLine("usage: mono SystemInfoReporter.Example.exe CONFIG.xml Text|HTML|PDF|Debug")
            Return 2
        End If

        ' args(0) is read only after the check above, so it exists here.
        Dim cfgFile As String = args(0)
        Dim writers As New List(Of IWriter) From {writer}
        ' The array order is the report order, and each collector writes its own category in turn.
        Dim collectors As ICollector() = { _
            New WMICollector(), New PingCollector(), New TCPPortCollector(), New EventLogCollector(), _
            New WinServicesCollector(), New MSSQLCollector(), New GACCollector(), New AssemblyCollector(), _
            New DirectoryCollector(), New RegistryCollector()}

        ' Writer startup and the title, system and version headers come before any collector
        ' output.
        WritersHelper.Startup(cfgFile, writers)
        WritersHelper.WriteTitle("System Information Report", writers)
        WritersHelper.WriteSystem(Environment.MachineName, writers)
        WritersHelper.WriteVersion(GetType(Program).Assembly.GetName().Version.ToString(), writers)
        For Each collector As ICollector In collectors
            ' Each collector runs Startup, Run and Cleanup in the order ICollector expects. A page
            ' break follows every collector, the last included, before the footer.
            collector.Startup(cfgFile, writers)
            collector.Run()
            collector.Cleanup()
            WritersHelper.WritePageBreak(writers)
        Next
        WritersHelper.WriteFooter(writers)
        ' The output file name is printed only after Cleanup.
        WritersHelper.Cleanup(writers)

        ' The Debug writer writes no file and returns Nothing.
        Console.WriteLine(writer.GetOutputFile())
        Return 0
    End Function

End Module
