' Reads named registry key paths from an XML file at Startup, and on Run opens each key and writes
' the name and string form of every value in it. The first five characters of a path pick the hive
' and the rest is the subkey. Startup must run before Run, which relies on the stored writers,
' entries and m_error. Each key gets its own section, and a failure on one key is written as a
' section error without stopping the others.
Imports Microsoft.Win32
Imports SystemInfoReporter.Core.Writer

Public Class RegistryCollector
    Implements ICollector

#Region "Implementation of the ICollector interface"

    Public Sub Cleanup() Implements ICollector.Cleanup
    End Sub

    Public Sub Run() Implements ICollector.Run
        WritersHelper.WriteCategory("Registry Information", m_writers)
        If m_error <> "" Then
            WritersHelper.WriteCategoryError(m_error, m_writers)
            Return
        End If
        For Each entry As RegistryEntry In m_entries
            Try
                WritersHelper.WriteSection(entry.Name, m_writers)

                Dim rootKey As RegistryKey = Nothing

                ' The prefix is upper-cased, so "hklm\" also matches. For example,
                ' "HKLM\SOFTWARE\Foo" opens "SOFTWARE\Foo" under LocalMachine. A Location shorter
                ' than five characters makes Substring throw, and the Catch reports it.
                Dim sLoc As String = entry.Location.Substring(0, 5).ToUpper()
                ' Only these four prefixes are recognised. Any other prefix leaves rootKey as
                ' Nothing and is reported as "No key found".
                Select Case sLoc
                    Case "HKLM\"
                        rootKey = _
                          Registry.LocalMachine.OpenSubKey(entry.Location.Substring(5))
                    Case "HKUS\"
                        rootKey = _
                          Registry.Users.OpenSubKey(entry.Location.Substring(5))
                    Case "HKCC\"
                        rootKey = _
                          Registry.CurrentConfig.OpenSubKey(entry.Location.Substring(5))
                    Case "HKCR\"
                        rootKey = _
                          Registry.ClassesRoot.OpenSubKey(entry.Location.Substring(5))
                End Select

                ' OpenSubKey returns Nothing when the subkey does not exist, so a missing key and
                ' an unknown prefix give the same message.
                If rootKey Is Nothing Then
                    WritersHelper.WriteEntry("No key found", m_writers)
                Else
                    ' A key with no values gives an empty array, whose upper bound of -1 skips the
                    ' loop. A set default value appears under the name "".
                    Dim valueNames As String() = rootKey.GetValueNames()
                    For i As Integer = 0 To valueNames.GetUpperBound(0)
                        WritersHelper.WriteEntry(valueNames(i), Convert.ToString(rootKey.GetValue(valueNames(i))), m_writers)
                    Next
                    rootKey.Close()
                End If
            Catch e As Exception
                ' The message names the entry but does not include the exception text.
                WritersHelper.WriteSectionError( _
                  "Error gathering info for key " + entry.Name, _
                  m_writers)
            End Try

            WritersHelper.WriteBlank(m_writers)
        Next
    End Sub

    Public Sub Startup( _
        ByVal cfgFile As String, _
        ByVal writers As List(Of IWriter)) _
        Implements ICollector.Startup

        m_writers = writers
        ReadConfiguration(cfgFile)

    End Sub

#End Region

#Region "Private and implementation routines"

    ''' <summary>
    ''' Expects a RegistrySection table with Name and Location columns. Any failure stores the
    ''' exception text in m_error, which makes Run write only that error.
    ''' </summary>
    Protected Sub ReadConfiguration(ByVal fName As String)
        Try
            Dim ds As New DataSet
            ds.ReadXml(fName)
            m_entries = New List(Of RegistryEntry)
            For row As Integer = 0 To ds.Tables("RegistrySection").Rows.Count - 1
                With ds.Tables("RegistrySection").Rows(row)
                    m_entries.Add( _
                      New RegistryEntry( _
                      Convert.ToString(.Item("Name")), _
                      Convert.ToString(.Item("Location"))))
                End With
            Next
            ds.Dispose()
            ds = Nothing
            m_error = ""
        Catch e As Exception
            m_error = e.ToString
        End Try
    End Sub

#End Region

#Region "Private member data"

    Protected m_writers As List(Of IWriter)
    Protected m_entries As List(Of RegistryEntry)
    Protected m_error As String

#End Region

End Class

''' <summary>
''' Holds one configured key: a display name and a Location made of a hive prefix such as "HKLM\"
''' followed by the subkey path.
''' </summary>
Public Class RegistryEntry
    Public Property Name() As String
        Get
            Return m_name
        End Get
        Set(ByVal Value As String)
            m_name = Value
        End Set
    End Property

    Public Property Location() As String
        Get
            Return m_location
        End Get
        Set(ByVal Value As String)
            m_location = Value
        End Set
    End Property

    Public Sub New(ByVal name As String, ByVal location As String)

        m_name = name
        m_location = location

    End Sub

    Protected m_name As String
    Protected m_location As String

End Class
