Imports Microsoft.Extensions.Configuration
Namespace Indexer
Public Class IndexerSettings
    Public endPoint As String = ""
    Public code As String = ""
    Public endPointTEST As String = ""
    Public codeTEST As String = ""
    Public CheckFrequency As Integer = 2
    Public SpiderTimeout As Integer = 60
    Public RequestTimeout As Integer = 10
    Public MaxSpiders As Integer = 2
    Public Salt As String
    Public Key As String

End Class


Public Class SettingsController

    ''' <summary>
    ''' Filled on the first successful load and returned unchanged by every later call.
    ''' </summary>
    Private Shared _IndexerSettings As IndexerSettings

    Public Shared Function getSettings() As IndexerSettings
        Return getSettings("")
    End Function

    ''' <summary>
    ''' Only the first call's path matters; once cached, later paths are ignored.
    ''' </summary>
    Public Shared Function getSettings(ByVal path As String) As IndexerSettings

        If (_IndexerSettings IsNot Nothing) Then
            Return _IndexerSettings
        End If

        Dim x As ConfigurationBuilder = New ConfigurationBuilder()

        If Not String.IsNullOrEmpty(path) Then
            x.SetBasePath(path)
        End If

        ' A missing file throws on Build. Values are copied into the cache once, so later file
        ' edits are not seen.
        x.AddJsonFile("indexer.settings.json", False, True)

        Dim c As IConfigurationRoot = x.Build()

        ' CheckFrequency and MaxSpiders are not read from the file and keep their field defaults
        ' of 2.
        _IndexerSettings = New IndexerSettings With {
                                                            .endPoint = setValue(c("endPoint"), ""),
                                                            .code = setValue(c("code"), ""),
                                                            .endPointTEST = setValue(c("endPointTEST"), ""),
                                                            .codeTEST = setValue(c("codeTEST"), ""),
                                                            .SpiderTimeout = setValue(c("SpiderTimeout"), 60),
                                                            .RequestTimeout = setValue(c("RequestTimeout"), 20),
                                                            .Salt = setValue(c("Salt"), "YOUR_SALT_HERE"),
                                                            .Key = setValue(c("Key"), "YOUR_KEY_HERE")
                                                            }
        Return _IndexerSettings
    End Function

    ''' <summary>
    ''' A missing key arrives as Nothing and takes the default, like an empty string.
    ''' </summary>
    Private Shared Function setValue(ByVal value As String, ByVal defaultValue As String) As String

        setValue = defaultValue
        If Not String.IsNullOrEmpty(value) Then
            setValue = value
        End If

        Return setValue
    End Function

    ''' <summary>
    ''' Text like "abc" or "3000000000" (beyond Int32) takes the default. "-5" parses to -5 with no
    ''' range check.
    ''' </summary>
    Private Shared Function setValue(ByVal value As String, ByVal defaultValue As Integer) As Integer

        If Integer.TryParse(value, setValue) = False Then
            Return defaultValue

        End If
        Return setValue
    End Function

End Class
End Namespace
