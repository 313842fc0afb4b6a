''' <summary>
''' WMICollector and WinServicesCollector, run through the Windows host stand-in on a data file
''' the test writes.
''' </summary>
Public Class WindowsHostTests
    Implements IDisposable

    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets its own folder and data file.
    ''' </summary>
    Private ReadOnly folder As String = NewFolder()

    Public Sub New()
        Dim data As String = IO.Path.Combine(folder, "host.xml")
        ' The Win32_Service rows hold numeric states and StartMode values in mixed case; the
        ' Service rows are the ones ServiceController.GetServices reads, with Status and
        ' ServiceType given by their enum names.
        IO.File.WriteAllText(data, "<Host>" +
            "<Win32_Service><Name>Alpha</Name><State>3</State><StartMode>Auto</StartMode></Win32_Service>" +
            "<Win32_Service><Name>Beta</Name><State>7</State><StartMode>auto</StartMode></Win32_Service>" +
            "<Win32_Service><Name>Gamma</Name><State>3</State><StartMode>Manual</StartMode></Win32_Service>" +
            "<Service><DisplayName>Event Log</DisplayName><ServiceName>EventLog</ServiceName><Status>Running</Status><ServiceType>Win32ShareProcess</ServiceType></Service>" +
            "<Service><DisplayName>Spooler</DisplayName><ServiceName>Spooler</ServiceName><Status>Stopped</Status><ServiceType>Win32OwnProcess</ServiceType></Service>" +
            "</Host>")
        Environment.SetEnvironmentVariable("WINDOWS_HOST_DATA", data)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clearing the variable keeps later tests from reading a data file that is about to be
        ' deleted.
        Environment.SetEnvironmentVariable("WINDOWS_HOST_DATA", Nothing)
        IO.Directory.Delete(folder, True)
    End Sub

    <Fact>
    Public Sub WMICollectorWritesEachMetricOfEachInstanceWithItsLookup()
        ' Beta's StartMode "auto" is expected to match 'Auto' while Gamma's Manual does not. State
        ' 3 has a lookup and is shown as "Running (3)"; 7 has none and is shown as "7 (UNKNOWN)".
        ' InstallDate is not in the data, so "<not available>" is expected. "SELECT FROM" is
        ' expected to give an Invalid query error.
        Dim lines As String() = RunCollector(New WMICollector(),
            "<SystemMetric><Name>Automatic services</Name><WMIQuery>SELECT * FROM Win32_Service WHERE StartMode = 'Auto'</WMIQuery><Metrics>" +
            "<Metric><Name>Name</Name></Metric>" +
            "<Metric><Name>State</Name><Lookups><Lookup><Description>Stopped</Description><Value>1</Value></Lookup>" +
            "<Lookup><Description>Running</Description><Value>3</Value></Lookup></Lookups></Metric>" +
            "<Metric><Name>InstallDate</Name></Metric></Metrics></SystemMetric>" +
            "<SystemMetric><Name>Broken</Name><WMIQuery>SELECT FROM</WMIQuery></SystemMetric>")

        Assert.Equal({"Automatic services", "==================", "",
                      "   Name                           Alpha",
                      "   State                          Running (3)",
                      "   InstallDate                    <not available>", "",
                      "   Name                           Beta",
                      "   State                          7 (UNKNOWN)",
                      "   InstallDate                    <not available>", "", "",
                      "Broken", "======", "",
                      "   *** Error retrieving WMI information (Invalid query)", ""},
                     lines.Skip(3))
    End Sub

    <Fact>
    Public Sub WinServicesCollectorListsEveryService()
        ' The collector needs no configuration elements; it is expected to list the Service rows
        ' in file order.
        Dim lines As String() = RunCollector(New WinServicesCollector(), "")

        Assert.Equal({"   Friendly name                  Event Log",
                      "   Service name                   EventLog",
                      "   Status                         Running",
                      "   Type                           Win32ShareProcess", "",
                      "   Friendly name                  Spooler",
                      "   Service name                   Spooler",
                      "   Status                         Stopped",
                      "   Type                           Win32OwnProcess", ""},
                     lines.Skip(6))
    End Sub

End Class
