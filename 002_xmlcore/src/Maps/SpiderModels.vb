' Data models for a site spider's maps. MapSummary turns a map's start URL, indexing flag and
' last-indexed time into display text and a status line. FtpSettings holds upload connection
' details with defaults. MapSettings extends UrlSettings with map metadata, counters and optional
' FTP upload settings. getUrlSettings copies the inherited UrlSettings part into a separate plain
' UrlSettings object for code that takes only the base type.
Imports System.Collections.Generic

Imports xml.core.Url

Namespace Maps


    Public Class MapSummary

        Public Sub New()
            Me._SessionGuid = ""

        End Sub

        Public Property MapId As Long

        Public Property StartUrl As String

        Public Property isIndexing As Boolean
        Public Property LastIndexed As Date

        Public ReadOnly Property DisplayUrl As String
            Get

                Return If(StartUrl, "").ToLower.Replace("http://", "")
            End Get
        End Property

        Public ReadOnly Property isDownloadable As Boolean
            Get
                ' A LastIndexed left at its default (the minimum Date) gives a huge day count, so
                ' this is False for maps that were never indexed.
                Return (Date.Now - LastIndexed).TotalDays < 7
            End Get
        End Property

        ''' <summary>
        ''' The checks run in order: active indexing wins, then a fresh index within 7 days, and
        ''' only then the never-indexed versus stale split.
        ''' </summary>
        Public ReadOnly Property Status As String
            Get
                If isIndexing Then
                    Status = "Spidering now"
                Else
                    If isDownloadable Then
                        Status = "Last spidered " & LastIndexed.ToString("dddd dd MMM yyyy") & " at " & LastIndexed.ToString("HH:mm")
                    Else
                        ' Comparing with Nothing tests for the default Date value, which is what
                        ' separates maps that were never indexed from those that are out of date.
                        If LastIndexed = Nothing Then
                            Status = "Never  spidered"
                        Else
                            Status = "Out of date"
                        End If
                    End If

                End If

            End Get
        End Property

        Public Property SessionGuid As String

    End Class
    Public Class FtpSettings
        Public Sub New()
            Me.FtpServer = ""
            Me.FtpUsername = ""
            Me.FtpPassword = ""
            Me.FtpFolder = "/"
            Me.FtpPort = 21
            Me.FtpType = "FTP"
        End Sub

        Public Property FtpServer As String


        Public Property FtpUsername As String

        Public Property FtpPassword As String

        Public Property FtpFolder As String

        Public Property FtpPort As Integer


        Public Property FtpType As String

    End Class


    Public Class MapSettings
        Inherits UrlSettings

        ''' <summary>
        ''' SessionGuid, MapGuid, ErrorMessage, OutputFolder and FtpSettings are not set here and
        ''' stay Nothing until a caller assigns them.
        ''' </summary>
        Public Sub New()
            Me.Local = True

            Me.UserId = ""
            Me.RandomKey = ""

            Me.MapName = ""
            Me.Description = ""
            Me.Title = "-"

            Me.MaxThreads = 1

            Me.DateUpdated = System.DateTime.Now
            Me.usageProfile = New xml.core.Indexer.UsageProfile
            Me.Frequency = ""
            Me.Priority = "0.5"

            Me.LicenseFile = ""

            Me.CountofUrls = 0
            Me.CountofErrors = 0


            Me.WebsiteId = 0
            Me.EmailID = 0
            Me.Subscribe = False

        End Sub
        Public webSession As Guid
        Public Function getUrlSettings() As UrlSettings

            Dim us As New UrlSettings

            ' Only properties declared on or inherited by UrlSettings are listed, so properties
            ' that exist only on MapSettings never reach the copy.
            For Each p As System.Reflection.PropertyInfo In us.GetType.GetProperties(Reflection.BindingFlags.GetProperty Or Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public)
                If p.CanWrite Then

                    ' Reading through the UrlSettings PropertyInfo works on Me because MapSettings
                    ' inherits UrlSettings. Reference-typed values are assigned as-is, so both
                    ' objects then share the same instances.
                    Dim v As Object = p.GetValue(Me)
                    p.SetValue(us, v)
                End If
            Next

            Return us

        End Function


        Public Property MapId As Long
        Public Property SpiderSessionid As Long

        Public Property MapGuid As String
        Public Property SessionGuid As String
        Public Property Local As Boolean
        Public Property UserId As String
        Public Property RandomKey As String

        Public Property MapName As String
        Public Property Description As String
        Public Property Title As String

        Public Property LastIndexed As Date


        Public Property MaxThreads As Integer


        Public Property DateUpdated As Date

        Public Property usageProfile As xml.core.Indexer.UsageProfile

        Public Property Frequency As String
        Public Property Priority As String

        Public Property LicenseFile As String

        Public Property ErrorMessage As String

        Public Property ImageFilters2_OLD As List(Of String)
        Public Property OutputFolder As String

        Public Property FtpEnabled As Boolean
        Public Property FtpSettings As FtpSettings

        Public Property CountofUrls As Long
        Public Property CountofErrors As Long

        Public Property WebsiteId As Long

        Public Property EmailID As Long
        Public Property Subscribe As Boolean


    End Class


End Namespace
