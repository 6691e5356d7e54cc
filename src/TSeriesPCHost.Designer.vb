<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class TSeriesPCHost
    Inherits System.Windows.Forms.Form

    Private components As System.ComponentModel.IContainer

    Friend WithEvents Panel2 As System.Windows.Forms.Panel
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents RadioButton3 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton4 As System.Windows.Forms.RadioButton
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents MaxPointList As System.Windows.Forms.ComboBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents RadioButton1 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton2 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton5 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton6 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton7 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton8 As System.Windows.Forms.RadioButton
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents lblUnitLabel As System.Windows.Forms.Label
    Friend WithEvents lblFreqLabel As System.Windows.Forms.Label
    Friend WithEvents RadioButton9 As System.Windows.Forms.RadioButton
    Friend WithEvents RadioButton10 As System.Windows.Forms.RadioButton
    Friend WithEvents HScrollBar3 As System.Windows.Forms.HScrollBar
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Label13 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents SaveFileDialog1 As System.Windows.Forms.SaveFileDialog
    Friend WithEvents OpenFileDialog1 As System.Windows.Forms.OpenFileDialog

    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.Panel2 = New System.Windows.Forms.Panel()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.CheckBox1 = New System.Windows.Forms.CheckBox()
        Me.GroupBox2 = New System.Windows.Forms.GroupBox()
        Me.RadioButton3 = New System.Windows.Forms.RadioButton()
        Me.RadioButton4 = New System.Windows.Forms.RadioButton()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.Label6 = New System.Windows.Forms.Label()
        Me.TextBox5 = New System.Windows.Forms.TextBox()
        Me.TextBox6 = New System.Windows.Forms.TextBox()
        Me.TextBox8 = New System.Windows.Forms.TextBox()
        Me.TextBox9 = New System.Windows.Forms.TextBox()
        Me.MaxPointList = New System.Windows.Forms.ComboBox()
        Me.GroupBox3 = New System.Windows.Forms.GroupBox()
        Me.KHz_rdBtn = New System.Windows.Forms.RadioButton()
        Me.MHz_rdBtn = New System.Windows.Forms.RadioButton()
        Me.Hz_rdBtn = New System.Windows.Forms.RadioButton()
        Me.GroupBox4 = New System.Windows.Forms.GroupBox()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.FileList = New System.Windows.Forms.DomainUpDown()
        Me.btnLoadDeviceFile = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Panel4 = New System.Windows.Forms.Panel()
        Me.Label19 = New System.Windows.Forms.Label()
        Me.TextBox1 = New System.Windows.Forms.TextBox()
        Me.TabControl1 = New System.Windows.Forms.TabControl()
        Me.TabPage2 = New System.Windows.Forms.TabPage()
        Me.RadioButton1 = New System.Windows.Forms.RadioButton()
        Me.RadioButton2 = New System.Windows.Forms.RadioButton()
        Me.RadioButton5 = New System.Windows.Forms.RadioButton()
        Me.RadioButton6 = New System.Windows.Forms.RadioButton()
        Me.RadioButton7 = New System.Windows.Forms.RadioButton()
        Me.RadioButton8 = New System.Windows.Forms.RadioButton()
        Me.CheckBox3 = New System.Windows.Forms.CheckBox()
        Me.lblLoading = New System.Windows.Forms.Label()
        Me.lblLED = New System.Windows.Forms.Label()
        Me.lblUnitLabel = New System.Windows.Forms.Label()
        Me.Chart1 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.VScrollBar1 = New System.Windows.Forms.VScrollBar()
        Me.lblFreqLabel = New System.Windows.Forms.Label()
        Me.Label10 = New System.Windows.Forms.Label()
        Me.Label11 = New System.Windows.Forms.Label()
        Me.Label15 = New System.Windows.Forms.Label()
        Me.TabPage3 = New System.Windows.Forms.TabPage()
        Me.RadioButton9 = New System.Windows.Forms.RadioButton()
        Me.RadioButton10 = New System.Windows.Forms.RadioButton()
        Me.lblchart2loading = New System.Windows.Forms.Label()
        Me.lblLED2 = New System.Windows.Forms.Label()
        Me.Chart2 = New System.Windows.Forms.DataVisualization.Charting.Chart()
        Me.HScrollBar3 = New System.Windows.Forms.HScrollBar()
        Me.Label7 = New System.Windows.Forms.Label()
        Me.Label12 = New System.Windows.Forms.Label()
        Me.Label13 = New System.Windows.Forms.Label()
        Me.Label14 = New System.Windows.Forms.Label()
        Me.Button5 = New System.Windows.Forms.Button()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.SerialPort1 = New System.IO.Ports.SerialPort(Me.components)
        Me.PrintDocument1 = New System.Drawing.Printing.PrintDocument()
        Me.PrintDialog1 = New System.Windows.Forms.PrintDialog()
        Me.PrintPreviewDialog1 = New System.Windows.Forms.PrintPreviewDialog()
        Me.SaveFileDialog1 = New System.Windows.Forms.SaveFileDialog()
        Me.OpenFileDialog1 = New System.Windows.Forms.OpenFileDialog()
        Me.SuspendLayout()
        '
        'Panel2: device state, sweep settings, files and print
        '
        Me.Panel2.Location = New System.Drawing.Point(0, 0)
        Me.Panel2.Size = New System.Drawing.Size(265, 742)
        Me.Panel2.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label4, Me.CheckBox1, Me.GroupBox2, _
            Me.Label1, Me.TextBox5, Me.Label2, Me.TextBox6, Me.Label3, Me.TextBox8, Me.Label5, Me.TextBox9, _
            Me.Label6, Me.MaxPointList, Me.GroupBox3, Me.GroupBox4, Me.Button4, Me.Button1, Me.Panel4})
        Me.Label4.Location = New System.Drawing.Point(10, 10)
        Me.Label4.Size = New System.Drawing.Size(245, 40)
        Me.Label4.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        Me.CheckBox1.Appearance = System.Windows.Forms.Appearance.Button
        Me.CheckBox1.Enabled = False
        Me.CheckBox1.Location = New System.Drawing.Point(10, 55)
        Me.CheckBox1.Size = New System.Drawing.Size(245, 35)
        Me.CheckBox1.Text = "Start"
        Me.CheckBox1.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.GroupBox2.Text = "Band"
        Me.GroupBox2.Location = New System.Drawing.Point(10, 95)
        Me.GroupBox2.Size = New System.Drawing.Size(245, 50)
        Me.GroupBox2.Controls.AddRange(New System.Windows.Forms.Control() {Me.RadioButton3, Me.RadioButton4})
        Me.RadioButton3.Text = "VHF"
        Me.RadioButton3.Location = New System.Drawing.Point(15, 20)
        Me.RadioButton3.Size = New System.Drawing.Size(90, 22)
        Me.RadioButton4.Text = "UHF"
        Me.RadioButton4.Location = New System.Drawing.Point(120, 20)
        Me.RadioButton4.Size = New System.Drawing.Size(90, 22)
        Me.Label1.Text = "Start"
        Me.Label1.Location = New System.Drawing.Point(10, 153)
        Me.Label1.Size = New System.Drawing.Size(65, 20)
        Me.TextBox5.Location = New System.Drawing.Point(80, 150)
        Me.TextBox5.Size = New System.Drawing.Size(175, 22)
        Me.Label2.Text = "Stop"
        Me.Label2.Location = New System.Drawing.Point(10, 181)
        Me.Label2.Size = New System.Drawing.Size(65, 20)
        Me.TextBox6.Location = New System.Drawing.Point(80, 178)
        Me.TextBox6.Size = New System.Drawing.Size(175, 22)
        Me.Label3.Text = "Center"
        Me.Label3.Location = New System.Drawing.Point(10, 209)
        Me.Label3.Size = New System.Drawing.Size(65, 20)
        Me.TextBox8.Location = New System.Drawing.Point(80, 206)
        Me.TextBox8.Size = New System.Drawing.Size(175, 22)
        Me.Label5.Text = "Span"
        Me.Label5.Location = New System.Drawing.Point(10, 237)
        Me.Label5.Size = New System.Drawing.Size(65, 20)
        Me.TextBox9.Location = New System.Drawing.Point(80, 234)
        Me.TextBox9.Size = New System.Drawing.Size(175, 22)
        Me.Label6.Text = "Points"
        Me.Label6.Location = New System.Drawing.Point(10, 265)
        Me.Label6.Size = New System.Drawing.Size(65, 20)
        Me.MaxPointList.Location = New System.Drawing.Point(80, 262)
        Me.MaxPointList.Size = New System.Drawing.Size(175, 22)
        Me.GroupBox3.Text = "Unit"
        Me.GroupBox3.Location = New System.Drawing.Point(10, 292)
        Me.GroupBox3.Size = New System.Drawing.Size(245, 95)
        Me.GroupBox3.Controls.AddRange(New System.Windows.Forms.Control() {Me.KHz_rdBtn, Me.MHz_rdBtn, Me.Hz_rdBtn})
        Me.KHz_rdBtn.Text = "kHz"
        Me.KHz_rdBtn.Checked = True
        Me.KHz_rdBtn.Location = New System.Drawing.Point(15, 20)
        Me.KHz_rdBtn.Size = New System.Drawing.Size(90, 22)
        Me.MHz_rdBtn.Text = "MHz"
        Me.MHz_rdBtn.Location = New System.Drawing.Point(15, 43)
        Me.MHz_rdBtn.Size = New System.Drawing.Size(90, 22)
        Me.Hz_rdBtn.Text = "Hz"
        Me.Hz_rdBtn.Location = New System.Drawing.Point(15, 66)
        Me.Hz_rdBtn.Size = New System.Drawing.Size(90, 22)
        Me.GroupBox4.Text = "File"
        Me.GroupBox4.Location = New System.Drawing.Point(10, 395)
        Me.GroupBox4.Size = New System.Drawing.Size(242, 179)
        Me.GroupBox4.Controls.AddRange(New System.Windows.Forms.Control() {Me.Button2, Me.Button3, Me.FileList, Me.btnLoadDeviceFile})
        Me.Button2.Text = "Save"
        Me.Button2.Location = New System.Drawing.Point(10, 20)
        Me.Button2.Size = New System.Drawing.Size(100, 30)
        Me.Button3.Text = "Load"
        Me.Button3.Location = New System.Drawing.Point(10, 55)
        Me.Button3.Size = New System.Drawing.Size(100, 30)
        Me.FileList.Location = New System.Drawing.Point(10, 95)
        Me.FileList.Size = New System.Drawing.Size(220, 22)
        Me.btnLoadDeviceFile.Location = New System.Drawing.Point(10, 128)
        Me.btnLoadDeviceFile.Size = New System.Drawing.Size(220, 35)
        Me.Button4.Text = "Print"
        Me.Button4.Location = New System.Drawing.Point(10, 585)
        Me.Button4.Size = New System.Drawing.Size(120, 35)
        Me.Button1.Text = "Exit"
        Me.Button1.Location = New System.Drawing.Point(135, 585)
        Me.Button1.Size = New System.Drawing.Size(120, 35)
        Me.Panel4.Location = New System.Drawing.Point(10, 630)
        Me.Panel4.Size = New System.Drawing.Size(245, 100)
        Me.Panel4.Controls.AddRange(New System.Windows.Forms.Control() {Me.Label19, Me.TextBox1})
        Me.Label19.Text = "T Series Antenna Analyser"
        Me.Label19.Location = New System.Drawing.Point(5, 5)
        Me.Label19.Size = New System.Drawing.Size(235, 40)
        Me.TextBox1.Location = New System.Drawing.Point(5, 50)
        Me.TextBox1.Size = New System.Drawing.Size(235, 22)
        '
        'TabControl1: TabPage2 holds the sweep chart, TabPage3 the Smith chart
        '
        Me.TabControl1.Location = New System.Drawing.Point(270, 5)
        Me.TabControl1.Size = New System.Drawing.Size(925, 735)
        Me.TabControl1.Controls.AddRange(New System.Windows.Forms.Control() {Me.TabPage2, Me.TabPage3})
        Me.TabPage2.Text = "Chart"
        Me.TabPage2.Controls.AddRange(New System.Windows.Forms.Control() {Me.RadioButton1, Me.RadioButton2, Me.RadioButton5, _
            Me.RadioButton6, Me.RadioButton7, Me.RadioButton8, Me.CheckBox3, Me.lblLoading, Me.lblLED, Me.lblUnitLabel, _
            Me.Chart1, Me.VScrollBar1, Me.lblFreqLabel, Me.Label10, Me.Label11, Me.Label15})
        Me.RadioButton1.Text = "SWR"
        Me.RadioButton1.Location = New System.Drawing.Point(10, 8)
        Me.RadioButton1.Size = New System.Drawing.Size(65, 22)
        Me.RadioButton2.Text = "|Z|"
        Me.RadioButton2.Location = New System.Drawing.Point(80, 8)
        Me.RadioButton2.Size = New System.Drawing.Size(65, 22)
        Me.RadioButton5.Text = "R"
        Me.RadioButton5.Location = New System.Drawing.Point(150, 8)
        Me.RadioButton5.Size = New System.Drawing.Size(55, 22)
        Me.RadioButton6.Text = "X"
        Me.RadioButton6.Location = New System.Drawing.Point(210, 8)
        Me.RadioButton6.Size = New System.Drawing.Size(55, 22)
        Me.RadioButton7.Text = "Return Loss"
        Me.RadioButton7.Location = New System.Drawing.Point(270, 8)
        Me.RadioButton7.Size = New System.Drawing.Size(105, 22)
        Me.RadioButton8.Text = "Phase"
        Me.RadioButton8.Location = New System.Drawing.Point(380, 8)
        Me.RadioButton8.Size = New System.Drawing.Size(75, 22)
        Me.CheckBox3.Text = "Log"
        Me.CheckBox3.Location = New System.Drawing.Point(470, 8)
        Me.CheckBox3.Size = New System.Drawing.Size(60, 22)
        Me.lblLoading.Location = New System.Drawing.Point(680, 8)
        Me.lblLoading.Size = New System.Drawing.Size(170, 22)
        Me.lblLED.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLED.BackColor = System.Drawing.Color.White
        Me.lblLED.Location = New System.Drawing.Point(860, 8)
        Me.lblLED.Size = New System.Drawing.Size(20, 20)
        Me.lblUnitLabel.Location = New System.Drawing.Point(10, 35)
        Me.lblUnitLabel.Size = New System.Drawing.Size(100, 20)
        Me.Chart1.ChartAreas.Add(New System.Windows.Forms.DataVisualization.Charting.ChartArea("ChartArea1"))
        Me.Chart1.Series.Add("Series1")
        Me.Chart1.Location = New System.Drawing.Point(10, 55)
        Me.Chart1.Size = New System.Drawing.Size(850, 560)
        Me.VScrollBar1.Location = New System.Drawing.Point(870, 55)
        Me.VScrollBar1.Size = New System.Drawing.Size(20, 560)
        Me.lblFreqLabel.Location = New System.Drawing.Point(370, 620)
        Me.lblFreqLabel.Size = New System.Drawing.Size(200, 20)
        Me.Label10.Location = New System.Drawing.Point(10, 648)
        Me.Label10.Size = New System.Drawing.Size(260, 22)
        Me.Label11.Location = New System.Drawing.Point(280, 648)
        Me.Label11.Size = New System.Drawing.Size(260, 22)
        Me.Label15.Location = New System.Drawing.Point(550, 648)
        Me.Label15.Size = New System.Drawing.Size(260, 22)
        Me.TabPage3.Text = "Smith Chart"
        Me.TabPage3.Controls.AddRange(New System.Windows.Forms.Control() {Me.RadioButton9, Me.RadioButton10, Me.lblchart2loading, _
            Me.lblLED2, Me.Chart2, Me.HScrollBar3, Me.Label7, Me.Label12, Me.Label13, Me.Label14, Me.Button5})
        Me.RadioButton9.Text = "R + jX"
        Me.RadioButton9.Checked = True
        Me.RadioButton9.Location = New System.Drawing.Point(10, 8)
        Me.RadioButton9.Size = New System.Drawing.Size(90, 22)
        Me.RadioButton10.Text = "S11"
        Me.RadioButton10.Location = New System.Drawing.Point(110, 8)
        Me.RadioButton10.Size = New System.Drawing.Size(90, 22)
        Me.lblchart2loading.Location = New System.Drawing.Point(680, 8)
        Me.lblchart2loading.Size = New System.Drawing.Size(170, 22)
        Me.lblLED2.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.lblLED2.BackColor = System.Drawing.Color.White
        Me.lblLED2.Location = New System.Drawing.Point(860, 8)
        Me.lblLED2.Size = New System.Drawing.Size(20, 20)
        Me.Chart2.ChartAreas.Add(New System.Windows.Forms.DataVisualization.Charting.ChartArea("ChartArea1"))
        Me.Chart2.Location = New System.Drawing.Point(10, 40)
        Me.Chart2.Size = New System.Drawing.Size(600, 600)
        Me.HScrollBar3.Location = New System.Drawing.Point(10, 648)
        Me.HScrollBar3.Size = New System.Drawing.Size(600, 20)
        Me.Label7.Location = New System.Drawing.Point(625, 40)
        Me.Label7.Size = New System.Drawing.Size(250, 22)
        Me.Label12.Location = New System.Drawing.Point(625, 70)
        Me.Label12.Size = New System.Drawing.Size(280, 22)
        Me.Label13.Location = New System.Drawing.Point(625, 100)
        Me.Label13.Size = New System.Drawing.Size(80, 40)
        Me.Label14.Location = New System.Drawing.Point(710, 100)
        Me.Label14.Size = New System.Drawing.Size(200, 40)
        Me.Button5.Text = "Print"
        Me.Button5.Location = New System.Drawing.Point(625, 605)
        Me.Button5.Size = New System.Drawing.Size(120, 35)
        '
        'TSeriesPCHost
        '
        Me.ClientSize = New System.Drawing.Size(1200, 765)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.Panel2, Me.TabControl1})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Location = New System.Drawing.Point(0, 0)
        Me.Text = "PC Host"
        Me.ResumeLayout(False)
    End Sub

End Class
