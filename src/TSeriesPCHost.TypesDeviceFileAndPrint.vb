' Loads a numbered file stored on the device over the serial port, parses it into a frequency
' table and draws it in the chart. The same form also prints a screen capture of itself. The
' nested types hold the device-detection state machine, sweep settings and chart options shared
' with the rest of the form. A load runs in a fixed order: FileList_IsValidInput checks the file
' number, the port is opened on DeviceDetectObj.DevicePort, and the device's lines are read in a
' set sequence into a Data2ThreadStruct. That structure is then copied to GlobalThData and passed
' to UpdateChart1. Printing needs CaptureScreen to fill memoryImage before PrintDocument1.Print
' raises PrintPage, which reads it.
Option Explicit On
Option Strict Off

Imports System.IO.Ports
Imports System.Text.RegularExpressions
Imports System.Threading

Partial Public Class TSeriesPCHost
    Inherits Form

    ''' <summary>
    ''' Opened with fixed settings at the start of each file load, then closed and disposed at its
    ''' end, including after errors, so no connection stays open between loads.
    ''' </summary>
    Friend WithEvents SerialPort1 As System.IO.Ports.SerialPort
    Friend WithEvents CheckBox1 As CheckBox
    Friend WithEvents Label14 As Label
    ''' <summary>
    ''' Its text is the number of the file to load, accepted only when it is numeric and from 1 to
    ''' NumOfFile.
    ''' </summary>
    Friend WithEvents FileList As DomainUpDown
    Friend WithEvents btnLoadDeviceFile As Button

#Region "Constant"

    ''' <summary>
    ''' Set_Label14_Text shows this in place of the reading once a magnitude reaches
    ''' Mag_OverRange_Value.
    ''' </summary>
    Private OverRangeString As String = "Over Range"

    'Message Box


#End Region


#Region "Global Variable"
    '------- Global Variable -------
    Private DeviceDetectObj As New DeviceDetect

    ''' <summary>
    ''' Both replies are compared with whole device lines after Trim, so any extra characters on the
    ''' line stop them from matching.
    ''' </summary>
    Private Const NO_DATA_RESPONSE As String = "No Data!"
    Private Const DATA_ERR_RESPONSE As String = "Data Error!"


    'File List
    Private Const NumOfFile As Integer = 32

    ''' <summary>
    ''' Base of the window title; a successful load appends the file number to it.
    ''' </summary>
    Private SoftwareName As String

    ' config.ini
    Public C_Number_of_Data_Points As Integer = NumOfDataPointList(ModelNum.T100)


    'Constant

    'Threading
    Private ThState As EnumThState

    'Print memory Image
    Private memoryImage As Bitmap   'Image capture for print

#End Region

#Region "Generic functions"


    Structure Chart1ScaleStruct
        Public Islog As Boolean
        Public ScaleList(,) As Double
        Public logAllow As Boolean
        ''' <summary>
        ''' Being Shared, one flag serves every Chart1ScaleStruct value and starts as True.
        ''' </summary>
        Public Shared IsAutoScale As Boolean = True
    End Structure

#End Region

#Region "Types"

    ''' <summary>
    ''' The current DeviceDetectMode is an index into DevDetFuncArr, and Update runs the delegate
    ''' stored there. DevicePort is the port name the file load opens.
    ''' </summary>
    Public Class DeviceDetect
        Private state As Integer
        Public DeviceName As String
        Public DevicePort As String
        Public DelayCount As Integer
        Public DevDetFuncArr() As DeviceDetectFunc

        Public Delegate Sub DeviceDetectFunc()

        Public Enum DeviceDetectMode As Integer
            NODEVICE
            INITSCANDEVICE
            SCANDEVICE
            DEVICEFOUND
            DEVICERUNNING
        End Enum

        Public Sub New()
            ' ReDim takes an upper bound, so five modes give indices 0 to 5: one slot per mode
            ' plus one spare.
            ReDim DevDetFuncArr([Enum].GetNames(GetType(DeviceDetectMode)).Length)
            state = DeviceDetectMode.NODEVICE
            DeviceName = ""
            DevicePort = ""
        End Sub

        Public Function Update() As DeviceDetectMode
            ' The handler for the current state must be assigned before Update is called. The
            ' state starts at NODEVICE.
            DevDetFuncArr(state).Invoke()
        End Function

        Public Function GetState() As Integer
            Return state
        End Function

        ''' <summary>
        ''' This also clears DevicePort. Setting PortName to an empty string throws, so a load after
        ''' a reset reports no response.
        ''' </summary>
        Public Sub ResetState()
            state = DeviceDetectMode.NODEVICE
            DeviceName = ""
            DevicePort = ""
            DelayCount = 0
        End Sub

        ''' <summary>
        ''' Takes Object so an enum value or an integer can be passed. DelayCount restarts at 0 on
        ''' every state change.
        ''' </summary>
        Public Sub SetState(ByVal st As Object)
            state = CInt(st)
            DelayCount = 0
        End Sub
    End Class

    Public Structure Band_Structure
        Public Frequency_ALL As Integer
        Public Frequency_START As Integer
        Public Frequency_STOP As Integer
        Public Frequency_CENTER As Integer
        Public Frequency_SPAN As Integer
        Public Frequency_STEP As Integer
        Public Frequency_Lower_Limit As Integer
        Public Frequency_Upper_Limit As Integer
        Public Frequency_STEP_Lower_Limit As Integer
        Public Frequency_STEP_Upper_Limit As Integer
        Public FreqTable() As FreqTableStruct
        Public FreqInputType As Freq_IPType
    End Structure

    Public Enum Chart1DisOpt As Integer
        SWR
        IMPEDANCE
        RESISTANCE
        REACTANCE
        RETURN_LOSS
        PHASE_ANGLE
    End Enum

    Public Enum Chart2DisOpt As Integer
        R_JX
        S11
    End Enum

    ''' <summary>
    ''' Carries one sweep to UpdateChart1: limits, table and point count. The file load fills it and
    ''' sets ThState to Sleep.
    ''' </summary>
    Public Structure Data2ThreadStruct
        Public Frequency_START As Integer
        Public Frequency_STOP As Integer
        Public Frequency_STEP As Integer
        Public FreqTable() As FreqTableStruct
        Public NoOfDataPt As Integer
        Public ThState As Integer
        Public ChartMsg As String
        Public CommErrCount As Integer
    End Structure

    Public Enum EnumThState As Integer
        Sleep
        Initial
        InitialSweep
        UpdateChart
    End Enum

    Public Structure FreqTableStruct
        Public Freq As Integer
        Public Mag As Double
        Public Pha As Double
        ''' <summary>
        ''' True for a point inside the band limits, and for every row read from a file.
        ''' </summary>
        Public Valid As Boolean
    End Structure

    Public Enum Freq_IPType As Integer
        StartStop
        Center
    End Enum

    Private Delegate Function InvokerCheckTabControl1SelectedIndex() As Integer
    Private Delegate Sub InvokerUpdateChart1(ThData2 As Data2ThreadStruct)

    Public Enum ModelNum As Integer
        T100
        T101
        T200
    End Enum

    Public Enum TabPageName As Integer
        TabPage2
        TabPage3
    End Enum

    Public Enum band_index As Integer
        band_VHF
        band_UHF
    End Enum

    Public Enum f_case As Integer
        F_ALL
        F_START
        F_STOP
        F_CENTER
        F_SPAN
        F_STEP
    End Enum

#End Region

#Region "Load device file"
    ''' <summary>
    ''' The device is read line by line in a fixed order: the reply line, the header, then the
    ''' start, stop and step frequencies, the point count, and one row per point.
    ''' </summary>
    Private Sub btnLoadDeviceFile_Click(sender As Object, e As EventArgs) Handles btnLoadDeviceFile.Click
        Dim Data2Th As Data2ThreadStruct = Nothing
        Dim CmdStr As String
        Dim FileNumStr As String
        Dim RecStr As Object
        Dim arr() As String
        Dim j As Integer

        ' The button stays disabled while the serial work blocks the UI thread. DoEvents lets the
        ' form repaint first, and every path re-enables the button at the end.
        btnLoadDeviceFile.Enabled = False
        Me.Cursor = Cursors.WaitCursor
        Application.DoEvents()

        ' Setting CheckState raises the checkbox's change events before the port is touched.
        If CheckBox1.Checked = True Then
            CheckBox1.CheckState = CheckState.Unchecked
        End If

        If FileList_IsValidInput() = True Then
            With SerialPort1
                If .IsOpen = False Then
                    Try
                        ' Settings are 115200 baud, 8 data bits, no parity, one stop bit, no
                        ' handshake. A ReadLine with no newline within 2000 ms throws and is
                        ' reported as no response.
                        .PortName = DeviceDetectObj.DevicePort
                        .BaudRate = 115200
                        .Parity = Parity.None
                        .DataBits = 8
                        .StopBits = StopBits.One
                        .Handshake = Handshake.None
                        .ReadTimeout = 2000
                        .Open()
                    Catch ex As Exception
                        MsgBox("Device No Response!", vbOKOnly, MSG_BOX_TITLE)
                    End Try
                End If

                ' If the port could not be opened, this load does nothing more, and the button is
                ' re-enabled below.
                If SerialPort1.IsOpen() = True Then
                    Try
                        ' Stale bytes are dropped so they are not read as the reply. "D" is sent,
                        ' followed by a 300 ms pause; failures here are ignored and the file
                        ' request still goes out.
                        .DiscardOutBuffer()
                        .DiscardInBuffer()
                        .DtrEnable = True
                        .RtsEnable = True

                        .Write("D")
                        Thread.Sleep(300)

                    Catch ex As Exception

                    End Try




                    RecStr = ""
                    Try
                        ' For example, "7" becomes "07" and the command "F07". IsNumeric also lets
                        ' "2.5" through; CInt rounds it to 2, giving "F02".
                        FileNumStr = CInt(FileList.Text).ToString("00")
                        CmdStr = "F" + FileNumStr
                        .Write(CmdStr)  'Load file

                        RecStr = .ReadLine.Trim()
                        If RecStr = NO_DATA_RESPONSE Then
                            MsgBox(NO_DATA_RESPONSE, vbOKOnly, MSG_BOX_TITLE)
                        Else
                            ' The upper bound of C_Number_of_Data_Points + 1 gives more slots than
                            ' the clamped count below can fill.
                            ReDim Data2Th.FreqTable(C_Number_of_Data_Points + 1)

                            RecStr = .ReadLine.Trim()
                            ' The header must match CSV_FILE_HEADER exactly; any other line ends
                            ' the load with a message.
                            If RecStr = CSV_FILE_HEADER Then
                                RecStr = .ReadLine.Trim()
                                If RecStr = DATA_ERR_RESPONSE Then
                                    MsgBox(DATA_ERR_RESPONSE, vbOKOnly, MSG_BOX_TITLE)
                                Else
                                    ' Start Freq
                                    Data2Th.Frequency_START = CInt(GetValueInString(RecStr, 1) / 1000)

                                    RecStr = .ReadLine.Trim()
                                    ' Stop Freq
                                    Data2Th.Frequency_STOP = CInt(GetValueInString(RecStr, 1) / 1000)

                                    RecStr = .ReadLine.Trim()
                                    ' Step Freq
                                    Data2Th.Frequency_STEP = CInt(GetValueInString(RecStr, 1) / 1000)

                                    RecStr = .ReadLine.Trim()
                                    ' Number of data point
                                    Data2Th.NoOfDataPt = GetValueInString(RecStr, 1)
                                    ' Clamping keeps j within the table. Extra rows are left
                                    ' unread, and the next load discards the input buffer before
                                    ' it sends.
                                    If Data2Th.NoOfDataPt > C_Number_of_Data_Points Then
                                        Data2Th.NoOfDataPt = C_Number_of_Data_Points
                                    End If


                                    ' Runs of two or more whitespace characters become one space
                                    ' so Split yields the fields. The first field is not used; the
                                    ' second is frequency, the third magnitude and the fourth
                                    ' phase.
                                    For j = 0 To Data2Th.NoOfDataPt - 1
                                        RecStr = .ReadLine.Trim()
                                        RecStr = Regex.Replace(RecStr, "\s{2,}", " ")
                                        arr = Split(RecStr)

                                        ' CInt rounds half to even after the division: 144000500
                                        ' gives 144000.5, then 144000. A field above the Integer
                                        ' range throws and is reported as no response.
                                        Data2Th.FreqTable(j).Freq = CInt(CInt(arr(1)) / 1000)

                                        Data2Th.FreqTable(j).Mag = StringToDouble(arr(2))
                                        Data2Th.FreqTable(j).Pha = StringToDouble(arr(3))

                                        ' Values are clamped before they reach the chart, so later
                                        ' over-range checks see at most Mag_OverRange_Value.
                                        Limit_Mag_Pha_Range(Data2Th.FreqTable(j).Mag, Data2Th.FreqTable(j).Pha)

                                        Data2Th.FreqTable(j).Valid = True

                                    Next

                                    Data2Th.ChartMsg = ""
                                    Data2Th.CommErrCount = 0
                                    Data2Th.ThState = EnumThState.Sleep

                                    '----- Update Chart -----
                                    GlobalThData = Data2Th
                                    ' FreqTableLength takes the clamped count, not the count the
                                    ' device sent.
                                    FreqTableLength = GlobalThData.NoOfDataPt

                                    ' Drawn directly on the UI thread from the copy just stored in
                                    ' GlobalThData.
                                    UpdateChart1(GlobalThData)

                                    'Change Title
                                    Me.Text = SoftwareName + "   (File No: " + FileList.Text + ")"
                                    ' Set only after every row has parsed.
                                    csv_Reading_F = True
                                End If
                            Else
                                MsgBox("Invalid File Header", vbOKOnly, MSG_BOX_TITLE)
                            End If
                        End If
                    Catch ex As Exception
                        ' This also catches parse failures and rows with fewer than four fields,
                        ' which surface as the same message.
                        MsgBox("Device No Response!", vbOKOnly, MSG_BOX_TITLE)
                    End Try

                    Try
                        SerialPort1.Close()
                        SerialPort1.Dispose()
                    Catch ex As Exception

                    End Try
                End If

            End With
        End If

        btnLoadDeviceFile.Enabled = True

        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' Enter loads only a valid number. The check itself resets the selection when the number is
    ''' invalid, and the click checks again.
    ''' </summary>
    Private Sub FileList_KeyDown(sender As Object, e As KeyEventArgs) Handles FileList.KeyDown
        If e.KeyCode = Keys.Return Then
            If FileList_IsValidInput() = True Then
                btnLoadDeviceFile.PerformClick()
            End If
        End If
    End Sub

    ''' <summary>
    ''' AndAlso stops CInt from running on non-numeric text. On failure the selection moves to index
    ''' NumOfFile - 1, which is 31.
    ''' </summary>
    Private Function FileList_IsValidInput() As Boolean
        Dim flag As Boolean = False


        If IsNumeric(FileList.Text) AndAlso ((CInt(FileList.Text) >= 1) And (CInt(FileList.Text) <= NumOfFile)) Then
            flag = True
        End If

        If flag = False Then
            FileList.SelectedIndex = NumOfFile - 1
        End If

        Return flag
    End Function


#End Region

#Region "Mag/Phase Over Range"
    ''' <summary>
    ''' Magnitudes at or above the threshold become exactly the threshold; there is no lower bound.
    ''' Mod keeps the sign of the phase: 370 gives 10, -370 gives -10, 720 gives 0.
    ''' </summary>
    Private Sub Limit_Mag_Pha_Range(ByRef Mag As Double, ByRef Pha As Double)

        If Mag >= Mag_OverRange_Value Then
            Mag = Mag_OverRange_Value
        End If

        Pha = Pha Mod 360

    End Sub

    Private Sub Set_Label14_Text(Mag As Double, str As String)
        ' A magnitude clamped by Limit_Mag_Pha_Range equals the threshold, fails this test and
        ' shows OverRangeString.
        If Mag < Mag_OverRange_Value Then
            Label14.Text = str
        Else
            Label14.Text = OverRangeString
        End If
    End Sub

#End Region

#Region "Print Screen"

    ''' <summary>
    ''' The bitmap matches the form size and takes its resolution from the form's Graphics.
    ''' CopyFromScreen copies whatever is on screen at the form's position, including windows that
    ''' overlap it.
    ''' </summary>
    Private Sub CaptureScreen()
        Dim grD As Graphics = CreateGraphics()
        Dim sizeD As Size = Me.Size

        ' Make a Bitmap the size of the form. The previous capture is released first.
        If memoryImage IsNot Nothing Then memoryImage.Dispose()
        memoryImage = New Bitmap(sizeD.Width, sizeD.Height, grD)
        grD.Dispose()

        ' Draw the form onto the Bitmap.
        Dim gr_mem As Graphics = Graphics.FromImage(memoryImage)
        gr_mem.CopyFromScreen(Me.Location.X, Me.Location.Y, 0, 0, sizeD)
        gr_mem.Dispose()
    End Sub

    ''' <summary>
    ''' Runs once per Print call, because HasMorePages is never set. The transform from
    ''' FitPictureToMargins applies to the imageLeft offset as well.
    ''' </summary>
    Private Sub printDocument1_PrintPage(sender As Object, e As System.Drawing.Printing.PrintPageEventArgs) Handles PrintDocument1.PrintPage


        ' The page bounds are reduced by 50 in width and height. On a 1100 x 850 landscape page
        ' this gives 1050 x 800.
        Dim actual_bounds As New RectangleF(e.PageBounds.X, e.PageBounds.Y, e.PageBounds.Width - 50, e.PageBounds.Height - 50)
        ' Figure out how to fit the picture it into the margins.

        Dim imageLeft As Single

        ' The bitmap bounds start at 0, so imageLeft is 0 in landscape and 30 in portrait.
        If e.PageBounds.Width > e.PageBounds.Height Then
            imageLeft = memoryImage.GetBounds(GraphicsUnit.Display).X
        Else
            imageLeft = memoryImage.GetBounds(GraphicsUnit.Display).X + 30
        End If

        ' Display the result.

        ' Fit picture to the page
        FitPictureToMargins(e.Graphics, memoryImage.GetBounds(GraphicsUnit.Display), actual_bounds)

        e.Graphics.DrawImage(memoryImage, imageLeft, memoryImage.GetBounds(GraphicsUnit.Display).Y, memoryImage.GetBounds(GraphicsUnit.Display).Width, memoryImage.GetBounds(GraphicsUnit.Display).Height)

    End Sub

    ''' <summary>
    ''' The capture is taken before the dialog opens, so the dialog is not in the image. Landscape
    ''' is set as the default before the user picks settings.
    ''' </summary>
    Private Sub Capture_And_Print()
        PrintDocument1.DefaultPageSettings.Landscape = True
        CaptureScreen()
        PrintDialog1.Document = PrintDocument1
        PrintDialog1.PrinterSettings = PrintDocument1.PrinterSettings
        PrintDialog1.AllowSomePages = True

        If PrintDialog1.ShowDialog() = Windows.Forms.DialogResult.OK Then
            PrintDocument1.PrinterSettings = PrintDialog1.PrinterSettings
            PrintDocument1.Print()
        End If
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        Capture_And_Print()
    End Sub

    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click
        Capture_And_Print()
    End Sub


    ' Figure out the proper PageUnit, translation, and
    ' scaling to fit the picture within these margins.
    Private Sub FitPictureToMargins(gr As Graphics, picture_bounds As RectangleF, margin_bounds As RectangleF)

        ' Translate so the center is at (0, 0).
        gr.ResetTransform()
        ' With Append, the three transforms run in order: centre the picture on the origin, scale
        ' it, then move it to the centre of the margin rectangle.
        gr.TranslateTransform(-(picture_bounds.Left + picture_bounds.Width / 2), -(picture_bounds.Top + picture_bounds.Height / 2))

        ' Scale to fit.
        Dim margin_ratio As Single
        margin_ratio = margin_bounds.Height / margin_bounds.Width
        Dim picture_ratio As Single
        picture_ratio = picture_bounds.Height / picture_bounds.Width

        Dim ScaleFactor As Single
        ' The side that is relatively longer limits the scale. A 1000 x 700 form has a ratio of
        ' 0.7. In a 1050 x 800 landscape area (0.762) the scale is 1050/1000 = 1.05. In 800 x 1050
        ' portrait (1.3125) it is 800/1000 = 0.8.
        If (picture_ratio > margin_ratio) Then
            ScaleFactor = margin_bounds.Height / picture_bounds.Height
        Else
            ScaleFactor = margin_bounds.Width / picture_bounds.Width
        End If

        gr.ScaleTransform(ScaleFactor, ScaleFactor, _
            Drawing2D.MatrixOrder.Append)

        ' Translate to center the result on the page.
        gr.TranslateTransform(margin_bounds.Left + margin_bounds.Width / 2, margin_bounds.Top + margin_bounds.Height / 2, _
            Drawing2D.MatrixOrder.Append)
        Return
    End Sub

#End Region

End Class
