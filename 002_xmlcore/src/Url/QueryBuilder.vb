' Holds the filter settings for a search (map, type, sort order, URL, date range, three boolean
' filters, frequency, priority and paging) and derives a key from them. QueryGUID joins the filter
' values with underscores, hashes the UTF-8 bytes with MD5 and returns the hash as Base64. Page
' and PageSize are not part of that text, so queries that differ only in paging get the same key.
Imports System.Security.Cryptography
Imports System.Text

Namespace Url
Public Class QueryBuilder

    Public Property MapId As Int64 = 0
    Public Property SearchType As EnumSearchType = EnumSearchType.Page
    Public Property SortOrder As EnumSearchSortOrder = EnumSearchSortOrder.DateAdded
    Public Property Url As String = ""
    ''' <summary>
    ''' Nothing on a DateTime gives DateTime.MinValue, not a null, so an unset date still adds text
    ''' to the key.
    ''' </summary>
    Public Property DateFrom As DateTime = Nothing
    Public Property DateTo As DateTime = Nothing

    Public Property Excluded As EnumSearchBoolean = EnumSearchBoolean.AnyValue
    Public Property ManualMeta As EnumSearchBoolean = EnumSearchBoolean.AnyValue
    Public Property ManualDate As EnumSearchBoolean = EnumSearchBoolean.AnyValue
    Public Property Frequency As String = "*"
    Public Property Priority As String = "*"
    Public Page As Integer = 1
    Public PageSize As Integer = 100
    Public ReadOnly Property QueryGUID As String
        Get
            Dim s As New StringBuilder
            s.Append(MapId.ToString + "_")
            s.Append(SearchType.ToString + "_")
            s.Append(SortOrder.ToString + "_")
            s.Append(Url.ToString + "_")
            ' DateTime.ToString uses the current culture, so the same date can yield a different
            ' key under another culture.
            s.Append(DateFrom.ToString + "_")
            s.Append(DateTo.ToString + "_")
            s.Append(Excluded.ToString + "_")
            s.Append(ManualMeta.ToString + "_")
            s.Append(ManualDate.ToString + "_")
            s.Append(Frequency.ToString + "_")
            s.Append(Priority.ToString + "_")
            Dim m = New MD5CryptoServiceProvider
            Dim encoding As System.Text.UTF8Encoding = New System.Text.UTF8Encoding()
            ' A 16-byte MD5 hash always encodes to 24 Base64 characters.
            Return Convert.ToBase64String(m.ComputeHash(encoding.GetBytes(s.ToString())))
        End Get
    End Property

End Class
End Namespace
