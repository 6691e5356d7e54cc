Imports System.Diagnostics
Imports System.IO

Public Class PrintExitTests
    ' cups-pdf's Out directory (/etc/cups/cups-pdf.conf: ${HOME}/PDF).
    Private Shared ReadOnly PdfDir As String = Path.Combine(Environment.GetEnvironmentVariable("HOME"), "PDF")

    <Fact>
    Sub Print_OkInDialogPrintsTheWindowToPdf()
        ' The start time is moved back one second, so a PDF stamped slightly before this clock
        ' reading still passes the later last-write-time check of at least started.
        Dim started As DateTime = DateTime.UtcNow.AddSeconds(-1)
        Using form As TSeriesPCHost = StartForm()
            ' Button4's click runs inside WithDialogs, whose handler presses OK in the dialog that
            ' appears, and the result must equal 1.
            Assert.Equal(1, WithDialogs(AddressOf form.Button4.PerformClick, Function(dialog) ClickButton(dialog, "OK")))
        End Using

        ' A new PDF that poppler can render, page 1 not blank.
        Dim png As String = Path.Combine(Path.GetTempPath(), "PrintExitTests-page")
        ' A file counts only if it is new and pdftoppm exits 0 rendering page 1 at 20 dpi; a PDF
        ' that is still incomplete fails that check rather than the assertion, and 30 is passed to
        ' WaitFor as its limit.
        Assert.True(WaitFor(Function() Directory.Exists(PdfDir) AndAlso Directory.GetFiles(PdfDir, "*.pdf").Any(
                            Function(f) File.GetLastWriteTimeUtc(f) >= started AndAlso Run("pdftoppm", "-q -r 20 -f 1 -l 1 -singlefile -png """ & f & """ " & png) = 0), 30),
                    "no new PDF in " & PdfDir)
        ' With -singlefile, pdftoppm writes exactly png & ".png" with no page-number suffix, which
        ' is the path opened here.
        Using page As New Bitmap(png & ".png")
            Dim inked As Integer = 0
            For y As Integer = 0 To page.Height - 1
                For x As Integer = 0 To page.Width - 1
                    Dim c As Color = page.GetPixel(x, y)
                    ' A pixel is inked when any channel is below 245, so (250, 250, 244) counts
                    ' but pure or near white does not.
                    If c.R < 245 OrElse c.G < 245 OrElse c.B < 245 Then inked += 1
                Next
            Next
            ' Integer division sets the bar: a 100×200 image has 20000 pixels, so more than 2000
            ' must be inked.
            Assert.True(inked > page.Width * page.Height \ 10, $"page 1 nearly blank: {inked} of {page.Width * page.Height} pixels")
        End Using
    End Sub

    <Fact>
    Sub Exit_ButtonEndsTheProgram()
        ' The Debug net48 build under RepoRoot is run under mono as a separate process, so Exit is
        ' observed as a real process exit.
        Dim exe As String = Path.Combine(RepoRoot, "src", "bin", "Debug", "net48", "TSeriesPCHost.exe")
        ' Same environment (MONO_IOMAP, MONO_CONFIG, DISPLAY).
        Using program As Process = Process.Start(New ProcessStartInfo("mono", """" & exe & """") With {.UseShellExecute = False})
            ' The Finally kills the program if Exit did not end it, so a failed assertion does not
            ' leave it running.
            Try
                ' Wait for the Exit button's window (Mono names each X window after its control's text), click its middle.
                Assert.Equal(0, Run("timeout", "30 xdotool search --sync --onlyvisible --name ^Exit$ mousemove --window %1 60 17 click 1"))
                ' The xdotool step is already capped by timeout at 30 seconds and must return 0;
                ' after that, WaitForExit returns False if the process is still alive after 5000
                ' ms.
                Assert.True(program.WaitForExit(5000), "still running 5 s after Exit")
            Finally
                If Not program.HasExited Then program.Kill()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Run starts the command without the shell, blocks with no time limit until it exits, and
    ''' returns its exit code; callers treat 0 as success.
    ''' </summary>
    Private Shared Function Run(file As String, args As String) As Integer
        Using p As Process = Process.Start(New ProcessStartInfo(file, args) With {.UseShellExecute = False})
            p.WaitForExit()
            Return p.ExitCode
        End Using
    End Function
End Class
