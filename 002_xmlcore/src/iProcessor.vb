''' <summary>
''' A named processor that handles each page asynchronously against map settings and keeps a list of
''' summary log items; logItemState codes run from none (-1) to error (999).
''' </summary>
Public Interface iProcessor
ReadOnly Property processorName As String
Property ReportSummary As List(Of LogSummaryItem)
Function processItem(ByVal map As xml.core.Maps.MapSettings, ByVal page As xml.core.Url.pageUrlResponse) As Task

End Interface
Public Enum logItemState

    information = 0
    success = 100
    recommended = 200
    warning = 300
    [error] = 999
    none = -1

End Enum
