' Hosts a sweep analyser on a Windows Form: it finds the instrument on a USB serial port,
' identifies its model, and sets up the frequency bands, charts and controls for it. At load it
' fills per-model tables, chart settings and Chart1's Y-scale rows, and registers five mode
' handlers with DeviceDetectObj. Every 200 ms, Timer1 looks up the port name in the registry,
' keeps it only if the port is present now, and then calls DeviceDetectObj.Update. Identification
' runs on ScanThread: ScanDeviceTask sends "V" and matches the reply against ModelList. ScanDevice
' waits for that thread to end, then reconfigures limits, bands and point lists when the model
' changes. Once the Running checkbox is ticked, DeviceFound starts the sweep thread, and the
' vertical scroll bar picks Chart1's Y range from the scale rows.
Imports System.Threading
Imports System.Math
Imports System.Drawing.Printing
Imports System.IO
Imports System.Windows.Forms.DataVisualization.Charting
Imports System.Threading.Thread

Partial Public Class TSeriesPCHost
    Inherits System.Windows.Forms.Form

    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents Panel4 As System.Windows.Forms.Panel
    Friend WithEvents Label19 As System.Windows.Forms.Label
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents PrintDocument1 As System.Drawing.Printing.PrintDocument
    Friend WithEvents PrintPreviewDialog1 As System.Windows.Forms.PrintPreviewDialog
    Friend WithEvents PrintDialog1 As System.Windows.Forms.PrintDialog
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button

#Region "Variable Definition"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Chart 1  Y Grid data
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''

    Dim Chart1_YGrid As Integer

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Display Option
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Shared Mag_OverRange_Value As Double = 100          'Mag = 20.0*LOG10(ABS(Value))

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   File format
    '   T101 File version
    ' 1(time) + 1(option) + 1(No of ch.) + 1(Max No) + 99(foot print of ch)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' File format
    Private filenamecount As UInt32
    Private Filenamecounter() As Byte
    Private Counter1, Counter2, Counter3, Counter4 As Integer
    ''' <summary>
    ''' Filled by Init_Model_Setting from CSV_FILE_HEADER_List, using the detected model's index.
    ''' </summary>
    Dim CSV_FILE_HEADER As String
    ''' <summary>
    ''' CSV_FILE_HEADER_List, ModelList, SoftwareNameList and NumOfDataPointList are parallel arrays
    ''' indexed by the same ModelNum value, so their entries must stay in the same model order.
    ''' </summary>
    Shared CSV_FILE_HEADER_List() As String = {"T100 Data", "T101 Data", "T200 Data"}
    ''' <summary>
    ''' Each entry must equal, exactly, the trimmed line the device sends back after "V" in
    ''' ScanDeviceTask; a reply that matches no entry leaves the device unidentified.
    ''' </summary>
    Shared ModelList() As String = {"T100", "T101", "T200"}
    Shared SoftwareNameList() As String = {"Contoso Instruments T100 PC Host V", _
                                        "Contoso Instruments T101 PC Host V", _
                                        "Contoso Instruments T200 PC Host V"}
    ''' <summary>
    ''' Becomes C_Number_of_Data_Points, which sizes every FreqTable (count + 2 elements) and is the
    ''' top entry of MaxPointList; for example, the T200 gets 127 points where the others get 101.
    ''' </summary>
    Shared NumOfDataPointList() As Integer = {101, 101, 127}

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Program auto scan device interval time
    '   Base unit is .2 sec
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Shared SCAN_DEVICE_INTERVAL_TIME As Integer = 10     ' 2 sec

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Msgbox Title
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Shared MSG_BOX_TITLE As String = "PC Host"

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Model frequency limits, in kHz (the device takes at most six digits)
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Const T100_VHF_Frequency_Lower_Limit As Integer = 136000
    ''' <summary>
    ''' All limits are in kHz; for example, the T100 VHF band spans 174000 - 136000 = 38000 kHz.
    ''' </summary>
    Const T100_VHF_Frequency_Upper_Limit As Integer = 174000
    Const T101_VHF_Frequency_Lower_Limit As Integer = 136000
    Const T101_VHF_Frequency_Upper_Limit As Integer = 174000
    Const T101_UHF_Frequency_Lower_Limit As Integer = 400000
    Const T101_UHF_Frequency_Upper_Limit As Integer = 520000
    ''' <summary>
    ''' The T200 has only an upper-limit constant; Init_Model_Setting writes its VHF lower limit of
    ''' 1000 kHz and its UHF limits directly.
    ''' </summary>
    Const T200_VHF_Frequency_Upper_Limit As Integer = 200000

    ' Active band limits; until a device is found they are the first model's (T100).
    Dim VHF_Frequency_Lower_Limit As Integer = T100_VHF_Frequency_Lower_Limit
    Dim VHF_Frequency_Upper_Limit As Integer = T100_VHF_Frequency_Upper_Limit
    ''' <summary>
    ''' The UHF defaults of 400000 to 470000 kHz are the same values the T100 and T200 branches of
    ''' Init_Model_Setting assign.
    ''' </summary>
    Dim UHF_Frequency_Lower_Limit As Integer = 400000
    Dim UHF_Frequency_Upper_Limit As Integer = 470000
    ''' <summary>
    ''' The lower step limit of the active band becomes StepUnit in ScanDevice; the T200 branch
    ''' lowers the VHF minimum step to 1 kHz.
    ''' </summary>
    Dim VHF_Frequency_Step_Upper_Limit As Integer = 1000
    Dim VHF_Frequency_Step_Lower_Limit As Integer = 25
    Dim UHF_Frequency_Step_Upper_Limit As Integer = 1000
    Dim UHF_Frequency_Step_Lower_Limit As Integer = 25

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Chart 1 manual scales, one row per scroll bar step, row 0 the widest:
    '   minimum, maximum, grid divisions, log minor grid interval
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Shared SWR_ScaleValue_List(,) As Double = {{0, 20, 10, 1}, {0, 10, 10, 1}, {0, 5, 10, 1}, {0, 3, 6, 1}, {0, 2, 4, 1}}
    ''' <summary>
    ''' Columns are minimum, maximum and grid divisions, and column 2 is copied to Chart1_YGrid; for
    ''' example, row 2 shows 0 to 200 in 8 divisions of 25.
    ''' </summary>
    Shared Z_ScaleValue_List(,) As Double = {{0, 1000, 10, 1}, {0, 500, 10, 1}, {0, 200, 8, 1}, {0, 100, 10, 1}, {0, 50, 10, 1}}
    Shared R_ScaleValue_List(,) As Double = {{0, 1000, 10, 1}, {0, 500, 10, 1}, {0, 200, 8, 1}, {0, 100, 10, 1}, {0, 50, 10, 1}}
    Shared X_ScaleValue_List(,) As Double = {{-1000, 1000, 10, 1}, {-500, 500, 10, 1}, {-200, 200, 8, 1}, {-100, 100, 10, 1}, {-50, 50, 10, 1}}
    Shared RL_ScaleValue_List(,) As Double = {{-60, 0, 6, 1}, {-40, 0, 8, 1}, {-30, 0, 6, 1}, {-20, 0, 4, 1}, {-10, 0, 5, 1}}
    ''' <summary>
    ''' Phase has 3 rows where the other lists have 5, so SetVscrollbarMaximum gives this option a
    ''' scroll range of 1 to 3.
    ''' </summary>
    Shared Phase_ScaleValue_List(,) As Double = {{-180, 180, 12, 1}, {-90, 90, 6, 1}, {-45, 45, 6, 1}}

    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    '   Device, sweep thread and file state
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Private serialport As String
    ''' <summary>
    ''' Raw registry value for the port; serialport receives it only when GetPortNames also lists
    ''' that port.
    ''' </summary>
    Private serialport_tmp As String
    Private DeviceList As New List(Of String)
    ''' <summary>
    ''' Joined, and aborted if still running after 1 s, when the Exit button is pressed.
    ''' </summary>
    Private SweepThread As Thread
    ''' <summary>
    ''' A new thread is created on every scan attempt; ScanDevice polls IsAlive to learn when the
    ''' probe has finished.
    ''' </summary>
    Private ScanThread As Thread
    ''' <summary>
    ''' Set True on exit before SweepThread is joined.
    ''' </summary>
    Private endThread As Boolean
    Private Data2Thread As Data2ThreadStruct
    Private incoming As String
    ''' <summary>
    ''' Empty means no device. ScanDevice rebuilds the model settings only when the detected name
    ''' differs from this value, and NoDevice clears it, so reconnecting even the same model runs a
    ''' full reinitialisation.
    ''' </summary>
    Private CurrDevice As String = ""
    Private SoftwareVer As String
    ''' <summary>
    ''' Local application data folder; Init_Model_Setting appends the model name to it to form
    ''' filePath.
    ''' </summary>
    Private defaultPath As String
    Private filePath As String
    Private LastCenter_Value As String
    Private LastSpan_Value As String
    Private LastMaxPoint_Value As String
    ''' <summary>
    ''' Half of StepUnit, recomputed in ScanDevice; a 25 kHz step gives 12.5.
    ''' </summary>
    Private HalfStepUnit As Double
    Private StepVal As Integer
    Private Chart2DisplayOption As Chart2DisOpt
#End Region
#Region "TSeriesPCHost Initialize"


    '//	TSeriesPCHost_Load
    '// ===================================================================================
    Private Sub TSeriesPCHost_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Me.Height = 794

        Panel2.Height = 742

        TextBox1.Visible = False

        'Initial band structure
        Init_BandStructure()

        'Chart setup
        Chart1.Series("Series1").ChartType = DataVisualization.Charting.SeriesChartType.Spline
        ' Temporary Y maximum that Update_VScrollBar1 replaces once a scale row is chosen.
        Chart1.ChartAreas(0).AxisY.Maximum = 10
        Chart1.ChartAreas(0).AxisX.LabelStyle.Font = New Font("Arial", 10)
        Chart1.ChartAreas(0).AxisX.LabelStyle.Angle = -90
        Chart1.ChartAreas(0).AxisY.LabelStyle.Font = New Font("Arial", 10)

        ' Chart2's polar series is added at run time under the name "Caled".
        Chart2.Series.Add("Caled")
        Chart2.Series.Item("Caled").ChartType = DataVisualization.Charting.SeriesChartType.Polar

        ' Each handler is stored at the index of its DeviceDetectMode value, so the enum values
        ' must stay valid indexes of DevDetFuncArr.
        With DeviceDetectObj
            .DevDetFuncArr(DeviceDetect.DeviceDetectMode.NODEVICE) = AddressOf NoDevice
            .DevDetFuncArr(DeviceDetect.DeviceDetectMode.INITSCANDEVICE) = AddressOf InitScanDevice
            .DevDetFuncArr(DeviceDetect.DeviceDetectMode.SCANDEVICE) = AddressOf ScanDevice
            .DevDetFuncArr(DeviceDetect.DeviceDetectMode.DEVICEFOUND) = AddressOf DeviceFound
            .DevDetFuncArr(DeviceDetect.DeviceDetectMode.DEVICERUNNING) = AddressOf DeviceRunning
        End With

        ' 200 ms matches the .2 s base unit of SCAN_DEVICE_INTERVAL_TIME, so its value of 10 ticks
        ' gives the 2 s wait between scan retries.
        Timer1.Interval = 200
        Timer1.Enabled = True
        Timer2.Enabled = False


        ' Before any device is found, this uses the current C_Number_of_Data_Points; ScanDevice
        ' calls it again after Init_Model_Setting has set the model's point count.
        InitPointList()     ' Init Max No of points



        ' SWR is the starting option and the only one whose scale may be logarithmic (Islog and
        ' logAllow below).
        Chart1DisplayOption = Chart1DisOpt.SWR
        lblUnitLabel.Text = "SWR"
        lblFreqLabel.Text = "Frequency (KHz)"
        Label7.Text = "Frequency (KHz)"
        Label10.Text = ""
        Label11.Text = ""
        Label12.Text = ""
        Label13.Text = ""
        Label14.Text = ""
        Label15.Text = ""

        ' A network-deployed install reports its deployment version; otherwise the assembly
        ' version is used.
        If (System.Deployment.Application.ApplicationDeployment.IsNetworkDeployed) Then
            With System.Deployment.Application.ApplicationDeployment.CurrentDeployment
                SoftwareVer = .CurrentVersion.ToString
            End With
        Else
            SoftwareVer = My.Application.Info.Version.ToString()
        End If

        Me.Text = SoftwareName & SoftwareVer

        defaultPath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        filePath = defaultPath
        InitFileList()
        RadioButton3.Checked = True
        ' Hides and locks the frequency inputs until ScanDevice identifies a model and calls
        ' EnableCommonControl.
        DisableCommonControl()

        LastCenter_Value = TextBox8.Text
        LastSpan_Value = TextBox9.Text

        ' VHF is the active band; Band(b_index) is the entry that ScanDevice and DeviceFound read.
        b_index = band_index.band_VHF

        ' Rows are indexed by the Chart1DisOpt value. Clone gives each row its own array, so
        ' changes to ScaleList leave the source lists unchanged.
        Chart1DispOptRange(Chart1DisOpt.SWR).ScaleList = SWR_ScaleValue_List.Clone
        Chart1DispOptRange(Chart1DisOpt.IMPEDANCE).ScaleList = Z_ScaleValue_List.Clone
        Chart1DispOptRange(Chart1DisOpt.RESISTANCE).ScaleList = R_ScaleValue_List.Clone
        Chart1DispOptRange(Chart1DisOpt.REACTANCE).ScaleList = X_ScaleValue_List.Clone
        Chart1DispOptRange(Chart1DisOpt.RETURN_LOSS).ScaleList = RL_ScaleValue_List.Clone
        Chart1DispOptRange(Chart1DisOpt.PHASE_ANGLE).ScaleList = Phase_ScaleValue_List.Clone

        ' Only SWR starts in log mode; Update_VScrollBar1 then reads rows from
        ' SWR_Log_ScaleValue_List instead of ScaleList.
        Chart1DispOptRange(Chart1DisOpt.SWR).Islog = True
        Chart1DispOptRange(Chart1DisOpt.IMPEDANCE).Islog = False
        Chart1DispOptRange(Chart1DisOpt.RESISTANCE).Islog = False
        Chart1DispOptRange(Chart1DisOpt.REACTANCE).Islog = False
        Chart1DispOptRange(Chart1DisOpt.RETURN_LOSS).Islog = False
        Chart1DispOptRange(Chart1DisOpt.PHASE_ANGLE).Islog = False

        ' logAllow decides whether UpdateVscrollbar_byCTRL shows CheckBox3, the log toggle, for
        ' the current option.
        Chart1DispOptRange(Chart1DisOpt.SWR).logAllow = True
        Chart1DispOptRange(Chart1DisOpt.IMPEDANCE).logAllow = False
        Chart1DispOptRange(Chart1DisOpt.RESISTANCE).logAllow = False
        Chart1DispOptRange(Chart1DisOpt.REACTANCE).logAllow = False
        Chart1DispOptRange(Chart1DisOpt.RETURN_LOSS).logAllow = False
        Chart1DispOptRange(Chart1DisOpt.PHASE_ANGLE).logAllow = False

        ' Must follow the ScaleList assignments, because InitVscrollbar reads row 0 of the current
        ' option's ScaleList.
        InitVscrollbar()
        RadioButton1.Checked = True

    End Sub

    ''' <summary>
    ''' Loads the band and step limits for the identified model, then the model's header, title,
    ''' point count and data folder. Init_BandStructure must run afterwards to copy these limits
    ''' into Band and resize the frequency tables.
    ''' </summary>
    Private Sub Init_Model_Setting(ByVal DeviceName As String)
        Dim tmp_mod_num As ModelNum
        ' The trailing "= True" compares the Boolean result of the string comparison, so each
        ' branch is taken only on an exact, case-sensitive match.
        If DeviceName = ModelList(ModelNum.T100) = True Then          'T100
            tmp_mod_num = ModelNum.T100
            VHF_Frequency_Lower_Limit = T100_VHF_Frequency_Lower_Limit    'In unit KHz. Base unit is 100KHz
            VHF_Frequency_Upper_Limit = T100_VHF_Frequency_Upper_Limit

            UHF_Frequency_Lower_Limit = 400000    'In unit KHz. Base unit is 100KHz
            UHF_Frequency_Upper_Limit = 470000

            VHF_Frequency_Step_Upper_Limit = 1000
            VHF_Frequency_Step_Lower_Limit = 25
            UHF_Frequency_Step_Upper_Limit = 1000
            UHF_Frequency_Step_Lower_Limit = 25
        ElseIf DeviceName = ModelList(ModelNum.T101) = True Then      'T101
            tmp_mod_num = ModelNum.T101
            VHF_Frequency_Lower_Limit = T101_VHF_Frequency_Lower_Limit    'In unit KHz. Base unit is 100KHz
            VHF_Frequency_Upper_Limit = T101_VHF_Frequency_Upper_Limit

            UHF_Frequency_Lower_Limit = T101_UHF_Frequency_Lower_Limit
            UHF_Frequency_Upper_Limit = T101_UHF_Frequency_Upper_Limit

            VHF_Frequency_Step_Upper_Limit = 1000
            VHF_Frequency_Step_Lower_Limit = 25
            UHF_Frequency_Step_Upper_Limit = 1000
            UHF_Frequency_Step_Lower_Limit = 25
        ElseIf DeviceName = ModelList(ModelNum.T200) = True Then      'T200
            tmp_mod_num = ModelNum.T200
            ' The T200 VHF band runs from 1000 to 200000 kHz with a 1 kHz minimum step; over 127
            ' points, Init_BandStructure gives it a default step of CInt(199000 / 127) = 1567.
            VHF_Frequency_Lower_Limit = 1000    'In unit KHz. Base unit is 100KHz
            VHF_Frequency_Upper_Limit = T200_VHF_Frequency_Upper_Limit

            UHF_Frequency_Lower_Limit = 400000    'In unit KHz. Base unit is 100KHz
            UHF_Frequency_Upper_Limit = 470000

            VHF_Frequency_Step_Upper_Limit = 1000
            VHF_Frequency_Step_Lower_Limit = 1
            UHF_Frequency_Step_Upper_Limit = 1000
            UHF_Frequency_Step_Lower_Limit = 25
        End If

        ' tmp_mod_num indexes every per-model list. DeviceName only reaches here after it matched
        ' a ModelList entry in ScanDeviceTask.
        CSV_FILE_HEADER = CSV_FILE_HEADER_List(tmp_mod_num)
        SoftwareName = SoftwareNameList(tmp_mod_num) & SoftwareVer
        ' Must be set before Init_BandStructure, which ScanDevice calls next, because that routine
        ' sizes every FreqTable from this count.
        C_Number_of_Data_Points = NumOfDataPointList(tmp_mod_num)

        ' Each model gets its own subfolder under the local application data folder. NoDevice sets
        ' filePath back to the base folder when the device is gone.
        filePath = defaultPath & "\" & ModelList(tmp_mod_num)
    End Sub

    ''' <summary>
    ''' Resets both bands to their full range (start at the lower limit, stop at the upper) and
    ''' resizes the frequency tables for the current point count. Any range the user had entered is
    ''' replaced.
    ''' </summary>
    Private Sub Init_BandStructure()

        Number_of_Data_Points = C_Number_of_Data_Points
        ' ReDim to n + 1 gives n + 2 elements (indexes 0 to n + 1), so 101 points give 103
        ' elements; without Preserve, the previous contents are discarded.
        ReDim Band(band_index.band_VHF).FreqTable(C_Number_of_Data_Points + 1)
        ReDim Band(band_index.band_UHF).FreqTable(C_Number_of_Data_Points + 1)
        ReDim Data2Thread.FreqTable(C_Number_of_Data_Points + 1)
        ReDim GlobalThData.FreqTable(C_Number_of_Data_Points + 1)

        Band(band_index.band_VHF).Frequency_Lower_Limit = VHF_Frequency_Lower_Limit
        Band(band_index.band_VHF).Frequency_Upper_Limit = VHF_Frequency_Upper_Limit
        Band(band_index.band_VHF).Frequency_STEP_Lower_Limit = VHF_Frequency_Step_Lower_Limit
        Band(band_index.band_VHF).Frequency_STEP_Upper_Limit = VHF_Frequency_Step_Upper_Limit
        Band(band_index.band_VHF).Frequency_START = VHF_Frequency_Lower_Limit
        Band(band_index.band_VHF).Frequency_STOP = VHF_Frequency_Upper_Limit
        ' For the T100 VHF band, this gives a center of 38000 / 2 + 136000 = 155000 kHz, a span of
        ' 38000, and a step of CInt(38000 / 101) = 376.
        Band(band_index.band_VHF).Frequency_CENTER = (VHF_Frequency_Upper_Limit - VHF_Frequency_Lower_Limit) / 2 + VHF_Frequency_Lower_Limit
        Band(band_index.band_VHF).Frequency_SPAN = (VHF_Frequency_Upper_Limit - VHF_Frequency_Lower_Limit)
        Band(band_index.band_VHF).Frequency_STEP = CInt(Band(band_index.band_VHF).Frequency_SPAN / C_Number_of_Data_Points)

        Band(band_index.band_UHF).Frequency_Lower_Limit = UHF_Frequency_Lower_Limit
        Band(band_index.band_UHF).Frequency_Upper_Limit = UHF_Frequency_Upper_Limit
        Band(band_index.band_UHF).Frequency_STEP_Lower_Limit = UHF_Frequency_Step_Lower_Limit
        Band(band_index.band_UHF).Frequency_STEP_Upper_Limit = UHF_Frequency_Step_Upper_Limit
        Band(band_index.band_UHF).Frequency_START = UHF_Frequency_Lower_Limit
        Band(band_index.band_UHF).Frequency_STOP = UHF_Frequency_Upper_Limit
        Band(band_index.band_UHF).Frequency_CENTER = (UHF_Frequency_Upper_Limit - UHF_Frequency_Lower_Limit) / 2 + UHF_Frequency_Lower_Limit
        Band(band_index.band_UHF).Frequency_SPAN = (UHF_Frequency_Upper_Limit - UHF_Frequency_Lower_Limit)
        ' CInt rounds to the nearest integer; a 70000 kHz UHF span over 101 points gives 693.07,
        ' which becomes 693.
        Band(band_index.band_UHF).Frequency_STEP = CInt(Band(band_index.band_UHF).Frequency_SPAN / C_Number_of_Data_Points)


        ' DeviceFound reads this to choose which text box pair to process before starting a sweep:
        ' TextBox5/6 for StartStop, otherwise TextBox8/9.
        Band(b_index).FreqInputType = Freq_IPType.StartStop

    End Sub

    ''' <summary>
    ''' Puts the panel into its no-device layout: the T200 file controls are hidden and GroupBox4
    ''' shrinks to wrap Button2 and Button3, using Button2's offset as the margin on each side.
    ''' </summary>
    Private Sub DisableCommonControl()
        FileList.Visible = False
        btnLoadDeviceFile.Visible = False
        GroupBox3.Height = 95

        GroupBox2.Visible = False
        GroupBox4.Width = Button2.Width + Button2.Location.X * 2
        GroupBox4.Height = Button3.Location.Y + Button3.Height + Button2.Location.Y

        TextBox5.Enabled = False
        TextBox6.Enabled = False
        TextBox8.Enabled = False
        TextBox9.Enabled = False
        GroupBox3.Enabled = False
        MaxPointList.Enabled = False

        ' Clearing the boxes means no stale frequencies from a previous device stay on screen.
        TextBox5.Text = ""
        TextBox6.Text = ""
        TextBox8.Text = ""
        TextBox9.Text = ""
        MaxPointList.Text = ""

    End Sub

    ''' <summary>
    ''' The T100 and T101 share the compact layout with GroupBox2 shown, while the T200 shows the
    ''' device file list and load button in a fixed 242 by 179 group. Any other name keeps the
    ''' current layout but still enables the inputs.
    ''' </summary>
    Private Sub EnableCommonControl(ByVal DeviceName As String)
        If DeviceName = "T100" Then
            GroupBox2.Visible = True
            FileList.Visible = False
            btnLoadDeviceFile.Visible = False
            GroupBox4.Width = Button2.Width + Button2.Location.X * 2
            GroupBox4.Height = Button3.Location.Y + Button3.Height + Button2.Location.Y
        ElseIf DeviceName = "T101" Then
            GroupBox2.Visible = True
            FileList.Visible = False
            btnLoadDeviceFile.Visible = False
            GroupBox4.Width = Button2.Width + Button2.Location.X * 2
            GroupBox4.Height = Button3.Location.Y + Button3.Height + Button2.Location.Y
        ElseIf DeviceName = "T200" Then
            GroupBox2.Visible = False
            FileList.Visible = True
            btnLoadDeviceFile.Visible = True
            GroupBox4.Width = 242
            GroupBox4.Height = 179
        End If

        btnLoadDeviceFile.Text = "Load from " & DeviceName
        TextBox5.Enabled = True
        TextBox6.Enabled = True
        TextBox8.Enabled = True
        TextBox9.Enabled = True
        GroupBox3.Enabled = True
        MaxPointList.Enabled = True

    End Sub

    Private Sub InitFileList()
        Dim i As Integer

        ' For example, a NumOfFile of 4 adds 4, 3, 2, 1, and SelectedIndex 3 selects file 1.
        For i = NumOfFile To 1 Step -1
            FileList.Items.Add(i)
        Next
        ' The list is filled in descending order, so the last entry is file 1.
        FileList.SelectedIndex = NumOfFile - 1

    End Sub

    ''' <summary>
    ''' Lists every allowed point count, from the model maximum down to 3; 101 points give 99
    ''' entries, and index 0 is the largest.
    ''' </summary>
    Private Sub InitPointList()
        Dim i As Integer

        MaxPointList.Items.Clear()
        For i = C_Number_of_Data_Points To 3 Step -1
            MaxPointList.Items.Add(i)
        Next
        ' LastMaxPoint_Value records Number_of_Data_Points, which Init_BandStructure set equal to
        ' C_Number_of_Data_Points, so it agrees with entry 0 selected below.
        MaxPointList.Text = Number_of_Data_Points.ToString
        LastMaxPoint_Value = Number_of_Data_Points.ToString
        MaxPointList.SelectedIndex = 0                      'Default to max data points

    End Sub
#End Region


#Region "Device Detect Part"
    ''' <summary>
    ''' Runs every 200 ms, refreshes serialport from the registry and the present ports, and then
    ''' advances the detection state.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' Detect for exist COM port
        DeviceList.Clear()
        ' The port is found into a local and stored once, so the scan thread never reads it
        ' cleared in between.
        Dim PortFound As String = Nothing
        serialport_tmp = Nothing
        ' Reads the port name recorded for one fixed USB device instance; GetValue returns Nothing
        ' when the key or value does not exist.
        serialport_tmp = My.Computer.Registry.GetValue("HKEY_LOCAL_MACHINE\SYSTEM\CurrentControlSet\Enum\USB\VID_10C4&PID_EA60\0001\Device Parameters", "PortName", Nothing)
        If Not (serialport_tmp = Nothing) Then     'Device is detected.
            ' The registry entry alone is not enough; the name is accepted only if GetPortNames
            ' lists that port right now.
            Dim ports() As String = IO.Ports.SerialPort.GetPortNames()
            Dim port As String
            For Each port In ports
                If port = serialport_tmp Then      'Port Exist
                    PortFound = serialport_tmp              'Update Com port to display
                    Exit For
                End If
            Next
        End If
        ' Left as Nothing when no port matched; the handlers compare serialport with "", and VB's
        ' string comparison treats Nothing as equal to "".
        serialport = PortFound

        'Update Device state by Device active time and current time
        DeviceDetectObj.Update()
    End Sub

    ''' <summary>
    ''' With no port, it returns the UI to its idle state and clears CurrDevice and filePath. With a
    ''' port but no identified model, it only reports the port and enables the Start checkbox so a
    ''' scan can be launched.
    ''' </summary>
    Private Sub NoDevice()
        If serialport = Nothing Then
            Label4.Text = "No Device connected"
            CheckBox1.Checked = False
            CheckBox1.Enabled = False
            btnLoadDeviceFile.Enabled = False
            DisableCommonControl()
            CurrDevice = ""
            filePath = defaultPath
        Else
            Label4.Text = "Device connected to " & serialport
            CheckBox1.Enabled = True
            btnLoadDeviceFile.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Counts DelayCount down once per call, so a DelayCount of 10 waits 2 s at the 200 ms tick
    ''' before probing again; unticking Start during the wait returns to NODEVICE. When the count
    ''' reaches 0, it moves to SCANDEVICE and starts a new ScanThread.
    ''' </summary>
    Private Sub InitScanDevice()
        If DeviceDetectObj.DelayCount > 0 Then
            DeviceDetectObj.DelayCount -= 1
            If CheckBox1.Checked = False Then
                DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.NODEVICE)
            End If
        Else
            DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.SCANDEVICE)
            ' DeviceName is cleared before the thread starts, and ScanDevice reads it only after
            ' ScanThread has finished. This keeps a stale result from being taken as the new one.
            ScanThread = New Thread(AddressOf ScanDeviceTask)
            DeviceDetectObj.DeviceName = ""
            ScanThread.Start()
        End If
    End Sub

    ''' <summary>
    ''' Runs while the probe thread works. A lost port resets the state; a live thread only shows
    ''' "Connecting..."; a finished probe either moves to DEVICEFOUND or schedules a retry after
    ''' SCAN_DEVICE_INTERVAL_TIME.
    ''' </summary>
    Private Sub ScanDevice()
        Label4.Text = "Connecting..."

        If serialport = "" Then
            DeviceDetectObj.ResetState()
        ElseIf Not ScanThread.IsAlive Then
            If DeviceDetectObj.DeviceName <> "" Then
                DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.DEVICEFOUND)
                'If different device, re init the all range and sweep setting
                If CurrDevice <> DeviceDetectObj.DeviceName Then
                    CurrDevice = DeviceDetectObj.DeviceName
                    EnableCommonControl(DeviceDetectObj.DeviceName)
                    Init_Model_Setting(DeviceDetectObj.DeviceName)
                    Init_BandStructure()
                    ' StepUnit is taken from the freshly built active band, so a T200 on VHF gets
                    ' 1 and HalfStepUnit 0.5.
                    StepUnit = Band(b_index).Frequency_STEP_Lower_Limit
                    HalfStepUnit = StepUnit / 2.0#
                    ' Comes after Init_BandStructure, because the point list uses the
                    ' Number_of_Data_Points just set there.
                    InitPointList()
                    UpdateFrequencyBoxes()
                End If
            Else
                If CheckBox1.Checked = True Then
                    DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.INITSCANDEVICE)
                    DeviceDetectObj.DelayCount = SCAN_DEVICE_INTERVAL_TIME 'default 2 sec.
                Else
                    DeviceDetectObj.ResetState()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' If the port disappears or changes from the one the model was found on, it starts detection
    ''' over. Otherwise, when Running is ticked, it moves to DEVICERUNNING and starts the sweep.
    ''' </summary>
    Private Sub DeviceFound()
        If (serialport = "") Or (serialport <> DeviceDetectObj.DevicePort) Then ' Device removed
            DeviceDetectObj.ResetState()
        Else
            Label4.Text = DeviceDetectObj.DeviceName & " connected to " & DeviceDetectObj.DevicePort
            CheckBox1.Enabled = True
            btnLoadDeviceFile.Enabled = True
            If CheckBox1.Checked = True Then
                DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.DEVICERUNNING)
                ' The text box pair that matches the band's input type is processed before
                ' StartThread, so the sweep begins from what is currently entered.
                If Band(b_index).FreqInputType = Freq_IPType.StartStop Then
                    TB5_6_ChkEnterKey()
                Else
                    TB8_9_ChkEnterKey()
                End If

                StartThread()
            End If
        End If
    End Sub
    ''' <summary>
    ''' While sweeping, it only watches for the port vanishing or changing, and then resets
    ''' detection.
    ''' </summary>
    Private Sub DeviceRunning()
        If (serialport = "") Or (serialport <> DeviceDetectObj.DevicePort) Then ' Device removed
            DeviceDetectObj.ResetState()
        End If
    End Sub


    ''' <summary>
    ''' Runs on ScanThread and probes SerialPort1 at 115200 baud, 8N1, with no handshake. Every
    ''' exception is swallowed, so a failed open, a write error or a timeout leaves
    ''' DeviceDetectObj.DeviceName empty and ScanDevice treats that as no device.
    ''' </summary>
    Private Sub ScanDeviceTask()
        Dim ScanSPort As System.IO.Ports.SerialPort = SerialPort1
        Dim msg As Object
        Dim Item As String
        If Not ScanSPort.IsOpen Then
            Try
                'start Scan_SerialPort

                'Set comport
                ScanSPort.PortName = serialport
                'Set rs232 speed
                ScanSPort.BaudRate = 115200
                'Set Parity as None
                ScanSPort.Parity = IO.Ports.Parity.None
                'Set byte size as 8
                ScanSPort.DataBits = 8
                'Set Stop bit as One
                ScanSPort.StopBits = IO.Ports.StopBits.One
                'disable Handshake
                ScanSPort.Handshake = System.IO.Ports.Handshake.None

                ' ReadLine below throws a TimeoutException if no complete line arrives within 2000
                ' ms; that exception ends the probe with no name.
                ScanSPort.ReadTimeout = 2000
                ScanSPort.Open()

            Catch exp As Exception

            End Try
        End If  'ScanSPort.IsOpen

        If ScanSPort.IsOpen Then
            Try
                ScanSPort.DiscardOutBuffer()
                'mark up serial port line state 
                ScanSPort.DtrEnable = True
                ScanSPort.RtsEnable = True
                ' "V" is the identification query; the reply line is trimmed, so a trailing "\r"
                ' or space is removed before matching, for example "T101\r" becomes "T101".
                ScanSPort.Write("V")

                msg = ""
                DeviceDetectObj.DeviceName = ""
                msg = ScanSPort.ReadLine.Trim

                For Each Item In ModelList
                    If msg = Item Then
                        DeviceDetectObj.DeviceName = msg
                        ' The port is saved with the name so that DeviceFound and DeviceRunning
                        ' can detect a switch to a different port.
                        DeviceDetectObj.DevicePort = serialport
                    End If
                Next

            Catch exp As Exception
            End Try

            Try
                ' The port is closed after every probe, whether or not the reply matched a model.
                ScanSPort.Close()
                ScanSPort.Dispose()
            Catch exp As Exception
            End Try
        End If  'ScanSPort.IsOpen
        ScanSPort = Nothing
    End Sub

#End Region

#Region "Control Panel Part"
    ''' <summary>
    ''' Exit button: stops Timer2, raises endThread, gives the sweep thread up to 1 s to finish
    ''' before aborting it, then closes the form, and End terminates the process.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Timer2.Enabled = False

        endThread = True
        If Not IsNothing(SweepThread) Then
            Try
                If Not (SweepThread.Join(1000)) Then
                    SweepThread.Abort()
                End If
            Catch ex As Exception
            End Try
        End If
        Me.Close()

        End

    End Sub

    ''' <summary>
    ''' Ticking Start clears Chart1 and sets its X grid and ticks to every 10 points starting at
    ''' offset 1; with a port present, it also begins a device scan. Unticking it stops the sweep
    ''' thread.
    ''' </summary>
    Private Sub CheckBox1_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox1.CheckedChanged
        If CheckBox1.Checked = True Then
            CheckBox1.Text = "Running"
            '**************************************************
            'Clear Chart 1
            '**************************************************
            Chart1.Series("Series1").Points.Clear()
            Chart1.ChartAreas(0).AxisX.CustomLabels.Clear()
            Chart1.ChartAreas(0).AxisX.MajorGrid.Interval = 10
            Chart1.ChartAreas(0).AxisX.MajorGrid.IntervalOffset = 1
            Chart1.ChartAreas(0).AxisX.MajorTickMark.Interval = 10
            Chart1.ChartAreas(0).AxisX.MajorTickMark.IntervalOffset = 1


            '*********************************************************
            ' Init comport available
            '*********************************************************
            If serialport <> "" Then
                DeviceDetectObj.SetState(DeviceDetect.DeviceDetectMode.INITSCANDEVICE)
            End If
        Else
            CheckBox1.Text = "Start"

            StopThread()

        End If
    End Sub

    ''' <summary>
    ''' A scroll bar can only reach Maximum - LargeChange + 1, so this Maximum lets the thumb reach
    ''' index FreqTableLength - 1; a length of 101 gives Maximum 109 and a reachable value of 100.
    ''' The current value is then clamped into the table.
    ''' </summary>
    Private Sub InitHscrollbar3()
        HScrollBar3.Minimum = 0
        HScrollBar3.SmallChange = 1
        HScrollBar3.LargeChange = 10
        HScrollBar3.Maximum = FreqTableLength - 1 + HScrollBar3.LargeChange - 1
        If HScrollBar3.Value >= FreqTableLength Then
            HScrollBar3.Value = FreqTableLength - 1
        End If
    End Sub

    ''' <summary>
    ''' Sets the maximum to the number of scale rows; with Minimum 1, the value runs from 1 to the
    ''' row count, and Value - 1 selects the row.
    ''' </summary>
    Private Sub SetVscrollbarMaximum()


        If Chart1DisplayOption = Chart1DisOpt.SWR And Chart1DispOptRange(Chart1DisOpt.SWR).Islog = True Then
            VScrollBar1.Maximum = SWR_Log_ScaleValue_List.GetUpperBound(0) + 1
        Else
            VScrollBar1.Maximum = Chart1DispOptRange(Chart1DisplayOption).ScaleList.GetUpperBound(0) + 1
        End If

    End Sub
    Private Sub InitVscrollbar()

        VScrollBar1.SmallChange = 1
        VScrollBar1.LargeChange = 1
        SetVscrollbarMaximum()
        VScrollBar1.Minimum = 1
        VScrollBar1.Value = 1
        ' Column 2 of the widest row (row 0) gives the starting grid division count.
        Chart1_YGrid = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 2)

    End Sub
    ''' <summary>
    ''' Called when the display option changes: it resets to the widest row and syncs the log
    ''' checkbox. IsAutoScale is set after the value change, so auto scale stays on even if
    ''' ValueChanged ran Update_VScrollBar1, which turns it off.
    ''' </summary>
    Private Sub UpdateVscrollbar_byCTRL()
        SetVscrollbarMaximum()

        VScrollBar1.Value = VScrollBar1.Minimum
        CheckBox3.Visible = Chart1DispOptRange(Chart1DisplayOption).logAllow
        CheckBox3.Checked = Chart1DispOptRange(Chart1DisplayOption).Islog
        Chart1ScaleStruct.IsAutoScale = True

    End Sub
    Private Sub HScrollBar3_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar3.Scroll
        ' Only invalidates Chart2 so that it redraws for the new scroll position.
        Chart2.Invalidate()
    End Sub
    ''' <summary>
    ''' Dragging the thumb raises both Scroll and ValueChanged, so Update_VScrollBar1 can run twice
    ''' for a single move.
    ''' </summary>
    Private Sub VScrollBar1_Scroll(ByVal sender As System.Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll
        Update_VScrollBar1()    ' Update new value to chart
    End Sub

    Private Sub VScrollBar1_ValueChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles VScrollBar1.ValueChanged
        Update_VScrollBar1()    ' Update new value to chart


    End Sub

    ''' <summary>
    ''' Switches Chart1 to the manual Y range in the selected row and redraws the series. The value
    ''' is clamped first in case the new option has fewer rows; for example, value 5 on Phase
    ''' becomes 3, which gives -45 to 45. That clamp re-enters this method through ValueChanged, and
    ''' any exception is swallowed.
    ''' </summary>
    Private Sub Update_VScrollBar1()
        Try
            'Set Auto scale off
            Chart1ScaleStruct.IsAutoScale = False
            If Chart1DisplayOption = Chart1DisOpt.SWR And Chart1DispOptRange(Chart1DisOpt.SWR).Islog = True Then
                If VScrollBar1.Value > SWR_Log_ScaleValue_List.GetUpperBound(0) + 1 Then
                    VScrollBar1.Value = SWR_Log_ScaleValue_List.GetUpperBound(0) + 1
                End If

                Chart1.ChartAreas(0).AxisY.Minimum = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 0)
                Chart1.ChartAreas(0).AxisY.Maximum = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 1)
                Chart1_YGrid = SWR_Log_ScaleValue_List(VScrollBar1.Value - 1, 2)
            Else
                If VScrollBar1.Value > Chart1DispOptRange(Chart1DisplayOption).ScaleList.GetUpperBound(0) + 1 Then
                    VScrollBar1.Value = Chart1DispOptRange(Chart1DisplayOption).ScaleList.GetUpperBound(0) + 1
                End If

                Chart1.ChartAreas(0).AxisY.Minimum = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 0)
                Chart1.ChartAreas(0).AxisY.Maximum = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 1)
                Chart1_YGrid = Chart1DispOptRange(Chart1DisplayOption).ScaleList(VScrollBar1.Value - 1, 2)


            End If
            Update_Chart1_Series_byControl()
        Catch ex As Exception
        End Try

    End Sub
#End Region



End Class
