Imports System.Text.RegularExpressions

Public Class StartTests
    <Fact>
    Sub Start_OpensWithVersionTitleAndNoDevice()
        Using form As TSeriesPCHost = StartForm()
            Assert.Matches("^\d+\.\d+\.\d+\.\d+$", form.Text)
            ' The label is polled, since the no-device text may appear after the form does.
            Assert.True(WaitFor(Function() form.Label4.Text = "No Device connected"))
            Assert.False(form.CheckBox1.Checked)
            Assert.False(form.CheckBox1.Enabled)
            ' Each of the four boxes starts empty and disabled.
            For Each box As TextBox In {form.TextBox5, form.TextBox6, form.TextBox8, form.TextBox9}
                Assert.Equal("", box.Text)
                Assert.False(box.Enabled)
            Next
        End Using
    End Sub
End Class
