Imports System.IO

''' <summary>The Smith chart, CSV save and load, and files kept in a T200's memory.</summary>
Public Class FileTests
    ''' <summary>
    ''' The GUID in "N" form makes each call's path unique, so tests never read each other's files.
    ''' </summary>
    Private Shared Function TempCsv() As String
        Return Path.Combine(Path.GetTempPath(), "FileTests-" & Guid.NewGuid().ToString("N") & ".csv")
    End Function

    ''' <summary>One T100 sweep over 140 to 150 MHz in 41 points, then sweeping stopped.</summary>
    Private Shared Sub SweepOnce(form As TSeriesPCHost)
        StartSweeping(form)
        form.MaxPointList.Text = "41"
        Raise(form.MaxPointList, "OnKeyUp", New KeyEventArgs(Keys.Enter))
        ' Stop is placed first without Enter, so the start typed with Enter is checked against it.
        form.TextBox6.Text = "150000"
        TypeAndEnter(form.TextBox5, "140000")
        ' NextSweep skips a sweep drawn with the old settings, so the data saved later covers 140
        ' to 150 MHz in 41 points.
        NextSweep(form)
        form.CheckBox1.Checked = False
    End Sub

    Private Shared Function Save(form As TSeriesPCHost, fileName As String, messages As List(Of String)) As Integer
        ' The count returned is how many dialogs were answered: the save dialog plus any message
        ' box.
        Return WithDialogs(AddressOf form.Button2.PerformClick, FileDialogAndMessages(form.SaveFileDialog1, fileName, messages))
    End Function

    Private Shared Function Load(form As TSeriesPCHost, fileName As String, messages As List(Of String)) As Integer
        Return WithDialogs(AddressOf form.Button3.PerformClick, FileDialogAndMessages(form.OpenFileDialog1, fileName, messages))
    End Function

    <Fact>
    Sub SmithChart_MarkerShowsTheAntennaAtItsFrequency()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            StartSweeping(form)
            form.TabControl1.SelectedIndex = 1
            Assert.True(WaitFor(Function() form.Chart2.Series("Caled").Points.Count > 0))
            form.CheckBox1.Checked = False
            ' Setting Value raises no Scroll event, so OnScroll is called to move the marker to
            ' point 10.
            form.HScrollBar3.Value = 10
            Raise(form.HScrollBar3, "OnScroll", New ScrollEventArgs(ScrollEventType.ThumbPosition, 10))
            Dim f As Integer = Sweep(form).FreqTable(10).Freq
            Assert.True(WaitFor(Function() form.Label12.Text = "Freq:  " & f & "KHz"), form.Label12.Text)
            Dim g As Numerics.Complex = Antenna.Gamma(f)
            ' This is the impedance from Γ with a 50 ohm reference; at 145000 kHz, Γ = (40 −
            ' 50)/(40 + 50) = −1/9 and z = 50 × (8/9)/(10/9) = 40 ohm.
            Dim z As Numerics.Complex = 50 * (1 + g) / (1 - g)
            ' Label14 reads as resistance, separator, reactance size; splitting on both separators
            ' gives the two numbers, checked to whole ohms.
            Dim parts As String() = form.Label14.Text.Split({" - j", " + j"}, StringSplitOptions.None)
            Assert.Equal(z.Real, CDbl(parts(0)), 0)
            Assert.Equal(Math.Abs(z.Imaginary), CDbl(parts(1)), 0)
            ' The four characters after the resistance are the separator, and its sign must match
            ' the reactance.
            Assert.Equal(If(z.Imaginary < 0, " - j", " + j"), form.Label14.Text.Substring(parts(0).Length, 4))

            form.RadioButton10.Checked = True
            Assert.True(WaitFor(Function() form.Label13.Text = "|S11| ="))
            ' In |S11| mode the readout is the magnitude to four decimals and the phase in degrees
            ' to two.
            Assert.Equal(g.Magnitude.ToString("#0.0000") & " , " & (g.Phase * 180 / Math.PI).ToString("#0.00") & "°", form.Label14.Text)
            form.Hz_rdBtn.Checked = True
            Assert.True(WaitFor(Function() form.Label12.Text = "Freq:  " & f * 1000 & "Hz"), form.Label12.Text)
        End Using
    End Sub

    <Fact>
    Sub SaveThenLoad_WritesTheSweepAndReadsBackTheSamePoints()
        Dim fileName As String = TempCsv()
        Dim messages As New List(Of String)
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T100")
            SweepOnce(form)
            Dim saved As TSeriesPCHost.Data2ThreadStruct = Sweep(form)
            Assert.Equal(1, Save(form, fileName, messages))
            Dim lines As String() = File.ReadAllLines(fileName)
            ' Frequencies are written in Hz; the step is (150000000 − 140000000) / (41 − 1) =
            ' 250000.
            Assert.Equal({"T100 Data", "Start,140000000", "Stop,150000000", "Step,250000", "Points,41"}, lines.Take(5))
            ' Five header lines plus 41 rows make 46, the last row being point 41 at the stop
            ' frequency.
            Assert.Equal(46, lines.Length)
            Assert.StartsWith("41,150000000,", lines(45))

            ' With the chart emptied, the 41 points counted after loading can only come from the
            ' file.
            form.Chart1.Series(0).Points.Clear()
            Assert.Equal(1, Load(form, fileName, messages))
            Assert.Empty(messages)
            Assert.EndsWith("(File: " & fileName & ")", form.Text)
            Assert.Equal(41, form.Chart1.Series(0).Points.Count)
            Dim loaded As TSeriesPCHost.Data2ThreadStruct = Sweep(form)
            For i As Integer = 0 To 40
                Assert.Equal(saved.FreqTable(i).Freq, loaded.FreqTable(i).Freq)
                Assert.Equal(saved.FreqTable(i).Mag, loaded.FreqTable(i).Mag, 9)
                Assert.Equal(saved.FreqTable(i).Pha, loaded.FreqTable(i).Pha, 9)
            Next
            ' The Smith chart tab draws the loaded points too.
            form.TabControl1.SelectedIndex = 1
            Assert.True(WaitFor(Function() form.Chart2.Series("Caled").Points.Count = 41))
        End Using
    End Sub

    <Fact>
    Sub Save_EmptyChartSaysNoData()
        Dim messages As New List(Of String)
        Using form As TSeriesPCHost = StartForm()
            ' The one dialog answered is the "No Data!" message box; the save dialog is not
            ' answered.
            Assert.Equal(1, Save(form, TempCsv(), messages))
            Assert.Equal({"No Data!"}, messages)
        End Using
    End Sub

    <Theory>
    <InlineData("T999 Data")>
    <InlineData("T100 Data")>
    Sub Load_InvalidFileSaysSoAndKeepsTheChart(header As String)
        Dim fileName As String = TempCsv()
        ' A wrong header, or fewer rows than the Points line says.
        File.WriteAllLines(fileName, {header, "Start,140000000", "Stop,150000000", "Step,5000000", "Points,3",
                                      "1,140000000,0.5,10", "2,145000000,0.1,0"})
        Dim messages As New List(Of String)
        Using form As TSeriesPCHost = StartForm()
            Dim title As String = form.Text
            ' Two answers: the open dialog and the error box; the chart stays empty and the title
            ' gains no file name.
            Assert.Equal(2, Load(form, fileName, messages))
            Assert.Equal({"Invalid data file!"}, messages)
            Assert.Equal(0, form.Chart1.Series(0).Points.Count)
            Assert.Equal(title, form.Text)
        End Using
    End Sub

    <Fact>
    Sub LoadFromT200_DrawsTheStoredFile()
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T200", "--file", "3:140000:150000:11")
            StartSweeping(form)
            form.FileList.Text = "3"
            Raise(form.FileList, "OnKeyDown", New KeyEventArgs(Keys.Return))
            Assert.EndsWith("(File No: 3)", form.Text)
            Assert.Equal(11, form.Chart1.Series(0).Points.Count)
            Dim data As TSeriesPCHost.Data2ThreadStruct = Sweep(form)
            ' Point 5 of 11 lies at 140000 + 5 × 1000 = 145000 kHz, the antenna's resonance, where
            ' |Γ| = 1/9.
            Assert.Equal(145000, data.FreqTable(5).Freq)
            Assert.Equal(Antenna.Gamma(145000).Magnitude, data.FreqTable(5).Mag, 5)
        End Using
    End Sub

    <Theory>
    <InlineData("4", "No Data!")>
    <InlineData("5", "Data Error!")>
    Sub LoadFromT200_EmptyOrBadFileSaysSo(fileNo As String, message As String)
        Dim messages As New List(Of String)
        ' File 4 is not stored and file 5 is marked bad, which gives the two messages.
        Using form As TSeriesPCHost = StartForm(), analyser As New Analyser("--model", "T200", "--bad-file", "5")
            StartSweeping(form)
            form.FileList.Text = fileNo
            ' Only the message box appears here, so exactly one dialog is answered.
            Assert.Equal(1, WithDialogs(AddressOf form.btnLoadDeviceFile.PerformClick, MessageBoxes(messages)))
            Assert.Equal({message}, messages)
        End Using
    End Sub
End Class
