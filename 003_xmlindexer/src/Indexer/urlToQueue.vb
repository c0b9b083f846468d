' Plain data holders for the indexer with no validation or logic. urlToQueue pairs a URL with a
' parent Guid and carries Existing and isExternal flags that start False until callers set them.
' relationship links a URL's Guid to a parent Guid, with a UrlTypeId classifying the link.
Namespace Indexer
    Public Class urlToQueue
        ''' <summary>
        ''' The constructor does not set Id, so it stays Guid.Empty until a caller assigns it.
        ''' </summary>
        Public Id As Guid
        Private _ParentId As Guid
        Private _Url As String
        Public Existing As Boolean = False
        Public isExternal As Boolean = False
        Public Sub New(ByVal parentId1 As Guid, ByVal url1 As String)
            ParentId = parentId1
            Url = url1
        End Sub
        Public Property ParentId() As Guid
            Set(ByVal value As Guid)
                _ParentId = value
            End Set
            Get
                Return _ParentId
            End Get
        End Property
        Public Property Url() As String
            Set(ByVal value As String)
                _Url = value
            End Set
            Get
                Return _Url
            End Get
        End Property
    End Class

    ''' <summary>
    ''' relationship has no constructor, so all three properties keep their defaults until set.
    ''' </summary>
    Public Class relationship
        Private _UrlId As Guid
        Private _ParentId As Guid
        Private _Type As xml.core.Url.UrlTypeId
        Public Property UrlId() As Guid
            Set(ByVal value As Guid)
                _UrlId = value
            End Set
            Get
                Return _UrlId
            End Get
        End Property
        Public Property ParentId() As Guid
            Set(ByVal value As Guid)
                _ParentId = value
            End Set
            Get
                Return _ParentId
            End Get
        End Property
        Public Property Type() As xml.core.Url.UrlTypeId
            Set(ByVal value As xml.core.Url.UrlTypeId)
                _Type = value
            End Set
            Get
                Return _Type
            End Get
        End Property
    End Class

End Namespace
