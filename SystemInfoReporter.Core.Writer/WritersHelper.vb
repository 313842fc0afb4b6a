''' <summary>
''' Sends each report-output call to every writer in a list, so one pass over the report can feed
''' several formats. Each shared method mirrors one IWriter member, visits writers in list order and
''' passes its arguments unchanged. The class keeps no state, and it does not enforce any call order
''' such as Startup before writes; that is left to the caller. An empty list makes each method do
''' nothing.
''' </summary>
Public Class WritersHelper

    ''' <summary>
    ''' Every writer receives the same cfgFile path.
    ''' </summary>
    Public Shared Sub Startup(ByVal cfgFile As String, ByVal writers As List(Of IWriter))
        ' Adding or removing writers during this loop makes the List enumerator throw
        ' InvalidOperationException.
        For Each writer As IWriter In writers
            writer.Startup(cfgFile)
        Next
    End Sub

    Public Shared Sub WriteTitle(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteTitle(str)
        Next
    End Sub

    Public Shared Sub WriteSystem(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteSystem(str)
        Next
    End Sub

    Public Shared Sub WriteVersion(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteVersion(str)
        Next
    End Sub

    Public Shared Sub WriteCategory(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteCategory(str)
        Next
    End Sub

    Public Shared Sub WriteSection(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteSection(str)
        Next
    End Sub

    ''' <summary>
    ''' The overload is chosen by argument count: an id and value pair here, and a single string in
    ''' the overload below.
    ''' </summary>
    Public Shared Sub WriteEntry(ByVal id As String, ByVal value As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteEntry(id, value)
        Next
    End Sub

    Public Shared Sub WriteEntry(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteEntry(str)
        Next
    End Sub

    Public Shared Sub WriteBlankEntry(ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteBlankEntry()
        Next
    End Sub

    Public Shared Sub WriteBlank(ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteBlank()
        Next
    End Sub

    Public Shared Sub WriteEntryError(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteEntryError(str)
        Next
    End Sub

    Public Shared Sub WriteSectionError(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteSectionError(str)
        Next
    End Sub

    Public Shared Sub WriteCategoryError(ByVal str As String, ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteCategoryError(str)
        Next
    End Sub

    Public Shared Sub WritePageBreak(ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WritePageBreak()
        Next
    End Sub

    Public Shared Sub WriteFooter(ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.WriteFooter()
        Next
    End Sub

    ''' <summary>
    ''' If one writer throws during Cleanup, the loop stops and the writers after it are not cleaned
    ''' up.
    ''' </summary>
    Public Shared Sub Cleanup(ByVal writers As List(Of IWriter))
        For Each writer As IWriter In writers
            writer.Cleanup()
        Next
    End Sub
End Class
