Imports System.Data
Imports System.Management
Imports SystemInfoReporter.Core.Writer

'This class acts basically as the Collector for the application
Public Class WMICollector
   Implements ICollector
   #Region "Variables"
   'This will hold my writers
   Protected m_writers As List(Of IWriter)
   'List of things to do. These will in turn create
   'Metrics additional lists...
   Protected m_entries As List(Of WMIEntry)
   'This will retain error state
   Protected m_error As String

   Public Sub Cleanup() Implements ICollector.Cleanup
   End Sub
   #End Region

   #Region "Code"

   #Region "Code to run Collector"
   ''' <summary>
   ''' Startup must run first, because both m_writers and m_entries are set only there.
   ''' </summary>
   Public Sub Run() Implements ICollector.Run
      'Header Cat
      WritersHelper.WriteCategory("System Metrics", m_writers)

      ' ReadConfiguration resets m_error to "" only after the whole file is read. A failure
      ' anywhere reports just this error, and entries read before the failure are not run.
      If m_error <> "" Then
         'Catatstrophic error, we have no Entries
         WritersHelper.WriteCategoryError(m_error, m_writers)
         Exit Sub
      End If


      ' The outer Try guards the section heading and the inner Try guards the query, so a
      ' failure in one entry is written as an error and the loop goes on to the next entry.
      For Each wmiEntry As WMIEntry In m_entries
         Try
            'Write out a subheading
            WritersHelper.WriteSection(wmiEntry.Name, m_writers)

            'Do this under try catch so we can keep running
            'in case of error
            Try
               'Create a searcher
               Using searcher As New ManagementObjectSearcher(wmiEntry.WMIQuery), results As ManagementObjectCollection = searcher.Get()
                  'Now for each mangement object do something
                  For Each moEntry As ManagementObject In results

                     'Now for each entry write a metric out
                     For i As Integer = 0 To wmiEntry.Metrics.Count - 1
                        'Do something
                        Dim strDesc As String = ""
                        ' If reading the value fails, this default is what gets written.
                        Dim strVal As String = "<not available>"

                        'Catch any errors that might occur and use default
                        'values
                        Try
                           ' strDesc is set before the value is read, so a failed read still
                           ' writes the metric's name with "<not available>".
                           Dim o As WMIMetric = wmiEntry.Metrics(i)
                           'Get the label 
                           strDesc = o.Name
                           ' This throws if the property is missing from the object or its
                           ' value is Nothing. The Catch below keeps the default value.
                           strVal = moEntry(o.Name).ToString()
                           'Check for lookups?
                           If o.Lookups.Count > 0 Then
                              ' Matching compares the value's text against each lookup's Value
                              ' string.
                              Dim x As WMILookup = o.GetLookup(strVal)
                              If x Is Nothing Then
                                 ' An unmatched coded value keeps its raw text, e.g. "7"
                                 ' becomes "7 (UNKNOWN)".
                                 strVal &= " (UNKNOWN)"
                              Else
                                 ' A matched value shows the label first, e.g. "3" with
                                 ' Description "Running" becomes "Running (3)".
                                 strVal = x.Description & " (" & strVal & ")"
                              End If
                           End If

                        Catch ex As Exception

                        End Try

                        'Now write an entry
                        WritersHelper.WriteEntry(strDesc, strVal, m_writers)

                     Next

                     'Make new lines once we are done
                     WritersHelper.WriteBlankEntry(m_writers)
                     moEntry.Dispose()
                  Next
               End Using

            Catch ex As Exception
               'Error occurred
               WritersHelper.WriteEntryError("Error retrieving WMI information (" & ex.Message & ")", m_writers)
            End Try

         Catch ex As Exception
            'An Error occured
            WritersHelper.WriteSectionError("Error retrieving WMI information (" & ex.Message & ")", m_writers)

         End Try
         'Make new lines once we are done
         WritersHelper.WriteBlank(m_writers)

      Next
   End Sub

   ''' <summary>
   ''' Configuration errors are not thrown from here. They are held in m_error and reported by
   ''' Run.
   ''' </summary>
   Public Sub Startup(cfgFile As String, writers As System.Collections.Generic.List(Of IWriter)) Implements ICollector.Startup
      'Set my writers
      m_writers = writers

      'Read my configuration
      ReadConfiguration(cfgFile)
   End Sub

   #End Region

   #Region "Helper Code"
   Protected Sub ReadConfiguration(fName As String)
      Try
         'Walkthrough dom file
         With New DataSet
            ' ReadXml infers one table per nested element level (SystemMetric, Metrics, Metric,
            ' Lookups, Lookup) and links them through generated *_id columns, which the loops
            ' below follow.
            .ReadXml(fName)
            Dim nextChild As WMIEntry
            m_entries = New List(Of WMIEntry)

            ' All five tables must exist in the file. If one is missing, Tables returns
            ' Nothing, the access throws, and the whole configuration ends in m_error.
            For i As Integer = 0 To .Tables("SystemMetric").Rows.Count - 1
               'Category Tier
               nextChild = New WMIEntry(Convert.ToString(.Tables("SystemMetric").Rows(i)("Name")),
                  Convert.ToString(.Tables("SystemMetric").Rows(i)("WMIQuery")))

               'Find the ID for the system metric
               Dim iSysMetricID As Integer = Convert.ToInt32(.Tables("SystemMetric").Rows(i)("SystemMetric_id"))

               ' Every child table is scanned in full for each parent row, so the cost grows
               ' with the product of the table sizes.
               For j As Integer = 0 To .Tables("Metrics").Rows.Count - 1
                  'Icky n by m...
                  If Convert.ToInt32(.Tables("Metrics").Rows(j)("SystemMetric_id")) = iSysMetricID Then
                     'We have a match, look for the Metrics row in the Metrics table
                     Dim iMID As Integer = Convert.ToInt32(.Tables("Metrics").Rows(j)("Metrics_id"))

                     'OK now we know all the metric ID's I need to find them in Metric ()
                     For k As Integer = 0 To .Tables("Metric").Rows.Count - 1
                        'Lets see if we can find a match
                        If Convert.ToInt32(.Tables("Metric").Rows(k)("Metrics_id")) = iMID Then
                           'woot we have a match..
                           Dim m As New WMIMetric(Convert.ToString(.Tables("Metric").Rows(k)("Name")))

                           'Also get the lookup...
                           Dim iMetId As Integer = Convert.ToInt32(.Tables("Metric").Rows(k)("metric_id"))

                           'Loop thru..
                           For m1 As Integer = 0 To .Tables("Lookups").Rows.Count - 1
                              ' Only lookups under this metric's own Lookups element are
                              ' attached, so the same value can carry different labels in
                              ' different metrics.
                              If Convert.ToInt32(.Tables("Lookups").Rows(m1)("metric_id")) = iMetId Then
                                 'We have a match, search for the lookup
                                 Dim iLookUpId As Integer = Convert.ToInt32(.Tables("Lookups").Rows(m1)("lookups_id"))

                                 For m2 As Integer = 0 To .Tables("Lookup").Rows.Count - 1
                                    If Convert.ToInt32(.Tables("Lookup").Rows(m2)("lookups_id")) = iLookUpId Then
                                       'Create a lookup
                                       m.AddLookup(New WMILookup(
                                                   Convert.ToString(.Tables("Lookup").Rows(m2)("Description")),
                                                   Convert.ToString(.Tables("Lookup").Rows(m2)("Value"))))
                                    End If
                                 Next 'm2

                              End If
                           Next 'm1

                           'Now add this metric to our BranchOfUgly 
                           nextChild.AddMetric(m)
                        End If

                     Next 'k

                  End If

               Next 'j


               ' An entry with no matched metrics is still added. It writes only a blank line
               ' for each object the query returns.
               m_entries.Add(nextChild)

            Next 'i

            'Dispose
            .Dispose()
         End With

         'Reset error state
         m_error = ""
      Catch ex As Exception
         'Error
         m_error = ex.ToString()
      End Try

   End Sub

   #End Region

   #End Region
End Class

Public Class WMIEntry
   Protected m_name As String
   Protected m_WMIQuery As String
   Protected m_metrics As List(Of WMIMetric)

   Public Property Name As String
      Get
         Return m_name
      End Get
      Set(value As String)
         m_name = value
      End Set
   End Property
   Public Property WMIQuery As String
      Get
         Return m_WMIQuery
      End Get
      Set(value As String)
         m_WMIQuery = value
      End Set
   End Property
   Public Property Metrics As List(Of WMIMetric)
      Get
         Return m_metrics
      End Get
      Set(value As List(Of WMIMetric))
         m_metrics = value
      End Set
   End Property

   Public Sub New(Name As String, WMIQuery As String)
      Me.Name = Name
      Me.WMIQuery = WMIQuery
      Me.Metrics = New List(Of WMIMetric)
   End Sub

   Public Sub AddMetric(o As WMIMetric)
      Me.Metrics.Add(o)
   End Sub

End Class

Public Class WMILookup
   Protected m_description As String
   Protected m_value As String

   Public Property Description As String
      Get
         Return m_description
      End Get
      Set(value As String)
         m_description = value
      End Set
   End Property

   Public Property Value As String
      Get
         Return m_value
      End Get
      Set(value As String)
         m_value = value
      End Set
   End Property

   Public Sub New(Description As String, Value As String)
      Me.Description = Description
      Me.Value = Value
   End Sub

End Class

Public Class WMIMetric
   Protected m_name As String
   Protected m_lookups As List(Of WMILookup)

   Public Property Name As String
      Get
         Return m_name
      End Get
      Set(value As String)
         m_name = value
      End Set
   End Property

   Public Property Lookups As List(Of WMILookup)
      Get
         Return m_lookups
      End Get
      Set(value As List(Of WMILookup))
         m_lookups = value
      End Set
   End Property

   Public Sub New(Name As String)
      Me.Name = Name
      m_lookups = New List(Of WMILookup)
   End Sub

   Public Sub AddLookup(o As WMILookup)
      m_lookups.Add(o)
   End Sub

   ''' <summary>
   ''' This returns the first lookup whose Value matches, so later duplicates are never used. It
   ''' returns Nothing when there is no match.
   ''' </summary>
   Public Function GetLookup(val As String) As WMILookup
      For i As Integer = 0 To m_lookups.Count - 1
         If m_lookups(i).Value = val Then
            Return m_lookups(i)
         End If
      Next
      Return Nothing
   End Function

End Class
