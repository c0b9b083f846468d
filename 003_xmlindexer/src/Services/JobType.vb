' Job types numbered in hundreds: SitemapFree, SitemapPro and PingFree.
Namespace Services

    Public Enum JobType
        SitemapFree = 100
        SitemapPro = 200
        PingFree = 300
    End Enum

End Namespace
