' Produces the bytes of an icon file at a given square size. The source is scaled into a
' transparent square, keeping its aspect ratio and centred on the shorter axis. It is then turned
' into a native icon handle and saved through a memory stream, after which the handle is released.
' Any exception returns Nothing.
Imports System.Drawing
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D

Public Class PortalImage

    Private Declare Function DestroyIcon Lib "user32.dll" (ByVal hIcon As IntPtr) As Boolean

    Public Shared Function GetIcon(ByVal srcImage As System.Drawing.Image, ByVal dimension As Integer) As Byte()
        Try
            Dim finalImage As Bitmap
            Dim icon As System.Drawing.Icon = Nothing

            finalImage = New Bitmap(dimension, dimension, PixelFormat.Format32bppArgb)

            Dim g As Graphics = Graphics.FromImage(finalImage)
            g.SmoothingMode = SmoothingMode.AntiAlias
            g.InterpolationMode = InterpolationMode.HighQualityBicubic
            g.FillRectangle(Brushes.Transparent, New Rectangle(0, 0, finalImage.Width, finalImage.Height))
            Dim sourceCrop As New RectangleF(0, 0, srcImage.Width, srcImage.Height)
            Dim destinationCrop As New RectangleF(0, 0, dimension, dimension)

            If srcImage.Width > srcImage.Height Then
                ' For a 200×100 image at size 32 the ratio is 0.5, so the image is drawn 16 pixels
                ' tall starting at row 8, leaving equal bands above and below.
                destinationCrop.Y = dimension * ((1 - (srcImage.Height / srcImage.Width)) / 2)
                destinationCrop.Height = dimension * (srcImage.Height / srcImage.Width)
            Else
                destinationCrop.X = dimension * ((1 - (srcImage.Width / srcImage.Height)) / 2)
                destinationCrop.Width = dimension * (srcImage.Width / srcImage.Height)

            End If

            g.DrawImage(srcImage, destinationCrop, sourceCrop, GraphicsUnit.Pixel)

            Dim hIcon As IntPtr = finalImage.GetHicon
            icon = System.Drawing.Icon.FromHandle(hIcon)

            g.Dispose()
            finalImage.Dispose()

            Dim ms As New MemoryStream
            icon.Save(ms)
            icon.Dispose()
            ' GetHicon hands out an unmanaged handle that the Icon made by FromHandle does not
            ' own, so the handle is freed here with the user32 call, only on Windows NT platforms.
            If Environment.OSVersion.Platform = PlatformID.Win32NT Then DestroyIcon(hIcon)
            Dim iconbytes() As Byte = ms.ToArray
            ms.Dispose()
            Return iconbytes
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

End Class
