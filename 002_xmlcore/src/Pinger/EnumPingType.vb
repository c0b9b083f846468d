' Ping kinds, where HTTP_GCSE equals Sitemap (1) and XML_RPC equals Rss (2).
Namespace Pinger
Public Enum EnumPingType

    Sitemap = 1

    Rss = 2

    HTTP_GCSE = 1

    XML_RPC = 2

End Enum

End Namespace
