Imports System.Text.RegularExpressions

Namespace Maps

    ''' <summary>
    ''' The crawl rules of a map. Domain and RootRegEx follow StartUrl: Domain is
    ''' "scheme://host[:port]" with no trailing slash, and RootRegEx matches absolute urls of the
    ''' same host, with or without www.
    ''' </summary>
    Public Class UrlSettings

        ''' <summary>
        ''' Exclude is the only member and has the value 0.
        ''' </summary>
        Public Enum enumIncludeFeature
            Exclude = 0
        End Enum

        ''' <summary>
        ''' The filter arrays start empty rather than Nothing, so code that loops over them needs no
        ''' null check.
        ''' </summary>
        Public Sub New()
            Me.StartUrl = ""
            Me.ImageExtensions = "jpg,jpeg,gif,png,bmp,webp"
            Me.ExlcudeFiltersImages = New String() {}
            Me.ExlcudeFilters = New String() {}
            Me.obeyCanonicalUrl = True
            Me.obeyRobotsMeta = True
            Me.obeyRelAttribute = True
            Me.PageTitleElement = "title"
            Me.FollowQuerystring = True
            Me.IgnoreParameters = ""
            Me.Extensions = "html,htm,php,asp,aspx"
            Me.Extensionless = True
        End Sub

        Public Property StartUrl As String

        Public ReadOnly Property Domain As String
            Get
                Dim u As Uri = Nothing
                If Not Uri.TryCreate(StartUrl, UriKind.Absolute, u) Then Return ""
                Return u.GetLeftPart(UriPartial.Authority)
            End Get
        End Property

        Public ReadOnly Property RootRegEx As String
            Get
                Dim u As Uri = Nothing
                ' "^$" matches only the empty string, so a missing StartUrl makes no url internal.
                If Not Uri.TryCreate(StartUrl, UriKind.Absolute, u) Then Return "^$"
                ' A default port lets the pattern accept an explicit :80 or :443. Any other port
                ' must appear exactly.
                Dim port As String = If(u.IsDefaultPort, "(:(80|443))?", ":" & u.Port)
                Return "^https?://(www\.)?" & Regex.Escape(u.Host.Replace("www.", "")) & port & "([/?#]|$)"
            End Get
        End Property

        Public Property ImagesInclude As EnumImagesInclude
        Public Property ImageExtensions As String
        Public Property ExlcudeFiltersImages As String()
        Public Property ExlcudeFilters As String()

        Public Property ModifiedDateType As EnumModifiedDate
        Public Property ModifiedDate As Date

        Public Property obeyCanonicalUrl As Boolean
        Public Property obeyRobotsMeta As Boolean
        Public Property obeyRelAttribute As Boolean

        Public Property PageTitleElement As String

        Public Property FollowQuerystring As Boolean
        Public Property IgnoreParameters As String

        Public Property ExtensionsAll As Boolean
        Public Property Extensions As String
        Public Property Extensionless As Boolean

        Public Property IndexImageMap As Boolean
        Public Property IndexFrameset As Boolean
        Public Property IndexIframe As Boolean

        Public Property ProcessExternalUrls As Boolean

    End Class

End Namespace
