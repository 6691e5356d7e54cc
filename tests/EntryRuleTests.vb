''' <summary>The rules the frequency and point count entries rest on, with the T100
''' limits the form starts with: VHF 136000 to 174000 kHz in 25 kHz steps, 101 points.</summary>
Public Class EntryRuleTests
    ''' <summary>
    ''' Start entries that must be rejected: empty, not a number, above the 150000 stop, and below
    ''' the 136000 band floor; each case must leave 140000 and 150000 in place.
    ''' </summary>
    <Theory>
    <InlineData("", "150000")>
    <InlineData("abc", "150000")>
    <InlineData("160000", "150000")>
    <InlineData("100000", "150000")>
    Sub StartStop_BadEntryPutsBackTheLastGoodValues(start As String, [stop] As String)
        Using form As TSeriesPCHost = StartForm()
            form.TextBox6.Text = "150000"
            ' Entering 140000 first makes it the last good start, which a rejected entry must
            ' return to.
            TypeAndEnter(form.TextBox5, "140000")
            form.TextBox6.Text = [stop]
            TypeAndEnter(form.TextBox5, start)
            Assert.Equal("140000", form.TextBox5.Text)
            Assert.Equal("150000", form.TextBox6.Text)
        End Using
    End Sub

    <Fact>
    Sub CentreSpan_SpanPastTheBandEdgeIsCapped()
        Using form As TSeriesPCHost = StartForm()
            form.TextBox9.Text = "20000"
            ' A centre of 140000 with a span of 20000 would begin at 130000, under the 136000
            ' floor, so the span shrinks to 2 × (140000 − 136000) = 8000, giving 136000 to 144000.
            TypeAndEnter(form.TextBox8, "140000")
            Assert.Equal("136000", form.TextBox5.Text)
            Assert.Equal("144000", form.TextBox6.Text)
            Assert.Equal("8000", form.TextBox9.Text)
        End Using
    End Sub

    <Theory>
    <InlineData("2")>
    <InlineData("abc")>
    Sub PointCount_OutOfRangeIsPutBack(count As String)
        Using form As TSeriesPCHost = StartForm()
            form.MaxPointList.Text = count
            Raise(form.MaxPointList, "OnKeyUp", New KeyEventArgs(Keys.Enter))
            Assert.Equal("101", form.MaxPointList.Text)
            Assert.Equal(101, GetMember(form, "Number_of_Data_Points"))
        End Using
    End Sub
End Class
