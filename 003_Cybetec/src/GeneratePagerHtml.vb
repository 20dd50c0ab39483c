''' <summary>
''' Lets code address a point's or rectangle's coordinates by axis index rather than by named field,
''' so one routine can serve X and Y alike. DimensionedPointF wraps a PointF. DimensionedRectangleF
''' holds two of them, Near at the left-top and Far at the right-bottom. Its default property picks
''' a corner, then an axis, and forwards to that corner's X or Y. Values travel as Double but are
''' stored in Single fields.
''' </summary>
Public Class DimensionedPointF
	Public PointF As System.Drawing.PointF

	Sub New(ByVal p As System.Drawing.PointF)
		PointF = p
	End Sub

	''' <summary>
	''' Called with no arguments, this yields the origin.
	''' </summary>
	Sub New(Optional ByVal x As Single = 0, Optional ByVal y As Single = 0)
		PointF = New System.Drawing.PointF(x, y)
	End Sub

	Enum Axis
		X = 0
		Y = 1
	End Enum

	Default Public Property Dimension(ByVal d As Axis) As Double
		Get
			Return IIf(d = Axis.X, PointF.X, PointF.Y)
		End Get
		Set(ByVal Value As Double)
			If d = Axis.X Then
				PointF.X = Value
			Else
				PointF.Y = Value
			End If
		End Set
	End Property
	Public Property X() As Double
		Get
			Return PointF.X
		End Get
		Set(ByVal Value As Double)
			PointF.X = Value
		End Set
	End Property
	Public Property Y() As Double
		Get
			Return PointF.Y
		End Get
		Set(ByVal Value As Double)
			PointF.Y = Value
		End Set
	End Property
End Class
Public Class DimensionedRectangleF
	Sub New()
		Corners(Extent.Near) = New DimensionedPointF(New System.Drawing.PointF())
		Corners(Extent.Far) = New DimensionedPointF(New System.Drawing.PointF())
	End Sub
	Sub New(ByVal r As System.Drawing.RectangleF)
		Corners(Extent.Near) = New DimensionedPointF(New System.Drawing.PointF(r.Left, r.Top))
		Corners(Extent.Far) = New DimensionedPointF(New System.Drawing.PointF(r.Right, r.Bottom))
	End Sub

	Public Corners(2) As DimensionedPointF

	Enum Axis
		X = 0
		Y = 1
	End Enum
	Enum Extent
		Near = 0
		Far = 1
	End Enum

	Default Public Property Dimension(ByVal p As Extent, ByVal d As Axis) As Double
		Get
			Return IIf(d = Axis.X, Corners(p).X, Corners(p).Y)
		End Get
		Set(ByVal value As Double)
			If d = Axis.X Then
				Corners(p).X = value
			Else
				Corners(p).Y = value
			End If
		End Set
	End Property

End Class
