Public Module RichTextBoxExtensions

    ''' <summary>
    ''' Adds text as a line of its own at the end of box, unless box already holds that line.
    ''' </summary>
    Public Sub AppendTextIfNotExists(box As RichTextBox, text As String)
        If box.Lines.Contains(text) Then Return
        ' After "H" the box's text ends without a line break, so one is added first.
        If box.TextLength > 0 AndAlso Not box.Text.EndsWith(vbLf) Then box.AppendText(vbCrLf)
        box.AppendText(text)
    End Sub

End Module
