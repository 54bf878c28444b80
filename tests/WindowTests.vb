''' <summary>The window's own jobs: the port, the two lists, its buttons and its copy menus.</summary>
Public Class WindowTests

    <Fact>
    Public Sub FirstStartAsksForThePortThatCloseStoresAndTheNextStartBinds()
        ' Passing Nothing deletes the settings and writes no Port value, as on a first start.
        Driver.Reset(port:=Nothing)
        Dim bounds As Rectangle
        Using first As New Driver()
            Assert.Equal({"ポート番号をセットして、一度終了・再起動させてください。"}, first.Messages)
            first.Form.TextBox1.Text = CStr(Driver.Port)
            ' Bounds are read back rather than taken from these arguments, since Windows may
            ' adjust a requested size.
            first.Form.SetBounds(31, 42, 250, 500)
            bounds = first.Form.Bounds
        End Using
        ' Closing the form is expected to have stored the port typed into TextBox1 and each of the
        ' four bounds as its own value.
        Using key = Registry.CurrentUser.OpenSubKey(Driver.SettingsKey)
            Assert.Equal(CStr(Driver.Port), key.GetValue("Port"))
            Assert.Equal({bounds.Left, bounds.Top, bounds.Width, bounds.Height},
                         {"Left", "Top", "Width", "Height"}.Select(Function(name) CInt(key.GetValue(name))))
        End Using
        ' The second start reads the stored port, binds with no message and restores the saved
        ' bounds.
        Using second As New Driver()
            Assert.Empty(second.Messages)
            Assert.Equal("Ready", second.Form.Label2.Text)
            Assert.Equal(bounds, second.Form.Bounds)
        End Using
    End Sub

    <Fact>
    Public Sub APortOutsideTheRangeBindsNothing()
        ' 65536 is one above the largest UDP port, so the port is refused with one message and
        ' Label2 stays Waiting.
        Driver.Reset("65536")
        Using app As New Driver()
            Assert.Equal({"有効なポート番号（1～65535）を入力してください。"}, app.Messages)
            Assert.Equal("Waiting", app.Form.Label2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ADecodeWithAReferenceNumberIsListedOnceAsAMobileStation()
        Driver.Reset()
        Using app As New Driver()
            ' The type 12 logged-ADIF datagram with a reference in its comment, the type 0
            ' heartbeat and the decode at 0 Hz are all expected to be left out of the list.
            app.Send("JF1ZZZ PM95",
                     Driver.Datagram(12, "JTDX", "<call:8>JA9AAA/P <comment:7>PK-0777 <eor>"),
                     Driver.Datagram(0, "WSJT-X", 3, "2.7.0", "r8021"),
                     Driver.Decode("CQ JA9CCC/P PK-0999", 0),
                     Driver.Decode("CQ JA3ABC/P PK-0123", 1500),
                     Driver.Decode("CQ JA3ABC/P PK-0123", 1500),
                     Driver.Decode("CQ 100110 JF1ZZZ PM95", 850))
            ' Each mobile line starts with hh:mm and a space, and the frequency is padded to four
            ' digits, so 850 shows as 0850.
            Dim time = "^\d\d:\d\d "
            ' The repeated JA3ABC decode appears once, and the 100110 line counts as mobile though
            ' its call has no suffix.
            Assert.Collection(app.MobileLines(),
                              Sub(l) Assert.Matches(time & "1500  CQ JA3ABC/P PK-0123$", l),
                              Sub(l) Assert.Matches(time & "0850  CQ 100110 JF1ZZZ PM95$", l))
        End Using
    End Sub

    <Fact>
    Public Sub AJapaneseCallIsListedOnceAsAFixedStation()
        Driver.Reset()
        Using app As New Driver()
            app.Send("JE1ZZZ",
                     Driver.Decode("CQ JA1ABC PM95", 1200),
                     Driver.Decode("JA1ABC JH2XYZ R-12", 1300),
                     Driver.Decode("CQ JA1ABC PM95", 1400),
                     Driver.Decode("CQ DL1ABC JO62", 1500),
                     Driver.Decode("CQ JR1XX/2 PM95", 1600),
                     Driver.Decode("CQ JA2ABC/P PM84", 1650),
                     Driver.Decode("CQ JA1QQQ/MM PM95", 1660),
                     Driver.Decode("CQ JE1ZZZ/QRP PM95", 1700))
            ' Expected: the repeat of JA1ABC is dropped, JH2XYZ is taken from the second word of a
            ' reply, DL1ABC is skipped, /2, /P and /QRP are cut off, and JA1QQQ/MM is left out.
            Assert.Equal({"1200  JA1ABC", "1300  JH2XYZ", "1600  JR1XX", "1650  JA2ABC", "1700  JE1ZZZ"}, app.FixedLines())
        End Using
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheFixedListAndACallHeardAgainIsListedAgain()
        Driver.Reset()
        Using app As New Driver()
            app.Send("JA1ABC", Driver.Decode("CQ JA1ABC PM95", 1200))
            ' Button2 is expected both to empty the list and to forget the calls heard, so JA1ABC
            ' at 1300 is listed again.
            app.Form.Button2.PerformClick()
            Assert.Empty(app.FixedLines())
            app.Send("JA1ABC", Driver.Decode("CQ JA1ABC PM95", 1300))
            Assert.Equal({"1300  JA1ABC"}, app.FixedLines())
        End Using
    End Sub

    <Fact>
    Public Sub RestoreTakesACallOutOfTheCheckedList()
        Driver.Reset()
        Directory.CreateDirectory(Path.GetDirectoryName(Driver.SavePath))
        ' The file is written before the form starts, and Button4 then loads it as the checked
        ' list.
        File.WriteAllLines(Driver.SavePath, {"JA1ABC", "JH2XYZ"})
        Using app As New Driver()
            app.Form.Button4.PerformClick()
            app.Form.TextBox2.Text = "JA1ABC"
            app.Form.Button3.PerformClick()
            app.Form.TextBox2.Text = "JA9ZZZ"
            app.Form.Button3.PerformClick()
            ' Button3 shows one message for a call it restores and a different one for a call that
            ' was not in the list.
            Assert.Equal({"JA1ABC は復活しました", "JA9ZZZ は無かったですよ"}, app.Messages)
            ' JH2XYZ is still checked, so only the restored JA1ABC is listed.
            app.Send("JA1ABC", Driver.Decode("CQ JH2XYZ PM95", 1200), Driver.Decode("CQ JA1ABC PM95", 1300))
            Assert.Equal({"1300  JA1ABC"}, app.FixedLines())
        End Using
    End Sub

    <Fact>
    Public Sub TheSmallTextBoxTurnsTypedTextToUpperCase()
        Driver.Reset()
        Using app As New Driver()
            ' Setting Text directly, with no key press, is enough for the upper-casing.
            app.Form.TextBox2.Text = "ja1abc"
            Assert.Equal("JA1ABC", app.Form.TextBox2.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ClosingSavesTheCheckedListThatOpenReadsBackInPlaceOfTheCurrentOne()
        Driver.Reset()
        Using first As New Driver()
            first.Form.Button4.PerformClick()
            ' With no saved file, Button4 shows one message and then hides itself.
            Assert.Equal({"保存ファイルが見つかりません。"}, first.Messages)
            Assert.False(first.Form.Button4.Visible)
        End Using
        File.WriteAllLines(Driver.SavePath, {"JA1ABC", "JH2XYZ"})
        Using second As New Driver()
            second.Form.Button4.PerformClick()
            ' The file is deleted while the form is open; closing is expected to write the loaded
            ' list again, in no fixed order, hence the OrderBy.
            File.Delete(Driver.SavePath)
        End Using
        Assert.Equal({"JA1ABC", "JH2XYZ"}, File.ReadAllLines(Driver.SavePath).OrderBy(Function(c) c))
        Using third As New Driver()
            third.Send("JA1ABC", Driver.Decode("CQ JA1ABC PM95", 1200))
            third.Form.Button4.PerformClick()
            ' Label4 is expected to count the two calls read from the file, and the JA1ABC line
            ' heard before opening stays listed.
            Assert.Equal("固定局 (2)", third.Form.Label4.Text)
            Assert.False(third.Form.Button4.Visible)
            third.Send("JE1ZZZ", Driver.Decode("CQ JH2XYZ PM95", 1300), Driver.Decode("CQ JE1ZZZ PM95", 1400))
            ' JH2XYZ, checked by the file, is not listed, while JE1ZZZ is.
            Assert.Equal({"1200  JA1ABC", "1400  JE1ZZZ"}, third.FixedLines())
            Assert.Empty(third.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub AClickOnTheLineAboveTheFixedListCopiesTheCall()
        Driver.Reset()
        Using app As New Driver()
            app.Form.RichTextBox3.Text = "1200  JA1ABC"
            Driver.Raise(app.Form.RichTextBox3, "OnClick", EventArgs.Empty)
            ' Only the call after the frequency and the two spaces is expected on the clipboard.
            Assert.Equal("JA1ABC", Clipboard.GetText())
        End Using
    End Sub

    <Fact>
    Public Sub ARightClickOnEitherListGivesACopyMenu()
        Driver.Reset()
        Using app As New Driver()
            app.Send("JA1ABC", Driver.Decode("CQ JA3ABC/P PK-0123", 1500), Driver.Decode("CQ JA1ABC PM95", 1200))
            For Each pair In {(app.Form.RichTextBox1, "PK-0123"), (app.Form.RichTextBox2, "JA1ABC")}
                Dim list = pair.Item1
                ' The right-click comes before the Select, so the menu is expected to copy
                ' whatever is selected when its first item is clicked.
                Driver.Raise(list, "OnMouseDown", New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0))
                list.Select(list.Text.IndexOf(pair.Item2), pair.Item2.Length)
                Dim copy = list.ContextMenuStrip.Items(0)
                Assert.Equal("コピー", copy.Text)
                copy.PerformClick()
                Assert.Equal(pair.Item2, Clipboard.GetText())
            Next
        End Using
    End Sub

End Class
