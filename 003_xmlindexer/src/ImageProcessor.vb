Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.IO
Imports xml.indexer.Editor.data
Imports System.Threading.Tasks
Imports xml.core.Maps
Imports xml.core.Url
Imports Newtonsoft.Json
Imports System.Net.Http
Imports System.Net.Http.Headers

''' <summary>
''' Fetches page images and saves each one as a JPEG thumbnail that fits within 300x300 pixels.
''' </summary>
Public Class ImageProcessor
    Public Property preserveAspectRatio As Boolean = True
    Public Event ImagesDownloaded() 'Notify of when the GetImages sub is done. 
    Public Shared Function getFilename(ByVal ImageUrl As String) As String
        'Trim the ImageUrl and create a filename for it
        ImageUrl = ImageUrl.ToLower
        ImageUrl = ImageUrl.Replace("http://", "")
        ImageUrl = ImageUrl.Replace("https://", "")
        ImageUrl = ImageUrl.Replace(".", "_")
        ImageUrl = ImageUrl.Replace("/", "_")
        ImageUrl = ImageUrl.Replace(":", "_")
        ImageUrl = ImageUrl.Replace("?", "_")
        Return ImageUrl & ".jpg"
    End Function

    ''' <summary>
    ''' targetFolder is joined directly to the file name, so it needs a trailing separator. Files
    ''' that already exist are skipped, so a rerun only fetches the missing ones.
    ''' </summary>
    Public Sub GetImages(ByVal domain As String, ByVal dt As DataTable, ByVal targetFolder As String)
        Dim max As Integer = dt.Rows.Count - 1
        Dim parallelOptions As New ParallelOptions()
        ' With a limit of 1, rows are handled one at a time. Parallel.For still returns only after
        ' every row is done.
        parallelOptions.MaxDegreeOfParallelism = 1
        Parallel.For(0, max + 1, parallelOptions, Sub(i)
                                                      'Construct the ImageUrl
                                                      Dim ImageUrl As String = domain & "/" & dt.Rows(i)("PageUrl").ToString
                                                      'Get the local image name
                                                      Dim imageName As String = targetFolder & getFilename(ImageUrl)
                                                      'Check if the file exist already
                                                      If Not File.Exists(imageName) Then
                                                          GetImage(ImageUrl, imageName)
                                                      End If
                                                  End Sub)
        ' This is raised once all rows are processed, even if the table is empty or some downloads
        ' failed, because GetImage's result is ignored.
        RaiseEvent ImagesDownloaded()
    End Sub

    ''' <summary>
    ''' Returns False if downloading, decoding or saving throws. Otherwise it returns True.
    ''' </summary>
    Function GetImage(ByVal Source As String, ByVal Target As String) As Boolean
        'Get the image and save it to the targetPath
        Dim Client As New System.Net.WebClient
        Dim imagebit As Byte()
        Try
            'Download the bytes of the image. 
            imagebit = Client.DownloadData(Source)
            'Create a stream and the Image from the bytes. 
            Using ms As New MemoryStream(imagebit), img As Image = Image.FromStream(ms)
                'Create a new size with 300 x 300.
                Dim newsize As New Size(300, 300)
                'Send the Image, the new size and preserveAspectRatio to the Resize function to create the new image.
                Using returnImage As Image = ResizeImage(img, newsize, Me.preserveAspectRatio)
                    'Save the new image to the targetPath.
                    returnImage.Save(Target, ImageFormat.Jpeg)
                End Using
            End Using
        Catch ex As Exception
            Return False
        Finally
            Client.Dispose()
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Images are only ever shrunk. Ones already within size keep their dimensions; for example,
    ''' 200x100 stays 200x100.
    ''' </summary>
    Public Shared Function ResizeImage(image As Image, size As Size, Optional preserveAspectRatio As Boolean = True) As Image
        Dim newWidth As Integer
        Dim newHeight As Integer
        'Save the original width and height
        Dim originalWidth As Integer = image.Width
        Dim originalHeight As Integer = image.Height
        If originalHeight > size.Height Or originalWidth > size.Width Then
            If preserveAspectRatio Then
                'Get percent based on what is the biggest percentage
                Dim percentWidth As Single = CSng(size.Width) / CSng(originalWidth)
                Dim percentHeight As Single = CSng(size.Height) / CSng(originalHeight)
                ' The smaller ratio makes both sides fit. For example, 600x400 into 300x300 gives
                ' 0.5 and 0.75, so 0.5 is used and the result is 300x200.
                Dim percent As Single = If(percentHeight < percentWidth, percentHeight, percentWidth)
                'Set the new width and heigtht based on the percent
                newWidth = CInt(originalWidth * percent)
                newHeight = CInt(originalHeight * percent)
            Else
                'Use the same width as the size width
                newWidth = size.Width
                newHeight = size.Height
            End If
        Else
            'Keep the original size
            newWidth = originalWidth
            newHeight = originalHeight
        End If
        'Create a new bitmap and a graphics object
        Dim newImage As Image = New Bitmap(newWidth, newHeight)
        Using graphicsHandle As Graphics = Graphics.FromImage(newImage)
            graphicsHandle.InterpolationMode = InterpolationMode.HighQualityBicubic
            ' JPEG has no alpha channel, so transparent source pixels end up gray rather than
            ' black.
            graphicsHandle.Clear(Color.Gray)
            graphicsHandle.DrawImage(image, 0, 0, newWidth, newHeight)
        End Using
        'Return the new image. 
        Return newImage
    End Function

End Class
