' Stands in for a chart renderer. The chart pane (PortalChart.ascx.vb) shows its chart as an image
' from PortalChart.aspx, whose renderer is not part of this code; this page draws the chart its
' URL describes in the plainest form, with System.Drawing: flat (the depth d3d is not drawn) and
' without marking the highlighted entry (ss_/sn).
Imports System.Collections.Specialized
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Web.UI

''' <summary>
''' The chart image as PNG. Parameters: t chart type (pie, bar, line, xy), st sub type (stacked),
''' to orientation of bars (v, h), ct title, w and h size in pixels, xc entries per series, yc
''' number of series; per series s and entry i: n_s_i value, y_s_i Y value (xy), l_s_i label,
''' c_s_i color; l_s series name, xc_s entries of series s.
''' </summary>
Public Class PortalChartPage
    Inherits Page

    Private Shared Palette As Color() = New Color() {Color.SteelBlue, Color.Orange, Color.ForestGreen, Color.Firebrick, Color.MediumPurple, _
        Color.Goldenrod, Color.Teal, Color.HotPink, Color.SaddleBrown, Color.SlateGray}

    Private Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Response.Clear()
        Response.ContentType = "image/png"
        Response.BinaryWrite(RenderChart(Request.QueryString))
        Response.End()
    End Sub

    Public Shared Function RenderChart(ByVal params As NameValueCollection) As Byte()
        Dim chartType As String = LCase(params("t"))
        Dim width As Integer = PortalHelper.SafeCInt(params("w"), 400)
        Dim height As Integer = PortalHelper.SafeCInt(params("h"), 300)
        ' Fixed values come as series 0 without a series count.
        Dim seriesCount As Integer = Math.Max(1, PortalHelper.SafeCInt(params("yc"), 0))
        Dim itemCount As Integer = Math.Max(1, PortalHelper.SafeCInt(params("xc"), 0))

        Dim bmp As New Bitmap(width, height, PixelFormat.Format32bppArgb)
        Dim g As Graphics = Graphics.FromImage(bmp)
        Dim font As New Font(FontFamily.GenericSansSerif, 10, GraphicsUnit.Pixel)
        Try
            g.Clear(Color.White)
            g.SmoothingMode = SmoothingMode.AntiAlias
            Dim plot As New RectangleF(8, 8, width - 16, height - 16)

            Dim title As String = params("ct")
            If title <> "" Then
                Dim titleFont As New Font(FontFamily.GenericSansSerif, 13, FontStyle.Bold, GraphicsUnit.Pixel)
                Dim centered As New StringFormat()
                centered.Alignment = StringAlignment.Center
                g.DrawString(title, titleFont, Brushes.Black, New RectangleF(0, 4, width, 18), centered)
                titleFont.Dispose()
                centered.Dispose()
                plot = New RectangleF(plot.X, plot.Y + 20, plot.Width, plot.Height - 20)
            End If

            ' The legend names the entries of a pie and the series of the other charts.
            Dim legend As New List(Of String)
            Dim legendColors As New List(Of Color)
            If chartType = "pie" Then
                For i As Integer = 0 To EntryCount(params, 0, itemCount) - 1
                    legend.Add("" & params("l_0_" & i))
                    legendColors.Add(EntryColor(params, 0, i, i))
                Next
            ElseIf seriesCount > 1 Then
                For s As Integer = 0 To seriesCount - 1
                    legend.Add("" & params("l_" & s))
                    legendColors.Add(Palette(s Mod Palette.Length))
                Next
            End If
            If legend.Count > 0 Then
                Dim legendWidth As Single = 0
                For Each text As String In legend
                    legendWidth = Math.Max(legendWidth, g.MeasureString(text, font).Width)
                Next
                legendWidth += 16
                For i As Integer = 0 To legend.Count - 1
                    Dim y As Single = plot.Top + i * 14
                    Using brush As New SolidBrush(legendColors(i))
                        g.FillRectangle(brush, plot.Right - legendWidth, y + 2, 10, 10)
                    End Using
                    g.DrawString(legend(i), font, Brushes.Black, plot.Right - legendWidth + 14, y)
                Next
                plot.Width -= legendWidth + 8
            End If

            Select Case chartType
                Case "pie"
                    DrawPie(g, plot, params, itemCount)
                Case "xy"
                    DrawXY(g, plot, params, seriesCount, itemCount)
                Case Else
                    DrawBarsOrLines(g, plot, params, chartType = "line", seriesCount, itemCount)
            End Select
        Finally
            font.Dispose()
            g.Dispose()
        End Try

        Dim ms As New MemoryStream
        bmp.Save(ms, ImageFormat.Png)
        bmp.Dispose()
        Return ms.ToArray()
    End Function

    Private Shared Function EntryCount(ByVal params As NameValueCollection, ByVal s As Integer, ByVal itemCount As Integer) As Integer
        Return PortalHelper.SafeCInt(params("xc_" & s), itemCount)
    End Function

    Private Shared Function Value(ByVal params As NameValueCollection, ByVal key As String) As Double
        Return PortalHelper.SafeCDouble(params(key), 0)
    End Function

    ''' <summary>
    ''' The entry's own color (a color name, or six hex digits, which a URL carries without "#"),
    ''' else the palette color at paletteIndex.
    ''' </summary>
    Private Shared Function EntryColor(ByVal params As NameValueCollection, ByVal s As Integer, ByVal i As Integer, ByVal paletteIndex As Integer) As Color
        Dim c As String = params("c_" & s & "_" & i)
        If c IsNot Nothing AndAlso System.Text.RegularExpressions.Regex.IsMatch(c, "^[0-9A-Fa-f]{6}$") Then c = "#" & c
        Return PortalHelper.SafeColor(c, Palette(paletteIndex Mod Palette.Length))
    End Function

    Private Shared Sub DrawPie(ByVal g As Graphics, ByVal plot As RectangleF, ByVal params As NameValueCollection, ByVal itemCount As Integer)
        Dim count As Integer = EntryCount(params, 0, itemCount)
        Dim total As Double = 0
        For i As Integer = 0 To count - 1
            total += Math.Max(0, Value(params, "n_0_" & i))
        Next
        If total <= 0 Then Exit Sub
        Dim diameter As Single = Math.Min(plot.Width, plot.Height)
        Dim circle As New RectangleF(plot.Left + (plot.Width - diameter) / 2, plot.Top + (plot.Height - diameter) / 2, diameter, diameter)
        Dim angle As Single = -90
        For i As Integer = 0 To count - 1
            Dim sweep As Single = CSng(Math.Max(0, Value(params, "n_0_" & i)) / total * 360)
            If sweep > 0 Then
                Using brush As New SolidBrush(EntryColor(params, 0, i, i))
                    g.FillPie(brush, circle.X, circle.Y, circle.Width, circle.Height, angle, sweep)
                End Using
                g.DrawPie(Pens.White, circle.X, circle.Y, circle.Width, circle.Height, angle, sweep)
            End If
            angle += sweep
        Next
    End Sub

    ''' <summary>
    ''' Bars side by side or stacked (st=stacked), upright or lying (to=h), or one line per series,
    ''' over the entries; the value axis runs from the lowest to the highest value and includes 0.
    ''' </summary>
    Private Shared Sub DrawBarsOrLines(ByVal g As Graphics, ByVal plot As RectangleF, ByVal params As NameValueCollection, ByVal lines As Boolean, ByVal seriesCount As Integer, ByVal itemCount As Integer)
        Dim stacked As Boolean = Not lines AndAlso params("st") = "stacked"
        Dim horizontal As Boolean = Not lines AndAlso params("to") = "h"
        Dim minValue As Double = 0
        Dim maxValue As Double = 0
        For i As Integer = 0 To itemCount - 1
            Dim sum As Double = 0
            For s As Integer = 0 To seriesCount - 1
                Dim v As Double = Value(params, "n_" & s & "_" & i)
                sum += v
                minValue = Math.Min(minValue, If(stacked, sum, v))
                maxValue = Math.Max(maxValue, If(stacked, sum, v))
            Next
        Next
        If maxValue = minValue Then maxValue = minValue + 1

        Dim slot As Single = If(horizontal, plot.Height, plot.Width) / itemCount
        Dim valueLength As Single = If(horizontal, plot.Width, plot.Height)
        ' Position of value v along the value axis, from the axis start.
        Dim scale As Double = valueLength / (maxValue - minValue)
        Dim zero As Single = CSng(-minValue * scale)

        g.DrawRectangle(Pens.Gray, plot.X, plot.Y, plot.Width, plot.Height)
        For s As Integer = 0 To seriesCount - 1
            Dim points As New List(Of PointF)
            For i As Integer = 0 To EntryCount(params, s, itemCount) - 1
                Dim v As Double = Value(params, "n_" & s & "_" & i)
                If lines Then
                    points.Add(New PointF(plot.Left + slot * (i + 0.5F), CSng(plot.Bottom - zero - v * scale)))
                Else
                    Dim from As Double = 0
                    Dim barWidth As Single = slot * 0.8F
                    Dim barStart As Single = slot * i + slot * 0.1F
                    If stacked Then
                        For t As Integer = 0 To s - 1
                            from += Value(params, "n_" & t & "_" & i)
                        Next
                    Else
                        barWidth /= seriesCount
                        barStart += barWidth * s
                    End If
                    Dim low As Single = CSng(zero + Math.Min(from, from + v) * scale)
                    Dim length As Single = CSng(Math.Abs(v) * scale)
                    Dim bar As RectangleF
                    If horizontal Then
                        bar = New RectangleF(plot.Left + low, plot.Top + barStart, length, barWidth)
                    Else
                        bar = New RectangleF(plot.Left + barStart, plot.Bottom - low - length, barWidth, length)
                    End If
                    Using brush As New SolidBrush(EntryColor(params, s, i, If(seriesCount > 1, s, i)))
                        g.FillRectangle(brush, bar)
                    End Using
                End If
            Next
            If points.Count > 1 Then
                Using pen As New Pen(Palette(s Mod Palette.Length), 2)
                    g.DrawLines(pen, points.ToArray())
                End Using
            End If
        Next
    End Sub

    ''' <summary>
    ''' One point per entry at (n, y), in the series color, over the range of all points.
    ''' </summary>
    Private Shared Sub DrawXY(ByVal g As Graphics, ByVal plot As RectangleF, ByVal params As NameValueCollection, ByVal seriesCount As Integer, ByVal itemCount As Integer)
        Dim minX As Double = Double.MaxValue, maxX As Double = Double.MinValue
        Dim minY As Double = Double.MaxValue, maxY As Double = Double.MinValue
        For s As Integer = 0 To seriesCount - 1
            For i As Integer = 0 To EntryCount(params, s, itemCount) - 1
                minX = Math.Min(minX, Value(params, "n_" & s & "_" & i))
                maxX = Math.Max(maxX, Value(params, "n_" & s & "_" & i))
                minY = Math.Min(minY, Value(params, "y_" & s & "_" & i))
                maxY = Math.Max(maxY, Value(params, "y_" & s & "_" & i))
            Next
        Next
        If maxX <= minX Then maxX = minX + 1
        If maxY <= minY Then maxY = minY + 1

        g.DrawRectangle(Pens.Gray, plot.X, plot.Y, plot.Width, plot.Height)
        For s As Integer = 0 To seriesCount - 1
            For i As Integer = 0 To EntryCount(params, s, itemCount) - 1
                Dim x As Single = CSng(plot.Left + (Value(params, "n_" & s & "_" & i) - minX) / (maxX - minX) * plot.Width)
                Dim y As Single = CSng(plot.Bottom - (Value(params, "y_" & s & "_" & i) - minY) / (maxY - minY) * plot.Height)
                Using brush As New SolidBrush(EntryColor(params, s, i, s))
                    g.FillEllipse(brush, x - 3, y - 3, 6, 6)
                End Using
            Next
        Next
    End Sub

End Class
