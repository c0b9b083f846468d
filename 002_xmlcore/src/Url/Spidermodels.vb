' Serializable link models for spider output. BasicLink carries a URL with its HTTP response code
' and description and implements iUrl. htmllink adds anchor details and htmlimage adds image text,
' location and licence fields. Newtonsoft.Json attributes shorten some JSON names and keep
' user-edited and internal fields out of the JSON. logdetail and attributeItem are small holders
' for log entries and name/value pairs.
Imports HtmlAgilityPack

Imports Newtonsoft.Json

Namespace Url
    Public Class logdetail
        Public Sub New()
            ' New log entries start in the none state until a caller sets another state.
            Me.state = logItemState.none
        End Sub

        Public Property code As String
        Public Property state As logItemState
        Public Property message As String
    End Class

    ''' <summary>
    ''' Caters for internal url mapping
    ''' </summary>
    Public Class BasicLink
        Implements xml.core.Url.iUrl

        Public Sub New()
            Me.url = ""
            Me.responseCode = 0
            Me.responseDescription = ""
            Me.isInternal = False
        End Sub
        ''' <summary>
        ''' Defaults are reset first so isInternal is False. Me.url and Me.Url are the same property
        ''' because Visual Basic names ignore case.
        ''' </summary>
        Public Sub New(u As String, code As Integer, description As String)
            Me.url = ""
            Me.responseCode = 0
            Me.responseDescription = ""
            Me.isInternal = False
            Me.Url = u
            Me.responseCode = code
            Me.responseDescription = description

        End Sub

        Public Property Url As String Implements xml.core.Url.iUrl.Url

        ''' <summary>
        ''' The JSON name is "rCode" rather than the property name; the response description below
        ''' uses "rDesc".
        ''' </summary>
        <JsonPropertyAttribute("rCode")>
        Public Property responseCode As Integer Implements xml.core.Url.iUrl.responseCode
        <JsonPropertyAttribute("rDesc")>
        Public Property responseDescription As String Implements xml.core.Url.iUrl.responseDescription
        Public Property isInternal As Boolean Implements xml.core.Url.iUrl.isInternal


    End Class


    ''' <summary>
    ''' Used when mapping external urls (stops html parsing etc..)
    ''' </summary>
    Public Class htmllink
        Inherits BasicLink


        Public Sub New()
            Me.title = ""
            Me.schema = ""

            Me.noFollow = False

        End Sub
        Public Property title As String

        ''' <summary>
        ''' schema and tag are kept out of the JSON, and tag is left at its enum default by the
        ''' constructor.
        ''' </summary>
        <JsonIgnoreAttribute>
        Public Property schema As String
        <JsonIgnoreAttribute>
        Public Property tag As enumLinkTag

        Public Property noFollow As Boolean

    End Class
    Public Class htmlimage
        Inherits BasicLink
        Public Sub New()
            Me.alt = ""
            Me.title = ""


            Me.Location = ""
            Me.License = ""
            Me.sitemap = False
        End Sub

        ''' <summary>
        ''' Only the URL, alt and title come from the arguments; the unqualified alt and title here
        ''' mean the properties, and the other fields keep the defaults set just above.
        ''' </summary>
        Public Sub New(_src As String, _alt As String, _title As String)
            Me.alt = ""
            Me.title = ""


            Me.Location = ""
            Me.License = ""
            Me.sitemap = False

            Me.Url = _src
            alt = _alt
            title = _title
        End Sub


        Public Property alt As String
        Public Property title As String

        ''' <summary>
        ''' The pageId and user-edited fields are excluded from the JSON, so they do not survive a
        ''' JSON round trip.
        ''' </summary>
        <JsonIgnoreAttribute>
        Public Property pageId As String
        <JsonIgnoreAttribute>
        Public Property userTitle As String
        <JsonIgnoreAttribute>
        Public Property userAlt As String
        <JsonIgnoreAttribute>
        Public Property userLocation As String

        ''' <summary>
        ''' Location is written to JSON under the name "Geo".
        ''' </summary>
        <JsonProperty("Geo")>
        Public Property Location As String
        <JsonIgnoreAttribute>
        Public Property License As String

        Public Property sitemap As Boolean

    End Class
    Public Class attributeItem


        Public Sub New()

        End Sub

        Public Sub New(_propertyName As String, _propertyValue As String)
            Me.propertyName = _propertyName
            Me.propertyValue = _propertyValue

        End Sub

        Public Sub New(_propertyName As String, _propertyValue As String, _contentValue As String)

            Me.propertyName = _propertyName
            Me.propertyValue = _propertyValue

        End Sub

        ''' <summary>
        ''' Serialized with the short names "pName" and "pVal".
        ''' </summary>
        <JsonPropertyAttribute("pName")>
        Public Property propertyName As String
        <JsonPropertyAttribute("pVal")>
        Public Property propertyValue As String


    End Class


End Namespace
