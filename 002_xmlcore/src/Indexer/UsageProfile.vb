' Holds plan limits for indexing usage and checks one month's recorded activity against them.
' ValidationResults carries the month's counts, which isWithinQuota compares with the profile's
' monthly maximums.
Imports Microsoft.VisualBasic

Namespace Indexer

    Public Class ValidationResults
        Public Property blocked As Boolean
        Public Property isSpidering As Boolean
        Public Property currentSessionId As Guid
        Public Property websitesThisMonth As Integer
        Public Property sessionsThisMonth As Integer
        Public Property thisSiteIncluded As Boolean

    End Class

    Public Class UsageProfile

        ''' <summary>
        ''' MaxSitesMonth and MaxSpidersMonth stay 0 here, so isWithinQuota returns False for any
        ''' session count of zero or more until they are set.
        ''' </summary>
        Sub New()
            Name = "FREE"
            MaxUrlsToProcess = 250
            MaxUrlsToSpider = 1000
            MaxUrls = 1000
        End Sub

        Public Property Name As String
        Public Property MaxUrlsToProcess As Long
        Public Property MaxUrlsToSpider As Long
        Public Property MaxSitesMonth As Integer
        Public Property MaxSpidersMonth As Integer
        Public Property ExternalUrls As Boolean
        Public Property MaxUrls As Long

        Public ReadOnly Property isFree As Boolean
            Get
                ' ToLower makes the match case-insensitive, so "Free" also counts.
                If Name.ToLower = "free" Then
                    Return True
                Else
                    Return False
                End If
            End Get
        End Property

        Function isWithinQuota(val As ValidationResults) As Boolean
            If val.sessionsThisMonth >= MaxSpidersMonth Then
                Return False
            ElseIf val.websitesThisMonth >= MaxSitesMonth And Not val.thisSiteIncluded Then
                Return False
            Else
                Return True
            End If
        End Function

    End Class


End Namespace
