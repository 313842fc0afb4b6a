Imports System.IO

''' <summary>
''' TextWriter class
''' </summary>
''' <remarks></remarks>
Public Class TextWriter
    Implements IWriter


    ''' <summary>
    ''' The end-product file writer
    ''' </summary>
    ''' <remarks></remarks>
    Protected SW As StreamWriter
    Protected fName As String

    ''' <summary>
    ''' Close file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Cleanup() Implements IWriter.Cleanup

        ' Close the stream
        SW.Close()
        ' Cleanup must run for the buffered text to reach the file. A second call throws
        ' because SW is Nothing.
        SW = Nothing
    End Sub

    ''' <summary>
    ''' Initialize file
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Startup(ByVal cfgFile As String) Implements IWriter.Startup

        Dim ds As New System.Data.DataSet
        ds.ReadXml(cfgFile)
        ' The config rules and tokens match the other writers. The file is overwritten and
        ' written in the system's default code page.
        fName = Convert.ToString(ds.Tables(0).Rows(0).Item("ReportOutput"))

        ' Substitute special characters for date and time
        fName = fName.Replace("$YYYY$", Now.Year.ToString)
        fName = fName.Replace("$MM$", Now.Month.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$DD$", Now.Day.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$HH$", Now.Hour.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$mm$", Now.Minute.ToString.PadLeft(2, "0"))
        fName = fName.Replace("$SS$", Now.Second.ToString.PadLeft(2, "0"))

        ' Open the stream
        SW = New StreamWriter(fName, False, System.Text.Encoding.Default)
        ds.Dispose()
        ds = Nothing
    End Sub

    ''' <summary>
    ''' Write blank line (CR)
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlank() Implements IWriter.WriteBlank

        SW.WriteLine()
    End Sub

    ''' <summary>
    ''' Write blank line (CR), but allow 2 in a row
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub WriteBlankEntry() Implements IWriter.WriteBlankEntry

        SW.WriteLine()
    End Sub

    ''' <summary>
    ''' Write category string
    ''' </summary>
    ''' <param name="str"></param>
    ''' <remarks></remarks>
    Public Sub WriteCategory(ByVal str As String) Implements IWriter.WriteCategory

        SW.WriteLine(str)
        ' The underline has one dash per character, so "Memory" gets six. A Nothing str throws
        ' here.
        SW.WriteLine(New String("-"c, str.Length))
        WriteBlank()
    End Sub

    Public Sub WriteCategoryError(ByVal str As String) Implements IWriter.WriteCategoryError

        SW.WriteLine("*** " + str)
    End Sub

    Public Sub WriteEntry(ByVal str As String) Implements IWriter.WriteEntry

        SW.WriteLine("   " + str)
    End Sub

    ''' <summary>
    ''' The value starts after 3 + 25 + 6 = 34 characters. Ids longer than 25 are not cut and
    ''' push the value to the right. A Nothing id throws.
    ''' </summary>
    Public Sub WriteEntry(ByVal id As String, ByVal value As String) Implements IWriter.WriteEntry

        ' Tabulate all items in the ID string to 25-character list. This gives the optical
        ' illusion of a table.
        SW.WriteLine("   " + id.PadRight(25, " "c) + "      " + value)
    End Sub

    Public Sub WriteEntryError(ByVal str As String) Implements IWriter.WriteEntryError

        SW.WriteLine("   *** " + str)
    End Sub

    Public Sub WriteFooter() Implements IWriter.WriteFooter

        SW.WriteLine(New String("-"c, 40))
    End Sub

    Public Sub WritePageBreak() Implements IWriter.WritePageBreak

        ' For the text writer object, multiple write blanks into the stream
        For a As Integer = 1 To 25
            ' Twenty-five empty lines stand in for a page break in plain text.
            WriteBlank()
        Next
    End Sub

    Public Sub WriteSection(ByVal str As String) Implements IWriter.WriteSection

        SW.WriteLine(str)
        ' Sections are underlined with "=" and categories with "-", so the two levels differ
        ' in plain text.
        SW.WriteLine(New String("="c, str.Length))
        WriteBlank()
    End Sub

    Public Sub WriteSectionError(ByVal str As String) Implements IWriter.WriteSectionError

        SW.WriteLine("*** " + str)
    End Sub

    Public Sub WriteSystem(ByVal str As String) Implements IWriter.WriteSystem

        SW.WriteLine(str)
        WriteBlank()
    End Sub

    Public Sub WriteTitle(ByVal str As String) Implements IWriter.WriteTitle

        SW.WriteLine(" " + str)
        ' The two extra characters cover the leading space and one trailing column, so
        ' "Report" becomes " Report" over eight "@".
        SW.WriteLine(New String("@"c, str.Length + 2))
        WriteBlank()
    End Sub

    Public Sub WriteVersion(ByVal str As String) Implements IWriter.WriteVersion

        SW.WriteLine("v." + str)
        WriteBlank()
    End Sub

    Function GetOutputFile() As String Implements IWriter.GetOutputFile
        ' This is Nothing before Startup.
        Return fName
    End Function
End Class
