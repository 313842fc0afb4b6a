Imports System.Reflection
Imports System.Data
Imports System.IO
Imports SystemInfoReporter.Core.Writer

''' <summary>
''' Implementation of the ICollector interface to gather assembly 
''' information
''' </summary>
''' <history>
'''     Interface for Collectors Enhancement
'''     ----------------------------------------------------------------------------
'''     Class Collectors change:
'''         AssemblyCollector
'''             Startup:    change the first parameter to configuration file name
''' </history>

Public Class AssemblyCollector
    Implements ICollector

#Region "Member Variables"

    ''' <summary>
    ''' Set in Startup; every Write call in this class goes to all writers in this list.
    ''' </summary>
    Protected m_writers As List(Of IWriter)

    ''' <summary>
    ''' List of AssemblyEntry to hold the value of configuration file
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_entries As List(Of AssemblyEntry)

    ''' <summary>
    ''' Track the error encountered when collect information
    ''' </summary>
    ''' <remarks></remarks>
    Protected m_error As String

#End Region

#Region "Public Function"
    ''' <summary>
    ''' Clean up
    ''' </summary>
    ''' <remarks>There is nothing to do here for now</remarks>
    Public Sub Cleanup() Implements ICollector.Cleanup

    End Sub

    ''' <summary>
    ''' Run the collector
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Run() Implements ICollector.Run

        ' The category header is written even when configuration failed, so the error appears
        ' under it.
        WritersHelper.WriteCategory(".Net Assembly Information", m_writers)
        ' m_error is set only by ReadConfiguration. A failure there, even on one row, replaces
        ' the whole category with one error instead of a partial entry list.
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
        Else
            For Each AssemblyEntry As AssemblyEntry In m_entries
                Try
                    ' The section header is written first so that an exception from ProcessDir
                    ' lands under this entry's name. A failing entry does not stop the
                    ' remaining ones.
                    WritersHelper.WriteSection(AssemblyEntry.Name, m_writers)

                    ProcessDir(AssemblyEntry.Path, AssemblyEntry.FileMask, AssemblyEntry.Recurse)
                Catch ex As Exception
                    WritersHelper.WriteSectionError( _
                        "Error retrieving assembly information (" & ex.Message & ")", _
                        m_writers)
                End Try

                ' One blank line follows every entry, whether it succeeded or failed.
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
        m_writers = writers

        ReadConfiguration(cfgFile)
    End Sub

#End Region

#Region "Additional Functions"

    ''' <summary>
    ''' Read the configuration file
    ''' </summary>
    ''' <param name="fName">File name</param>
    ''' <remarks>
    ''' This function read the configuration file and populate the
    ''' AssemblyEntry list.   It also handles the error when reading
    ''' configuration file
    ''' </remarks>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ' Without a schema, ReadXml infers every column as text. Recurse must therefore
            ' read "true" or "false"; an empty or other value makes Convert.ToBoolean throw,
            ' and the configuration counts as failed.
            ds.ReadXml(fName)
            ' Populate the list of Assembly Entry
            m_entries = New List(Of AssemblyEntry)
            Dim i As Integer
            ' A missing AssemblyPath table yields Nothing here, and the resulting exception is
            ' recorded as the configuration error.
            For i = 0 To ds.Tables("AssemblyPath").Rows.Count - 1
                With ds.Tables("AssemblyPath").Rows(i)
                    m_entries.Add(New AssemblyEntry( _
                                        Convert.ToString(.Item("Name")), _
                                        Convert.ToString(.Item("Path")), _
                                        Convert.ToString(.Item("FileMask")), _
                                        Convert.ToBoolean(.Item("Recurse"))))

                End With
            Next

            ' Do some clean up, make sure everything's disposed
            ds.Dispose()
            ds = Nothing

            'Make sure error variable does not contain any error from previous runs
            m_error = ""
        Catch ex As Exception
            ' ToString keeps the exception type and stack trace, and Run writes this text out
            ' as is.
            m_error = ex.ToString
        End Try
    End Sub

    ''' <summary>
    ''' Collect the Assembly information
    ''' </summary>
    ''' <param name="topDir">The top directory where the assemblies reside</param>
    ''' <param name="fileMask">File mask case</param>
    ''' <param name="recurse">Whether to recurse into sub directory</param>
    ''' <remarks></remarks>
    Protected Sub ProcessDir( _
                ByVal topDir As String, _
                ByVal fileMask As String, _
                ByVal recurse As Boolean)

        Dim fiList() As String
        ' No matching files gives an empty array, so GetUpperBound is -1 and the loop body
        ' never runs. A missing or unreadable directory throws here and ends this entry.
        fiList = System.IO.Directory.GetFiles(topDir, fileMask)
        Dim i As Integer
        For i = 0 To fiList.GetUpperBound(0)
            Dim fi As New FileInfo(fiList(i))
            WritersHelper.WriteEntry("File", fi.FullName, m_writers)

            Try
                ' LoadFile throws for files that are not .NET assemblies. That is reported per
                ' file and the scan goes on. Loaded assemblies stay in the process until it
                ' ends.
                Dim assemb As System.Reflection.Assembly = System.Reflection.Assembly.LoadFile(fi.FullName)
                WritersHelper.WriteEntry("Assembly Information", assemb.FullName, m_writers)
            Catch ex As Exception
                WritersHelper.WriteEntryError("Error retrieving assembly information (" & ex.Message & ")", m_writers)
            End Try

            ' Blank separators go between files, not after the last one.
            If i <> fiList.GetUpperBound(0) Then
                WritersHelper.WriteBlankEntry(m_writers)
            End If
        Next


        If recurse Then
            Dim dirList() As String
            dirList = System.IO.Directory.GetDirectories(topDir)
            For i = 0 To dirList.GetUpperBound(0)
                ' An exception deep in the tree unwinds through every level up to Run. Output
                ' already written stays, and the remaining folders are skipped.
                ProcessDir(dirList(i), fileMask, True)
            Next
        End If

    End Sub

#End Region
End Class
