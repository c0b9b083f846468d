' Holds one rating entry with reviewer details, mostly defaulting to zeros and empty strings.
' webSession is a field, so reflection over properties, as in ORM, passes it by.
Namespace Rating

    Public Class Review

        Public webSession As Guid
        Property RatingId As Int64 = 0
        Property ContentId As Int64 = 0
        Property Review As String = ""
        Property Response As String = ""
        Property Score As Integer = 0

        Property Name As String = ""
        Property Url As String = ""
        Property Email As String = ""
        Property EmailId As Int64 = 0
        Property IP As String = ""
        Property Guid As Guid


    End Class





End Namespace
