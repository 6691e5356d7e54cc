Namespace My
    ' The compiler's WindowsForms My template supplies Sub Main, which runs this application.
    Partial Friend Class MyApplication
        Protected Overrides Sub OnCreateMainForm()
            Me.MainForm = Global.T_Series_PC_Host.TSeriesPCHost
        End Sub
    End Class
End Namespace
