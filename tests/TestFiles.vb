<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Files the tests share: a configuration in the form DataSet.ReadXml reads, whose first table's
''' first row holds ReportOutput, and a collector run through a TextWriter as a caller drives it.
''' </summary>
Friend Module TestFiles

    Friend Function NewFolder() As String
        Dim folder As String = IO.Path.Combine(IO.Path.GetTempPath(), "sir-" + Guid.NewGuid().ToString("N"))
        IO.Directory.CreateDirectory(folder)
        Return folder
    End Function

    Friend Function WriteConfig(ByVal folder As String, ByVal reportName As String, Optional ByVal elements As String = "") As String
        Dim cfgFile As String = IO.Path.Combine(folder, "config.xml")
        IO.File.WriteAllText(cfgFile, "<Configuration><Report><ReportOutput>" + IO.Path.Combine(folder, reportName) + _
                             "</ReportOutput></Report>" + elements + "</Configuration>")
        Return cfgFile
    End Function

    ''' <summary>
    ''' Startup, Run and Cleanup of one collector between the writers' Startup and Cleanup; returns
    ''' the report's lines.
    ''' </summary>
    Friend Function RunCollector(ByVal collector As ICollector, ByVal elements As String) As String()
        Dim folder As String = NewFolder()
        Try
            Dim cfgFile As String = WriteConfig(folder, "report.txt", elements)
            Dim writers As New List(Of IWriter) From {New TextWriter()}
            WritersHelper.Startup(cfgFile, writers)
            collector.Startup(cfgFile, writers)
            collector.Run()
            collector.Cleanup()
            WritersHelper.Cleanup(writers)
            Return IO.File.ReadAllLines(writers(0).GetOutputFile())
        Finally
            IO.Directory.Delete(folder, True)
        End Try
    End Function

End Module
