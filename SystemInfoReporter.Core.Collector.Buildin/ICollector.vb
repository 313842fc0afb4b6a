Imports SystemInfoReporter.Core.Writer

''' <summary>
''' A collector gathers one kind of system information and reports it through the writers.
''' Callers run Startup, then Run, then Cleanup.
''' </summary>
Public Interface ICollector
    Sub Startup(ByVal cfgFile As String, ByVal writers As List(Of IWriter))
    Sub Run()
    Sub Cleanup()
End Interface
