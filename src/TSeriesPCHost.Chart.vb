' Plots measurement sweeps on two charts and shows a live cursor readout. FillFreqTable2 lays out
' an odd-length, evenly stepped frequency table centered on a chosen frequency and marks points
' outside the band limits invalid. UpdateChart1 accepts a Data2ThreadStruct from any thread, moves
' it onto the UI thread, and keeps it in GlobalThData. It then draws either Chart1, where each
' point's reflection coefficient is converted to the selected quantity, or Chart2, a
' phase-versus-magnitude plot. Mouse moves only record the position and invalidate Chart1; the
' PostPaint handler then maps that position to a point and fills the labels from GlobalThData.
Imports System.IO.Ports
Imports System.Threading
Imports System.Numerics
Imports System.Windows.Forms.DataVisualization.Charting

Partial Public Class TSeriesPCHost
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Manual SWR log-scale rows, picked by VScrollBar1.Value - 1. Column 0 is the axis minimum,
    ''' column 1 the maximum and column 3 the minor grid interval. For example, scroll value 1 gives
    ''' 1 to 100 with minor lines every 1, and value 5 gives 1 to 3 every 0.2.
    ''' </summary>
    Public SWR_Log_ScaleValue_List(,) As Double = {{1, 100, 2, 1}, {1, 20, 2, 1}, {1, 10, 1, 1}, {1, 5, 1, 0.5}, {1, 3, 1, 0.2}}
    ''' <summary>
    ''' Per-display-option scale settings, indexed by Chart1DisplayOption: the Islog flag and a
    ''' ScaleList laid out like SWR_Log_ScaleValue_List.
    ''' </summary>
    Private Chart1DispOptRange(5) As Chart1ScaleStruct
    ''' <summary>
    ''' When set, entering either chart tab redraws from GlobalThData.
    ''' </summary>
    Private csv_Reading_F As Boolean
    ''' <summary>
    ''' Requested point count; FillFreqTable2 rounds it down to an odd number so the table has a
    ''' center point.
    ''' </summary>
    Private Number_of_Data_Points As Integer
    ''' <summary>
    ''' Last mouse position over Chart1, recorded on move and consumed in PostPaint.
    ''' </summary>
    Private Chart1MouseX As Integer
    Private Chart1MouseY As Integer
    Private Chart1_x_val As Integer
    ''' <summary>
    ''' Most recent data set, shared by the cursor readout, the tab-enter redraws and
    ''' Update_Chart1_Series_byControl.
    ''' </summary>
    Private GlobalThData As Data2ThreadStruct
    ''' <summary>
    ''' Reference impedance in ohms, used to turn normalized impedance into R, X and |Z|.
    ''' </summary>
    Public Const Zo As Integer = 50
    Private Chart1DisplayOption As Chart1DisOpt
    ''' <summary>
    ''' Frequency quantum: step sizes are computed as whole multiples of it.
    ''' </summary>
    Private StepUnit As Double
    Private TabPageIndex As TabPageName
    Private FreqTable() As FreqTableStruct
    Private FreqTableLength As Integer
    Private XAxisInterval As Integer
    Public Band(1) As Band_Structure
    Public b_index As band_index

    Friend WithEvents TabControl1 As System.Windows.Forms.TabControl
    Friend WithEvents TabPage2 As System.Windows.Forms.TabPage
    Friend WithEvents Chart1 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents TabPage3 As System.Windows.Forms.TabPage
    Friend WithEvents Label11 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents lblLoading As System.Windows.Forms.Label
    Friend WithEvents lblLED As System.Windows.Forms.Label
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents Chart2 As System.Windows.Forms.DataVisualization.Charting.Chart
    Friend WithEvents lblchart2loading As System.Windows.Forms.Label
    Friend WithEvents lblLED2 As System.Windows.Forms.Label
    Friend WithEvents KHz_rdBtn As System.Windows.Forms.RadioButton
    Friend WithEvents Hz_rdBtn As System.Windows.Forms.RadioButton
    Friend WithEvents MHz_rdBtn As System.Windows.Forms.RadioButton
    Friend WithEvents Label15 As System.Windows.Forms.Label
    Friend WithEvents VScrollBar1 As System.Windows.Forms.VScrollBar

    ''' <summary>
    ''' Builds the frequency table as an odd number h of points spaced FreqStepSize*StepUnit apart
    ''' and centered on centerval. It returns the first and last valid frequencies in startval and
    ''' stopval, and the adjusted span in spanval. Example with span 1000, StepUnit 1 and 100
    ''' points: N becomes 99, 1000\99 = 10 with remainder 10, so the step rounds up to 11. Then h =
    ''' 1000\11 = 90, made odd gives 91, span becomes 990, and the table runs from center-495 to
    ''' center+495.
    ''' </summary>
    Private Sub FillFreqTable2(ByRef startval As Double, ByRef stopval As Double, ByRef spanval As Double, ByVal centerval As Double)
        FreqTableClear()
        Dim h, FreqVal As Double, idx As Integer, FreqStepSize As Double
        Dim N As Integer = Number_of_Data_Points
        ' An even N drops by one (100 becomes 99); an odd N is unchanged.
        N = N - (N - 1) Mod 2
        ' The backslash is integer division, so the step is floored here and rounded up below,
        ' keeping h points no wider than the requested span.
        FreqStepSize = (spanval \ StepUnit) \ N
        If (spanval \ StepUnit) Mod N <> 0 Then
            FreqStepSize += 1
        End If
        Band(b_index).Frequency_STEP = FreqStepSize * StepUnit
        ' A zero step would divide by zero, so a single point is used instead.
        If FreqStepSize <> 0 Then
            h = spanval \ (FreqStepSize * StepUnit)
        Else
            h = 1
        End If
        ' Forces h odd so that index h\2 lands exactly on centerval.
        h = h + (h - 1) Mod 2
        spanval = FreqStepSize * StepUnit * (h - 1)
        For idx = 0 To h - 1
            FreqVal = centerval + (idx - (h \ 2)) * FreqStepSize * StepUnit
            ' Points beyond the band's limits stay in the table but are flagged invalid; the
            ' charts draw them as empty points.
            If (FreqVal > Band(b_index).Frequency_Upper_Limit) Or (FreqVal < Band(b_index).Frequency_Lower_Limit) Then
                Band(b_index).FreqTable(idx).Valid = False
            Else
                Band(b_index).FreqTable(idx).Valid = True
            End If
            Band(b_index).FreqTable(idx).Freq = FreqVal
        Next idx
        ' Scans forward for the first valid entry to report the start frequency.
        For idx = 0 To N
            If Band(b_index).FreqTable(idx).Valid Then
                Exit For
            End If
        Next idx
        startval = Band(b_index).FreqTable(idx).Freq
        ' Scans backward for the last valid entry to report the stop frequency.
        For idx = h - 1 To 0 Step -1
            If Band(b_index).FreqTable(idx).Valid Then
                Exit For
            End If
        Next idx
        stopval = Band(b_index).FreqTable(idx).Freq
        FreqTableLength = h
    End Sub
    ''' <summary>
    ''' Records the selected tab so that UpdateChart1 routes data to this tab's chart, then redraws
    ''' from the stored data if csv_Reading_F is set.
    ''' </summary>
    Private Sub TabPage2_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPage2.Enter
        TabPageIndex = TabControl1.SelectedIndex
        lblLoading.Text = ""
        If csv_Reading_F = True Then
            UpdateChart1(GlobalThData)
        End If
    End Sub
    ''' <summary>
    ''' Same as TabPage2_Enter for the Chart2 tab.
    ''' </summary>
    Private Sub TabPage3_Enter(ByVal sender As Object, ByVal e As System.EventArgs) Handles TabPage3.Enter
        TabPageIndex = TabControl1.SelectedIndex
        lblchart2loading.Text = ""
        If csv_Reading_F = True Then
            UpdateChart1(GlobalThData)
        End If
    End Sub
    ''' <summary>
    ''' Stores the position and repaints only when it changed and data exists; the readout itself is
    ''' refreshed in Chart1_PostPaint.
    ''' </summary>
    Private Sub Chart1_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles Chart1.MouseMove
        If Chart1.Series(0).Points.Count > 0 Then
            If (Chart1MouseX <> e.X) Or (Chart1MouseY <> e.Y) Then
                Chart1MouseX = e.X : Chart1MouseY = e.Y
                Chart1.Invalidate()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Moves both cursors to the data point under the mouse and fills the frequency and value
    ''' labels. x_val is the 1-based X position, because points added with AddY sit at X = 1..count,
    ''' so index x_val - 1 selects the point.
    ''' </summary>
    Private Sub Update_Chart1_Info(ByVal eX As Integer, ByVal eY As Integer, ByVal x_val As Integer)
        If Chart1.Series(0).Points.Count > 0 Then
            Dim y_val As Double, yloc As New Point(eX, eY)
            If x_val < 1 Then x_val = 1 Else If x_val > Chart1.Series("Series1").Points.Count Then x_val = Chart1.Series("Series1").Points.Count
            Chart1.ChartAreas(0).CursorX.SetCursorPosition(x_val)
            y_val = Chart1.Series("Series1").Points(x_val - 1).YValues(0)  'get y value at x bin of mouse's location
            Dim yPos As Double = Chart1.ChartAreas(0).AxisY.ValueToPixelPosition(y_val)
            ' A non-finite pixel position cannot be placed, so the readout is left unchanged.
            If Double.IsInfinity(yPos) Or Not IsNumeric(yPos) Or Double.IsNaN(yPos) Then
                Exit Sub
            End If
            Try
                ' Clamps to the Int32 range so CInt cannot overflow on an extreme axis value.
                If yPos < -2147483648 Then yPos = -2147483648 Else If yPos > 2147483647 Then yPos = 2147483647
                yloc.Y = CInt(yPos)
                Chart1.ChartAreas(0).CursorY.SetCursorPixelPosition(yloc, True)
            Catch exc As Exception
            End Try
            ' The stored frequency is treated as kHz: MHz divides by 1000 and Hz multiplies by
            ' 1000, so 14070 shows as 14.07MHz.
            Dim HValue As Double = GlobalThData.FreqTable(x_val - 1).Freq
            Select Case True
                Case MHz_rdBtn.Checked
                    HValue = HValue / 1000.0
                    Label10.Text = "Freq:  " & HValue.ToString & "MHz"
                Case KHz_rdBtn.Checked
                    Label10.Text = "Freq:  " & HValue.ToString & "KHz"
                Case Hz_rdBtn.Checked
                    HValue = HValue * 1000.0
                    Label10.Text = "Freq:  " & HValue.ToString & "Hz"
            End Select
            Label15.Text = ""
            Select Case Chart1DisplayOption
                ' SWR and |Z| show the plotted Y value, so a value clipped by AddPoint2Series
                ' reads as the clip value. The other modes recompute from raw magnitude and phase.
                Case Chart1DisOpt.SWR
                    Label11.Text = "SWR = " & Chart1.Series("Series1").Points(x_val - 1).YValues(0).ToString("#0.00")
                Case Chart1DisOpt.IMPEDANCE
                    Label11.Text = "|Z| = " & Chart1.Series("Series1").Points(x_val - 1).YValues(0).ToString("#0.00") & " Ω"
                Case Chart1DisOpt.RESISTANCE
                    Show_R_n_X(x_val)
                Case Chart1DisOpt.REACTANCE
                    Show_R_n_X(x_val)
                Case Chart1DisOpt.RETURN_LOSS
                    Show_RL_n_Pha(x_val)
                Case Chart1DisOpt.PHASE_ANGLE
                    Show_RL_n_Pha(x_val)
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Converts the stored reflection coefficient (magnitude, phase in degrees) into impedance with
    ''' z = (1+s11)/(1-s11) scaled by Zo. For example, magnitude 0 gives R = 50 and X = 0, and
    ''' magnitude 1/3 at 0° gives z = 2, so R = 100.
    ''' </summary>
    Private Sub Show_R_n_X(ByVal x_val As Integer)
        Dim xr As Double = GlobalThData.FreqTable(x_val - 1).Mag, theta As Double = GlobalThData.FreqTable(x_val - 1).Pha, r, x As Double
        Dim s11 As Complex = Complex.FromPolarCoordinates(xr, theta * Math.PI / 180.0)
        Dim z As Complex = (1 + s11) / (1 - s11)
        r = (Zo * z).Real
        x = (Zo * z).Imaginary
        Label11.Text = "R = " & r.ToString("#0.00") & " Ω"
        Label15.Text = "X = " & x.ToString("#0.00") & " Ω"
    End Sub
    ''' <summary>
    ''' Return loss is 20·log10 of the magnitude, so 0.1 gives -20 dB. A magnitude of zero or less
    ''' has no logarithm, so the value is left blank.
    ''' </summary>
    Private Sub Show_RL_n_Pha(ByVal x_val As Integer)
        Dim xr As Double = GlobalThData.FreqTable(x_val - 1).Mag
        If xr > 0 Then
            xr = Math.Log10(xr) * 20
            Label11.Text = "RL = " & xr.ToString("#0.00") & " dB"
        Else
            Label11.Text = "RL = "
        End If
        Label15.Text = "PHASE = " & GlobalThData.FreqTable(x_val - 1).Pha.ToString("#0.00") & "°"

    End Sub
    ''' <summary>
    ''' Entry point for new data from any thread. Off the UI thread it re-invokes itself through
    ''' Invoke, so every chart access below runs on the UI thread.
    ''' </summary>
    Private Sub UpdateChart1(ByVal ThData2 As Data2ThreadStruct)
        If Me.InvokeRequired Then
            Invoke(New InvokerUpdateChart1(AddressOf UpdateChart1), ThData2)
        Else
            ' Kept for the cursor readout, tab switches and control-driven redraws.
            GlobalThData = ThData2
            Select Case TabPageIndex
                Case TabPageName.TabPage2
                    lblLoading.Text = ThData2.ChartMsg
                    Update_Chart1_Series(ThData2, True)
                Case TabPageName.TabPage3
                    Dim Ndp As Integer = ThData2.NoOfDataPt
                    Try
                        lblchart2loading.Text = ThData2.ChartMsg
                        ' Cleared before the error check, so a data set with communication errors
                        ' leaves Chart2 empty and the LED white.
                        Chart2.Series("Caled").Points.Clear()

                        If ThData2.CommErrCount <> 0 Then
                            lblLED2.BackColor = Color.White
                            Exit Sub
                        Else
                            lblLED2.BackColor = Color.LightGreen
                            Timer2.Interval = 200 : Timer2.Enabled = True
                        End If
                        Dim xMag, xPha As Double
                        ' Exactly one point is added per index, so Points(idx) always addresses
                        ' the point just added; an invalid entry gets an empty placeholder to keep
                        ' that alignment.
                        For idx = 0 To Ndp - 1
                            If ThData2.FreqTable(idx).Valid Then
                                xMag = ThData2.FreqTable(idx).Mag
                                xPha = ThData2.FreqTable(idx).Pha
                                ' Chart2 plots phase on X against magnitude on Y.
                                Chart2.Series("Caled").Points.AddXY(xPha, xMag)
                            Else
                                Chart2.Series("Caled").Points.AddY(0)
                                Chart2.Series("Caled").Points(idx).IsEmpty = True
                            End If
                        Next idx
                    Catch ex As Exception
                    End Try
            End Select
        End If
    End Sub
    ''' <summary>
    ''' Redraws the stored data set without touching the LED. It is skipped while Chart1 is empty,
    ''' so nothing is drawn before the first data arrives.
    ''' </summary>
    Private Sub Update_Chart1_Series_byControl()
        If Chart1.Series(0).Points.Count > 0 Then
            Update_Chart1_Series(GlobalThData, False)
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds Chart1: it resets the axes, sets the Y scale from auto or manual settings, then
    ''' converts each valid point to the selected quantity. RefreshLED_En chooses whether a clean
    ''' read turns the LED green.
    ''' </summary>
    Private Sub Update_Chart1_Series(ByVal ThData2 As Data2ThreadStruct, ByVal RefreshLED_En As Boolean)
        Try
            Dim Ndp As Integer = ThData2.NoOfDataPt
            ' Integer assignment rounds the quotient, so 99 points give 24.75, rounded to 25, and
            ' an X label appears at indices 0, 25, 50 and 75. Very small counts round to 0 and are
            ' forced to 1, avoiding a Mod by zero later.
            XAxisInterval = Ndp / 4
            If XAxisInterval = 0 Then XAxisInterval = 1
            Chart1.Series("Series1").Points.Clear()
            Chart1.ChartAreas(0).AxisX.CustomLabels.Clear()
            Chart1.ChartAreas(0).AxisX.MajorGrid.Interval = XAxisInterval
            ' Offset 1 lines the grid up with the point positions, which start at X = 1.
            Chart1.ChartAreas(0).AxisX.MajorGrid.IntervalOffset = 1
            Chart1.ChartAreas(0).AxisX.MajorTickMark.Interval = XAxisInterval
            Chart1.ChartAreas(0).AxisX.MajorTickMark.IntervalOffset = 1
            Chart1.Series("Series1").MarkerStyle = MarkerStyle.Cross
            Chart1.ChartAreas(0).AxisY.CustomLabels.Clear()
            Chart1.ChartAreas(0).AxisY.IsLogarithmic = False
            Chart1.ChartAreas(0).CursorY.Interval = 0.01
            If ThData2.CommErrCount <> 0 Then
                lblLED.BackColor = Color.White
                Exit Sub
            Else
                If RefreshLED_En Then
                    lblLED.BackColor = Color.LightGreen
                    Timer2.Interval = 200 : Timer2.Enabled = True
                End If
            End If
            ' In auto scale, return loss gets a fixed -50 to 10 dB axis with a label every 10 dB,
            ' seven labels in all. Every other option sets NaN to let the chart pick its own
            ' range.
            If Chart1ScaleStruct.IsAutoScale Then
                If Chart1DisplayOption = Chart1DisOpt.RETURN_LOSS Then
                    Chart1.ChartAreas(0).AxisY.Maximum = 10
                    Chart1.ChartAreas(0).AxisY.MajorGrid.Interval = 10
                    Chart1.ChartAreas(0).AxisY.MajorTickMark.Interval = 10
                    Chart1.ChartAreas(0).AxisY.Minimum = -50
                    With Chart1.ChartAreas(0)
                        For tt = .AxisY.Minimum To .AxisY.Maximum Step .AxisY.MajorGrid.Interval
                            .AxisY.CustomLabels.Add(New CustomLabel(tt - 0.5, tt + 0.5, tt.ToString, 0, LabelMarkStyle.None))
                        Next tt
                    End With
                Else
                    Chart1.ChartAreas(0).AxisY.Maximum = Double.NaN
                    Chart1.ChartAreas(0).AxisY.Minimum = Double.NaN
                    Chart1.ChartAreas(0).AxisY.MajorGrid.Interval = Double.NaN
                    Chart1.ChartAreas(0).AxisY.MajorTickMark.Interval = Double.NaN
                    Chart1.ChartAreas(0).AxisY.CustomLabels.Clear()
                    Chart1.ChartAreas(0).AxisY.IsLogarithmic = Chart1DispOptRange(Chart1DisplayOption).Islog
                    If (Chart1DisplayOption = Chart1DisOpt.SWR) And Chart1DispOptRange(Chart1DisplayOption).Islog Then
                        Chart1.ChartAreas(0).AxisY.MinorGrid.Enabled = True
                        Chart1.ChartAreas(0).AxisY.MinorGrid.Interval = 1
                    Else
                        Chart1.ChartAreas(0).AxisY.MinorGrid.Enabled = False
                    End If

                End If
            Else
                ' Manual scale takes row VScrollBar1.Value - 1 of the option's scale table; column
                ' 0 is the minimum and column 1 the maximum.
                Try
                    Chart1.ChartAreas(0).AxisY.IsLogarithmic = Chart1DispOptRange(Chart1DisplayOption).Islog
                    If (Chart1DisplayOption = Chart1DisOpt.SWR) And Chart1DispOptRange(Chart1DisOpt.SWR).Islog Then
                        Chart1.ChartAreas(0).AxisY.Minimum = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 0)
                        Chart1.ChartAreas(0).AxisY.Maximum = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 1)
                    Else
                        Chart1.ChartAreas(0).AxisY.Minimum = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 0)
                        Chart1.ChartAreas(0).AxisY.Maximum = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 1)
                    End If
                    Chart1.ChartAreas(0).AxisY.CustomLabels.Clear()
                    If Not Chart1.ChartAreas(0).AxisY.IsLogarithmic Then
                        ' Linear SWR always starts at 0, whatever the table row says.
                        If Chart1DisplayOption = Chart1DisOpt.SWR Then Chart1.ChartAreas(0).AxisY.Minimum = 0
                        ' Splits the range into Chart1_YGrid equal steps and puts a custom label
                        ' on each step.
                        Dim YStep As Double = (Chart1.ChartAreas(0).AxisY.Maximum - Chart1.ChartAreas(0).AxisY.Minimum) / Chart1_YGrid
                        Chart1.ChartAreas(0).AxisY.MajorGrid.Interval = YStep
                        Chart1.ChartAreas(0).AxisY.MajorTickMark.Interval = YStep : Chart1.ChartAreas(0).AxisY.MinorGrid.Enabled = False
                        With Chart1.ChartAreas(0)
                            For tt = .AxisY.Minimum To .AxisY.Maximum Step YStep
                                .AxisY.CustomLabels.Add(New CustomLabel(tt - 0.5, tt + 0.5, tt.ToString("0.#"), 0, LabelMarkStyle.None))
                            Next tt
                        End With
                    Else
                        ' Log axes drop the custom labels and use the table's column 3 as the
                        ' minor grid interval.
                        Chart1.ChartAreas(0).AxisY.MajorGrid.Interval = Double.NaN
                        Chart1.ChartAreas(0).AxisY.MajorTickMark.Interval = Double.NaN
                        Chart1.ChartAreas(0).AxisY.CustomLabels.Clear()
                        Chart1.ChartAreas(0).AxisY.MinorGrid.Enabled = True

                        If (Chart1DisplayOption = Chart1DisOpt.SWR) And Chart1DispOptRange(Chart1DisOpt.SWR).Islog Then
                            Chart1.ChartAreas(0).AxisY.MinorGrid.Interval = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 3)
                        Else
                            Chart1.ChartAreas(0).AxisY.MinorGrid.Interval = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 3)
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
            Dim xMag, xPha As Double, s11 As Complex, z As Complex
            ' As with Chart2, each index adds exactly one point, placeholder or value, so
            ' Points(idx) refers to the current point.
            For idx = 0 To Ndp - 1
                If ThData2.FreqTable(idx).Valid Then
                    xMag = ThData2.FreqTable(idx).Mag
                    xPha = ThData2.FreqTable(idx).Pha
                    s11 = Complex.FromPolarCoordinates(xMag, xPha * Math.PI / 180.0)
                    z = (1 + s11) / (1 - s11)
                    Select Case Chart1DisplayOption
                        Case Chart1DisOpt.RETURN_LOSS
                            If xMag <= 0 Then Exit Sub
                            xMag = Math.Log10(xMag) * 20
                            AddPoint2Series(xMag, idx)
                        Case Chart1DisOpt.PHASE_ANGLE
                            AddPoint2Series(xPha, idx)
                        Case Chart1DisOpt.REACTANCE
                            Dim x As Double = (Zo * z).Imaginary
                            AddPoint2Series(x, idx)
                        Case Chart1DisOpt.RESISTANCE
                            Dim r As Double = (Zo * z).Real
                            AddPoint2Series(r, idx)
                        Case Chart1DisOpt.IMPEDANCE
                            Dim absZ As Double = Complex.Abs(Zo * z)
                            AddPoint2Series(absZ, idx)
                        Case Chart1DisOpt.SWR
                            ' SWR from |Γ|: 0.5 gives 3. At |Γ| = 1 the division gives infinity,
                            ' which AddPoint2Series turns into an empty point. Math.Abs keeps the
                            ' result positive when |Γ| > 1.
                            Dim swr As Double = (1 + Complex.Abs(s11)) / (1 - Complex.Abs(s11))
                            swr = Math.Abs(swr)
                            AddPoint2Series(swr, idx)
                    End Select
                Else
                    Chart1.Series("Series1").Points.AddY(0)
                    Chart1.Series("Series1").Points(idx).IsEmpty = True
                End If
                ' Labels the X axis every XAxisInterval points, spanning idx+0.5 to idx+1.5 so
                ' each label centers on the point at X = idx+1.
                If idx Mod XAxisInterval = 0 Then
                    Chart1.ChartAreas(0).AxisX.CustomLabels.Add(New CustomLabel(idx + 0.5, idx + 1.5, ThData2.FreqTable(idx).Freq.ToString("#.###"), 0, LabelMarkStyle.None))
                End If
            Next idx
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Adds one point to Series1. Infinity or NaN becomes an empty placeholder. In manual scale,
    ''' values above the first scale row's maximum are clipped to that maximum, so they plot at the
    ''' top of the range instead of off the chart.
    ''' </summary>
    Private Sub AddPoint2Series(ByVal Y As Double, ByVal pointIndex As Integer)
        Try
            If Double.IsInfinity(Y) Or Not IsNumeric(Y) Or Double.IsNaN(Y) Then
                Chart1.Series("Series1").Points.AddY(0)
                Chart1.Series("Series1").Points(pointIndex).IsEmpty = True

            Else
                If ((Y > Chart1DispOptRange(Chart1DisplayOption).ScaleList(0, 1))) And (Chart1ScaleStruct.IsAutoScale = False) Then
                    Y = Chart1DispOptRange(Chart1DisplayOption).ScaleList(0, 1)
                    Chart1.Series("Series1").Points.AddY(Y)
                Else
                    Chart1.Series("Series1").Points.AddY(Y)
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Turns the last mouse X pixel into an axis value, rounded to a whole point index by the
    ''' Integer assignment, and refreshes the readout. Any exception is discarded so painting
    ''' continues.
    ''' </summary>
    Private Sub Chart1_PostPaint(ByVal sender As Object, ByVal e As System.Windows.Forms.DataVisualization.Charting.ChartPaintEventArgs) Handles Chart1.PostPaint
        Try
            Chart1_x_val = Chart1.ChartAreas(0).AxisX.PixelPositionToValue(Chart1MouseX)
            Update_Chart1_Info(Chart1MouseX, Chart1MouseY, Chart1_x_val)
        Catch ex As Exception
        End Try
    End Sub
End Class
