Imports System.Diagnostics
Imports System.IO
Imports System.Reflection

' Windows Forms on Mono crashes under parallel test classes.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the real form as the program's start creates it, and the analyser stand-in.
''' </summary>
Friend Module FormDriver
    Private Const AnyMember As BindingFlags = BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.Instance Or BindingFlags.Static

    ''' <summary>Creates the main form through My.MyApplication.OnCreateMainForm, shows it and runs Load.</summary>
    Function StartForm() As TSeriesPCHost
        Dim appType As Type = GetType(TSeriesPCHost).Assembly.GetType("T_Series_PC_Host.My.MyApplication")
        Dim app As Object = Activator.CreateInstance(appType, True)
        appType.GetMethod("OnCreateMainForm", AnyMember).Invoke(app, Nothing)
        Dim form As TSeriesPCHost = appType.GetProperty("MainForm", AnyMember).GetValue(app)
        form.Show()
        Application.DoEvents()
        Return form
    End Function

    ''' <summary>Pumps the message loop until the condition holds; False after the time-out.</summary>
    Function WaitFor(condition As Func(Of Boolean), Optional seconds As Double = 20) As Boolean
        Dim clock As Stopwatch = Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If condition() Then Return True
            Threading.Thread.Sleep(10)
        Loop While clock.Elapsed.TotalSeconds < seconds
        Return False
    End Function

    Function GetMember(target As Object, name As String) As Object
        Dim type As Type = target.GetType()
        Do While type.GetField(name, AnyMember) Is Nothing
            type = type.BaseType
        Loop
        Return type.GetField(name, AnyMember).GetValue(target)
    End Function

    ''' <summary>Raises a control's event the way Windows Forms does, through its protected On... method.</summary>
    Sub Raise(target As Control, method As String, args As EventArgs)
        target.GetType().GetMethod(method, AnyMember, Nothing, {args.GetType()}, Nothing).Invoke(target, {args})
    End Sub

    Sub TypeAndEnter(box As Control, text As String)
        box.Text = text
        Raise(box, "OnKeyPress", New KeyPressEventArgs(ChrW(13)))
    End Sub

    ''' <summary>Runs action, which shows dialogs modally, and offers each visible dialog to answer from
    ''' the dialog's own message loop; returns how many answer took.</summary>
    Function WithDialogs(action As Action, answer As Func(Of Form, Boolean)) As Integer
        Dim answered As Integer = 0
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each dialog As Form In New List(Of Form)(Application.OpenForms.Cast(Of Form)())
                                           If Not TypeOf dialog Is TSeriesPCHost AndAlso dialog.Visible AndAlso answer(dialog) Then answered += 1
                                       Next
                                   End Sub
            timer.Start()
            action()
        End Using
        Return answered
    End Function

    Function ClickButton(dialog As Form, text As String) As Boolean
        Dim button As Button = AllControls(dialog).OfType(Of Button)().FirstOrDefault(Function(b) b.Text = text)
        If button IsNot Nothing Then button.PerformClick()
        Return button IsNot Nothing
    End Function

    ''' <summary>Answers Mono's message boxes with OK, keeping their texts in messages.</summary>
    Function MessageBoxes(messages As List(Of String)) As Func(Of Form, Boolean)
        Return Function(dialog)
                   If dialog.GetType().Name <> "MessageBoxForm" Then Return False
                   messages.Add(GetMember(dialog, "msgbox_text"))
                   Return ClickButton(dialog, "OK")
               End Function
    End Function

    ''' <summary>Answers a file dialog (Mono's is a managed form) with a file name, and message boxes with OK.</summary>
    Function FileDialogAndMessages(fileDialog As FileDialog, fileName As String, messages As List(Of String)) As Func(Of Form, Boolean)
        Return Function(dialog)
                   If dialog IsNot GetMember(fileDialog, "form") Then Return MessageBoxes(messages)(dialog)
                   CType(GetMember(fileDialog, "fileNameComboBox"), ComboBox).Text = fileName
                   CType(GetMember(fileDialog, "openSaveButton"), Button).PerformClick()
                   Return True
               End Function
    End Function

    Function AllControls(parent As Control) As IEnumerable(Of Control)
        Return parent.Controls.Cast(Of Control)().SelectMany(Function(c) {c}.Concat(AllControls(c)))
    End Function

    ReadOnly Property RepoRoot As String
        Get
            Return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
        End Get
    End Property
End Module

''' <summary>The analyser stand-in (stubs/Analyser) as its own process: plugged in on start, unplugged on Dispose.</summary>
Friend Class Analyser
    Implements IDisposable
    Private ReadOnly proc As Process

    Sub New(ParamArray args() As String)
        Dim exe As String = Path.Combine(RepoRoot, "stubs", "Analyser", "bin", "Debug", "net48", "Analyser.exe")
        Dim info As New ProcessStartInfo("mono", """" & exe & """ " & String.Join(" ", args)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True}
        proc = Process.Start(info)
        Dim line As String = proc.StandardOutput.ReadLine()
        If line Is Nothing OrElse Not line.Contains("plugged in") Then Throw New InvalidOperationException("stand-in did not start: " & line)
    End Sub

    Sub Unplug()
        If proc.HasExited Then Return
        Process.Start("kill", "-TERM " & proc.Id).WaitForExit()
        proc.WaitForExit(10000)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Unplug()
    End Sub
End Class

''' <summary>The stand-in's antenna with its default settings: a series RLC of 40 ohm and Q 10, resonant at 145 MHz.</summary>
Friend Module Antenna
    Function Gamma(fKHz As Double) As Numerics.Complex
        Dim z As New Numerics.Complex(40, 40 * 10 * (fKHz / 145000 - 145000 / fKHz))
        Return (z - 50) / (z + 50)
    End Function

    Function Sweep(form As TSeriesPCHost) As TSeriesPCHost.Data2ThreadStruct
        Return GetMember(form, "GlobalThData")
    End Function

    ''' <summary>Starts sweeping once the device is seen, and waits for a sweep with points.</summary>
    Sub StartSweeping(form As TSeriesPCHost)
        Assert.True(WaitFor(Function() form.CheckBox1.Enabled), form.Label4.Text)
        form.CheckBox1.Checked = True
        Assert.True(WaitFor(Function() form.Chart1.Series(0).Points.Count > 0 AndAlso form.Label4.Text.Contains(" connected to ")), form.Label4.Text)
    End Sub

    ''' <summary>Waits for a whole sweep made after this call: a sweep the stopped thread had already
    ''' handed to the chart may still be drawn once, so the second one drawn is taken.</summary>
    Function NextSweep(form As TSeriesPCHost) As TSeriesPCHost.Data2ThreadStruct
        For i As Integer = 1 To 2
            form.Chart1.Series(0).Points.Clear()
            Assert.True(WaitFor(Function() form.Chart1.Series(0).Points.Count > 0))
        Next
        Return Sweep(form)
    End Function
End Module
