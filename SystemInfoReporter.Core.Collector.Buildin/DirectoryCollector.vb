Imports System.Configuration
Imports System.Data
Imports System.IO
Imports SystemInfoReporter.Core.Writer


''' <summary>
''' Gather information about directory specified in the configuration file
''' </summary>
''' <history>
'''     Interface for Collectors Enhancement
'''     ----------------------------------------------------------------------------
'''     Class Collectors change:
'''         DirectoryCollector
'''             Startup:    change the first parameter to configuration file name
'''     
''' </history>
Public Class DirectoryCollector
    Implements ICollector
#Region "Member Variables"


    ''' <summary>
    ''' Set in Startup; every Write call in this class goes to all writers in this list.
    ''' </summary>
    Protected m_writers As List(Of IWriter)

    ''' <summary>
    ''' Array of Directory Entry
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_entries As List(Of DirectoryEntry)

    ''' <summary>
    ''' Track error
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_error As String

#End Region

#Region "Public Functions"
    ''' <summary>
    ''' Clean up
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Cleanup() Implements ICollector.Cleanup
        ' Nothing to do here for now
    End Sub

    ''' <summary>
    ''' Run the collector
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Run() Implements ICollector.Run
        ' The category header is written even when configuration failed, so the error appears
        ' under it.
        WritersHelper.WriteCategory("Directory Information", m_writers)
        ' Any failure while reading the configuration, even on one row, replaces the whole
        ' category with this single error.
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
        Else
            For Each DirEntry As DirectoryEntry In m_entries
                Try
                    ' The section header is written first so that an exception from ProcessDir
                    ' lands under this entry's name. One failing entry does not stop the
                    ' others.
                    WritersHelper.WriteSection(DirEntry.Name, m_writers)

                    ' Work on diretory
                    ProcessDir(DirEntry.Path, DirEntry.FileMask, DirEntry.Recurse)
                Catch ex As Exception
                    WritersHelper.WriteSectionError( _
                        "Error retrieving directory information (" & ex.Message & ")", _
                        m_writers)
                End Try

                ' Insert blank line
                WritersHelper.WriteBlank(m_writers)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Startup the collector
    ''' </summary>
    ''' <param name="cfgFile">Configuration file</param>
    ''' <param name="writers">List of writers</param>
    ''' <remarks></remarks>
    Public Sub Startup( _
                ByVal cfgFile As String, _
                ByVal writers As System.Collections.Generic.List(Of SystemInfoReporter.Core.Writer.IWriter)) _
                Implements ICollector.Startup
        ' Get the configuration
        m_writers = writers
        ReadConfiguration(cfgFile)
    End Sub

#End Region

#Region "Additional Functions"
    ''' <summary>
    ''' Read configuration file
    ''' </summary>
    ''' <param name="fName">File name</param>
    ''' <remarks></remarks>
    ''' <history>
    '''     Change "Directories" to "Directory" in xml file and a list of DirectoryEntry
    '''     ----------------------------------------------------------------------------
    '''     Change the "Directories" to "Directory" in xml file
    '''     Change the list of DirectoryArray to list of DirectoryEntry
    '''         because we no longer check if the file mask is empty
    '''     
    ''' </history>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ' ReadXml without a schema infers every column as text. Recurse must read "true"
            ' or "false", otherwise Convert.ToBoolean throws and the whole configuration
            ' fails.
            ds.ReadXml(fName)

            m_entries = New List(Of DirectoryEntry)
            Dim i As Integer
            ' A missing Directory table yields Nothing here; the exception becomes the
            ' configuration error.
            For i = 0 To ds.Tables("Directory").Rows.Count - 1
                With ds.Tables("Directory").Rows(i)
                    m_entries.Add(New DirectoryEntry( _
                                        Convert.ToString(.Item("Name")), _
                                        Convert.ToString(.Item("Path")), _
                                        Convert.ToString(.Item("FileMask")), _
                                        Convert.ToBoolean(.Item("Recurse"))))
                End With

            Next

            ' Do some clean up, make sure everything's disposed
            ds.Dispose()
            ds = Nothing

            ' Make sure error variable does not contain any error from previous runners
            m_error = ""
        Catch ex As Exception
            ' ToString keeps the exception type and stack trace for Run to write.
            m_error = ex.ToString
        End Try

    End Sub

    ''' <summary>
    ''' Process directories
    ''' </summary>
    ''' <param name="topDir">Type: string. Top directory to start</param>
    ''' <param name="fileMask">Type: string. file mask</param>
    ''' <param name="recurse">Type: bool. Recursive into subfolction or not</param>
    ''' <remarks></remarks>
    Protected Sub ProcessDir( _
                ByVal topDir As String, _
                ByVal fileMask As String, _
                ByVal recurse As Boolean)
        ' ------------------------------------------------
        ' Check the top level directory
        Dim fiList() As String
        ' An empty match gives GetUpperBound of -1, so nothing is written for this folder. A
        ' missing or inaccessible folder throws and ends the entry in Run.
        fiList = System.IO.Directory.GetFiles(topDir, fileMask)
        Dim i As Integer
        For i = 0 To fiList.GetUpperBound(0)

            Try
                ' The file reads sit inside Try so that a file removed or locked after listing
                ' reports an error for that file alone.
                Dim fi As New FileInfo(fiList(i))
                WritersHelper.WriteEntry("File", fi.FullName, m_writers)
                ' "/" is floating division. For example, 1536 bytes gives 1.5 and prints
                ' "1.50kb", and 2,621,440 bytes prints "2,560.00kb". N2 takes group and
                ' decimal separators from the current culture.
                WritersHelper.WriteEntry("Size", (fi.Length / 1024).ToString("N2") & "kb", m_writers)
                ' The date text also follows the current culture.
                WritersHelper.WriteEntry("Created", fi.CreationTime.ToString, m_writers)
                WritersHelper.WriteEntry("Written", fi.LastWriteTime.ToString, m_writers)
            Catch ex As Exception
                WritersHelper.WriteEntryError( _
                        "Error retrieving file information (" & ex.Message & ")", _
                        m_writers)
            End Try

            ' Blank separators go only between files, not after the last one.
            If i <> fiList.GetUpperBound(0) Then
                WritersHelper.WriteBlankEntry(m_writers)
            End If
        Next i

        ' ------------------------------------------------
        ' Check the subdirectories, if required
        If recurse Then
            Dim dirList() As String
            dirList = System.IO.Directory.GetDirectories(topDir)
            For i = 0 To dirList.GetUpperBound(0)
                ' An exception in any subfolder unwinds to Run. Lines already written stay,
                ' and the remaining folders are skipped.
                ProcessDir(dirList(i), fileMask, True)
            Next i
        End If
    End Sub

#End Region
End Class
