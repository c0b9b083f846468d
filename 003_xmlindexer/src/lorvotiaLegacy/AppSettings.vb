' Persisted options object. CheckForUpdates stays True unless a loaded file says otherwise.
Namespace lorvotiaLegacy
Public Class AppSettings
    Public Property CheckForUpdates As Boolean = True
End Class
End Namespace
