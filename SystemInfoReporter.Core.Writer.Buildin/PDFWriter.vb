Imports iTextSharp.text
Imports iTextSharp.text.pdf

''' <summary>
''' Write a report as PDF, using font style to distinguish areas of the report from one
''' another.
''' </summary>
''' <remarks></remarks>
Public Class PDFWriter
    Implements IWriter

    ''' <summary>
    ''' The end-product file writer
    ''' </summary>
    ''' <remarks></remarks>
    Protected PDF As iTextSharp.text.pdf.PdfWriter

    ''' <summary>
    ''' Startup replaces this Document with a new one before it is opened.
    ''' </summary>
    Protected Doc As New Document

    Protected fName As String

    ''' <summary>
    ''' Close file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Cleanup() Implements IWriter.Cleanup

        ' Close the file
        Doc.Close()
        ' Closing the document finishes the PDF, so without Cleanup the file is left
        ' incomplete. A second Cleanup throws because Doc is Nothing.
        Doc = Nothing
    End Sub

    ''' <summary>
    ''' Initialize file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Startup(ByVal cfgFile As String) Implements IWriter.Startup

        Dim ds As New System.Data.DataSet
        ds.ReadXml(cfgFile)
        ' The config rules and tokens match the HTML writer: first row of the first table,
        ' $MM$ for the month and $mm$ for the minute, and every part except the year padded to
        ' two digits.
        fName = Convert.ToString(ds.Tables(0).Rows(0).Item("ReportOutput"))

        ' Substitute special characters for date and time
        fName = fName.Replace("$YYYY$", Now.Year.ToString)
        fName = fName.Replace("$MM$", Now.Month.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$DD$", Now.Day.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$HH$", Now.Hour.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$mm$", Now.Minute.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$SS$", Now.Second.ToString.PadLeft(2, "0"))

        ' Open the stream
        Doc = New Document
        ' The writer must be bound to the document before Open, and Open must come before any
        ' Add. FileMode.Create overwrites an existing file.
        PDF = iTextSharp.text.pdf.PdfWriter.GetInstance(Doc, New IO.FileStream(fName, IO.FileMode.Create))
        Doc.Open()
        ds.Dispose()
        ds = Nothing
    End Sub

    ''' <summary>
    ''' Write blank line (CR)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlank() Implements IWriter.WriteBlank

        ' Add a single space to the case
        AddWriting(" ", 10)
    End Sub

    ''' <summary>
    ''' Write blank line (CR), but allow 2 in a row
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlankEntry() Implements IWriter.WriteBlankEntry

        ' Add a single space to the case
        AddWriting(" ", 7)
    End Sub

    ''' <summary>
    ''' Write category string
    ''' </summary>
    ''' <param name="str"></param>
    ''' <remarks></remarks>
    Public Sub WriteCategory(ByVal str As String) Implements IWriter.WriteCategory

        AddWriting(str, 10, Color.BLUE, True, True, False)
    End Sub

    Public Sub WriteCategoryError(ByVal str As String) Implements IWriter.WriteCategoryError

        AddWriting(str, 10, Color.RED, True, True, False)
    End Sub

    Public Sub WriteEntry(ByVal str As String) Implements IWriter.WriteEntry

        AddWriting("    " + str, 8)
    End Sub

    ''' <summary>
    ''' Courier is monospaced, so padding the id to 25 characters lines the values up. The value
    ''' starts after 4 + 25 + 3 = 32 characters. Longer ids are not cut and push their value to
    ''' the right. A Nothing id throws.
    ''' </summary>
    Public Sub WriteEntry(ByVal id As String, ByVal value As String) Implements IWriter.WriteEntry

        ' Tabulate all items in the ID string to 25-character list. This gives the optical
        ' illusion of a table.
        AddWriting("    " + id.PadRight(25, " "c) + "   " + value, 7)
    End Sub

    Public Sub WriteEntryError(ByVal str As String) Implements IWriter.WriteEntryError

        AddWriting("    " + str, 7, Color.RED)
    End Sub

    ''' <summary>
    ''' Forty dashes in 10-point Courier, centred, stand in for a rule.
    ''' </summary>
    Public Sub WriteFooter() Implements IWriter.WriteFooter

        ' Draw a horizontal line
        AddWriting(New String("-"c, 40), 10, False, False, True)
    End Sub

    Public Sub WritePageBreak() Implements IWriter.WritePageBreak

        Doc.NewPage()
    End Sub

    Public Sub WriteSection(ByVal str As String) Implements IWriter.WriteSection

        AddWriting("  " + str, 9, Color.DarkGray, True)
    End Sub

    Public Sub WriteSectionError(ByVal str As String) Implements IWriter.WriteSectionError

        AddWriting("  " + str, 9, Color.RED, True)
    End Sub

    Public Sub WriteSystem(ByVal str As String) Implements IWriter.WriteSystem

        AddWriting(str, 12, True, True, True)
    End Sub

    Public Sub WriteTitle(ByVal str As String) Implements IWriter.WriteTitle

        AddWriting(str, 12, True, True, True)
    End Sub

    Public Sub WriteVersion(ByVal str As String) Implements IWriter.WriteVersion

        AddWriting("v." + str, 10, True, False, True)

        ' Two 10-point blank lines separate the heading block from the body.
        WriteBlank()
        WriteBlank()
    End Sub

#Region "Private helper methods"

    ''' <summary>
    ''' Without a colour the text is black.
    ''' </summary>
    Private Sub AddWriting(ByVal str As String, ByVal size As Integer, _
                            Optional ByVal bold As Boolean = False, _
                            Optional ByVal underlined As Boolean = False, Optional ByVal center As Boolean = False)

        ' Make color black for default, if not specified
        AddWriting(str, size, Color.BLACK, bold, underlined, center)
    End Sub

    Private Sub AddWriting(ByVal str As String, ByVal size As Integer, ByVal color As Color, _
                            Optional ByVal bold As Boolean = False, _
                            Optional ByVal underlined As Boolean = False, Optional ByVal center As Boolean = False)
        Dim f As Font
        ' NORMAL is 0, so Or-ing in BOLD and UNDERLINE sets each flag independently.
        Dim style As Integer = Font.NORMAL
        Dim p As Paragraph

        ' Make composite font style
        If bold Then style = style Or Font.BOLD
        If underlined Then style = style Or Font.UNDERLINE

        ' Every line uses Courier. The column padding in WriteEntry depends on a monospaced
        ' font.
        f = FontFactory.GetFont(FontFactory.COURIER, size, style, color)

        ' Set text with font
        p = New Paragraph(str, f)

        ' If we want center:
        If center = True Then
            ' Without this the paragraph keeps the default left alignment.
            p.Alignment = Element.ALIGN_CENTER
        End If

        Doc.Add(p)
    End Sub

#End Region
    ''' <summary>
    ''' This is Nothing before Startup.
    ''' </summary>
    Function GetOutputFile() As String Implements IWriter.GetOutputFile
        Return fName
    End Function
End Class
