''' <summary>
''' Collects page and link counts with three lists of LogSummaryItem, each created empty so callers
''' can add entries without null checks.
''' </summary>
Public Class SpiderReport

 Public Property PagesSpidered As Integer
 Public Property LinksChecked As Integer
 Public Property Sitemap As List(Of LogSummaryItem) = New List(Of LogSummaryItem)
 Public Property SEO As List(Of LogSummaryItem) = New List(Of LogSummaryItem)
 Public Property Links As List(Of LogSummaryItem) = New List(Of LogSummaryItem)
End Class
