' Extends MapUrl with error, image and child flags plus a list of child URLs. The second
' constructor copies an existing MapUrl through Populate.
Namespace MapWriters


Public Class mapWriterUrls
    Inherits xml.core.Url.MapUrl

    Sub New()

    End Sub

    Sub New(mapurl As xml.core.Url.MapUrl)
        MyBase.Populate(mapurl)
    End Sub

    Public Property hasError As Boolean = False
    Public Property hasImages As Boolean = False
    Public Property hasChildren As Boolean = False

    Public Property children As New List(Of xml.core.Url.MapUrl)


End Class

End Namespace
