' Ping kinds: Sitemap is 1 and Rss is 2.
Namespace Pinger

    Public Enum EnumPingType
        Sitemap = 1
        Rss = 2
    End Enum

End Namespace
