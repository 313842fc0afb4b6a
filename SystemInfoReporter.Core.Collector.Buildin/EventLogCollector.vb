' Reads a list of event logs from an XML configuration file and writes recent entries from each of
' them to the shared writers. Startup must run before Run, because Run depends on the entry list
' and error text that ReadConfiguration sets. For each configured log, Run writes a section
' header, checks that the log exists on the target machine, and walks its entries from the highest
' index downward. It writes only entries whose type is in the configured list, and stops once it
' has written the configured number. Failures are caught at three nested levels, so a bad log
' produces an error line and the remaining logs are still processed.
Imports System.Data
Imports System.Diagnostics
Imports SystemInfoReporter.Core.Writer

''' <summary>
''' Implementation of ICollector interface to gather
''' EventLog information
''' </summary>
''' <history>
'''     Interface for Collectors Enhancement
'''     ----------------------------------------------------------------------------
'''     Class Collectors change:
'''         EventLogCollector
'''             Startup:    change the first parameter to configuration file name
'''     
''' </history>
Public Class EventLogCollector
    Implements ICollector
#Region "Member Variables"

    ''' <summary>
    ''' Receives every header, entry and error line; set by Startup.
    ''' </summary>
    Protected m_writers As List(Of IWriter)

    ''' <summary>
    ''' One entry per row of the "EventLog" table; rebuilt on each ReadConfiguration.
    ''' </summary>
    Protected m_entries As List(Of EventLogEntry)

    ''' <summary>
    ''' Empty after a successful read, otherwise the full exception text; Run checks it to choose
    ''' between a single category error and per-log output.
    ''' </summary>
    Protected m_error As String

#End Region

#Region "Public Function"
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
        WritersHelper.WriteCategory("Event Log Information", m_writers)
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
        Else
            For Each EventLogEntry As EventLogEntry In m_entries
                Try
                    ' An empty Machine means the local machine, so only the log name is shown; a
                    ' remote entry appends the machine, for example "Application, SERVER1".
                    If EventLogEntry.isLocalMachine Then
                        WritersHelper.WriteSection(EventLogEntry.Name, m_writers)
                    Else
                        WritersHelper.WriteSection(EventLogEntry.Name & ", " & EventLogEntry.Machine, m_writers)
                    End If

                    Try
                        ' getMachineName returns "." for the local machine. Checking Exists first
                        ' turns a missing log into a "Log does not exist" section error instead of
                        ' an exception.
                        If System.Diagnostics.EventLog.Exists(EventLogEntry.Name, EventLogEntry.getMachineName) Then
                            Using EvtLog As New EventLog(EventLogEntry.Name, EventLogEntry.getMachineName)
                                ' write entries from the event log
                                Try
                                    ' log the latest events that match our types
                                    Dim eventsWritten As Integer = 0
                                    ' Start at the last index and move toward 0; the loop ends
                                    ' when Number matching events are written or the index drops
                                    ' below 0. Example: Number 2 with types Error,Warning, where
                                    ' index 4 is Information, 3 is Error and 2 is Warning, writes
                                    ' 3 then 2 and stops with intEvent at 1.
                                    Dim intEvent As Integer = EvtLog.Entries.Count - 1
                                    While eventsWritten < EventLogEntry.Number AndAlso intEvent >= 0
                                        ' The EntryType enum name is matched exactly and
                                        ' case-sensitively against the configured types, so the
                                        ' configuration must spell names such as "Error" the same
                                        ' way.
                                        If EventLogEntry.isTypeIncluded(EvtLog.Entries(intEvent).EntryType.ToString) Then
                                            eventsWritten = eventsWritten + 1

                                            WritersHelper.WriteEntry( _
                                                    "Date/Time", _
                                                    EvtLog.Entries(intEvent).TimeWritten.ToString, _
                                                    m_writers)

                                            WritersHelper.WriteEntry( _
                                                    "Type", _
                                                    EvtLog.Entries(intEvent).EntryType.ToString, _
                                                    m_writers)
                                            WritersHelper.WriteEntry( _
                                                    "Source", _
                                                    EvtLog.Entries(intEvent).Source, _
                                                    m_writers)
                                            WritersHelper.WriteEntry( _
                                                    "Category", _
                                                    EvtLog.Entries(intEvent).Category, _
                                                    m_writers)
                                            WritersHelper.WriteEntry( _
                                                    "User", _
                                                    EvtLog.Entries(intEvent).UserName, _
                                                    m_writers)
                                            WritersHelper.WriteEntry( _
                                                    "Text", _
                                                    EvtLog.Entries(intEvent).Message, _
                                                    m_writers)
                                            WritersHelper.WriteBlankEntry(m_writers)
                                        End If

                                        ' This runs whether or not the entry matched, so skipped
                                        ' entries still advance the walk.
                                        intEvent = intEvent - 1
                                    End While
                                Catch ex As Exception
                                    ' A failure partway through keeps the events already written
                                    ' and adds one entry error after them.
                                    WritersHelper.WriteEntryError( _
                                                "Error retrieving information for eveng log (" & ex.Message & ")", _
                                                m_writers)
                                End Try ' Write event long entries
                            End Using
                        Else
                            WritersHelper.WriteSectionError( _
                                        "Log does not exist", _
                                        m_writers)
                        End If
                    Catch ex As Exception
                        ' Catches failures from Exists or from opening the log, for example an
                        ' unreachable remote machine.
                        WritersHelper.WriteSectionError( _
                                    "Error retrieving information for event log (" & ex.Message & ")", _
                                    m_writers)
                    End Try ' Log access handling
                Catch ex As Exception
                    ' Catches failures outside the log access, such as writing the section header.
                    WritersHelper.WriteSectionError( _
                                "Error retrieving event logs information (" & ex.Message & ")", _
                                m_writers)
                End Try

                ' Separates log sections, and is written even when the section ended in an error.
                WritersHelper.WriteBlank(m_writers)
            Next
        End If
    End Sub

    ''' <summary>
    ''' Start up the collector
    ''' </summary>
    ''' <param name="cfgFile">Configuration File</param>
    ''' <param name="writers">List of writers</param>
    ''' <remarks></remarks>
    Public Sub Startup( _
                ByVal cfgFile As String, _
                ByVal writers As System.Collections.Generic.List(Of SystemInfoReporter.Core.Writer.IWriter)) _
            Implements ICollector.Startup
        m_writers = writers

        ' Run reads m_entries and m_error as set here.
        ReadConfiguration(cfgFile)
    End Sub

#End Region

#Region "Additional Functions"

    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ds.ReadXml(fName)
            m_entries = New List(Of EventLogEntry)
            Dim i As Integer
            For i = 0 To ds.Tables("EventLog").Rows.Count - 1
                With ds.Tables("EventLog").Rows(i)
                    ' All four columns are passed as strings; EventLogEntry removes spaces from
                    ' Type and splits it on commas, and it maps "all" in any case to
                    ' Integer.MaxValue. A missing table or column, or a non-numeric Number, throws
                    ' and lands in the Catch below.
                    m_entries.Add(New EventLogEntry( _
                                        Convert.ToString(.Item("Machine")), _
                                        Convert.ToString(.Item("Name")), _
                                        Convert.ToString(.Item("Type")), _
                                        Convert.ToString(.Item("Number"))))

                End With
            Next
            ' Do some clean up, make sure everything's disposed
            ds.Dispose()
            ds = Nothing

            ' Make sure error variable does not contain any error from previous run
            m_error = ""
        Catch ex As Exception
            ' Entries added before the failure stay in m_entries, but Run ignores them because
            ' m_error is now non-empty.
            m_error = ex.ToString
        End Try
    End Sub

#End Region
End Class
