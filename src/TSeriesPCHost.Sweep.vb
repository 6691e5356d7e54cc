' Handles the sweep settings and runs the serial sweep of the TSeriesPCHost form. Frequency text
' entered as start/stop or center/span is range-checked and snapped to the step grid, then stored
' in kHz in Band(b_index). FillFreqTable builds the point table from it, and UpdateFrequencyBoxes
' writes the stored values back in the selected unit. StartThread copies the band's frequencies
' and table into Data2Thread and starts ThreadTask, a loop of states that resets the device, sends
' the sweep limits, reads one magnitude/phase pair per valid point and passes the result to
' UpdateChart1. Handlers that rebuild the table call StopThread first and StartThread afterwards,
' because the running thread works only on the copy taken at start.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading
Imports System.Deployment.Application
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Runtime.InteropServices
Imports System.Numerics.Complex

Partial Public Class TSeriesPCHost
    Inherits System.Windows.Forms.Form


    ''' <summary>
    ''' Log scale is stored per display option in Chart1DispOptRange, so the box changes only the
    ''' quantity shown now. The vertical scrollbar is then rebuilt and refreshed for the new scale.
    ''' Exceptions from these steps are caught and discarded.
    ''' </summary>
    Private Sub CheckBox3_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox3.CheckedChanged
        Try

            Chart1DispOptRange(Chart1DisplayOption).Islog = CheckBox3.Checked
            InitVscrollbar()
            Update_VScrollBar1()
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Both buttons share this handler, and it also fires for the button being unchecked; Select
    ''' Case True picks whichever one is now checked.
    ''' </summary>
    Private Sub RadioButton3_4_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton3.CheckedChanged, RadioButton4.CheckedChanged
        Select Case True
            Case RadioButton3.Checked
                b_index = band_index.band_VHF
            Case RadioButton4.Checked
                b_index = band_index.band_UHF
        End Select

        ' The boxes are loaded from the new band first, so the re-entry below reads that band's
        ' stored values rather than the previous band's text.
        UpdateFrequencyBoxes()
        ' The band's lowest step becomes the grid that Adj2StepFreq and FillFreqTable snap to; the
        ' half step is the rounding threshold.
        StepUnit = Band(b_index).Frequency_STEP_Lower_Limit
        HalfStepUnit = StepUnit / 2.0#


        If CheckBox1.Checked Then StopThread()
        ' The stored values are applied again in the form they were last entered, which rebuilds
        ' the table for the new band's step.
        If Band(b_index).FreqInputType = Freq_IPType.StartStop Then
            TB5_6_ChkEnterKey()
        Else
            TB8_9_ChkEnterKey()
        End If
        If CheckBox1.Checked Then StartThread()

    End Sub

    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        ' Only Enter (character 13) commits the entry; other keys just edit the text.
        If Asc(e.KeyChar) <> 13 Then Exit Sub
        If CheckBox1.Checked Then StopThread()
        TB5_6_ChkEnterKey()
        If CheckBox1.Checked Then StartThread()
    End Sub

    Private Sub TextBox6_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox6.KeyPress
        If Asc(e.KeyChar) <> 13 Then Exit Sub

        If CheckBox1.Checked Then StopThread()
        TB5_6_ChkEnterKey()
        If CheckBox1.Checked Then StartThread()

    End Sub

    Private Sub TextBox8_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox8.KeyPress
        If Asc(e.KeyChar) <> 13 Then Exit Sub

        If CheckBox1.Checked Then StopThread()
        TB8_9_ChkEnterKey()
        If CheckBox1.Checked Then StartThread()

    End Sub

    Private Sub TextBox9_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox9.KeyPress
        If Asc(e.KeyChar) <> 13 Then Exit Sub
        If CheckBox1.Checked Then StopThread()
        TB8_9_ChkEnterKey()
        If CheckBox1.Checked Then StartThread()

    End Sub
    ''' <summary>
    ''' Applies start/stop entry. Both bounds must be non-empty, numeric and inside the band limits,
    ''' and start must not exceed stop after snapping. If any check fails, nothing is stored, and
    ''' the final UpdateFrequencyBoxes overwrites the text with the stored values. Example with a
    ''' StepUnit of 5: 144.003 MHz becomes 144003 kHz, and 144003 Mod 5 = 3 ≥ 2.5 rounds it to
    ''' 144005.
    ''' </summary>
    Private Sub TB5_6_ChkEnterKey()
        Dim StartFreq As Double
        Dim StopFreq As Double
        Dim CenterFreq As Double
        Dim SpanFreq As Double

        ' Runs first so that Number_of_Data_Points matches the list box before FillFreqTable uses
        ' it.
        UpdateMaxPointList()

        If (TextBox5.Text <> "") And (TextBox6.Text <> "") Then
            If IsNumeric(TextBox5.Text) And IsNumeric(TextBox6.Text) Then
                StartFreq = CDbl(TextBox5.Text)
                StopFreq = CDbl(TextBox6.Text)
                If MHz_rdBtn.Checked = True Then
                    StartFreq = StartFreq * 1000 ' convert to kHz
                    StopFreq = StopFreq * 1000 ' convert to kHz
                End If
                If ChkFreqValid(StartFreq) And ChkFreqValid(StopFreq) Then
                    StartFreq = Adj2StepFreq(StartFreq)
                    StopFreq = Adj2StepFreq(StopFreq)
                    ' Equal bounds are allowed: the span is 0 and FillFreqTable produces a table
                    ' of one point.
                    If StartFreq <= StopFreq Then
                        CenterFreq = (StopFreq + StartFreq) / 2.0#
                        SpanFreq = StopFreq - StartFreq
                        FillFreqTable(StartFreq, StopFreq)
                        InitHscrollbar3()
                        Band(b_index).Frequency_START = StartFreq
                        Band(b_index).Frequency_STOP = StopFreq
                        Band(b_index).Frequency_CENTER = CenterFreq
                        Band(b_index).Frequency_SPAN = SpanFreq
                        Band(b_index).FreqInputType = Freq_IPType.StartStop
                    End If
                End If
            End If
        End If
        UpdateFrequencyBoxes()
    End Sub
    ''' <summary>
    ''' Applies center/span entry, but only when the center, span or point-count text differs from
    ''' what was recorded at the end of the last call. Start and stop are Integer, so a half span
    ''' that is not whole is rounded on assignment to the nearest even value (center 100, span 5
    ''' gives 97.5 → 98 and 102.5 → 102).
    ''' </summary>
    Private Sub TB8_9_ChkEnterKey()
        Dim StartFreq As Integer
        Dim StopFreq As Integer
        Dim CenterFreq As Double
        Dim SpanFreq As Double

        UpdateMaxPointList()

        If (TextBox8.Text <> LastCenter_Value) Or (TextBox9.Text <> LastSpan_Value) Or _
            (MaxPointList.Text <> LastMaxPoint_Value) Then

            If (TextBox8.Text <> "") And (TextBox9.Text <> "") Then
                If IsNumeric(TextBox8.Text) And IsNumeric(TextBox9.Text) Then
                    CenterFreq = CDbl(TextBox8.Text)
                    SpanFreq = CDbl(TextBox9.Text)
                    If MHz_rdBtn.Checked = True Then
                        CenterFreq = CenterFreq * 1000
                        SpanFreq = SpanFreq * 1000
                    End If
                    ' A negative span is rejected. Only the center is checked against the band
                    ' limits, because AdjSpanFreq then trims the span to fit around it.
                    If SpanFreq >= 0 Then
                        If ChkFreqValid(CenterFreq) Then
                            CenterFreq = Adj2StepFreq(CenterFreq)
                            SpanFreq = AdjSpanFreq(SpanFreq, CenterFreq)
                            StartFreq = CenterFreq - SpanFreq / 2.0#
                            StopFreq = CenterFreq + SpanFreq / 2.0#
                            FillFreqTable2(StartFreq, StopFreq, SpanFreq, CenterFreq)
                            InitHscrollbar3()
                            Band(b_index).Frequency_START = StartFreq
                            Band(b_index).Frequency_STOP = StopFreq
                            Band(b_index).Frequency_CENTER = CenterFreq
                            Band(b_index).Frequency_SPAN = SpanFreq
                            Band(b_index).FreqInputType = Freq_IPType.Center

                        End If
                    End If
                End If
            End If
        End If
        UpdateFrequencyBoxes()
        ' Recorded after UpdateFrequencyBoxes, so these hold the text as redisplayed. Pressing
        ' Enter again on unchanged boxes skips recalculation.
        LastCenter_Value = TextBox8.Text
        LastSpan_Value = TextBox9.Text
        LastMaxPoint_Value = MaxPointList.Text
    End Sub
    Private Sub MHz_rdBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MHz_rdBtn.CheckedChanged
        ' CheckedChanged also fires on the button being cleared; the test makes the boxes redraw
        ' once. Only the display unit changes, and the stored kHz values are untouched.
        If MHz_rdBtn.Checked = True Then
            UpdateFrequencyBoxes()
        End If
    End Sub

    Private Sub KHz_rdBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles KHz_rdBtn.CheckedChanged
        If KHz_rdBtn.Checked = True Then
            UpdateFrequencyBoxes()
        End If
    End Sub

    Private Sub Hz_rdBtn_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Hz_rdBtn.CheckedChanged
        If Hz_rdBtn.Checked = True Then
            UpdateFrequencyBoxes()
        End If
    End Sub

    ''' <summary>
    ''' With manual scaling, clearing and then setting Checked raises CheckedChanged a second time
    ''' with Checked True. A click on the option already selected therefore reapplies its scrollbar
    ''' and series.
    ''' </summary>
    Private Sub RadioButton1_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton1.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton1.Checked = False
            RadioButton1.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Same forced re-selection as for RadioButton1.
    ''' </summary>
    Private Sub RadioButton2_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton2.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton2.Checked = False
            RadioButton2.Checked = True
        End If
    End Sub

    Private Sub RadioButton5_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton5.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton5.Checked = False
            RadioButton5.Checked = True
        End If
    End Sub

    Private Sub RadioButton6_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton6.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton6.Checked = False
            RadioButton6.Checked = True
        End If
    End Sub

    Private Sub RadioButton7_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton7.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton7.Checked = False
            RadioButton7.Checked = True
        End If
    End Sub

    Private Sub RadioButton8_MouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles RadioButton8.MouseClick
        If Chart1ScaleStruct.IsAutoScale = False Then
            RadioButton8.Checked = False
            RadioButton8.Checked = True
        End If
    End Sub

    ''' <summary>
    ''' Each display-option handler sets the quantity and its unit label, then updates the scrollbar
    ''' before redrawing the series so the series uses the new range.
    ''' </summary>
    Private Sub RadioButton1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton1.CheckedChanged
        If RadioButton1.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.SWR
            lblUnitLabel.Text = "SWR"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub

    Private Sub RadioButton2_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton2.CheckedChanged
        If RadioButton2.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.IMPEDANCE
            lblUnitLabel.Text = "Ohm"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub

    Private Sub RadioButton5_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton5.CheckedChanged
        If RadioButton5.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.RESISTANCE
            lblUnitLabel.Text = "Ohm"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub

    Private Sub RadioButton6_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton6.CheckedChanged
        If RadioButton6.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.REACTANCE
            lblUnitLabel.Text = "Ohm"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub
    Private Sub RadioButton7_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton7.CheckedChanged
        If RadioButton7.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.RETURN_LOSS
            lblUnitLabel.Text = "dB"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub

    Private Sub RadioButton8_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton8.CheckedChanged
        If RadioButton8.Checked = True Then
            Chart1DisplayOption = Chart1DisOpt.PHASE_ANGLE
            lblUnitLabel.Text = "Degree"
            UpdateVscrollbar_byCTRL()
            Update_Chart1_Series_byControl()
        End If
    End Sub

    ''' <summary>
    ''' Chart2 reads Chart2DisplayOption while painting, so invalidating it is enough to switch
    ''' views.
    ''' </summary>
    Private Sub RadioButton9_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton9.CheckedChanged
        If RadioButton9.Checked = True Then
            Chart2DisplayOption = Chart2DisOpt.R_JX
            Chart2.Invalidate()
        End If
    End Sub

    Private Sub RadioButton10_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles RadioButton10.CheckedChanged
        If RadioButton10.Checked = True Then
            Chart2DisplayOption = Chart2DisOpt.S11
            Chart2.Invalidate()
        End If
    End Sub

    Private Sub MaxPointList_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MaxPointList.KeyUp
        ' The arrow keys are included because they change the selected count without Enter.
        If e.KeyCode = Keys.Enter Or e.KeyCode = Keys.Down Or e.KeyCode = Keys.Up Then
            UpdateMaxPointList()
            If CheckBox1.Checked Then StopThread()
            ' The band is re-entered in its last input form so the table is rebuilt for the new
            ' point count.
            If Band(b_index).FreqInputType = Freq_IPType.StartStop Then
                TB5_6_ChkEnterKey()
            Else
                TB8_9_ChkEnterKey()
            End If
            If CheckBox1.Checked Then StartThread()
        End If
    End Sub
    ''' <summary>
    ''' Returns True only for non-empty text that IsNumeric accepts; the default of True is
    ''' overwritten on either failure.
    ''' </summary>
    Private Function ChkValidInput(ByVal txt As String) As Boolean
        ChkValidInput = True
        If txt = "" Then
            ChkValidInput = False
            Exit Function
        End If

        If Not IsNumeric(txt) Then
            ChkValidInput = False
            Exit Function
        End If

    End Function
    ''' <summary>
    ''' Accepts a count from 3 to C_Number_of_Data_Points and returns True only when that count
    ''' differs from the current one. Invalid, out-of-range or unchanged text is replaced by the
    ''' current count. The minimum of 3 keeps the divisor Number_of_Data_Points - 1 in FillFreqTable
    ''' above zero.
    ''' </summary>
    Private Function UpdateMaxPointList() As Boolean
        Dim i, num As Integer
        UpdateMaxPointList = False
        If ChkValidInput(MaxPointList.Text) = True Then
            num = CInt(MaxPointList.Text)
            If num >= 3 And num <= C_Number_of_Data_Points Then
                If Number_of_Data_Points <> num Then
                    Number_of_Data_Points = num
                    ' Selects the list entry equal to the new count, if there is one, so the list
                    ' and the typed text agree.
                    For i = 0 To MaxPointList.Items.Count - 1
                        If MaxPointList.Items(i) = num Then
                            MaxPointList.SelectedIndex = i
                            Exit For
                        End If
                    Next i
                    UpdateMaxPointList = True
                    Exit Function
                End If
            End If
        End If
        MaxPointList.Text = Number_of_Data_Points.ToString
        Exit Function
    End Function

    ''' <summary>
    ''' Starts the sweep from a snapshot of the current band. csv_Reading_F is cleared so
    ''' UpdateFrequencyBoxes invalidates the charts again. The state is set to Initial, so the
    ''' thread opens the port and resets the device before its first sweep.
    ''' </summary>
    Private Sub StartThread()
        Dim i As Integer
        csv_Reading_F = False
        Me.Text = SoftwareName

        lblLoading.Text = "Loading....."
        lblchart2loading.Text = "Loading....."
        ThState = EnumThState.Initial

        SweepThread = New Thread(AddressOf ThreadTask)
        SweepThread.IsBackground = True
        Data2Thread.Frequency_START = Band(b_index).Frequency_START
        Data2Thread.Frequency_STOP = Band(b_index).Frequency_STOP
        Data2Thread.Frequency_STEP = Band(b_index).Frequency_STEP
        Data2Thread.ThState = ThState
        Data2Thread.NoOfDataPt = FreqTableLength
        Data2Thread.ChartMsg = "Loading....."
        Data2Thread.CommErrCount = 0
        ' Only Freq and Valid for the first FreqTableLength points are copied; the thread fills
        ' Mag and Pha itself.
        For i = 0 To FreqTableLength - 1
            Data2Thread.FreqTable(i).Freq = Band(b_index).FreqTable(i).Freq
            Data2Thread.FreqTable(i).Valid = Band(b_index).FreqTable(i).Valid
        Next i
        ' Cleared just before Start; StopThread sets it to end the loop.
        endThread = False
        SweepThread.Start(Data2Thread)

    End Sub


    ''' <summary>
    ''' Maps the device tokens "NAN" and "INF" to Double values. Any other text goes through CDbl,
    ''' which throws on non-numeric text; inside ThreadTask that exception sets ErrCount to 200.
    ''' </summary>
    Private Function StringToDouble(ByVal Str As String) As Double
        If Str = "NAN" Then
            StringToDouble = Double.NaN
        ElseIf Str = "INF" Then
            StringToDouble = Double.PositiveInfinity
        Else
            StringToDouble = CDbl(Str)
        End If
    End Function
    ''' <summary>
    ''' Runs as a loop of states until endThread is set. Initial opens and configures the port,
    ''' sends "D" and moves to InitialSweep. InitialSweep sends start, stop and step, each of which
    ''' must be echoed back, then reads one "mag,pha" line per valid point. UpdateChart hands the
    ''' result to UpdateChart1, then returns to InitialSweep after a clean sweep or to Initial after
    ''' any error.
    ''' </summary>
    Private Sub ThreadTask(ByVal ThData As Data2ThreadStruct)
        Dim i, ErrCount, NumDataPts As Integer
        Dim DataStr() As String

        Dim next_Cycle_F As Boolean

        Dim CycleRepeat As Integer
        Dim tempStr As String
        Try

            next_Cycle_F = True
            ' Begins in the state StartThread set, which is Initial.
            CycleRepeat = ThData.ThState
            NumDataPts = ThData.NoOfDataPt
            ErrCount = 0

            Do
                incoming = ""
                tempStr = ""
                Select Case CycleRepeat
                    Case EnumThState.Sleep

                    Case EnumThState.Initial
                        With SerialPort1
                            ' The port is opened only if it is closed and both port-name values
                            ' are non-empty; open failures are caught, and the state stays Initial
                            ' so the next pass tries again.
                            If .IsOpen = False And (DeviceDetectObj.DevicePort <> "") And serialport <> "" Then
                                Try
                                    .PortName = DeviceDetectObj.DevicePort
                                    .BaudRate = 115200
                                    .Parity = Parity.None
                                    .DataBits = 8
                                    .StopBits = StopBits.One
                                    .Handshake = Handshake.None
                                    .ReadTimeout = 1000
                                    .Open()
                                Catch ioE As IO.IOException
                                Catch others As Exception
                                End Try

                            End If
                        End With

                        ' The buffers are cleared and the reset is sent, followed by a 300 ms
                        ' pause before the first command.
                        If SerialPort1.IsOpen = True Then
                            With SerialPort1
                                Try
                                    .DiscardOutBuffer()
                                    .DiscardInBuffer()
                                    .DtrEnable = True
                                    .RtsEnable = True
                                    .Write("D") 'RESET
                                    Thread.Sleep(300)
                                Catch ex As Exception
                                End Try
                            End With

                            ThData.ChartMsg = "Loading....."
                            ErrCount = 0
                            CycleRepeat = EnumThState.InitialSweep
                        End If


                    Case EnumThState.InitialSweep

                        If SerialPort1.IsOpen Then
                            With SerialPort1
                                Try
                                    ' Values are sent zero-padded to six digits, but the echo is
                                    ' compared with the unpadded number: sending 001800 expects
                                    ' "1800" back.
                                    .Write("m" & ThData.Frequency_START.ToString("000000"))
                                    ' Exit Select leaves the state so the end-of-loop check on
                                    ' endThread can stop the thread in the middle of a sweep.
                                    If endThread Then Exit Select
                                    incoming = .ReadLine
                                    incoming = incoming.Trim()
                                    If incoming <> ThData.Frequency_START.ToString Then
                                        ErrCount += 1
                                    Else
                                        .Write(ThData.Frequency_STOP.ToString("000000"))
                                        If endThread Then Exit Select
                                        incoming = .ReadLine
                                        incoming = incoming.Trim()
                                        If incoming <> ThData.Frequency_STOP.ToString Then
                                            ErrCount += 1
                                        Else
                                            .Write(ThData.Frequency_STEP.ToString("000000"))
                                            If endThread Then Exit Select
                                            incoming = .ReadLine
                                            incoming = incoming.Trim()
                                            ' A step of 0 needs no matching echo.
                                            If (incoming <> ThData.Frequency_STEP.ToString) And (ThData.Frequency_STEP <> 0) Then
                                                ErrCount += 1
                                            Else
                                                For i = 0 To NumDataPts - 1
                                                    If endThread Then Exit Select
                                                    ' Invalid points get no "n" request, and their Mag
                                                    ' and Pha keep whatever the copy held before.
                                                    If ThData.FreqTable(i).Valid = False Then Continue For
                                                    .Write("n")

                                                    tempStr = .ReadLine
                                                    ' A reply with no comma makes DataStr(1) out of
                                                    ' range; the exception is caught below and sets
                                                    ' ErrCount to 200.
                                                    DataStr = tempStr.Split(",")
                                                    DataStr(0) = DataStr(0).Trim()
                                                    DataStr(1) = DataStr(1).Trim()
                                                    ThData.FreqTable(i).Mag = StringToDouble(DataStr(0))
                                                    ThData.FreqTable(i).Pha = StringToDouble(DataStr(1))

                                                    Limit_Mag_Pha_Range(ThData.FreqTable(i).Mag, ThData.FreqTable(i).Pha)

                                                    If IsNumeric(ThData.FreqTable(i).Mag) = False Or IsNumeric(ThData.FreqTable(i).Pha) = False Then
                                                        ErrCount += 1
                                                        Exit For
                                                    End If
                                                Next i
                                            End If
                                        End If
                                    End If
                                    ' Cleared even after an echo mismatch; the error branch below
                                    ' then sets "   Wait".
                                    ThData.ChartMsg = ""

                                Catch ex As Exception
                                    ' Any exception, including a read that exceeds the 1 s
                                    ' ReadTimeout, marks the whole sweep as failed.
                                    ErrCount = 200
                                End Try

                            End With
                            ' On any error every point is zeroed, so a partial sweep is never
                            ' charted.
                            If ErrCount <> 0 Then
                                For i = 0 To NumDataPts - 1
                                    ThData.FreqTable(i).Mag = 0.0#
                                    ThData.FreqTable(i).Pha = 0.0#
                                Next i
                                ThData.ChartMsg = "   Wait"
                            End If
                            CycleRepeat = EnumThState.UpdateChart
                        Else
                            CycleRepeat = EnumThState.Initial

                        End If

                    Case EnumThState.UpdateChart
                        ' The error count travels to UpdateChart1 inside ThData and is then reset
                        ' for the next sweep.
                        ThData.CommErrCount = ErrCount
                        UpdateChart1(ThData)
                        ErrCount = 0
                        ' After an error the device is reset again through Initial before the next
                        ' sweep.
                        If ThData.CommErrCount = 0 Then
                            CycleRepeat = EnumThState.InitialSweep
                        Else
                            CycleRepeat = EnumThState.Initial
                        End If
                End Select
                ' Checked once per state pass, in addition to the checks inside the point loop.
                If endThread = True Then
                    next_Cycle_F = False
                End If


            Loop While next_Cycle_F
            ' The thread closes and disposes the port itself when it leaves the loop.
            Try
                SerialPort1.Close()
                SerialPort1.Dispose()
            Catch ex As Exception

            End Try
            Exit Sub
        Catch ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Stops the sweep and leaves the device reset. The thread gets 3 s to see endThread before it
    ''' is aborted; an error from Join, such as when no thread exists yet, is caught. The port is
    ''' then closed and, if a device port is known, reopened just long enough to send "D" and closed
    ''' again.
    ''' </summary>
    Private Sub StopThread()
        Timer2.Enabled = False
        endThread = True
        Try
            ' Join returns False if the thread has not ended within 3000 ms.
            If SweepThread.Join(3000) = False Then
                SweepThread.Abort()
            End If

        Catch ex As Exception
        End Try
        ' The loading labels and both LED labels are cleared, whether or not the thread ended on
        ' its own.
        lblLoading.Text = ""
        lblchart2loading.Text = ""
        lblLED.BackColor = Color.White
        lblLED2.BackColor = Color.White
        Try
            SerialPort1.Close()
            SerialPort1.Dispose()
        Catch ex As Exception

        End Try
        If DeviceDetectObj.DevicePort <> "" Then
            With SerialPort1
                Try
                    .PortName = DeviceDetectObj.DevicePort
                    .BaudRate = 115200
                    .Parity = Parity.None
                    .DataBits = 8
                    .StopBits = StopBits.One
                    .Handshake = Handshake.None
                    .ReadTimeout = 1000
                    .Open()
                Catch ex As Exception

                End Try
                Try
                    .DiscardOutBuffer()
                    .DtrEnable = True
                    .RtsEnable = True
                    .Write("D") 'RESET
                    SerialPort1.Close()
                    SerialPort1.Dispose()
                Catch ex As Exception
                End Try
            End With
        End If
    End Sub

    ''' <summary>
    ''' Values are stored in kHz. MHz divides by 1000 and Hz multiplies by 1000, so 145000 kHz shows
    ''' as "145" or "145000000".
    ''' </summary>
    Private Sub UpdateFrequencyBoxes()
        Select Case True
            Case KHz_rdBtn.Checked
                TextBox5.Text = Band(b_index).Frequency_START
                TextBox6.Text = Band(b_index).Frequency_STOP
                TextBox8.Text = Band(b_index).Frequency_CENTER
                TextBox9.Text = Band(b_index).Frequency_SPAN
            Case MHz_rdBtn.Checked
                TextBox5.Text = Band(b_index).Frequency_START / 1000.0#
                TextBox6.Text = Band(b_index).Frequency_STOP / 1000.0#
                TextBox8.Text = Band(b_index).Frequency_CENTER / 1000.0#
                TextBox9.Text = Band(b_index).Frequency_SPAN / 1000.0#
            Case Hz_rdBtn.Checked
                TextBox5.Text = Band(b_index).Frequency_START * 1000
                TextBox6.Text = Band(b_index).Frequency_STOP * 1000
                TextBox8.Text = Band(b_index).Frequency_CENTER * 1000
                TextBox9.Text = Band(b_index).Frequency_SPAN * 1000
        End Select
        ' The chart on the active tab is redrawn, except while csv_Reading_F is set.
        If csv_Reading_F = False Then
            Select Case TabPageIndex
                Case TabPageName.TabPage2
                    Chart1.Invalidate()
                Case TabPageName.TabPage3
                    Chart2.Invalidate()
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Both band limits are inclusive.
    ''' </summary>
    Private Function ChkFreqValid(ByVal ipval As Double) As Boolean
        ChkFreqValid = False
        If ipval >= Band(b_index).Frequency_Lower_Limit And _
            ipval <= Band(b_index).Frequency_Upper_Limit Then
            ChkFreqValid = True
        End If
    End Function

    ''' <summary>
    ''' Runs to C_Number_of_Data_Points inclusive, so the table holds C_Number_of_Data_Points + 1
    ''' entries. FreqTableClear2 does the same but keeps each Freq.
    ''' </summary>
    Private Sub FreqTableClear()
        Dim i As Integer
        For i = 0 To C_Number_of_Data_Points
            Band(b_index).FreqTable(i).Freq = 0
            Band(b_index).FreqTable(i).Mag = 0.0#
            Band(b_index).FreqTable(i).Pha = 0.0#
            Band(b_index).FreqTable(i).Valid = False
        Next i
    End Sub
    Private Sub FreqTableClear2()
        Dim i As Integer
        For i = 0 To C_Number_of_Data_Points
            Band(b_index).FreqTable(i).Mag = 0.0#
            Band(b_index).FreqTable(i).Pha = 0.0#
            Band(b_index).FreqTable(i).Valid = False
        Next i
    End Sub

    ''' <summary>
    ''' Fills the table with points startVal + i·StepVal·StepUnit and sets the band step and
    ''' FreqTableLength. The point that reaches or passes stop is clamped to stop and ends the
    ''' table. Example with a StepUnit of 5 and 101 points, from 144000 to 145250: 250 steps give
    ''' StepVal = ceil(250/100) = 3, a 15 kHz step. Index 84 would be 145260, so it becomes 145250,
    ''' and the table has 85 points.
    ''' </summary>
    Private Sub FillFreqTable(ByVal startVal As Double, ByVal stopval As Double)
        Dim i, StepFreqVal As Integer
        Dim FoundStopVal_F As Boolean
        FreqTableClear()
        Dim NumDataPt As Integer
        ' NumDataPt is the number of StepUnit steps between start and stop. N points cover N - 1
        ' steps, so from N steps on the step is widened. Example: 200 steps of 5 kHz and 101
        ' points gives StepVal = ceil(200/100) = 2, a 10 kHz step.
        NumDataPt = CInt((stopval - startVal) \ StepUnit)

        ' Fewer grid steps than requested points means every grid step gets its own point.
        If NumDataPt < Number_of_Data_Points Then
            StepVal = 1
        Else
            StepVal = Math.Ceiling(NumDataPt / (Number_of_Data_Points - 1))
        End If

        ' StepVal is a field, not a local, so the chosen multiplier stays visible after this call.
        Band(b_index).Frequency_STEP = StepVal * StepUnit

        FreqTableLength = Number_of_Data_Points
        i = 0
        FoundStopVal_F = False
        StepFreqVal = 0
        For i = 0 To Number_of_Data_Points - 1
            StepFreqVal = CInt(startVal + i * StepVal * StepUnit)
            If StepFreqVal >= stopval Then
                StepFreqVal = CInt(stopval)
                FreqTableLength = i + 1
                FoundStopVal_F = True
            End If
            ' Points outside the band limits are kept in the table but marked invalid, so the
            ' sweep skips them.
            If StepFreqVal > Band(b_index).Frequency_Upper_Limit Or StepFreqVal < Band(b_index).Frequency_Lower_Limit Then
                Band(b_index).FreqTable(i).Valid = False
            Else
                Band(b_index).FreqTable(i).Valid = True
            End If
            Band(b_index).FreqTable(i).Freq = StepFreqVal

            If FoundStopVal_F = True Then Exit For

        Next i

    End Sub
    ''' <summary>
    ''' Rounds to the nearest multiple of StepUnit, with halves going up. With a step of 5, 144002
    ''' becomes 144000 and 144003 becomes 144005.
    ''' </summary>
    Private Function Adj2StepFreq(ByVal AdjVal As Double) As Integer
        Dim rv As Double
        rv = AdjVal Mod StepUnit
        AdjVal = AdjVal - rv
        If rv >= HalfStepUnit Then
            AdjVal += StepUnit
        End If
        Return CInt(AdjVal)
    End Function

    ''' <summary>
    ''' Caps the span at twice the distance from the center to the nearer band limit, so center ±
    ''' span/2 stays inside the band, and then snaps it to the step. Example with limits
    ''' 144000–148000 and center 147000: the upper limit is nearer at 1000, so a span of 5000
    ''' becomes 2000.
    ''' </summary>
    Private Function AdjSpanFreq(ByVal spanval As Double, ByVal CenterVal As Double) As Integer
        Dim maxSpan As Integer
        If (Band(b_index).Frequency_Upper_Limit - CenterVal) > (CenterVal - Band(b_index).Frequency_Lower_Limit) Then
            maxSpan = CInt((CenterVal - Band(b_index).Frequency_Lower_Limit) * 2)
        Else
            maxSpan = CInt((Band(b_index).Frequency_Upper_Limit - CenterVal) * 2)
        End If
        If spanval > maxSpan Then
            spanval = maxSpan
        End If
        AdjSpanFreq = Adj2StepFreq(spanval)
    End Function

End Class
