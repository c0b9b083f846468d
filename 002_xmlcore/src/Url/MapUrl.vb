' Holds one URL entry: identity, type, exclusion, frequency and priority settings, page metadata,
' and results such as status, size and depth. Most members are plain property wrappers over
' private fields. The exceptions are DateModified, which stores a Date but reads and writes
' strings; the computed Filename and isError; and Populate, which copies another instance's
' writable properties onto this one by reflection.
Namespace Url
Public Class MapUrl
    Private _UrlId As Guid
    Private _UrlTypeId As UrlTypeId = UrlTypeId.Page
    Private _ExistingUrl As Boolean = False
    Private _PageUrl As String
    Private _Exclude As Boolean
    ''' <summary>
    ''' Frequency and Priority start as the text "default" rather than empty.
    ''' </summary>
    Private _Frequency As String = "default"
    Private _Priority As String = "default"
    Private _ManualDate As Boolean
    Private _ErrorCount As Long
    Private _GeoLocation As String
    Private _License As String
    ''' <summary>
    ''' Backing Date for DateModified, where Date.MinValue means no date.
    ''' </summary>
    Private dtValue As Date
    Private _ManualMeta As Boolean
    Private _PageTitle As String
    Private _PageDescription As String
    Private _PageKeywords As String
    Private _PageAuthor As String

    Private _fileSize As Long
    Private _StatusId As Long
    Private _Depth As Long
    ''' <summary>
    ''' This is a public field, not a property, so Populate does not copy it.
    ''' </summary>
    Public RequestTimeS As Integer = 0

    ''' <summary>
    ''' Copies every public property with a setter from mapurl onto this instance, so the read-only
    ''' Filename and isError are skipped. Values are assigned as they are, so ChildUrlIds ends up as
    ''' the same list object in both instances. DateModified passes through its string form and
    ''' loses seconds.
    ''' </summary>
    Public Sub Populate(mapurl As MapUrl)
        Dim props = GetType(MapUrl).GetProperties
        For Each p In props
            If (p.CanWrite) Then
                Dim obj = p.GetValue(mapurl)
                p.SetValue(Me, obj)
            End If
        Next
    End Sub

    Public Property UrlId() As Guid
        Get
            Return _UrlId
        End Get
        Set(ByVal value As Guid)
            _UrlId = value
        End Set
    End Property

    Public Property UrlTypeId() As UrlTypeId
        Get
            Return _UrlTypeId
        End Get
        Set(ByVal value As UrlTypeId)
            _UrlTypeId = value
        End Set
    End Property

    Public Property ExistingUrl() As Boolean
        Get
            Return _ExistingUrl
        End Get
        Set(ByVal value As Boolean)
            _ExistingUrl = value
        End Set
    End Property

    Public Property PageUrl() As String
        Get
            Return _PageUrl
        End Get
        Set(ByVal value As String)
            _PageUrl = value
        End Set
    End Property

    Public Property Exclude() As Boolean
        Get
            Return _Exclude
        End Get
        Set(ByVal value As Boolean)
            _Exclude = value
        End Set
    End Property

    Public Property Frequency() As String
        Get
            Return _Frequency
        End Get
        Set(ByVal value As String)
            _Frequency = value
        End Set
    End Property

    Public Property Priority() As String
        Get
            Return _Priority
        End Get
        Set(ByVal value As String)
            _Priority = value
        End Set
    End Property

    Public Property ManualDate() As Boolean
        Get
            Return _ManualDate
        End Get
        Set(ByVal value As Boolean)
            _ManualDate = value
        End Set
    End Property

    Public Property ErrorCount() As Long
        Get
            Return _ErrorCount
        End Get
        Set(ByVal value As Long)
            _ErrorCount = value
        End Set
    End Property

    Public Property GeoLocation() As String
        Get
            Return _GeoLocation
        End Get
        Set(ByVal value As String)
            _GeoLocation = value
        End Set
    End Property
    Public Property License() As String
        Get
            Return _License
        End Get
        Set(ByVal value As String)
            _License = value
        End Set
    End Property

    Public Property DateModified() As String
        Get
            ' MinValue stands for no date and reads back as an empty string; any other value is
            ' formatted to the minute.
            If dtValue = Date.MinValue Then
                Return ""
            Else
                Return dtValue.ToString("yyyy-MM-dd HH:mm")
            End If
        End Get
        Set(ByVal value As String)
            ' TryParse uses the current culture. An empty, null or unparseable value leaves
            ' MinValue, so the getter then returns an empty string.
            If Not DateTime.TryParse(value, dtValue) Then
                dtValue = DateTime.MinValue
            End If

        End Set
    End Property

    Public Property ManualMeta() As Boolean
        Get
            Return _ManualMeta
        End Get
        Set(ByVal value As Boolean)
            _ManualMeta = value
        End Set
    End Property
    Public Property PageTitle() As String
        Get
            Return _PageTitle
        End Get
        Set(ByVal value As String)
            _PageTitle = value
        End Set
    End Property

    Public Property PageDescription() As String
        Get
            Return _PageDescription
        End Get
        Set(ByVal value As String)
            _PageDescription = value
        End Set
    End Property

    Public Property PageKeywords() As String
        Get
            Return _PageKeywords
        End Get
        Set(ByVal value As String)
            _PageKeywords = value
        End Set
    End Property

    Public Property PageAuthor() As String
        Get
            Return _PageAuthor
        End Get
        Set(ByVal value As String)
            _PageAuthor = value
        End Set
    End Property


    Public Property fileSize() As Long
        Get
            Return _fileSize
        End Get
        Set(ByVal value As Long)
            _fileSize = value
        End Set
    End Property

    Public Property StatusId() As Long
        Get
            Return _StatusId
        End Get
        Set(ByVal value As Long)
            _StatusId = value
        End Set
    End Property

    Public Property Depth() As Long
        Get
            Return _Depth
        End Get
        Set(ByVal value As Long)
            _Depth = value
        End Set
    End Property

    Public ReadOnly Property Filename As String
        Get
            If (String.IsNullOrEmpty(Me.PageUrl)) Then
                Return ""
            Else
                ' Takes the text after the last slash: "/docs/a.html" gives "a.html", and a URL
                ' ending in a slash gives "". A URL with no slash gives the whole string, because
                ' LastIndexOf returns -1 and the start becomes 0.
                Return Me.PageUrl.Substring(Me.PageUrl.LastIndexOf("/") + 1)
            End If

        End Get
    End Property

    ''' <summary>
    ''' Starts as an empty list, but the setter also accepts Nothing.
    ''' </summary>
    Private _ChildUrlIds As New Generic.List(Of Guid)
    Public Property ChildUrlIds() As Generic.List(Of Guid)
        Get
            Return _ChildUrlIds
        End Get
        Set(ByVal value As Generic.List(Of Guid))
            _ChildUrlIds = value
        End Set
    End Property

    Public ReadOnly Property isError As Boolean
        Get
            ' Only Page entries can count as errors. Any status other than 200, 304 or 206 does,
            ' including the default 0 of a status never set. For example, a Page with 301 is an
            ' error, while an entry of any other type never is.
            Return (Me.UrlTypeId = UrlTypeId.Page) And Not (Me.StatusId = 200 Or Me.StatusId = 304 Or Me.StatusId = 206)
        End Get
    End Property
End Class
End Namespace
