' Stand-in for WMI (System.Management), which Mono does not implement: a WQL query is answered
' from the host data file (HostData.vb). Only the members the collectors call are here.
Imports System.Text.RegularExpressions

Namespace Global.System.Management

    ''' <summary>
    ''' Answers "SELECT * FROM Class" or "SELECT P1, P2 FROM Class", with an optional
    ''' "WHERE Prop = 'value'", with the rows of that class's table. Any other query throws.
    ''' </summary>
    Public Class ManagementObjectSearcher
        Inherits ComponentModel.Component

        Private Shared ReadOnly wql As New Regex( _
            "^\s*SELECT\s+(?<props>\*|\w+(\s*,\s*\w+)*)\s+FROM\s+(?<class>\w+)(\s+WHERE\s+(?<prop>\w+)\s*=\s*'(?<value>[^']*)')?\s*$", _
            RegexOptions.IgnoreCase)

        Private ReadOnly m_query As String

        Public Sub New(ByVal queryString As String)
            m_query = queryString
        End Sub

        Public Function [Get]() As ManagementObjectCollection
            Dim m As Match = wql.Match(m_query)
            If Not m.Success Then Throw New ArgumentException("Invalid query")
            Dim table As DataTable = HostData.Read().Tables(m.Groups("class").Value)
            If table Is Nothing Then Throw New ArgumentException("Invalid class")

            Dim selected As String() = Nothing
            If m.Groups("props").Value <> "*" Then
                selected = m.Groups("props").Value.Split(","c).Select(Function(p) p.Trim()).ToArray()
            End If
            Dim result As New ManagementObjectCollection
            For Each row As DataRow In table.Rows
                ' WQL compares strings without regard to case; a property the class lacks throws.
                If Not m.Groups("prop").Success OrElse String.Equals(Convert.ToString(row(m.Groups("prop").Value)), _
                                                                     m.Groups("value").Value, StringComparison.OrdinalIgnoreCase) Then
                    result.Add(New ManagementObject(row, selected))
                End If
            Next
            Return result
        End Function

    End Class

    ''' <summary>
    ''' The instances a query found; they hold nothing to release.
    ''' </summary>
    Public Class ManagementObjectCollection
        Inherits List(Of ManagementObject)
        Implements IDisposable

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

    ''' <summary>
    ''' One instance: a row of its class's table.
    ''' </summary>
    Public Class ManagementObject
        Inherits ComponentModel.Component

        Private ReadOnly m_row As DataRow
        Private ReadOnly m_selected As String()

        Friend Sub New(ByVal row As DataRow, ByVal selected As String())
            m_row = row
            m_selected = selected
        End Sub

        ''' <summary>
        ''' A property the query did not select, or this instance does not have, throws.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal propertyName As String) As Object
            Get
                If (m_selected IsNot Nothing AndAlso Not m_selected.Contains(propertyName, StringComparer.OrdinalIgnoreCase)) _
                   OrElse Not m_row.Table.Columns.Contains(propertyName) OrElse IsDBNull(m_row(propertyName)) Then
                    Throw New ArgumentException("Not found")
                End If
                Return m_row(propertyName)
            End Get
        End Property

    End Class

End Namespace
