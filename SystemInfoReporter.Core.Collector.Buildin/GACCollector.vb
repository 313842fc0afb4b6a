Imports System.Runtime.InteropServices
Imports Microsoft.Win32
Imports SystemInfoReporter.Core.Writer


''' <summary>
''' Gather GAC information on the system
''' </summary>
''' <history>
'''     Interface for Collectors Enhancement
'''     ----------------------------------------------------------------------------
'''     Class Collectors change:
'''         GACCollector:
'''             Startup     change the first parameter to configuration file name
''' </history>
Public Class GACCollector
    Implements ICollector

#Region "Member Variables"

    Protected m_writers As List(Of IWriter)
    ''' <summary>
    ''' Never assigned in this class. VB compares Nothing as equal to "", so the error branch in
    ''' Run is not taken.
    ''' </summary>
    Protected m_error As String

#End Region

#Region "Public Function"
    ''' <summary>
    ''' Destroy the object
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Cleanup() Implements ICollector.Cleanup

    End Sub

    ''' <summary>
    ''' Run the collector
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("GAC Information", m_writers)

        ' Both headers are written before any check, so this section holds either the list or
        ' the error.
        WritersHelper.WriteSection("Assemblies in GAC", m_writers)


        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
        Else

            Try
                Dim RegKey As RegistryKey
                ' The key is opened read-only. If it is missing, OpenSubKey returns Nothing,
                ' the next line throws, and the exception is reported as the section error.
                RegKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\Fusion\GACChangeNotification\Default")
                Dim fusionValues As String() = RegKey.GetValueNames()
                RegKey.Close()

                Dim listOfGACEntries As New List(Of GACEntry)
                Dim txt As String
                For Each txt In fusionValues
                    ' Each value name is split on commas. Only parts 0, 1 and 3 are kept, as
                    ' name, version and key. Names with fewer than four parts are skipped.
                    Dim splitResults As String() = txt.Split(","c)
                    If splitResults.GetLength(0) >= 4 Then
                        Dim oEntry As New GACEntry(splitResults(0), splitResults(1), splitResults(3))
                        listOfGACEntries.Add(oEntry)
                    End If
                Next

                ' Sort
                listOfGACEntries.Sort()

                ' Pass it back
                For Each oEntry As GACEntry In listOfGACEntries
                    ' The list is already sorted by GACEntry.CompareTo. Padding to 65
                    ' characters lines up the values; longer names are not cut and push their
                    ' value out of line.
                    WritersHelper.WriteEntry(oEntry.Name.PadRight(65, " "c), "version=" & oEntry.Version & ", key=" & oEntry.Key, m_writers)
                Next

            Catch ex As Exception
                ' The exception text is dropped; only this fixed message reaches the writers.
                WritersHelper.WriteSectionError("Error gathering GAC info.", m_writers)
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Startup the collector
    ''' </summary>
    ''' <param name="cfgFile">Configuration file</param>
    ''' <param name="writers">List of writers</param>
    ''' <remarks>GAC collector does not require configuration</remarks>
    Public Sub Startup( _
                ByVal cfgFile As String, _
                ByVal writers As System.Collections.Generic.List(Of SystemInfoReporter.Core.Writer.IWriter)) _
            Implements ICollector.Startup
        m_writers = writers
    End Sub

#End Region

End Class
