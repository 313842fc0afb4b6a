' Stand-in for the Windows host (WMI and the service manager): its data file.

''' <summary>
''' The host's data: one XML file in DataSet form, a table for each WMI class (a row an
''' instance) and the table Service (a row a service). Its path is read at each use from the
''' environment variable WINDOWS_HOST_DATA.
''' </summary>
Friend Module HostData

    Friend Function Read() As DataSet
        Dim fName As String = Environment.GetEnvironmentVariable("WINDOWS_HOST_DATA")
        If String.IsNullOrEmpty(fName) Then Throw New InvalidOperationException("WINDOWS_HOST_DATA is not set")
        Dim ds As New DataSet
        ds.ReadXml(fName)
        Return ds
    End Function

End Module
