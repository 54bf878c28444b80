''' <summary>What goes to HAMLOG's input window (the stand-in in stubs/) and comes back from it.</summary>
Public Class HamlogTests

    <Fact>
    Public Sub HSendsTheTopFixedCallToHamlogAndChecksIt()
        ' Driver.Reset clears the settings key and checkedCall.txt, then stores port 47123, so the
        ' form starts bound and with nothing checked.
        Driver.Reset()
        Using app As New Driver()
            ' Send returns only once JH2XYZ ends a listed line, so both calls are in the fixed
            ' list before the click, with JA1ABC at 1200 Hz on top.
            app.Send("JH2XYZ", Driver.Decode("CQ JA1ABC PM95", 1200), Driver.Decode("CQ JH2XYZ PM95", 1300))
            app.Form.Button1.PerformClick()
            ' The top fixed line is expected to move into RichTextBox3 and its call into TextBox2,
            ' and Label4's count goes from none to 1.
            Assert.Equal("1200  JA1ABC", app.Form.RichTextBox3.Text)
            Assert.Equal("JA1ABC", app.Form.TextBox2.Text)
            Assert.Equal("固定局 (1)", app.Form.Label4.Text)
            app.Send("JE1QQQ", Driver.Decode("CQ JE1QQQ PM95", 1400))
            ' JA1ABC has left the fixed list, and a call heard later is appended below JH2XYZ.
            Assert.Equal({"1300  JH2XYZ", "1400  JE1QQQ"}, app.FixedLines())

            app.Form.TextBox2.Text = ""
            ' With TextBox2 emptied, the double-click is expected to put back the last call sent,
            ' JA1ABC.
            Driver.Raise(app.Form.TextBox2, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal("JA1ABC", app.Form.TextBox2.Text)

            ' Enter through ProcessDialogKey is expected to act like Button1 on the new top line,
            ' JH2XYZ, raising the count to 2.
            Driver.Raise(app.Form, "ProcessDialogKey", Keys.Enter)
            Assert.Equal("1300  JH2XYZ", app.Form.RichTextBox3.Text)
            Assert.Equal("固定局 (2)", app.Form.Label4.Text)
            ' JA1ABC heard again at 1500 Hz is not listed once checked; the wait ends on JF1SSS at
            ' 1600.
            app.Send("JF1SSS", Driver.Decode("CQ JA1ABC PM95", 1500), Driver.Decode("CQ JF1SSS PM95", 1600))
            Assert.Equal({"1400  JE1QQQ", "1600  JF1SSS"}, app.FixedLines())
            Assert.Empty(app.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub ALeftClickOnAMobileLineCopiesItsReferenceNumber()
        Driver.Reset()
        Using app As New Driver()
            app.Send("PK-12",
                     Driver.Decode("CQ JA1AAA/1 100110 PM95", 1000),
                     Driver.Decode("CQ JA2BBB/2 12345C", 1100),
                     Driver.Decode("CQ JA3CCC/P JP-1234 PK-0123", 1200),
                     Driver.Decode("CQ JA4DDD/P PK-12", 1300))
            Dim box = app.Form.RichTextBox1
            Dim copied = Enumerable.Range(0, 4).Select(
                Function(line)
                    ' Presetting the clipboard shows whether a click replaced it, including with
                    ' an empty string.
                    Clipboard.SetText("before")
                    ' The point is three characters into the line, and the click lands two pixels
                    ' below its top, inside the text.
                    Dim at = box.GetPositionFromCharIndex(box.GetFirstCharIndexFromLine(line) + 3)
                    Driver.Raise(box, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, at.X, at.Y + 2, 0))
                    Return Clipboard.GetText()
                End Function).ToArray()
            ' Expected: the six digits, the 12345C form, only the digits after PK- in a line that
            ' also has a JP- reference, and an empty clipboard for the short PK-12.
            Assert.Equal({"100110", "12345C", "0123", ""}, copied)
            Assert.Empty(app.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub WithHamlogClosedHAndTheDoubleClickAskForItAndChangeNothing()
        Driver.Reset()
        Using app As New Driver()
            app.Send("JA1ABC", Driver.Decode("CQ JA1ABC PM95", 1200))
            ' The variable makes HAMLOG count as closed; Finally clears it even on failure, so
            ' later tests see HAMLOG open.
            Environment.SetEnvironmentVariable("HAMLOG_STUB_CLOSED", "1")
            Try
                app.Form.Button1.PerformClick()
                app.Form.TextBox2.Text = "JH2XYZ"
                Driver.Raise(app.Form.TextBox2, "OnDoubleClick", EventArgs.Empty)
            Finally
                Environment.SetEnvironmentVariable("HAMLOG_STUB_CLOSED", Nothing)
            End Try
            ' The button and the double-click each show the same message once.
            Assert.Equal({"ハムログを開いてください。", "ハムログを開いてください。"}, app.Messages)
            Assert.Equal({"1200  JA1ABC"}, app.FixedLines())
            Assert.Equal("", app.Form.RichTextBox3.Text)
            Assert.Equal("固定局", app.Form.Label4.Text)
            ' Nothing moved from the fixed list, and TextBox2 keeps the typed call.
            Assert.Equal("JH2XYZ", app.Form.TextBox2.Text)
        End Using
    End Sub

End Class
