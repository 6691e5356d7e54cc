' Draws a Smith-chart style view of calibrated reflection data on Chart2, and saves and loads the
' sweep table as CSV. The paint handler draws a grid that depends on Chart2DisplayOption:
' resistance circles with reactance arcs, or a polar S11 grid. It then plots every point of the
' "Caled" series from its magnitude and angle, marks the point chosen by HScrollBar3 with red
' crosshairs, and shows that point's frequency and impedance or S11 in labels. Small helpers turn
' polar values into pixel positions and draw circles, arcs, radial lines and text around a center.
' CSV save writes GlobalThData, and CSV load fills a temporary struct that replaces GlobalThData,
' FreqTableLength and CSV_FILE_HEADER only when its row count matches the declared point count.
Imports System.IO
Imports System.Numerics


Partial Public Class TSeriesPCHost
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' All grid geometry comes from Chart2's width: the outer circle is 80% of the width and
    ''' centered in the control, so height affects only vertical centering. Any exception is
    ''' swallowed by the empty Catch, so a failed paint leaves only what was drawn before it.
    ''' </summary>
    Private Sub Chart2_Paint(sender As Object, e As PaintEventArgs) Handles Chart2.Paint
        Try
            e.Graphics.DrawRectangle(Pens.Black, 0, 0, Chart2.Size.Width - 1, Chart2.Size.Height - 1)

            Dim CharFont As New Font("Arial", 10, FontStyle.Bold)

            Dim CircleCenter As New Point
            Dim CircleDia As Integer
            Dim CircleR As Double
            Dim CircleCornerX As Integer
            Dim CircleCornerY As Integer

            Dim VerLineX1, VerLineY1, VerLineX2, VerLineY2 As Integer
            Dim HorLineX1, HorLineY1, HorLineX2, HorLineY2 As Integer

            Dim SmithCircleCenter As Point


            Dim i As Double
            Dim ii As Integer

            Dim SmithChartPos() As Point

            'calculate center of circle
            CircleCenter.X = Chart2.Size.Width / 2
            CircleCenter.Y = Chart2.Size.Height / 2

            'smith chart circle
            CircleDia = Chart2.Size.Width / 100 * 80
            ' Integer assignments round the Double results; for a 500-pixel-wide control,
            ' CircleDia is 400 and the bounding box starts 50 pixels in from the left.
            CircleCornerX = (Chart2.Size.Width - CircleDia) / 2
            CircleCornerY = (Chart2.Size.Height - CircleDia) / 2

            'x-axis
            HorLineX1 = CircleCenter.X - CircleDia / 2
            HorLineY1 = CircleCenter.Y
            HorLineX2 = CircleCenter.X + CircleDia / 2
            HorLineY2 = CircleCenter.Y
            'y-axis
            VerLineX1 = CircleCenter.X
            VerLineY1 = CircleCenter.Y - CircleDia / 2
            VerLineX2 = CircleCenter.X
            VerLineY2 = CircleCenter.Y + CircleDia / 2

            ' CircleR keeps the unrounded radius; for a width of 333, CircleDia rounds to 266
            ' while CircleR is 133.2.
            CircleR = Chart2.Size.Width / 100 * 80 / 2

            e.Graphics.DrawLine(Pens.Black, HorLineX1, HorLineY1, HorLineX2, HorLineY2)

            Select Case Chart2DisplayOption
                Case Chart2DisOpt.R_JX

                    ' Each resistance circle has diameter CircleDia*i, and its center is shifted
                    ' right by (1-i) of the outer radius so that its right edge touches the right
                    ' end of the outer circle; for i = 0.5 the circle is half size and centered a
                    ' quarter diameter right of center.
                    For i = 1 To 0 Step -1 / 6
                        SmithCircleCenter.X = CircleCenter.X + CircleDia / 2 * (1 - i)
                        SmithCircleCenter.Y = CircleCenter.Y
                        DrawCircleByCenter(e, SmithCircleCenter, CircleDia * i)
                    Next

                    Dim arcCenter As Point
                    Dim CircleSize As Integer
                    Dim CalAngle As Integer

                    ' Slots 0 to 11 receive label anchor points, arranged around the rim with 0 at
                    ' the right end and 6 at the left end.
                    ReDim SmithChartPos(12)

                    SmithChartPos(0).X = CircleCenter.X + CircleR
                    SmithChartPos(0).Y = CircleCenter.Y

                    SmithChartPos(6).X = CircleCenter.X - CircleR
                    SmithChartPos(6).Y = CircleCenter.Y

                    ' Each reactance arc belongs to a circle whose center lies above or below the
                    ' right end of the outer circle, offset by its own radius, so the arc is
                    ' tangent to the horizontal axis there. The five sizes double from a quarter
                    ' diameter up to four diameters.
                    arcCenter.X = CircleCenter.X + CircleDia / 2
                    CircleSize = CircleDia * 1 / 4
                    arcCenter.Y = CircleCenter.Y - CircleSize / 2
                    ' CalAngle is the clockwise sweep, in degrees, from the tangent point to where
                    ' the arc leaves the outer circle. The upper arc starts at GDI angle 90, its
                    ' bottom point, because GDI angles run clockwise from +x with y pointing down.
                    CalAngle = CalArcAngle(CircleR, CircleCenter, CircleSize / 2, arcCenter)

                    ' Cal_RotateXY measures angles counterclockwise with y up, so GDI angle
                    ' 90+CalAngle at the far end of the upper arc becomes 270-CalAngle; that point
                    ' is stored as the label anchor.
                    Cal_RotateXY(1, 270 - CalAngle, CircleSize / 2, arcCenter, SmithChartPos(11))
                    DrawArcByCenter(e, arcCenter, CircleSize, 90, CalAngle)
                    ' The mirror circle sits below the axis by the same radius (CircleDia/8 equals
                    ' CircleSize/2). Its arc starts at 270-CalAngle and sweeps CalAngle so that it
                    ' ends at its top tangent point, GDI angle 270.
                    arcCenter.Y = CircleCenter.Y + CircleDia * 1 / 8
                    DrawArcByCenter(e, arcCenter, CircleSize, 270 - CalAngle, CalAngle)
                    Cal_RotateXY(1, 90 + CalAngle, CircleSize / 2, arcCenter, SmithChartPos(1))

                    ' The steps below repeat the upper and lower arc pattern for a circle of half
                    ' the diameter and fill anchors 10 and 2.
                    CircleSize = CircleDia * 1 / 2
                    arcCenter.Y = CircleCenter.Y - CircleSize / 2
                    CalAngle = CalArcAngle(CircleR, CircleCenter, CircleSize / 2, arcCenter)

                    Cal_RotateXY(1, 270 - CalAngle, CircleSize / 2, arcCenter, SmithChartPos(10))
                    DrawArcByCenter(e, arcCenter, CircleSize, 90, CalAngle)
                    arcCenter.Y = CircleCenter.Y + CircleDia * 1 / 4
                    DrawArcByCenter(e, arcCenter, CircleSize, 270 - CalAngle, CalAngle)
                    Cal_RotateXY(1, 90 + CalAngle, CircleSize / 2, arcCenter, SmithChartPos(2))

                    CircleSize = CircleDia
                    arcCenter.Y = CircleCenter.Y - CircleSize / 2
                    CalAngle = CalArcAngle(CircleR, CircleCenter, CircleSize / 2, arcCenter)

                    Cal_RotateXY(1, 270 - CalAngle, CircleSize / 2, arcCenter, SmithChartPos(9))
                    DrawArcByCenter(e, arcCenter, CircleSize, 90, CalAngle)
                    arcCenter.Y = CircleCenter.Y + CircleDia * 1 / 2
                    DrawArcByCenter(e, arcCenter, CircleSize, 270 - CalAngle, CalAngle)
                    Cal_RotateXY(1, 90 + CalAngle, CircleSize / 2, arcCenter, SmithChartPos(3))

                    ' For the circles of two and four diameters, only short arcs fall inside the
                    ' outer circle, so anchors 8/4 and 7/5 lie close to the right end.
                    CircleSize = CircleDia * 2
                    arcCenter.Y = CircleCenter.Y - CircleSize / 2
                    CalAngle = CalArcAngle(CircleR, CircleCenter, CircleSize / 2, arcCenter)

                    Cal_RotateXY(1, 270 - CalAngle, CircleSize / 2, arcCenter, SmithChartPos(8))
                    DrawArcByCenter(e, arcCenter, CircleSize, 90, CalAngle)
                    arcCenter.Y = CircleCenter.Y + CircleDia
                    DrawArcByCenter(e, arcCenter, CircleSize, 270 - CalAngle, CalAngle)
                    Cal_RotateXY(1, 90 + CalAngle, CircleSize / 2, arcCenter, SmithChartPos(4))


                    CircleSize = CircleDia * 4
                    arcCenter.Y = CircleCenter.Y - CircleSize / 2
                    CalAngle = CalArcAngle(CircleR, CircleCenter, CircleSize / 2, arcCenter)

                    Cal_RotateXY(1, 270 - CalAngle, CircleSize / 2, arcCenter, SmithChartPos(7))
                    DrawArcByCenter(e, arcCenter, CircleSize, 90, CalAngle)
                    arcCenter.Y = CircleCenter.Y + CircleDia * 2
                    DrawArcByCenter(e, arcCenter, CircleSize, 270 - CalAngle, CalAngle)
                    Cal_RotateXY(1, 90 + CalAngle, CircleSize / 2, arcCenter, SmithChartPos(5))

                    ' Display labels
                    e.Graphics.DrawString("j inf.", CharFont, Brushes.Black, SmithChartPos(0).X + 5, SmithChartPos(0).Y - 10)
                    e.Graphics.DrawString("-j200", CharFont, Brushes.Black, SmithChartPos(1).X, SmithChartPos(1).Y)
                    e.Graphics.DrawString("-j100", CharFont, Brushes.Black, SmithChartPos(2).X, SmithChartPos(2).Y)
                    e.Graphics.DrawString("-j50", CharFont, Brushes.Black, SmithChartPos(3).X - 13, SmithChartPos(3).Y + 5)
                    e.Graphics.DrawString("-j25", CharFont, Brushes.Black, SmithChartPos(4).X - 21, SmithChartPos(4).Y + 5)
                    e.Graphics.DrawString("-j12.5", CharFont, Brushes.Black, SmithChartPos(5).X - 36, SmithChartPos(5).Y + 5)
                    e.Graphics.DrawString("j0", CharFont, Brushes.Black, SmithChartPos(6).X - 18, SmithChartPos(6).Y - 10)
                    e.Graphics.DrawString("j12.5", CharFont, Brushes.Black, SmithChartPos(7).X - 33, SmithChartPos(7).Y - 17)
                    e.Graphics.DrawString("j25", CharFont, Brushes.Black, SmithChartPos(8).X - 14, SmithChartPos(8).Y - 20)
                    e.Graphics.DrawString("j50", CharFont, Brushes.Black, SmithChartPos(9).X - 8, SmithChartPos(9).Y - 20)
                    e.Graphics.DrawString("j100", CharFont, Brushes.Black, SmithChartPos(10).X + 7, SmithChartPos(10).Y - 16)
                    e.Graphics.DrawString("j200", CharFont, Brushes.Black, SmithChartPos(11).X + 10, SmithChartPos(11).Y - 10)

                ' The polar mode adds a vertical axis, rings at 100%, 80%, 60%, 40% and 20% of the
                ' radius, and spokes every 30 degrees except on the axes, which are already drawn.
                Case Chart2DisOpt.S11


                    e.Graphics.DrawLine(Pens.Black, VerLineX1, VerLineY1, VerLineX2, VerLineY2)

                    e.Graphics.DrawEllipse(Pens.Black, CircleCornerX, CircleCornerY, CircleDia, CircleDia)
                    DrawCircleByCenter(e, CircleCenter, CircleDia)

                    DrawCircleByCenter(e, CircleCenter, CircleDia * 0.8)
                    DrawCircleByCenter(e, CircleCenter, CircleDia * 0.6)
                    DrawCircleByCenter(e, CircleCenter, CircleDia * 0.4)
                    DrawCircleByCenter(e, CircleCenter, CircleDia * 0.2)

                    DrawRotateLine(e, 30, CircleCenter, CircleR)
                    DrawRotateLine(e, 60, CircleCenter, CircleR)
                    DrawRotateLine(e, 120, CircleCenter, CircleR)
                    DrawRotateLine(e, 150, CircleCenter, CircleR)
                    DrawRotateLine(e, 210, CircleCenter, CircleR)
                    DrawRotateLine(e, 240, CircleCenter, CircleR)
                    DrawRotateLine(e, 300, CircleCenter, CircleR)
                    DrawRotateLine(e, 330, CircleCenter, CircleR)


                    ' DrawCircleText uses a downward-positive sine, so angle j turns clockwise on
                    ' screen. The labels are negated so that they read counterclockwise; j = 90
                    ' lands below center and is labeled "-90".
                    Dim Deg() As String = {"0", "-30", "-60", "-90", "-120", "-150", "180", "150", "120", "90", "60", "30"}
                    Dim j As Integer
                    Dim Circle_R As Double

                    For j = 0 To 330 Step 30
                        ' j is always a multiple of 30, so j / 30 is a whole number from 0 to 11
                        ' and indexes Deg exactly.
                        DrawCircleText(e, j, CircleCenter.X - 10, CircleCenter.Y - 6, CircleR + 20, Deg(j / 30))
                    Next

                    ' Radius labels are placed straight above center at each fraction of the
                    ' radius, starting at the center itself.
                    For Circle_R = 0 To 1 Step 0.2
                        DrawYAxesText(e, CircleCenter.X, CircleCenter.Y, CircleR * Circle_R, Circle_R.ToString())
                    Next
            End Select

            ' The plot reads indexes 0 to FreqTableLength-1, so it runs only when the series holds
            ' at least that many points.
            If Chart2.Series("Caled").Points.Count >= FreqTableLength Then

                Dim SmithChartPointList As New List(Of System.Drawing.Point)
                Dim SmithChartPoint As New Point

                ' This keeps the scroll position inside the series, so the selected-point lookups
                ' below stay in range.
                If HScrollBar3.Value >= Chart2.Series("Caled").Points.Count Then
                    HScrollBar3.Value = Chart2.Series("Caled").Points.Count - 1
                End If

                Dim polarMag As Double
                Dim polarAng As Double
                ' In the "Caled" series, YValues(0) holds the magnitude and XValue holds the angle
                ' in degrees, as the conversion to radians further down assumes.
                polarMag = Chart2.Series("Caled").Points(HScrollBar3.Value).YValues(0)
                polarAng = Chart2.Series("Caled").Points(HScrollBar3.Value).XValue

                ' The red crosshair runs across the whole control through the selected point.
                Cal_RotateXY(polarMag, polarAng, CircleR, CircleCenter, SmithChartPoint)
                e.Graphics.DrawLine(Pens.Red, 0, SmithChartPoint.Y, Chart2.Size.Width, SmithChartPoint.Y)
                e.Graphics.DrawLine(Pens.Red, SmithChartPoint.X, 0, SmithChartPoint.X, Chart2.Size.Height)


                ' Draw marks
                If FreqTableLength > 1 Then
                    ' Every point is converted, but only points not flagged IsEmpty join the blue
                    ' polyline, so gaps are bridged by straight segments.
                    For ii = 0 To FreqTableLength - 1
                        polarMag = Chart2.Series("Caled").Points(ii).YValues(0)
                        polarAng = Chart2.Series("Caled").Points(ii).XValue
                        Cal_RotateXY(polarMag, polarAng, CircleR, CircleCenter, SmithChartPoint)

                        If Not Chart2.Series("Caled").Points(ii).IsEmpty Then
                            SmithChartPointList.Add(New Point(SmithChartPoint.X, SmithChartPoint.Y))
                        End If
                    Next

                    Dim myPen As Pen = New System.Drawing.Pen(Drawing.Color.FromArgb(255, 0, 0, 255), 2)
                    myPen.Alignment = Drawing2D.PenAlignment.Center
                    e.Graphics.DrawLines(myPen, SmithChartPointList.ToArray)
                    myPen.Dispose()
                Else
                    ' A single-point sweep is drawn as a 3x3 dot whose top-left corner is the
                    ' computed point.
                    polarMag = Chart2.Series("Caled").Points(0).YValues(0)
                    polarAng = Chart2.Series("Caled").Points(0).XValue
                    Cal_RotateXY(polarMag, polarAng, CircleR, CircleCenter, SmithChartPoint)
                    e.Graphics.FillEllipse(Brushes.Blue, SmithChartPoint.X, SmithChartPoint.Y, 3, 3)
                End If


                Dim TempFreq As Double
                ' The frequency table is shown unchanged as KHz, so stored frequencies are in kHz;
                ' MHz divides by 1000 and Hz multiplies by 1000.
                TempFreq = GlobalThData.FreqTable(HScrollBar3.Value).Freq


                If MHz_rdBtn.Checked = True Then

                    TempFreq = TempFreq / 1000

                    Label12.Text = "Freq:  " & TempFreq.ToString & "MHz"

                ElseIf KHz_rdBtn.Checked = True Then

                    Label12.Text = "Freq:  " & TempFreq.ToString & "KHz"

                ElseIf Hz_rdBtn.Checked = True Then

                    TempFreq = TempFreq * 1000

                    Label12.Text = "Freq:  " & TempFreq.ToString & "Hz"

                End If

                Dim CalMag As Double = Chart2.Series("Caled").Points(HScrollBar3.Value).YValues(0)
                Dim CalAng As Double = Chart2.Series("Caled").Points(HScrollBar3.Value).XValue

                ' The angle is converted from degrees to radians. z = (1+s11)/(1-s11) gives the
                ' impedance normalized to Zo; for example s11 = 0.5 at 0 degrees gives z = 1.5/0.5
                ' = 3, so R = 3*Zo and X = 0.
                Dim s11 As Complex = Complex.FromPolarCoordinates(CalMag, CalAng * Math.PI / 180)
                Dim z As Complex = (1 + s11) / (1 - s11)

                Dim JR As Double
                Dim JX As Double
                Dim JXsign As String


                Select Case Chart2DisplayOption
                    Case Chart2DisOpt.R_JX
                        JR = (Zo * z).Real
                        JX = (Zo * z).Imaginary
                        ' The sign is split from the magnitude so that the label reads, for
                        ' example, "50.00 - j25.00" instead of containing "+ j-25.00".
                        If JX < 0 Then
                            JXsign = " - j"
                        Else
                            JXsign = " + j"
                        End If
                        JX = Math.Abs(JX)


                        Label13.Text = "R + jX ="
                        Label14.Text = JR.ToString("#0.00") & JXsign & JX.ToString("#0.00")
                    Case Chart2DisOpt.S11
                        Label13.Text = "|S11| ="
                        ' Magnitudes at or above Mag_OverRange_Value show OverRangeString instead
                        ' of numbers.
                        If CalMag < Mag_OverRange_Value Then
                            Label14.Text = CalMag.ToString("#0.0000") & " , " & CalAng.ToString("#0.00") & "°"c

                        Else
                            Label14.Text = OverRangeString
                        End If

                End Select
            End If
            CharFont.Dispose()
        Catch Ex As Exception

        End Try

    End Sub


    ''' <summary>
    ''' Turns a polar value (Rad as a fraction of Circle_R, angle in degrees counterclockwise) into
    ''' a screen point. Rad is capped at 1, so larger magnitudes land on the rim. If the
    ''' Double-to-Integer assignment overflows, as it does for NaN, the coordinate falls back to the
    ''' control's width or height before the center offset is added.
    ''' </summary>
    Private Sub Cal_RotateXY(ByVal Rad As Double, ByVal AngleDeg As Double, ByVal Circle_R As Integer, ByVal Cent As Point, ByRef pos As Point)

        If Rad > 1 Then Rad = 1

        Try
            pos.X = Math.Cos(AngleDeg * Math.PI / 180) * (Rad * Circle_R)
        Catch ex As OverflowException
            pos.X = Chart2.Size.Width
        End Try

        Try
            pos.Y = Math.Sin(AngleDeg * Math.PI / 180) * (Rad * Circle_R)
        Catch ex As OverflowException
            pos.Y = Chart2.Size.Height
        End Try

        pos.X = pos.X + Cent.X
        ' Screen y grows downward, so both branches give Cent.Y minus the upward offset. Example:
        ' Rad 1, angle 90, radius 200 and center (250,250) give (250,50).
        If pos.Y < 0 Then
            pos.Y = Math.Abs(pos.Y)
            pos.Y = pos.Y + Cent.Y
        Else
            pos.Y = Cent.Y - pos.Y
        End If
    End Sub


    ''' <summary>
    ''' The text's top-left corner sits Circle_R pixels straight above the given center.
    ''' </summary>
    Private Sub DrawYAxesText(ByRef e As PaintEventArgs, ByVal CentX As Integer, ByVal CentY As Integer, ByVal Circle_R As Integer, ByVal TextVal As String)

        Dim CharFont As New Font("Arial", 10, FontStyle.Bold)
        e.Graphics.DrawString(TextVal, CharFont, Brushes.Black, CentX, CentY - Circle_R)
        CharFont.Dispose()


    End Sub

    ''' <summary>
    ''' The label's top-left corner is placed at angle Ang and radius Circle_R from the given point.
    ''' Because the sine is added to y, increasing angles go clockwise on screen.
    ''' </summary>
    Private Sub DrawCircleText(ByRef e As PaintEventArgs, ByVal Ang As Integer, ByVal CentX As Integer, ByVal CentY As Integer, ByVal Circle_R As Integer, ByVal TextVal As String)

        Dim ReVal, ImVal As Integer

        ReVal = Math.Cos(Ang * Math.PI / 180) * Circle_R
        ImVal = Math.Sin(Ang * Math.PI / 180) * Circle_R
        ReVal = ReVal + CentX
        ImVal = ImVal + CentY

        Dim CharFont As New Font("Arial", 10, FontStyle.Bold)
        e.Graphics.DrawString(TextVal, CharFont, Brushes.Black, ReVal, ImVal)
        CharFont.Dispose()
    End Sub


    ''' <summary>
    ''' Draws a spoke from the center to radius Circle_R at angle Ang, clockwise on screen; the S11
    ''' grid uses symmetric angles, so the direction does not change the result.
    ''' </summary>
    Private Sub DrawRotateLine(ByRef e As PaintEventArgs, ByVal Ang As Integer, ByVal Center As Point, ByVal Circle_R As Integer)


        Dim ReVal, ImVal As Integer

        ReVal = Math.Cos(Ang * Math.PI / 180) * Circle_R
        ImVal = Math.Sin(Ang * Math.PI / 180) * Circle_R

        ReVal = ReVal + Center.X
        ImVal = ImVal + Center.Y

        e.Graphics.DrawLine(Pens.Black, ReVal, ImVal, Center.X, Center.Y)

    End Sub

    ''' <summary>
    ''' DrawEllipse takes a bounding box, so half the size is subtracted from the center to get the
    ''' top-left corner.
    ''' </summary>
    Private Sub DrawCircleByCenter(ByRef e As PaintEventArgs, ByVal Center As Point, ByVal Size As Integer)

        Dim CornerX As Integer = Center.X - (Size / 2)
        Dim CornerY As Integer = Center.Y - (Size / 2)
        e.Graphics.DrawEllipse(Pens.Black, CornerX, CornerY, Size, Size)

    End Sub

    ''' <summary>
    ''' The last argument is passed to DrawArc as a sweep length from startAng, clockwise, not as an
    ''' end angle.
    ''' </summary>
    Private Sub DrawArcByCenter(ByRef e As PaintEventArgs, ByVal arcCenter As Point, ByVal CircleSize As Integer, ByVal startAng As Integer, ByVal stopAng As Integer)

        Dim CornerX As Integer = arcCenter.X - (CircleSize / 2)
        Dim CornerY As Integer = arcCenter.Y - (CircleSize / 2)
        e.Graphics.DrawArc(Pens.Black, CornerX, CornerY, CircleSize, CircleSize, startAng, stopAng)
    End Sub


    ''' <summary>
    ''' Uses the law of cosines in the triangle formed by the two centers and an intersection point;
    ''' the half angle at the arc's center is doubled to span both intersections. For arcR = circleR
    ''' = R with the arc centered at (R,R) from the main center, d = R*sqrt(2), cos = 0.7071, and
    ''' the result is 90. Int truncates any fraction downward.
    ''' </summary>
    Public Function CalArcAngle(ByVal circleR As Integer, ByVal circleCenter As Point, ByVal arcR As Integer, ByVal arcCenter As Point) As Integer
        Dim dx As Double
        Dim dy As Double

        dx = Math.Abs(arcCenter.X - circleCenter.X)
        dy = Math.Abs(arcCenter.Y - circleCenter.Y)

        Dim centerDistance As Double = Math.Sqrt((dx ^ 2) + (dy ^ 2))

        Dim arcAngle As Double


        ' If the circles do not intersect, the Acos argument leaves [-1, 1] and arcAngle becomes NaN.
        arcAngle = Math.Acos(((centerDistance ^ 2) + (arcR ^ 2) - (circleR ^ 2)) / (2 * centerDistance * arcR)) * 180 / Math.PI * 2

        CalArcAngle = Int(arcAngle)

    End Function

    ''' <summary>
    ''' In S11 mode, draws two 2-pixel strokes at a fixed spot in the label that together form an
    ''' angle sign after the "|S11| =" text.
    ''' </summary>
    Private Sub Label13_Paint(sender As Object, e As PaintEventArgs) Handles Label13.Paint

        If Chart2DisplayOption = Chart2DisOpt.S11 Then
            Dim ArrowPen As New Pen(Color.Black, 2)
            Dim ArrowX, ArrowY As Integer
            ArrowX = 35
            ArrowY = 24

            e.Graphics.DrawLine(ArrowPen, ArrowX + 10, ArrowY + 0, ArrowX + 0, ArrowY + 10)
            e.Graphics.DrawLine(ArrowPen, ArrowX + 0, ArrowY + 10, ArrowX + 10, ArrowY + 10)
            ArrowPen.Dispose()
        End If

    End Sub

    ''' <summary>
    ''' When called from a worker thread, marshals itself onto the UI thread through Invoke, where
    ''' InvokeRequired is false and the index is read directly.
    ''' </summary>
    Private Function CheckTabControl1SelectedIndex() As Integer

        If (Me.TabControl1.InvokeRequired) Then
            Return CInt(Me.TabControl1.Invoke(New InvokerCheckTabControl1SelectedIndex _
               (AddressOf CheckTabControl1SelectedIndex)))
        Else
            Return Me.TabControl1.SelectedIndex
        End If
    End Function



    ''' <summary>
    ''' One-shot timer: clears both LED labels and then disables itself.
    ''' </summary>
    Private Sub Timer2_Tick(sender As Object, e As EventArgs) Handles Timer2.Tick
        lblLED.BackColor = System.Drawing.Color.White
        lblLED2.BackColor = System.Drawing.Color.White
        lblLED.Text = ""
        lblLED2.Text = ""
        Timer2.Enabled = False
    End Sub

    ''' <summary>
    ''' NaN and positive infinity are written as fixed tokens; every other value, including negative
    ''' infinity, goes through ToString.
    ''' </summary>
    Private Function DoubleToString(ByVal val As Double) As String
        If Double.IsNaN(val) Then
            Return "NAN"
        ElseIf Double.IsPositiveInfinity(val) Then
            Return "INF"
        Else
            Return val.ToString()
        End If
    End Function

    ''' <summary>
    ''' Writes the current sweep as CSV. Data checks apply only on TabPage2 and TabPage3. The header
    ''' is CSV_FILE_HEADER, followed by Start, Stop, Step and Points lines, then rows of the form
    ''' "index,freq,mag,pha" with a 1-based index.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If CheckBox1.Checked Then
            CheckBox1.CheckState = CheckState.Unchecked
        End If

        Select Case TabPageIndex
            Case TabPageName.TabPage2
                If Chart1.Series("Series1").Points.Count = 0 Then
                    MsgBox(NO_DATA_RESPONSE, MsgBoxStyle.OkOnly, MSG_BOX_TITLE)
                    Exit Sub
                End If
            Case TabPageName.TabPage3
                If Chart2.Series("Caled").Points.Count = 0 Then
                    MsgBox(NO_DATA_RESPONSE, MsgBoxStyle.OkOnly, MSG_BOX_TITLE)
                    Exit Sub
                End If
        End Select


        ' The folder is created only while filePath is still the default; a folder picked earlier
        ' is used as it is.
        If filePath = defaultPath Then
            If Directory.Exists(filePath) = False Then
                Directory.CreateDirectory(filePath)
            End If
        End If

        SaveFileDialog1.InitialDirectory = filePath
        SaveFileDialog1.Filter = "csv files (*.csv)|*.csv"
        SaveFileDialog1.FilterIndex = 1
        SaveFileDialog1.RestoreDirectory = True


        If SaveFileDialog1.ShowDialog() = DialogResult.OK Then

            Try
                Dim myStream As Stream
                myStream = SaveFileDialog1.OpenFile()

                If (myStream IsNot Nothing) Then

                    Using sWriter As IO.StreamWriter = New IO.StreamWriter(myStream)
                        Dim Data2Str As String
                        Dim Data3Str As String
                        Dim i As Integer


                        sWriter.WriteLine(CSV_FILE_HEADER)

                        ' Stored frequencies are multiplied by 1000 for the file, and loading
                        ' divides them again, so a round trip keeps the stored units.
                        sWriter.WriteLine("Start," & CStr(GlobalThData.Frequency_START * 1000))
                        sWriter.WriteLine("Stop," & CStr(GlobalThData.Frequency_STOP * 1000))
                        sWriter.WriteLine("Step," & CStr(GlobalThData.Frequency_STEP * 1000))
                        sWriter.WriteLine("Points," & CStr(GlobalThData.NoOfDataPt))

                        For i = 0 To GlobalThData.NoOfDataPt - 1
                            Data2Str = DoubleToString(GlobalThData.FreqTable(i).Mag)
                            Data3Str = DoubleToString(GlobalThData.FreqTable(i).Pha)

                            sWriter.WriteLine((i + 1) & "," & CStr(GlobalThData.FreqTable(i).Freq * 1000) & "," & Data2Str & "," & Data3Str)
                        Next

                        sWriter.Close()
                        myStream.Close()
                    End Using

                    ' Remembers the folder of the saved file so that the next save or open dialog
                    ' starts there.
                    filePath = Path.GetDirectoryName(SaveFileDialog1.FileName)
                End If

            Catch Ex As IOException
                MsgBox("File access error!", MsgBoxStyle.OkOnly, MSG_BOX_TITLE)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' The model name must exactly and case-sensitively match one entry of CSV_FILE_HEADER_List.
    ''' </summary>
    Private Function IsValidModelName(str As String) As Boolean

        For Each s As String In CSV_FILE_HEADER_List
            If str = s Then
                Return True
            End If

        Next
        Return False
    End Function


    ''' <summary>
    ''' Loads a CSV in the layout that Button2_Click writes. Everything is parsed into tmpThData
    ''' first, so a rejected file leaves GlobalThData untouched.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        If CheckBox1.Checked Then
            CheckBox1.CheckState = CheckState.Unchecked
        End If

        UpdateVscrollbar_byCTRL()

        Dim myStream As Stream = Nothing

        If filePath = defaultPath Then
            If Directory.Exists(filePath) = False Then
                Directory.CreateDirectory(filePath)
            End If
        End If

        OpenFileDialog1.InitialDirectory = filePath
        OpenFileDialog1.FileName = ""
        OpenFileDialog1.Filter = "csv files (*.csv)|*.csv"
        OpenFileDialog1.FilterIndex = 1
        OpenFileDialog1.RestoreDirectory = True

        If OpenFileDialog1.ShowDialog() = DialogResult.OK Then

            Dim i As Integer

            Try

                myStream = OpenFileDialog1.OpenFile()

                If (myStream IsNot Nothing) Then

                    Dim sReader As IO.StreamReader = New IO.StreamReader(myStream)
                    Dim Str As String
                    Dim StrSplit() As String
                    Dim StrSplit2() As String
                    Dim tmpThData As Data2ThreadStruct

                    i = 0

                    StrSplit = {",", " "}
                    ' The table gets two entries more than C_Number_of_Data_Points; rows beyond
                    ' its end raise an index exception, which the Catch below reports.
                    ReDim tmpThData.FreqTable(C_Number_of_Data_Points + 1)

                    ' The model header may sit on the first or the second line, so one leading
                    ' line before it is tolerated.
                    Str = sReader.ReadLine()
                    If IsValidModelName(Str) = False Then

                        Str = sReader.ReadLine()
                        If IsValidModelName(Str) = False Then
                            ' Exit Sub leaves inside the Try, so the Finally block still closes
                            ' the stream.
                            MsgBox("Invalid data file!", MsgBoxStyle.OkOnly, MSG_BOX_TITLE)
                            Exit Sub
                        End If
                    End If

                    ' Later saves write this loaded model header, once the data is accepted.
                    Dim FileHeader As String = Str

                    Str = sReader.ReadLine()
                    ' GetValueInString returns an Integer, so "Start,1000" is stored as 1000/1000
                    ' = 1.
                    tmpThData.Frequency_START = GetValueInString(Str, 1) / 1000

                    Str = sReader.ReadLine()
                    tmpThData.Frequency_STOP = GetValueInString(Str, 1) / 1000

                    Str = sReader.ReadLine()
                    tmpThData.Frequency_STEP = GetValueInString(Str, 1) / 1000

                    Str = sReader.ReadLine()
                    tmpThData.NoOfDataPt = GetValueInString(Str, 1)

                    ' A declared count above the table limit is clamped, and the row check below
                    ' compares against the clamped count.
                    If tmpThData.NoOfDataPt > C_Number_of_Data_Points Then tmpThData.NoOfDataPt = C_Number_of_Data_Points

                    ' Rows are read until end of file, when ReadLine returns Nothing, or until the
                    ' first empty line. Fields are split on commas or spaces with empty entries
                    ' removed; field 0, the row index, is ignored.
                    While True
                        Str = sReader.ReadLine()
                        If Str IsNot Nothing And Str <> "" Then
                            StrSplit2 = Str.Split(StrSplit, StringSplitOptions.RemoveEmptyEntries)

                            ' CInt rounds a fractional frequency field before it is divided by
                            ' 1000.
                            tmpThData.FreqTable(i).Freq = CInt(StrSplit2(1)) / 1000
                            tmpThData.FreqTable(i).Mag = StringToDouble(StrSplit2(2))
                            tmpThData.FreqTable(i).Pha = StringToDouble(StrSplit2(3))

                            'amend data if current magnitude or phase achieves overload limit
                            Limit_Mag_Pha_Range(tmpThData.FreqTable(i).Mag, tmpThData.FreqTable(i).Pha)
                            tmpThData.FreqTable(i).Valid = True
                            i = i + 1

                        Else
                            Exit While
                        End If
                    End While


                    tmpThData.ChartMsg = ""
                    tmpThData.CommErrCount = 0
                    tmpThData.ThState = EnumThState.Sleep

                    ' The file is accepted only if the number of parsed rows equals the declared
                    ' count. For example, "Points,201" followed by 200 rows is rejected, and
                    ' GlobalThData keeps its previous contents.
                    If i = tmpThData.NoOfDataPt Then
                        CSV_FILE_HEADER = FileHeader
                        GlobalThData = tmpThData
                        FreqTableLength = GlobalThData.NoOfDataPt

                        UpdateChart1(GlobalThData)
                        Me.Text = SoftwareName & "   (File: " & OpenFileDialog1.FileName & ")"

                        ' The flag and the folder are updated only after the file has been
                        ' accepted.
                        csv_Reading_F = True
                        filePath = Path.GetDirectoryName(OpenFileDialog1.FileName)
                    Else
                        MsgBox("Invalid data file!", MsgBoxStyle.OkOnly, MSG_BOX_TITLE)
                    End If

                    sReader.Close()
                    myStream.Close()

                End If

            Catch Ex As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & Ex.Message)
            Finally
                ' The stream is closed again here, so it is also closed when an early exit or an
                ' exception skips the Close calls above.
                If myStream IsNot Nothing Then
                    myStream.Close()
                End If
            End Try

        End If
    End Sub

    ''' <summary>
    ''' Splits a line on commas or spaces and returns field pos as an Integer; for "Points,201" and
    ''' pos 1 it returns 201. A missing field raises an index exception, which Button3_Click's Catch
    ''' reports.
    ''' </summary>
    Private Function GetValueInString(ByVal str As String, ByVal pos As Integer) As Integer

        Dim strSplit() As String
        Dim strSplit2() As String

        strSplit = {",", " "}


        ' function is to retrievr value from "ValuePair,10"  and  the "," is delimiter

        strSplit2 = str.Split(strSplit, StringSplitOptions.RemoveEmptyEntries)

        Return strSplit2(pos)

    End Function
End Class
