Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging

''' <summary>
''' Makes the thumbnail of an image file: a transparent bitmap of exactly DesiredSize with the
''' image centred on it, scaled down to fit with its proportions kept (never scaled up). A file
''' that is no image throws, as Image.FromFile does.
''' </summary>
Public Class ThumbnailCreator

    Public DesiredSize As Size = New Size(100, 100)

    Public Function GetThumbNail(ByVal path As String) As Bitmap
        Dim source As Image = Image.FromFile(path)
        Try
            Dim scale As Double = Math.Min(1, Math.Min(DesiredSize.Width / source.Width, DesiredSize.Height / source.Height))
            Dim width As Single = CSng(source.Width * scale)
            Dim height As Single = CSng(source.Height * scale)
            Dim thumb As New Bitmap(DesiredSize.Width, DesiredSize.Height, PixelFormat.Format32bppArgb)
            Dim g As Graphics = Graphics.FromImage(thumb)
            Try
                g.Clear(Color.Transparent)
                g.InterpolationMode = InterpolationMode.HighQualityBicubic
                g.DrawImage(source, New RectangleF((DesiredSize.Width - width) / 2, (DesiredSize.Height - height) / 2, width, height))
            Finally
                g.Dispose()
            End Try
            Return thumb
        Finally
            ' FromFile keeps the file open until the image is disposed.
            source.Dispose()
        End Try
    End Function

End Class
