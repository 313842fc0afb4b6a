''' <summary>
''' Declares the contract that each report output format implements. Startup takes a configuration
''' file path, the Write members emit the title, system, version, categories, sections, entries,
''' blanks, page breaks, error markers and footer, Cleanup ends output, and GetOutputFile returns a
''' string.
''' </summary>
Public Interface IWriter
    ' Output Methods
    Sub Startup(ByVal cfgFile As String)
    Sub WriteTitle(ByVal str As String)
    Sub WriteSystem(ByVal str As String)
    Sub WriteVersion(ByVal str As String)
    Sub WriteCategory(ByVal str As String)
    Sub WriteSection(ByVal str As String)
    Sub WriteEntry(ByVal id As String, ByVal value As String)
    Sub WriteEntry(ByVal str As String)
    Sub WriteBlankEntry()
    Sub WriteBlank()
    Sub WriteEntryError(ByVal str As String)
    Sub WriteSectionError(ByVal str As String)
    Sub WriteCategoryError(ByVal str As String)
    Sub WritePageBreak()
    Sub WriteFooter()
    Sub Cleanup()

    ' Other
    Function GetOutputFile() As String
End Interface
