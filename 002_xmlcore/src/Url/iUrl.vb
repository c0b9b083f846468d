' A URL with its response code, response description and internal flag, plus the kinds of link
' tag.
Namespace Url
Public Interface iUrl
Property Url As String
Property responseCode As Integer
Property responseDescription As String
Property isInternal As Boolean
End Interface
Public Enum enumLinkTag
    a = 1
    iFrame = 2
    frame = 3
    area = 4
End Enum

End Namespace
