''' <summary>
''' Output to Debug stream
''' </summary>
''' <remarks></remarks>
Public Class DebugWriter
    Implements IWriter

    ''' <summary>
    ''' There is nothing to open or close; output goes straight to the debug listeners.
    ''' </summary>
    Public Sub Cleanup() Implements IWriter.Cleanup
    End Sub

    Public Sub Startup(ByVal cfgFile As String) Implements IWriter.Startup
    End Sub

    Public Sub WriteBlank() Implements IWriter.WriteBlank
        System.Diagnostics.Debug.WriteLine("")
    End Sub

    Public Sub WriteBlankEntry() Implements IWriter.WriteBlankEntry
        System.Diagnostics.Debug.WriteLine("")
    End Sub

    Public Sub WriteCategory(ByVal str As String) Implements IWriter.WriteCategory
        System.Diagnostics.Debug.WriteLine("Category: " + str)
    End Sub

    Public Sub WriteCategoryError(ByVal str As String) Implements IWriter.WriteCategoryError
        System.Diagnostics.Debug.WriteLine("Category error: " + str)
    End Sub

    Public Sub WriteEntry(ByVal str As String) Implements IWriter.WriteEntry
        System.Diagnostics.Debug.WriteLine("   " + str)
    End Sub

    Public Sub WriteEntry(ByVal id As String, ByVal value As String) Implements IWriter.WriteEntry
        System.Diagnostics.Debug.WriteLine("   " + id + ": " + value)
    End Sub

    Public Sub WriteEntryError(ByVal str As String) Implements IWriter.WriteEntryError
        System.Diagnostics.Debug.WriteLine("   " + str)
    End Sub

    ''' <summary>
    ''' Three empty lines stand in for a page break, since the debug stream has no pages.
    ''' </summary>
    Public Sub WritePageBreak() Implements IWriter.WritePageBreak
        System.Diagnostics.Debug.WriteLine("")
        System.Diagnostics.Debug.WriteLine("")
        System.Diagnostics.Debug.WriteLine("")
    End Sub

    Public Sub WriteSection(ByVal str As String) Implements IWriter.WriteSection
        System.Diagnostics.Debug.WriteLine("Section: " + str)
    End Sub

    Public Sub WriteSectionError(ByVal str As String) Implements IWriter.WriteSectionError
        System.Diagnostics.Debug.WriteLine(str)
    End Sub

    Public Sub WriteSystem(ByVal str As String) Implements IWriter.WriteSystem
        System.Diagnostics.Debug.WriteLine("System: " + str)
    End Sub

    Public Sub WriteTitle(ByVal str As String) Implements IWriter.WriteTitle
        System.Diagnostics.Debug.WriteLine("Title: " + str)
    End Sub

    Public Sub WriteVersion(ByVal str As String) Implements IWriter.WriteVersion
        System.Diagnostics.Debug.WriteLine("Version: " + str)
    End Sub

    Public Sub WriteFooter() Implements IWriter.WriteFooter
        System.Diagnostics.Debug.WriteLine("--------------------------------------")
    End Sub


    ''' <summary>
    ''' No file is produced, so callers get Nothing instead of a path.
    ''' </summary>
    Function GetOutputFile() As String Implements IWriter.GetOutputFile
        Return Nothing
    End Function
End Class

''' <summary>
''' Write a report as HTML (spiff, collapsable folders)
''' </summary>
''' <remarks></remarks>
Public Class HTMLWriter
    Implements IWriter

    ''' <summary>
    ''' HTML is written to this stream
    ''' </summary>
    ''' <remarks></remarks>
    Protected SW As IO.StreamWriter

    ''' <summary>
    ''' Errors generated because unbalanced DIVs (DIVs without a close, etc.)
    ''' can force a google page to not render. This is maintained to determine
    ''' when everything is balanced.
    ''' </summary>
    ''' <remarks></remarks>
    Protected divPush As Integer

    ''' <summary>
    ''' This stays Nothing until Startup runs, and GetOutputFile returns it as is.
    ''' </summary>
    Protected fName As String = Nothing

    ''' <summary>
    ''' Close file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Cleanup() Implements IWriter.Cleanup

        ' Close the stream
        SW.Close()
        ' Cleanup should come after WriteFooter, which closes the open DIVs. A second Cleanup
        ' throws because SW is Nothing.
        SW = Nothing
    End Sub

    ''' <summary>
    ''' Initialize file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Startup(ByVal cfgFile As String) Implements IWriter.Startup

        ' Only the first row of the first table in the config XML is read. A missing
        ' ReportOutput column makes Item throw. An empty value leaves an empty path, which the
        ' StreamWriter rejects.
        Dim ds As New System.Data.DataSet
        ds.ReadXml(cfgFile)
        fName = Convert.ToString(ds.Tables(0).Rows(0).Item("ReportOutput"))

        ' Substitute special characters for date and time
        fName = fName.Replace("$YYYY$", Now.Year.ToString)
        ' The tokens are case-sensitive: $MM$ is the month and $mm$ the minute. Every part
        ' except the year is padded to two digits, so month 3 and hour 9 become "03" and "09",
        ' and file names sort by time.
        fName = fName.Replace("$MM$", Now.Month.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$DD$", Now.Day.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$HH$", Now.Hour.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$mm$", Now.Minute.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$SS$", Now.Second.ToString.PadLeft(2, "0"))

        ' Open the stream
        SW = New IO.StreamWriter(fName, False, System.Text.Encoding.Default)
        ' The stream above overwrites any existing file (append is False) and uses the
        ' system's default code page. The DIV count starts at zero for each new file.
        divPush = 0
        ds.Dispose()
        ds = Nothing
    End Sub

    ''' <summary>
    ''' Write blank line (CR)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlank() Implements IWriter.WriteBlank

        ' Treat this entry as an entry
        WriteEntry("")
    End Sub

    ''' <summary>
    ''' Write blank line (CR), but allow 2 in a row
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlankEntry() Implements IWriter.WriteBlankEntry

        ' Treat this entry as an entry
        WriteEntry("")
    End Sub

    ''' <summary>
    ''' Write category string
    ''' </summary>
    ''' <param name="str"></param>
    ''' <remarks></remarks>
    Public Sub WriteCategory(ByVal str As String) Implements IWriter.WriteCategory

        ' Close all open DIVs (with associated TABLES)
        If divPush > 0 Then
            ' Per design (folder title in a table above the folder contents) the last
            ' exists within the division, not external to it. Thus, it needs its
            ' table closing before the DIV close method will close the rest of the tables
            ' and then the DIV.
            If divPush = 2 OrElse divPush = 3 Then
                ' At depth 3 a category and a section are open (at depth 2 a section alone), and
                ' the entry table inside the innermost DIV (subC) is still open. That table is
                ' closed first so the tags nest correctly.
                SW.WriteLine("</table>" + vbCrLf)
            End If
            ' Every open DIV is closed, so a new category always starts at depth 0 and ends at
            ' depth 1.
            For i As Integer = 1 To divPush
                WriteDivClose()
            Next
        End If

        ' Write New DIV Tag
        SW.WriteLine("<DIV id=""subA"">" + vbCrLf + _
                     "<table border=""0"" width=""100%"" cellpadding=""2"" cellspacing=""10"">" + vbCrLf + _
                     "<td width=""100%"" bgcolor=""#FFFFFF""><p><font color=""blue"" size=""2""><b>&nbsp;&nbsp;<U id=""clickable"">" + str + "</U></font></b></p></td></table>" + vbCrLf)
        ' A category adds one open DIV (subA); its title table is already closed.
        divPush = divPush + 1
    End Sub

    Public Sub WriteCategoryError(ByVal str As String) Implements IWriter.WriteCategoryError

        ' The error line is written into whatever table is open at the time.
        WriteSingleLineEntry(str, "#FF0000")


        ' Close all open DIVs (with associated TABLES)
        If divPush = 3 Then
            ' Per design (folder title in a table above the folder contents) the last
            ' exists within the division, not external to it. Thus, it needs its
            ' table closing before the DIV close method will close the rest of the tables
            ' and then the DIV.
            SW.WriteLine("</table>" + vbCrLf)
            ' The two closes take depth 3 back to 1. The section's subC and subB are closed,
            ' and the category's subA stays open.
            WriteDivClose()
            WriteDivClose()
        End If
    End Sub

    ''' <summary>
    ''' Rows go into the table left open by WriteSection. The text spans the two right columns
    ''' (96%) after a 4% indent cell.
    ''' </summary>
    Public Sub WriteEntry(ByVal str As String) Implements IWriter.WriteEntry

        SW.WriteLine("<tr><td width=""4%"" align=""left""><font size=""1""></font></td>" + vbCrLf + _
                     "<td width=""96%"" align=""left"" colspan=""2""><font size=""1"">&nbsp;" + str + "</font></td></tr>" + vbCrLf)
    End Sub

    ''' <summary>
    ''' The row has three columns: a 4% indent, a 26% name and a 70% value.
    ''' </summary>
    Public Sub WriteEntry(ByVal id As String, ByVal value As String) Implements IWriter.WriteEntry

        SW.WriteLine("<tr><td width=""4%"" align=""left""><font size=""1""></font></td>" + vbCrLf + _
                     "<td width=""26%"" align=""left""><font size=""1"">&nbsp;" + id + "</font></td>" + vbCrLf + _
                     "<td width=""70%""><font size=""1"">" + value + "</font></td></tr>")
    End Sub

    Public Sub WriteEntryError(ByVal str As String) Implements IWriter.WriteEntryError

        WriteSingleLineEntry(str, "#FF0000")
    End Sub

    Public Sub WriteFooter() Implements IWriter.WriteFooter

        ' Clear all Divs (make sure to close their associated tables)
        If divPush > 0 Then
            ' At depth 2 or 3 a section's entry table is still open inside subC, and is closed
            ' before the DIVs around it.
            If divPush = 2 OrElse divPush = 3 Then
                SW.WriteLine("</table>" + vbCrLf)
            End If
            ' Every DIV still open is closed, leaving depth 0 before the page ends.
            For i As Integer = 1 To divPush
                WriteDivClose()
            Next
        End If
        SW.WriteLine("</body></html>")
    End Sub

    Public Sub WritePageBreak() Implements IWriter.WritePageBreak
        ' Do nothing for now
    End Sub

    ''' <summary>
    ''' Only depth 3 means a previous section is still open under a category. Closing its table
    ''' and two DIVs brings the depth back to 1 before the new section is added.
    ''' </summary>
    Public Sub WriteSection(ByVal str As String) Implements IWriter.WriteSection
        ' Close all open DIVs (with associated TABLES)
        If divPush = 3 Then
            ' Per design (folder title in a table above the folder contents) the last
            ' exists within the division, not external to it. Thus, it needs its
            ' table closing before the DIV close method will close the rest of the tables
            ' and then the DIV.
            SW.WriteLine("</table>" + vbCrLf)
            WriteDivClose()
            WriteDivClose()
        End If

        ' Write new Section header text
        SW.WriteLine("<DIV id=""subB"">" + vbCrLf + "<table border=""0"" width=""100%"" " + _
                     "cellpadding=""0"" cellspacing=""5"">" + vbCrLf + _
                     "<td width=""2%"" align=""left""><font size=""1""></font></td>" + vbCrLf + _
                     "<td width=""98%"" align=""left""><font size=""1"" color=""blue""><li></li><U id=""clickable"">" + _
                     str + "</u></font></td>" + vbCrLf + "</table>" + vbCrLf)

        ' subB is left open, and subC with its table opens inside it. Entries therefore land
        ' in a nested DIV that the page style hides until its title is clicked.
        SW.WriteLine("<DIV id =""subC"">" + vbCrLf + "<table border=""0"" width=""100%"" " + _
                     "cellpadding=""0"" cellspacing=""2"">" + vbCrLf)

        ' Currently writing within two DIV blocks
        divPush = divPush + 2
    End Sub

    Public Sub WriteSectionError(ByVal str As String) Implements IWriter.WriteSectionError
        WriteSingleLineEntry(str, "#FF0000")


        ' Close all open DIVs (with associated TABLES)
        If divPush = 2 Then
            ' Depth 2 means a section with no category around it. Its table and one DIV are
            ' closed, leaving depth 1.
            SW.WriteLine("</table>" + vbCrLf)
            WriteDivClose()
        End If
    End Sub

    Public Sub WriteSystem(ByVal str As String) Implements IWriter.WriteSystem

        SW.WriteLine("<p align=""center""><font size=""3"" color=""#000080""><b>" + str + "</b></font></p>" + vbCrLf)
    End Sub

    Public Sub WriteTitle(ByVal str As String) Implements IWriter.WriteTitle

        ' This must be the first call, since it opens the HTML, head and body. The "DIV DIV"
        ' rule hides every nested DIV, so folders start closed. A click on an element with id
        ' "clickable" toggles the children of the nearest subB, or else subA. Selecting text
        ' opens the subA and subC around it. The script uses event.srcElement and
        ' document.selection, which are Internet Explorer features.
        SW.WriteLine("<HTML><HEAD><STYLE TYPE=""text/css"">" + vbCrLf + _
                     "U{cursor:hand}" + vbCrLf + _
                     "A {color:darkblue;font-family:""Tahoma"";font-size:8.0pt;}" + vbCrLf + _
                     "P {color:darkblue;font-family:""Tahoma"";font-size:8.0pt;}" + vbCrLf + _
                     "DIV {color:lightblue;text-decoration:none;font-family:""Tahoma"";font-size:8.0pt;}" + vbCrLf + _
                     "DIV DIV{color:black;cursor:text;display:none;text-decoration:none}" + vbCrLf + _
                     "</STYLE>" + vbCrLf + _
                     "<script>" + vbCrLf + _
                     "function handleClick(){el=event.srcElement;if (el.id!=""clickable"") return; if (!changeSetting(el,""subB"",true)) changeSetting(el,""subA"",true);event.cancelBubble=true}" + vbCrLf + _
                     "function openSelected(){ s = document.selection; if ((s == null) || (s.type != ""Text"")) return; p=s.createRange().parentElement(); if ((p==null)||(p.parentElement==null))return; p=p.parentElement.parentElement; changeSetting(p,""subA"",false); changeSetting(p,""subC"",false);}" + vbCrLf + _
                     "function changeSetting(el,id,toggle){ while (true){ if (el==null) return false; if (el.id==id) break; el=el.parentElement;}" + vbCrLf + _
                     "els=el.children; for(i = 0;i<els.length;i++){el=els[i]; st=el.style; if (el.id==""clickable"")continue; if((""""==st.display)||(!toggle)){st.display=""block""; if (toggle&&(id==""subA"")) el.parentElement.scrollIntoView(true);}else st.display=""""} return true;}" + vbCrLf + _
                     "document.onclick = handleClick" + vbCrLf + _
                     "</script>" + vbCrLf + _
                     "</head>" + vbCrLf + _
                     "<body onselect=""openSelected()"">" + vbCrLf + _
                     "<hr>" + vbCrLf + _
                     "<p align=""center""><font size=""5"" color=""#000080""><b>" + str + "</b></font></p>" + vbCrLf)
    End Sub

    Public Sub WriteVersion(ByVal str As String) Implements IWriter.WriteVersion

        SW.WriteLine("<p align=""center""><font size=""0"" color=""#000080""><b>v." + str + "</b></font></p><hr>" + vbCrLf)
    End Sub

    ''' <summary>
    ''' Every open DIV must be closed through here so the depth count stays in step with the
    ''' markup.
    ''' </summary>
    Private Sub WriteDivClose()


        ' Write single DIV ending, reduce depth count
        SW.WriteLine("</DIV>" + vbCrLf)
        divPush = divPush - 1

    End Sub

    ''' <summary>
    ''' The colour is passed as an HTML colour string such as "#FF0000".
    ''' </summary>
    Private Sub WriteSingleLineEntry(ByVal str As String, ByVal color As String)

        ' A single line entry with a versatile foreground color
        SW.WriteLine("<tr><td width=""4%"" align=""left""><font size=""1""></font></td>" + vbCrLf + _
                     "<td width=""96%"" align=""left"" colspan=""2""><font size=""1"" color=""" + _
                     color + """>&nbsp;" + str + "</font></td></tr>" + vbCrLf)
    End Sub

    Function GetOutputFile() As String Implements IWriter.GetOutputFile
        Return fName
    End Function
End Class
