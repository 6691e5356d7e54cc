Imports System.Numerics

''' <summary>Device detection, sweeping and the chart against the analyser stand-in, which each test plugs in and unplugs itself.</summary>
Public Class SweepTests
    <Fact>
    Sub DeviceDetection_ShowsPortAndEnablesStart()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            ' Label4's current text is the failure message, so a timeout shows what the label said
            ' instead.
            Assert.True(WaitFor(Function() form.Label4.Text = "Device connected to /dev/ttyUSB0"), form.Label4.Text)
            Assert.True(form.CheckBox1.Enabled)
        End Using
    End Sub

    <Fact>
    Sub StartSweeping_AsksModelAndDrawsSweepAfterSweepWithTheDip()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            ' Once sweeping has started, the label and title name the model reported by the
            ' analyser.
            Assert.Equal("T100 connected to /dev/ttyUSB0", form.Label4.Text)
            Assert.StartsWith("Contoso Instruments T100 PC Host V", form.Text)
            Assert.Equal("136000", form.TextBox5.Text)
            Assert.Equal("174000", form.TextBox6.Text)
            Dim data As TSeriesPCHost.Data2ThreadStruct = NextSweep(form)
            ' 38000 kHz at the widened 400 kHz step is 96 points, the last one at stop.
            Assert.Equal(96, form.Chart1.Series(0).Points.Count)
            ' Index 95 is 136000 + 95 × 400 = 174000, the stop frequency.
            Assert.Equal(174000, data.FreqTable(95).Freq)
            ' The first Y value of each point is copied out, so the position of the lowest SWR can
            ' be mapped back onto FreqTable; if the minimum occurs twice, Array.IndexOf gives the
            ' first.
            Dim swr As Double() = Enumerable.Range(0, 96).Select(Function(i) form.Chart1.Series(0).Points(i).YValues(0)).ToArray()
            Dim dip As Integer = Array.IndexOf(swr, swr.Min())
            Assert.InRange(data.FreqTable(dip).Freq, 144000, 146000)
            ' Light blinks for each sweep.
            Assert.True(WaitFor(Function() form.lblLED.BackColor = Color.LightGreen))
        End Using
    End Sub

    <Fact>
    Sub StopSweeping_EndsTheThread()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.CheckBox1.Checked = False
            ' SweepThread is read through GetMember and checked at once, without WaitFor, so the
            ' thread must already have ended when setting Checked to False returns.
            Assert.False(CType(GetMember(form, "SweepThread"), Threading.Thread).IsAlive)
            Assert.Equal("Start", form.CheckBox1.Text)
            ' After the points are cleared, WaitFor must fail within 2, showing that nothing is
            ' drawn once sweeping has stopped.
            form.Chart1.Series(0).Points.Clear()
            Assert.False(WaitFor(Function() form.Chart1.Series(0).Points.Count > 0, 2))
        End Using
    End Sub

    <Fact>
    Sub DeviceRemovedMidSweep_ResetsToNoDeviceAndTheNextModelStartsAfresh()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            analyser.Unplug()
            Assert.True(WaitFor(Function() form.Label4.Text = "No Device connected"), form.Label4.Text)
            Assert.False(form.CheckBox1.Checked)
            Assert.False(form.CheckBox1.Enabled)
            ' Losing the device also disables the start box again.
            Assert.False(form.TextBox5.Enabled)
            Using t200 As New Analyser("--model", "T200")
                StartSweeping(form)
                ' The point list holds the T200's 127 down to 3 once, not after the T100's.
                Assert.Equal(125, form.MaxPointList.Items.Count)
                ' The count is 127 − 3 + 1 = 125, and the first item is 127.
                Assert.Equal(127, form.MaxPointList.Items(0))
            End Using
        End Using
    End Sub

    <Fact>
    Sub Band_UhfLimitsApplyToTheNextSweep()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.RadioButton4.Checked = True
            ' Choosing RadioButton4 sets the limit boxes at once, and the following sweep starts
            ' and ends exactly on them.
            Assert.Equal("400000", form.TextBox5.Text)
            Assert.Equal("470000", form.TextBox6.Text)
            Dim data As TSeriesPCHost.Data2ThreadStruct = NextSweep(form)
            Assert.Equal(400000, data.FreqTable(0).Freq)
            Assert.Equal(470000, data.FreqTable(data.NoOfDataPt - 1).Freq)
        End Using
    End Sub

    <Fact>
    Sub StartStopEntry_RoundsToStepAndSweepsIt()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            ' TextBox6 is set without Enter; its value takes effect only when Enter is pressed in
            ' TextBox5.
            form.TextBox6.Text = "150010"
            TypeAndEnter(form.TextBox5, "140013")
            ' Both results match rounding to the nearest multiple of 25: 140013 / 25 = 5600.52
            ' becomes 5601 × 25 = 140025, and 150010 / 25 = 6000.4 becomes 150000.
            Assert.Equal("140025", form.TextBox5.Text)
            Assert.Equal("150000", form.TextBox6.Text)
            Dim data As TSeriesPCHost.Data2ThreadStruct = NextSweep(form)
            Assert.Equal(140025, data.FreqTable(0).Freq)
            Assert.Equal(150000, data.FreqTable(data.NoOfDataPt - 1).Freq)
        End Using
    End Sub

    <Fact>
    Sub CentreSpanEntry_SweepsAnOddCountAroundTheCentre()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            ' The span is set first without Enter, then the centre is entered.
            form.TextBox9.Text = "10000"
            TypeAndEnter(form.TextBox8, "145000")
            Dim data As TSeriesPCHost.Data2ThreadStruct = NextSweep(form)
            ' 101 points over 10000 gives a step of 100; the odd count puts index 50 exactly on
            ' the centre, since 140000 + 50 × 100 = 145000.
            Assert.Equal(101, data.NoOfDataPt)
            Assert.Equal(145000, data.FreqTable(50).Freq)
            Assert.Equal(140000, data.FreqTable(0).Freq)
            Assert.Equal(150000, data.FreqTable(100).Freq)
        End Using
    End Sub

    <Fact>
    Sub Units_BoxesAndReadoutFollowTheUnit()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.MHz_rdBtn.Checked = True
            ' Switching units rescales the kHz values: 136000 becomes "136" and the span 38000
            ' becomes "38".
            Assert.Equal("136", form.TextBox5.Text)
            Assert.Equal("38", form.TextBox9.Text)
            ' The mouse is placed at the pixel for X value 1, the first point, so the readout
            ' shows the start frequency in MHz.
            Raise(form.Chart1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, CInt(form.Chart1.ChartAreas(0).AxisX.ValueToPixelPosition(1)), 100, 0))
            Assert.True(WaitFor(Function() form.Label10.Text = "Freq:  136MHz"), form.Label10.Text)
            form.Hz_rdBtn.Checked = True
            ' In Hz, 174000 kHz × 1000 gives "174000000".
            Assert.Equal("174000000", form.TextBox6.Text)
        End Using
    End Sub

    <Fact>
    Sub PointCount_NextSweepHasThatManyPoints()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.MaxPointList.Text = "51"
            ' The typed count takes effect only through a key-up of Enter, and it then sets both
            ' the sweep size and the number of chart points.
            Raise(form.MaxPointList, "OnKeyUp", New KeyEventArgs(Keys.Enter))
            Assert.Equal(51, NextSweep(form).NoOfDataPt)
            Assert.Equal(51, form.Chart1.Series(0).Points.Count)
        End Using
    End Sub

    <Fact>
    Sub ChartDisplay_EachOptionShowsTheAntennasValues()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            ' Sweeping is stopped so that point 10 stays from the one sweep that Sweep returns
            ' while the display option changes.
            form.CheckBox1.Checked = False
            Dim data As TSeriesPCHost.Data2ThreadStruct = Sweep(form)
            Dim f As Double = data.FreqTable(10).Freq
            Dim g As Complex = Antenna.Gamma(f)
            ' The impedance is derived from the reflection coefficient with a 50 Ω reference, Z =
            ' 50(1 + Γ)/(1 − Γ).
            Dim z As Complex = 50 * (1 + g) / (1 - g)
            ' Each case gives a button, its unit label and the value expected at point 10; for
            ' example, |Γ| = 0.2 gives an SWR of 1.5 and 20·log10(0.2) ≈ −13.98 dB, and
            ' RadioButton5 must show 40 Ω whatever Γ is.
            Dim cases = {(form.RadioButton1, "SWR", (1 + g.Magnitude) / (1 - g.Magnitude)),
                         (form.RadioButton2, "Ohm", z.Magnitude),
                         (form.RadioButton5, "Ohm", 40.0),
                         (form.RadioButton6, "Ohm", z.Imaginary),
                         (form.RadioButton7, "dB", 20 * Math.Log10(g.Magnitude)),
                         (form.RadioButton8, "Degree", g.Phase * 180 / Math.PI)}
            For Each c In cases
                c.Item1.Checked = True
                Assert.Equal(c.Item2, form.lblUnitLabel.Text)
                ' The precision argument 1 compares the values rounded to one decimal place.
                Assert.Equal(c.Item3, form.Chart1.Series(0).Points(10).YValues(0), 1)
            Next
        End Using
    End Sub

    <Fact>
    Sub ChartScale_ManualRowsLogAndBackToAuto()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.CheckBox1.Checked = False
            Dim axis = form.Chart1.ChartAreas(0).AxisY
            form.CheckBox3.Checked = False
            ' With CheckBox3 unchecked, scroll value 2 gives a linear axis from 0 to 10; with it
            ' checked, value 3 gives a logarithmic axis whose maximum is 10.
            form.VScrollBar1.Value = 2
            Assert.Equal(0, axis.Minimum)
            Assert.Equal(10, axis.Maximum)
            Assert.False(axis.IsLogarithmic)
            form.CheckBox3.Checked = True
            form.VScrollBar1.Value = 3
            Assert.True(axis.IsLogarithmic)
            Assert.Equal(10, axis.Maximum)
            ' Clicking the checked display button again goes back to auto scale.
            Raise(form.RadioButton1, "OnMouseClick", New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
            ' A NaN Maximum is the chart axis's automatic setting.
            Assert.True(Double.IsNaN(axis.Maximum))
        End Using
    End Sub

    <Fact>
    Sub ChartReadout_MouseShowsFrequencyAndValue()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.CheckBox1.Checked = False
            Dim data As TSeriesPCHost.Data2ThreadStruct = Sweep(form)
            ' X value 21 is read back as FreqTable(20), so the chart's X values run one above the
            ' table index.
            Dim x As Integer = CInt(form.Chart1.ChartAreas(0).AxisX.ValueToPixelPosition(21))
            Raise(form.Chart1, "OnMouseMove", New MouseEventArgs(MouseButtons.None, 0, x, 100, 0))
            Assert.True(WaitFor(Function() form.Label10.Text = "Freq:  " & data.FreqTable(20).Freq & "KHz"), form.Label10.Text)
            Dim g As Double = Antenna.Gamma(data.FreqTable(20).Freq).Magnitude
            ' The readout uses the "#0.00" format, so |Γ| = 0.2 shows as "SWR = 1.50".
            Assert.Equal("SWR = " & ((1 + g) / (1 - g)).ToString("#0.00"), form.Label11.Text)
        End Using
    End Sub

    <Fact>
    Sub T200_Has127PointsOneKHzStepAndItsFileList()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T200")
            StartSweeping(form)
            Assert.Equal(127, Sweep(form).NoOfDataPt)
            ' For a T200, GroupBox2 is hidden and the device file list and its load button are
            ' shown instead.
            Assert.False(form.GroupBox2.Visible)
            Assert.True(form.FileList.Visible)
            Assert.Equal("Load from T200", form.btnLoadDeviceFile.Text)
            TypeAndEnter(form.TextBox5, "14001")
            ' Unlike the T100 entry above, which rounded to 25, 14001 is kept unchanged.
            Assert.Equal("14001", form.TextBox5.Text)
        End Using
    End Sub
End Class
