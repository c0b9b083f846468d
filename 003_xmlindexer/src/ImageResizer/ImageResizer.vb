' Produces JPEG thumbnails with GDI+ by scaling the source with one factor so its proportions
' hold. In fill mode CreateThumbnail crops the scaled copy to exactly SizeX by SizeY. In fit mode
' it shrinks the image inside those bounds without enlarging it. Either way it paints onto a white
' canvas and saves at quality 75, using the codec GetEncoder finds.
Imports System
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

Namespace ImageResizer
    Public Class ImageResizer
        ' Methods ******************************************************

        Private Function GetEncoder(ByVal mimeType As String) As ImageCodecInfo
            Dim ice As ImageCodecInfo
            Dim encoders() As ImageCodecInfo

            encoders = ImageCodecInfo.GetImageEncoders
            For Each ice In encoders
                If ice.MimeType = mimeType Then
                    Return ice
                End If
            Next
        End Function

        Public Function CreateThumbnail(ByVal SourceFile As String, ByVal DestinationFile As String, _
        ByVal SizeX As Integer, ByVal SizeY As Integer, ByVal ResizeToFit As Boolean) As Boolean
            Dim imgIn As Bitmap
            imgIn = New Bitmap(SourceFile)
            Dim ImageWidth As Integer
            Dim ImageHeight As Integer
            Dim iZoom As Double
            Dim ZoomWidth As Double
            Dim ZoomHeight As Double
            Dim imgOut As Bitmap

            Dim grDest As Graphics

            ImageWidth = imgIn.Width
            ImageHeight = imgIn.Height

            ZoomWidth = SizeX / ImageWidth
            ZoomHeight = SizeY / ImageHeight

            ' get the max zoom

            If ResizeToFit Then
                ' Fill mode takes the larger ratio so both scaled sides reach the target. For
                ' example, 800x600 into 200x200 gives ratios 0.25 and 0.333, so the scaled copy is
                ' 267x200.
                iZoom = If((ZoomWidth >= ZoomHeight), ZoomWidth, ZoomHeight)
            Else
                iZoom = If((ZoomWidth >= ZoomHeight), ZoomHeight, ZoomWidth)
            End If

            ' Fit mode takes the smaller ratio and caps it at 1, and the canvas shrinks to the
            ' scaled size. So 800x600 into 200x200 yields 200x150, while 100x80 stays 100x80.
            If ResizeToFit = False Then
                If iZoom > 1 Then iZoom = 1
                SizeX = ImageWidth * iZoom
                SizeY = ImageHeight * iZoom
            End If

            ImageWidth = ImageWidth * iZoom
            ImageHeight = ImageHeight * iZoom

            imgOut = New Bitmap(ImageWidth, ImageHeight, PixelFormat.Format32bppArgb)

            grDest = Graphics.FromImage(imgOut)

            ' The destination's extension is dropped and .jpg is always used, matching the JPEG
            ' encoder used for the save.
            Dim ImageName As String = Path.GetDirectoryName(DestinationFile) & Path.DirectorySeparatorChar & Path.GetFileNameWithoutExtension(DestinationFile)
            Dim ImageExtension As String = ".jpg"

            Dim srcRect As Rectangle
            Dim destRect As Rectangle

            Dim jpegEncoder As ImageCodecInfo
            jpegEncoder = GetEncoder("image/jpeg")
            Dim myEncoderParameters As New EncoderParameters(1)
            Dim myEncoderParameter As New EncoderParameter(Encoder.Quality, 75L)
            myEncoderParameters.Param(0) = myEncoderParameter

            grDest.DrawImage(imgIn, 0, 0, ImageWidth, ImageHeight)

            Dim imgNew As New Bitmap(SizeX, SizeY, PixelFormat.Format32bppArgb)

            grDest.Dispose()
            grDest = Graphics.FromImage(imgNew)

            ' The white fill gives transparent source pixels a solid background, since JPEG stores
            ' no alpha.
            grDest.Clear(Color.White)

            If ResizeToFit Then

                Dim OffSetX As Integer
                Dim OffSetY As Integer

                ' Halving the overflow centres the crop. For the 267x200 copy, OffSetX is 34 (33.5
                ' rounded to even) and OffSetY is 0.
                OffSetX = (ImageWidth - SizeX) / 2
                OffSetY = (ImageHeight - SizeY) / 2

                ' Rectangle takes a width and height, so both rectangles are the same size and
                ' copy 1:1. The SizeX-wide canvas clips the rest, showing the scaled columns from
                ' 33 onward.
                srcRect = New Rectangle(ImageWidth - SizeX - OffSetX, ImageHeight - SizeY - OffSetY, ImageWidth - OffSetX, ImageHeight - OffSetY)
                destRect = New Rectangle(0, 0, ImageWidth - OffSetX, ImageHeight - OffSetY)

                grDest.DrawImage(imgOut, destRect, srcRect, GraphicsUnit.Pixel)

            Else
                grDest.DrawImage(imgIn, 0, 0, ImageWidth, ImageHeight)
            End If

            imgIn.Dispose()
            imgNew.Save(ImageName & ImageExtension, jpegEncoder, myEncoderParameters)
            imgNew.Dispose()
            imgNew.Dispose()
            imgOut.Dispose()

            grDest.Dispose()
            ' Every path that completes returns True; failures surface only as exceptions.
            Return True

        End Function

        ' methods
    End Class
End Namespace
