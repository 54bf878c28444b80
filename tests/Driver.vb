<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs Form1 on the test's thread as the program runs it, with the registry and checkedCall.txt
''' it reads, JTDX's UDP datagrams, its timer and its events. Each MessageBox it shows is closed
''' and its text kept in Messages.
''' </summary>
Public NotInheritable Class Driver
    Implements IDisposable

    Public Const Port As Integer = 47123
    Public Const SettingsKey As String = "Software\SYDARA\QTH_Checker"
    Public Shared ReadOnly SavePath As String = Path.Combine(
        Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "SYDARA", "MobileFinder", "checkedCall.txt")

    Public ReadOnly Form As Form1
    Public ReadOnly Messages As New List(Of String)
    Private ReadOnly closer As New Timer With {.Interval = 50}

    Public Sub New()
        AddHandler closer.Tick, AddressOf CloseMessageBox
        closer.Start()
        Form = New Form1()
        Form.Show()
    End Sub

    ''' <summary>Forgets the settings and the saved list, then stores port as the program does.</summary>
    Public Shared Sub Reset(Optional port As String = "47123")
        Registry.CurrentUser.DeleteSubKeyTree(SettingsKey, False)
        File.Delete(SavePath)
        If port IsNot Nothing Then
            Using key = Registry.CurrentUser.CreateSubKey(SettingsKey)
                key.SetValue("Port", port)
            End Using
        End If
    End Sub

    Private Sub CloseMessageBox(sender As Object, e As EventArgs)
        For Each open As Form In Application.OpenForms
            If open.GetType().Name = "MessageBoxForm" Then
                Messages.Add(CStr(open.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(open)))
                open.Close()
                Return
            End If
        Next
    End Sub

    ''' <summary>Pumps messages, so the timer ticks, until done holds; fails after five seconds.</summary>
    Public Sub WaitFor(done As Func(Of Boolean))
        Dim watch = Stopwatch.StartNew()
        While Not done()
            If watch.ElapsedMilliseconds > 5000 Then Throw New TimeoutException()
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        End While
    End Sub

    ''' <summary>Sends datagrams to the form's port; then waits until a listed line ends with last.</summary>
    Public Sub Send(last As String, ParamArray datagrams As Byte()())
        Using udp As New UdpClient()
            For Each packet In datagrams
                udp.Send(packet, packet.Length, "127.0.0.1", Port)
            Next
        End Using
        WaitFor(Function() MobileLines().Concat(FixedLines()).Any(Function(l) l.EndsWith(last)))
    End Sub

    ''' <summary>A JTDX decode (type 2): text heard at freq Hz in the audio passband.</summary>
    Public Shared Function Decode(text As String, freq As Integer) As Byte()
        Return Datagram(2, "JTDX", CByte(1), 3600000, -5, 0.1R, freq, "~", text, CByte(0), CByte(0))
    End Function

    ''' <summary>
    ''' A datagram of the decoders' UDP format: magic, schema, type and id, then the fields,
    ''' big-endian, each string behind its length.
    ''' </summary>
    Public Shared Function Datagram(type As Integer, id As String, ParamArray fields As Object()) As Byte()
        Dim data As New List(Of Byte)
        For Each field In New Object() {&HADBCCBDA, 2, type, id}.Concat(fields)
            If TypeOf field Is String Then
                Dim text = Encoding.UTF8.GetBytes(CStr(field))
                data.AddRange(BitConverter.GetBytes(text.Length).Reverse())
                data.AddRange(text)
            ElseIf TypeOf field Is Byte Then
                data.Add(CByte(field))
            Else
                data.AddRange(CType(BitConverter.GetBytes(field), Byte()).Reverse())
            End If
        Next
        Return data.ToArray()
    End Function

    Public Function MobileLines() As String()
        Return Form.RichTextBox1.Lines.Where(Function(l) l <> "").ToArray()
    End Function

    Public Function FixedLines() As String()
        Return Form.RichTextBox2.Lines.Where(Function(l) l <> "").ToArray()
    End Function

    ''' <summary>Calls a control's protected On... or Process... method, as a click or key does.</summary>
    Public Shared Sub Raise(target As Control, method As String, e As Object)
        target.GetType().GetMethod(method, BindingFlags.NonPublic Or BindingFlags.Instance, Nothing, {e.GetType()}, Nothing).Invoke(target, {e})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Close()
        closer.Dispose()
        Application.DoEvents()
    End Sub

End Class
