''' <summary>
''' Drives one fixed report through each writer and through WritersHelper, then checks the writer's
''' output file or the text it sent to Debug. WriteReport calls Startup, every write step and
''' Cleanup in order, so each test differs only in the writers it passes and what it inspects. Each
''' test instance gets a new folder from NewFolder, which Dispose deletes with everything the
''' writers left in it. CaptureDebug attaches a listener to Debug only while its action runs and
''' returns the captured lines. CountOf gives the TextWriter and HTMLWriter checks their numbers.
''' </summary>
Public Class WriterTests
    Implements IDisposable

    Private ReadOnly folder As String = NewFolder()

    Public Sub Dispose() Implements IDisposable.Dispose
        IO.Directory.Delete(folder, True)
    End Sub

    ''' <summary>
    ''' Uses every helper step once, with a page break between the two categories; Startup must come
    ''' first and Cleanup last.
    ''' </summary>
    Private Shared Sub WriteReport(ByVal writers As List(Of IWriter), ByVal cfgFile As String)
        WritersHelper.Startup(cfgFile, writers)
        WritersHelper.WriteTitle("Report", writers)
        WritersHelper.WriteSystem("HOST", writers)
        WritersHelper.WriteVersion("1.0", writers)
        WritersHelper.WriteCategory("Memory", writers)
        WritersHelper.WriteSection("Heap", writers)
        WritersHelper.WriteEntry("Used", "42", writers)
        WritersHelper.WriteEntry("single", writers)
        WritersHelper.WriteBlankEntry(writers)
        WritersHelper.WriteEntryError("bad entry", writers)
        WritersHelper.WriteSectionError("bad section", writers)
        WritersHelper.WriteCategoryError("bad category", writers)
        WritersHelper.WritePageBreak(writers)
        WritersHelper.WriteCategory("Disk", writers)
        WritersHelper.WriteSection("Volumes", writers)
        WritersHelper.WriteEntry("C", "full", writers)
        WritersHelper.WriteFooter(writers)
        WritersHelper.Cleanup(writers)
    End Sub

    <Fact>
    Public Sub TextWriterLaysOutTheReportAndNamesTheFileByTime()
        Dim cfgFile As String = WriteConfig(folder, "report_$YYYY$$MM$$DD$_$HH$$mm$$SS$.txt")
        Dim writer As New TextWriter()
        Dim before As DateTime = Now
        ' The file name holds whole seconds only, so the lower bound is cut down to its second;
        ' for example, 12:00:05.7 becomes 12:00:05, and a stamp of 12:00:05 still lies in range.
        before = before.AddTicks(-(before.Ticks Mod TimeSpan.TicksPerSecond))
        WriteReport(New List(Of IWriter) From {writer}, cfgFile)
        Dim after As DateTime = Now

        Dim name As String = IO.Path.GetFileName(writer.GetOutputFile())
        Dim stamp As DateTime = DateTime.ParseExact(name, "'report_'yyyyMMdd'_'HHmmss'.txt'", Nothing)
        Assert.InRange(stamp, before, after)

        Dim expected As New List(Of String) From {
            " Report", "@@@@@@@@", "", "HOST", "", "v.1.0", "",
            "Memory", "------", "", "Heap", "====", "",
            "   Used                           42", "   single", "",
            "   *** bad entry", "*** bad section", "*** bad category"}
        ' In the text layout, the page break is expected as 25 blank lines.
        expected.AddRange(Enumerable.Repeat("", 25))
        expected.AddRange({"Disk", "----", "", "Volumes", "=======", "",
                           "   C                              full", New String("-"c, 40)})
        Assert.Equal(expected, IO.File.ReadAllLines(writer.GetOutputFile()))
    End Sub

    <Fact>
    Public Sub HTMLWriterClosesEveryDivItOpens()
        Dim cfgFile As String = WriteConfig(folder, "report.html")
        Dim writer As New HTMLWriter()
        WriteReport(New List(Of IWriter) From {writer}, cfgFile)

        Dim html As String = IO.File.ReadAllText(writer.GetOutputFile())
        ' Every DIV opened must be closed; this report opens six.
        Assert.Equal(CountOf(html, "<DIV"), CountOf(html, "</DIV>"))
        Assert.Equal(6, CountOf(html, "<DIV"))
        Assert.Contains("&nbsp;Used</font></td>" + vbCrLf + "<td width=""70%""><font size=""1"">42</font>", html)
        Assert.Contains("color=""#FF0000"">&nbsp;bad section</font>", html)
        Assert.EndsWith("</body></html>" + Environment.NewLine, html)
    End Sub

    <Fact>
    Public Sub PDFWriterStartsANewPageAtEachBreak()
        Dim cfgFile As String = WriteConfig(folder, "report.pdf")
        Dim writer As New PDFWriter()
        WriteReport(New List(Of IWriter) From {writer}, cfgFile)

        Dim reader As New iTextSharp.text.pdf.PdfReader(writer.GetOutputFile())
        ' The single page break in WriteReport must split the report into two pages.
        Assert.Equal(2, reader.NumberOfPages)
        ' In the page content, shown text appears as parenthesised PDF strings, so plain ASCII
        ' search finds it.
        Dim first As String = Text.Encoding.ASCII.GetString(reader.GetPageContent(1))
        Assert.Contains("(Memory)", first)
        Assert.Contains("(    Used                        42)", first)
        Assert.Contains("(Disk)", Text.Encoding.ASCII.GetString(reader.GetPageContent(2)))
        reader.Close()
    End Sub

    <Fact>
    Public Sub DebugWriterWritesEachStepToTheDebugListeners()
        ' DebugWriter writes only to the Debug listeners, so the report name is never used.
        Dim lines As String() = CaptureDebug(Sub() WriteReport(New List(Of IWriter) From {New DebugWriter()}, WriteConfig(folder, "unused")))
        Assert.Equal({"Title: Report", "System: HOST", "Version: 1.0", "Category: Memory", "Section: Heap",
                      "   Used: 42", "   single", "", "   bad entry", "bad section", "Category error: bad category"},
                     lines.Take(11))
        Assert.Equal("--------------------------------------", lines.Last())
    End Sub

    <Fact>
    Public Sub WritersHelperHandsEveryStepToEveryWriterInOrder()
        Dim text As New TextWriter()
        Dim lines As String() = CaptureDebug(Sub() WriteReport(New List(Of IWriter) From {text, New DebugWriter()}, WriteConfig(folder, "report.txt")))
        Dim headings As String() = {"Memory", "Heap", "Disk", "Volumes"}
        ' The headings must come out in the same order from both writers.
        Assert.Equal(headings, IO.File.ReadAllLines(text.GetOutputFile()).Where(Function(l) headings.Contains(l)))
        Assert.Equal(headings, lines.Where(Function(l) l.StartsWith("Category: ") OrElse l.StartsWith("Section: ")) _
                                    .Select(Function(l) l.Substring(l.IndexOf(": ") + 2)))
    End Sub

    Friend Shared Function CaptureDebug(ByVal action As Action) As String()
        Dim output As New IO.StringWriter()
        Dim listener As New TextWriterTraceListener(output)
        Debug.Listeners.Add(listener)
        Try
            action()
        Finally
            Debug.Listeners.Remove(listener)
        End Try
        ' Splits the captured text into lines, then drops the trailing empty lines by reversing,
        ' skipping blanks and reversing back; for example, "a", newline, "b", newline gives {"a",
        ' "b"}.
        Return output.ToString().Split({Environment.NewLine}, StringSplitOptions.None).Reverse().SkipWhile(Function(l) l = "").Reverse().ToArray()
    End Function

    Private Shared Function CountOf(ByVal text As String, ByVal part As String) As Integer
        ' Removing every occurrence shortens the text by part.Length for each one; for example,
        ' two "<DIV" (4 characters each) remove 8 characters, and 8 \ 4 = 2.
        Return (text.Length - text.Replace(part, "").Length) \ part.Length
    End Function

End Class
