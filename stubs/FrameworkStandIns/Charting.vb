' Stand-in for System.Windows.Forms.DataVisualization.Charting, which Mono only ships as an empty
' shell (ChartAreas.Add throws NotImplementedException): a small Chart control that paints the
' first chart area's axes, grid, labels, line series and cursors itself. Only the members the
' program uses exist. Polar series are not drawn; the program paints those in its Paint handler.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms

Namespace System.Windows.Forms.DataVisualization.Charting

    ''' <summary>
    ''' The members and their numbers differ from the library's SeriesChartType, which has many more
    ''' types (Line is 3 there). Here a Spline series is drawn with the same straight segments as
    ''' Line, whereas the library draws a curve through the points.
    ''' </summary>
    Public Enum SeriesChartType
        Line
        Spline
        Polar
    End Enum

    ''' <summary>
    ''' The library's MarkerStyle has more shapes and other numbers (Cross is 5 there). This stub
    ''' draws only Cross, as a small X of fixed size in the line's blue.
    ''' </summary>
    Public Enum MarkerStyle
        None
        Cross
    End Enum

    Public Enum LabelMarkStyle
        None
    End Enum

    ''' <summary>
    ''' In the library these arguments carry a ChartGraphics wrapper, with the Graphics inside it,
    ''' plus the element being painted and its position. Here the Graphics is given directly and
    ''' there is no element to check.
    ''' </summary>
    Public Class ChartPaintEventArgs
        Inherits EventArgs

        Friend Sub New(chart As Chart, graphics As Graphics)
            Me.Chart = chart
            Me.Graphics = graphics
        End Sub

        Public ReadOnly Property Chart As Chart
        Public ReadOnly Property Graphics As Graphics
    End Class

    Public Class Chart
        Inherits Control

        ' Room around the plot rectangle for the axis labels; X labels are usually rotated.
        Private Const LeftMargin As Integer = 50
        Private Const TopMargin As Integer = 10
        Private Const RightMargin As Integer = 15
        Private Const BottomMargin As Integer = 70

        ' True when every point has XValue 0, so points sit at x = index + 1.
        Private _indexed As Boolean = True

        ''' <summary>
        ''' Raised once per paint, after the first area's axes, series and cursors. The library
        ''' raises PostPaint for each chart element in turn, so a handler there has to test
        ''' ChartElement to act only once.
        ''' </summary>
        Public Event PostPaint(sender As Object, e As ChartPaintEventArgs)

        Public Sub New()
            Series = New SeriesCollection(Me)
            ChartAreas = New ChartAreaCollection(Me)
            DoubleBuffered = True
            SetStyle(ControlStyles.ResizeRedraw, True)
            BackColor = Color.White
        End Sub

        Public ReadOnly Property Series As SeriesCollection
        Public ReadOnly Property ChartAreas As ChartAreaCollection

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            If ChartAreas.Count > 0 Then PaintArea(e.Graphics, ChartAreas(0))
            MyBase.OnPaint(e)
            RaiseEvent PostPaint(Me, New ChartPaintEventArgs(Me, e.Graphics))
        End Sub

        Private Sub PaintArea(g As Graphics, area As ChartArea)
            Dim plot As New RectangleF(LeftMargin, TopMargin,
                                       Math.Max(1, Width - LeftMargin - RightMargin),
                                       Math.Max(1, Height - TopMargin - BottomMargin))
            Dim xData As New List(Of Double), yData As New List(Of Double)
            Dim count As Integer = 0, onlyPolar As Boolean = Series.Count > 0
            _indexed = True
            For i = 0 To Series.Count - 1
                If Series(i).ChartType = SeriesChartType.Polar Then Continue For
                onlyPolar = False
                Dim points = Series(i).Points
                count = Math.Max(count, points.Count)
                For j = 0 To points.Count - 1
                    If points(j).XValue <> 0 Then _indexed = False
                    If Not points(j).IsEmpty Then
                        xData.Add(points(j).XValue)
                        yData.Add(YOf(points(j)))
                    End If
                Next
            Next
            If _indexed Then xData = New List(Of Double) From {0, count + 1}
            area.AxisX.Layout(plot.Left, plot.Right, xData, _indexed)
            area.AxisY.Layout(plot.Bottom, plot.Top, yData, False)
            ' A polar-only area has no Cartesian axes; the program draws everything itself.
            If onlyPolar Then Return

            Dim axes = {area.AxisX, area.AxisY}
            Using minorPen As New Pen(Color.Gainsboro), majorPen As New Pen(Color.Silver)
                For Each axis In axes
                    If axis.MinorGrid.Enabled Then DrawLines(g, axis, axis.MinorPositions(), minorPen, plot)
                Next
                For Each axis In axes
                    If axis.MajorGrid.Enabled Then DrawLines(g, axis, axis.Positions(axis.MajorGrid.Interval, axis.MajorGrid.IntervalOffset), majorPen, plot)
                Next
            End Using
            g.DrawLine(Pens.Black, plot.Left, plot.Top, plot.Left, plot.Bottom)
            g.DrawLine(Pens.Black, plot.Left, plot.Bottom, plot.Right, plot.Bottom)
            For Each axis In axes
                Dim tick = If(Double.IsNaN(axis.MajorTickMark.Interval), axis.MajorGrid.Interval, axis.MajorTickMark.Interval)
                Dim tickOffset = If(Double.IsNaN(axis.MajorTickMark.Interval), axis.MajorGrid.IntervalOffset, axis.MajorTickMark.IntervalOffset)
                DrawLines(g, axis, axis.Positions(tick, tickOffset), Pens.Black, plot, 5)
                DrawLabels(g, axis, plot)
            Next

            Dim state = g.Save()
            g.IntersectClip(plot)
            g.SmoothingMode = SmoothingMode.AntiAlias
            For i = 0 To Series.Count - 1
                If Series(i).ChartType <> SeriesChartType.Polar Then DrawSeries(g, area, Series(i))
            Next
            Using cursorPen As New Pen(Color.Red, 1)
                Dim x = area.AxisX.ValueToPixelPosition(area.CursorX.Position)
                If IsFinite(x) Then g.DrawLine(cursorPen, Clamp(x), plot.Top, Clamp(x), plot.Bottom)
                Dim y = area.AxisY.ValueToPixelPosition(area.CursorY.Position)
                If IsFinite(y) Then g.DrawLine(cursorPen, plot.Left, Clamp(y), plot.Right, Clamp(y))
            End Using
            g.Restore(state)
        End Sub

        ' Grid lines across the plot (or, with tickLength, tick marks outside the axis line) at
        ' the given scale positions of the axis.
        Private Shared Sub DrawLines(g As Graphics, axis As Axis, positions As List(Of Double), pen As Pen, plot As RectangleF, Optional tickLength As Single = 0)
            For Each s In positions
                Dim p = Clamp(axis.ScaleToPixel(s))
                If axis.IsVertical Then
                    g.DrawLine(pen, plot.Left - tickLength, p, If(tickLength > 0, plot.Left, plot.Right), p)
                Else
                    g.DrawLine(pen, p, If(tickLength > 0, plot.Bottom, plot.Top), p, plot.Bottom + tickLength)
                End If
            Next
        End Sub

        ' Custom labels when the axis has any, otherwise the value at each major grid line.
        Private Sub DrawLabels(g As Graphics, axis As Axis, plot As RectangleF)
            Dim font = If(axis.LabelStyle.Font, Me.Font)
            If axis.CustomLabels.Count > 0 Then
                For i = 0 To axis.CustomLabels.Count - 1
                    Dim label = axis.CustomLabels(i)
                    DrawLabel(g, axis, label.Text, axis.ToScale((label.FromPosition + label.ToPosition) / 2), font, plot)
                Next
            Else
                For Each s In axis.Positions(axis.MajorGrid.Interval, axis.MajorGrid.IntervalOffset)
                    DrawLabel(g, axis, Math.Round(axis.FromScale(s), 10).ToString("G6"), s, font, plot)
                Next
            End If
        End Sub

        Private Shared Sub DrawLabel(g As Graphics, axis As Axis, text As String, s As Double, font As Font, plot As RectangleF)
            Dim tolerance = (axis.RangeMax - axis.RangeMin) * 0.000001
            If Not IsFinite(s) OrElse s < axis.RangeMin - tolerance OrElse s > axis.RangeMax + tolerance Then Return
            Dim p = Clamp(axis.ScaleToPixel(s))
            Using format As New StringFormat()
                If axis.IsVertical Then
                    format.Alignment = StringAlignment.Far
                    format.LineAlignment = StringAlignment.Center
                    g.DrawString(text, font, Brushes.Black, plot.Left - 7, p, format)
                Else
                    ' Rotated text ends (or, for positive angles, starts) at the anchor below the axis.
                    Dim angle = axis.LabelStyle.Angle
                    format.Alignment = If(angle < 0, StringAlignment.Far, If(angle > 0, StringAlignment.Near, StringAlignment.Center))
                    format.LineAlignment = If(angle = 0, StringAlignment.Near, StringAlignment.Center)
                    Dim state = g.Save()
                    g.TranslateTransform(p, plot.Bottom + 7)
                    g.RotateTransform(angle)
                    g.DrawString(text, font, Brushes.Black, 0, 0, format)
                    g.Restore(state)
                End If
            End Using
        End Sub

        ' Straight segments between consecutive drawable points; an empty or unmappable point
        ' breaks the line.
        Private Sub DrawSeries(g As Graphics, area As ChartArea, s As Series)
            Dim run As New List(Of PointF)
            ' Every line series is drawn blue and two pixels wide. The library's Series has Color
            ' and BorderWidth properties (width 1 by default); this stub has neither.
            Using linePen As New Pen(Color.Blue, 2), markerPen As New Pen(Color.Blue, 1)
                For i = 0 To s.Points.Count
                    Dim px = Double.NaN, py = Double.NaN
                    If i < s.Points.Count AndAlso Not s.Points(i).IsEmpty Then
                        px = area.AxisX.ValueToPixelPosition(If(_indexed, i + 1, s.Points(i).XValue))
                        py = area.AxisY.ValueToPixelPosition(YOf(s.Points(i)))
                    End If
                    If IsFinite(px) AndAlso IsFinite(py) Then
                        run.Add(New PointF(Clamp(px), Clamp(py)))
                        If s.MarkerStyle = MarkerStyle.Cross Then
                            g.DrawLine(markerPen, Clamp(px - 3), Clamp(py - 3), Clamp(px + 3), Clamp(py + 3))
                            g.DrawLine(markerPen, Clamp(px - 3), Clamp(py + 3), Clamp(px + 3), Clamp(py - 3))
                        End If
                    Else
                        If run.Count > 1 Then g.DrawLines(linePen, run.ToArray())
                        run.Clear()
                    End If
                Next
            End Using
        End Sub

        Private Shared Function YOf(point As DataPoint) As Double
            If point.YValues Is Nothing OrElse point.YValues.Length = 0 Then Return Double.NaN
            Return point.YValues(0)
        End Function

        Friend Shared Function IsFinite(value As Double) As Boolean
            Return Not Double.IsNaN(value) AndAlso Not Double.IsInfinity(value)
        End Function

        ' Keeps far off-screen coordinates within what GDI+ handles; the clip does the rest.
        Private Shared Function Clamp(value As Double) As Single
            Return CSng(Math.Max(-100000.0, Math.Min(100000.0, value)))
        End Function
    End Class

    ' What the four collections share: a list read by index and counted.
    Public MustInherit Class ChartElementCollection(Of T)
        Protected ReadOnly _items As New List(Of T)

        Default Public ReadOnly Property Item(index As Integer) As T
            Get
                Return _items(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _items.Count
            End Get
        End Property
    End Class

    Public Class ChartAreaCollection
        Inherits ChartElementCollection(Of ChartArea)
        Private ReadOnly _chart As Chart

        Friend Sub New(chart As Chart)
            _chart = chart
        End Sub

        Public Sub Add(area As ChartArea)
            area.Owner = _chart
            _items.Add(area)
            _chart.Invalidate()
        End Sub
    End Class

    Public Class ChartArea
        Friend Owner As Chart

        Public Sub New(name As String)
            Me.Name = name
            CursorX = New Cursor(Me, False)
            CursorY = New Cursor(Me, True)
        End Sub

        Public Property Name As String
        Public ReadOnly Property AxisX As New Axis(False)
        Public ReadOnly Property AxisY As New Axis(True)
        Public ReadOnly Property CursorX As Cursor
        Public ReadOnly Property CursorY As Cursor
    End Class

    Public Class Axis
        ' The shown range is kept in scale units: the value itself, or its log10 on a log axis.
        Friend RangeMin As Double = 0
        Friend RangeMax As Double = 1
        ' Grid step used when an interval is NaN (scale units).
        Friend AutoStep As Double = 0.1
        Friend ReadOnly IsVertical As Boolean
        Private _pixelMin As Double = 0
        Private _pixelMax As Double = 1

        Friend Sub New(isVertical As Boolean)
            Me.IsVertical = isVertical
        End Sub

        ' NaN means automatic, from the data.
        Public Property Minimum As Double = Double.NaN
        Public Property Maximum As Double = Double.NaN
        Public Property IsLogarithmic As Boolean
        Public ReadOnly Property LabelStyle As New LabelStyle()
        Public ReadOnly Property MajorGrid As New Grid() With {.Enabled = True}
        Public ReadOnly Property MinorGrid As New Grid()
        Public ReadOnly Property MajorTickMark As New TickMark()
        Public ReadOnly Property CustomLabels As New CustomLabelsCollection()

        ' Uses the range and plot rectangle of the last paint, so it matches the screen.
        Public Function ValueToPixelPosition(value As Double) As Double
            Return ScaleToPixel(ToScale(value))
        End Function

        Public Function PixelPositionToValue(position As Double) As Double
            Return FromScale(RangeMin + (position - _pixelMin) / (_pixelMax - _pixelMin) * (RangeMax - RangeMin))
        End Function

        Friend Function ToScale(value As Double) As Double
            If Not IsLogarithmic Then Return value
            If value > 0 Then Return Math.Log10(value)
            ' Zero and negative values on a logarithmic axis become NaN here and are skipped by
            ' Layout and DrawSeries. The library throws an InvalidOperationException when a
            ' logarithmic axis is given such values.
            Return Double.NaN
        End Function

        Friend Function FromScale(s As Double) As Double
            Return If(IsLogarithmic, Math.Pow(10, s), s)
        End Function

        Friend Function ScaleToPixel(s As Double) As Double
            Return _pixelMin + (s - RangeMin) / (RangeMax - RangeMin) * (_pixelMax - _pixelMin)
        End Function

        ' Sets the pixel span and works out the range: Minimum/Maximum where set, otherwise from
        ' the data (rounded out to nice steps unless exact; whole decades on a log axis).
        Friend Sub Layout(pixelMin As Double, pixelMax As Double, data As List(Of Double), exact As Boolean)
            _pixelMin = pixelMin
            _pixelMax = pixelMax
            Dim lo = Double.PositiveInfinity, hi = Double.NegativeInfinity
            For Each v In data
                Dim s = ToScale(v)
                If Chart.IsFinite(s) Then
                    lo = Math.Min(lo, s)
                    hi = Math.Max(hi, s)
                End If
            Next
            If lo > hi Then lo = 0 : hi = 1
            If lo = hi Then lo -= 1 : hi += 1
            AutoStep = If(IsLogarithmic, 1, NiceStep((hi - lo) / 8))
            If Not exact AndAlso IsLogarithmic Then
                lo = Math.Floor(lo)
                hi = Math.Ceiling(hi)
            ElseIf Not exact Then
                Dim pad = (hi - lo) * 0.05
                Dim newLo = Math.Floor((lo - pad) / AutoStep) * AutoStep
                Dim newHi = Math.Ceiling((hi + pad) / AutoStep) * AutoStep
                If lo >= 0 AndAlso newLo < 0 Then newLo = 0
                If hi <= 0 AndAlso newHi > 0 Then newHi = 0
                lo = newLo
                hi = newHi
            End If

            Dim autoSize = hi - lo
            Dim manualLo = ToScale(Minimum), manualHi = ToScale(Maximum)
            If Chart.IsFinite(manualLo) Then lo = manualLo
            If Chart.IsFinite(manualHi) Then hi = manualHi
            If hi <= lo Then
                If Chart.IsFinite(manualHi) AndAlso Not Chart.IsFinite(manualLo) Then lo = hi - autoSize Else hi = lo + autoSize
            End If
            RangeMin = lo
            RangeMax = hi
            If Not IsLogarithmic AndAlso (Chart.IsFinite(manualLo) OrElse Chart.IsFinite(manualHi)) Then
                AutoStep = NiceStep((hi - lo) / 8)
            End If
        End Sub

        ' Scale positions offset + k * interval inside the range; a NaN interval (or one giving
        ' more than 1000 lines) means the automatic step.
        Friend Function Positions(interval As Double, offset As Double) As List(Of Double)
            Dim result As New List(Of Double)
            If Not Chart.IsFinite(interval) OrElse interval <= 0 OrElse (RangeMax - RangeMin) / interval > 1000 Then
                interval = AutoStep
                offset = 0
            End If
            If Not Chart.IsFinite(offset) Then offset = 0
            Dim first = offset + Math.Ceiling((RangeMin - offset) / interval - 0.000001) * interval
            Dim k = 0
            While first + k * interval <= RangeMax + interval * 0.000001
                result.Add(first + k * interval)
                k += 1
            End While
            Return result
        End Function

        ' Linear: every MinorGrid.Interval. Log: m * 10^d for m = 1, 1 + Interval, ... below 10.
        Friend Function MinorPositions() As List(Of Double)
            Dim interval = MinorGrid.Interval
            If Not IsLogarithmic Then
                If Not Chart.IsFinite(interval) OrElse interval <= 0 Then interval = AutoStep / 5
                Return Positions(interval, MinorGrid.IntervalOffset)
            End If
            If Not Chart.IsFinite(interval) OrElse interval <= 0 Then interval = 1
            interval = Math.Max(interval, 0.01)
            Dim result As New List(Of Double)
            For d = Math.Floor(RangeMin) To Math.Ceiling(RangeMax)
                For m = 1.0 To 9.999999 Step interval
                    Dim s = d + Math.Log10(m)
                    If s >= RangeMin AndAlso s <= RangeMax AndAlso result.Count < 5000 Then result.Add(s)
                Next
            Next
            Return result
        End Function

        ' 1, 2 or 5 times a power of ten, at least raw.
        Private Shared Function NiceStep(raw As Double) As Double
            If Not Chart.IsFinite(raw) OrElse raw <= 0 Then Return 1
            Dim magnitude = Math.Pow(10, Math.Floor(Math.Log10(raw)))
            Dim f = raw / magnitude
            Return If(f <= 1, 1, If(f <= 2, 2, If(f <= 5, 5, 10))) * magnitude
        End Function
    End Class

    Public Class LabelStyle
        ' Nothing means the chart's own font.
        Public Property Font As Font
        Public Property Angle As Integer
    End Class

    Public Class Grid
        Public Property Enabled As Boolean
        Public Property Interval As Double = Double.NaN
        Public Property IntervalOffset As Double
    End Class

    Public Class TickMark
        Public Property Interval As Double = Double.NaN
        Public Property IntervalOffset As Double
    End Class

    Public Class CustomLabel
        ''' <summary>
        ''' rowIndex and markStyle are ignored. The library keeps them as RowIndex and LabelMark,
        ''' which place labels in further rows and draw marks. This stub draws every custom label in
        ''' one row, at the middle of its span, with no mark.
        ''' </summary>
        Public Sub New(fromPosition As Double, toPosition As Double, text As String, rowIndex As Integer, markStyle As LabelMarkStyle)
            Me.FromPosition = fromPosition
            Me.ToPosition = toPosition
            Me.Text = text
        End Sub

        Public Property FromPosition As Double
        Public Property ToPosition As Double
        Public Property Text As String
    End Class

    Public Class CustomLabelsCollection
        Inherits ChartElementCollection(Of CustomLabel)

        Public Sub Add(label As CustomLabel)
            _items.Add(label)
        End Sub

        Public Sub Clear()
            _items.Clear()
        End Sub
    End Class

    ' Position is in axis value units; NaN (the start) means not shown.
    Public Class Cursor
        Private ReadOnly _area As ChartArea
        Private ReadOnly _isY As Boolean
        Private _position As Double = Double.NaN

        Friend Sub New(area As ChartArea, isY As Boolean)
            _area = area
            _isY = isY
        End Sub

        Public Property Interval As Double = 1

        ''' <summary>
        ''' In the library Position is a public property that can also be set. Here it is Friend and
        ''' read-only, so callers can only change it through SetCursorPosition or
        ''' SetCursorPixelPosition.
        ''' </summary>
        Friend ReadOnly Property Position As Double
            Get
                Return _position
            End Get
        End Property

        ' Repaints only on a change, so calls from PostPaint settle after one extra paint.
        Public Sub SetCursorPosition(value As Double)
            If value.Equals(_position) Then Return
            _position = value
            If _area.Owner IsNot Nothing Then _area.Owner.Invalidate()
        End Sub

        ' CursorX takes the X pixel, CursorY the Y pixel.
        Public Sub SetCursorPixelPosition(point As PointF, roundToBoundary As Boolean)
            Dim axis = If(_isY, _area.AxisY, _area.AxisX)
            Dim value = axis.PixelPositionToValue(If(_isY, point.Y, point.X))
            If roundToBoundary AndAlso Interval > 0 Then value = Math.Round(value / Interval) * Interval
            SetCursorPosition(value)
        End Sub
    End Class

    Public Class SeriesCollection
        Inherits ChartElementCollection(Of Series)
        Private ReadOnly _chart As Chart

        Friend Sub New(chart As Chart)
            _chart = chart
        End Sub

        Public Function Add(name As String) As Series
            Dim s As New Series(name)
            Add(s)
            Return s
        End Function

        Public Sub Add(series As Series)
            series.Owner = _chart
            _items.Add(series)
            _chart.Invalidate()
        End Sub

        Default Public Overloads ReadOnly Property Item(name As String) As Series
            Get
                For Each s In _items
                    If s.Name = name Then Return s
                Next
                Throw New ArgumentException("No series named '" & name & "'.", NameOf(name))
            End Get
        End Property
    End Class

    Public Class Series
        Friend Owner As Chart

        Public Sub New(name As String)
            Me.Name = name
            Points = New DataPointCollection(Me)
        End Sub

        Public Property Name As String
        ''' <summary>
        ''' The library's default chart type for a new series is Column; this stub starts every
        ''' series as Line.
        ''' </summary>
        Public Property ChartType As SeriesChartType = SeriesChartType.Line
        Public ReadOnly Property Points As DataPointCollection
        Public Property MarkerStyle As MarkerStyle = MarkerStyle.None
    End Class

    ' Adding or clearing points repaints the chart, as with the real control.
    Public Class DataPointCollection
        Inherits ChartElementCollection(Of DataPoint)
        Private ReadOnly _series As Series

        Friend Sub New(series As Series)
            _series = series
        End Sub

        Public Sub Clear()
            _items.Clear()
            Changed()
        End Sub

        Public Function AddY(y As Double) As Integer
            Return AddXY(0, y)
        End Function

        Public Function AddXY(x As Double, y As Double) As Integer
            _items.Add(New DataPoint() With {.XValue = x, .YValues = {y}})
            Changed()
            Return _items.Count - 1
        End Function

        Private Sub Changed()
            If _series.Owner IsNot Nothing Then _series.Owner.Invalidate()
        End Sub
    End Class

    Public Class DataPoint
        Public Property XValue As Double
        Public Property YValues As Double() = {0.0}
        Public Property IsEmpty As Boolean
    End Class

End Namespace
