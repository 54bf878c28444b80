' Listens for UDP datagrams on a port stored in the registry and sorts each decoded text line into
' a mobile buffer or a fixed buffer. The receive callback only appends to the IdouData and
' KoteiData strings. A 400 ms Windows Forms timer consumes the unread tail of each buffer on the
' UI thread. New mobile lines go to RichTextBox1, and new Japanese fixed calls that have not been
' handled go to RichTextBox2. Clicks and buttons send a number or a call to the window of class
' TThwin with WM_COPYDATA, and WndProc captures that window's replies into hamCall. Window bounds
' and the port are kept under the current user's registry key, and the handled-call set is written
' to a text file on close and reloaded by Button4.
Imports Microsoft.Win32
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Threading
Public Class Form1

    ''' <summary>
    ''' Passing the structure ByRef marshals it and hands its address as lParam, which WM_COPYDATA
    ''' requires; the call returns only after the target window has handled the message.
    ''' </summary>
    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function SendMessage(hWnd As IntPtr, Msg As UInteger, wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As IntPtr
    End Function

    ''' <summary>
    ''' Passing IntPtr.Zero as the window name matches by class name alone; the result is
    ''' IntPtr.Zero when no such window exists, and every caller tests for that before sending.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As IntPtr) As IntPtr
    ''' <summary>
    ''' Same shape as SendMessage above but bound to the ANSI entry point; it is called only from
    ''' SendAnsiString.
    ''' </summary>
    Public Declare Function SendMessageA Lib "user32" Alias "SendMessageA" (ByVal hwnd As IntPtr, ByVal wMsg As UInteger, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As IntPtr

    ''' <summary>
    ''' Assigned in Form1_Load only after the port parses and the bind succeeds, so it can still be
    ''' Nothing at close, which FormClosing checks.
    ''' </summary>
    Private udpReceiver As UdpClient = Nothing

    Private contextMenuStrip1 As New ContextMenuStrip
    Private threadTimer As Threading.Timer
    Dim checkedCallPath As String = Path.Combine(Application.StartupPath, "checkedCall.txt")

    Private Const WM_VSCROLL As Integer = 277
    Private Const SB_LINEDOWN As Integer = 1
    ''' <summary>
    ''' 74 is 0x4A, the WM_COPYDATA message number; it is used both for sending and for recognising
    ''' incoming data in WndProc.
    ''' </summary>
    Private Const WM_COPYDATA As UInteger = 74

    ' === 受信データ一時保存 ===
    Dim IdouData As String = ""
    ''' <summary>
    ''' Both buffers only grow: ReceiveCallback appends whole CRLF-terminated lines, and nothing
    ''' ever shortens them, so the read offsets below stay valid indexes.
    ''' </summary>
    Dim KoteiData As String = ""
    ''' <summary>
    ''' Offsets of the first unread character in each buffer; UiTimer_Tick advances them by exactly
    ''' the length it consumes.
    ''' </summary>
    Dim lastIdouPos As Integer = 0
    Dim lastKoteiPos As Integer = 0
    ''' <summary>
    ''' A Windows Forms timer, so Tick runs on the UI thread and may touch controls; it is started
    ''' only when Form1_Load gets past the port checks.
    ''' </summary>
    Dim uiTimer As New Windows.Forms.Timer()

    ' 表示済みのKey管理用
    Dim shownIdou As New HashSet(Of String)
    ''' <summary>
    ''' Calls already appended to RichTextBox2, to stop repeats while listed. Button2 clears it and
    ''' Button1 removes one entry. shownIdou above holds mobile message texts already shown and is
    ''' never cleared, so a given text appears once per run.
    ''' </summary>
    Dim koteiCalls As New HashSet(Of String)

    ' 固定局を抽出対象とする接尾語リスト
    Dim allowedSuffixes As String() = {"/P", "/QRP", "/1", "/2", "/3", "/4", "/5", "/6", "/7", "/8", "/9", "/ QRP", "/POTA", "/HMT"}


    '----------------------------------------------------------------------------------
    'P/QRPの着信局をチェックするためのリスト
    Dim Running As Boolean             ' プログラム動作中
    ''' <summary>
    ''' Calls handled via Button1; UiTimer_Tick never lists them again. The set is written to a file
    ''' on close and replaced wholesale by Button4.
    ''' </summary>
    Dim checkedCall As New HashSet(Of String)  '<==リストではなく重複のないHashSetにする
    ''' <summary>
    ''' Shown in Label4; Button1 adds one per press, and Button4 resets it to the size of the loaded
    ''' set.
    ''' </summary>
    Dim checkedCount As Integer         ' チェック数
    Dim IdouCount As Integer = 0        '移動局の正解数

    ''' <summary>
    ''' Written by WndProc when a reply arrives with dwData 1; TextBox2_DoubleClick clears it and
    ''' then polls it through WaitForValue.
    ''' </summary>
    Dim hamCall As String = ""      '応答地ハムログコール
    Dim mode As String = ""
    Private Shared ReadOnly regexIgnore As New Regex("^(8[NJK]\w{2})", RegexOptions.IgnoreCase)

    ''' <summary>
    ''' Freq is the first four characters of a buffered line (digits or "----"), and CallSign is the
    ''' second token after suffix stripping.
    ''' </summary>
    Public Class KoteiItem
        Public Property Freq As String
        Public Property CallSign As String
    End Class

    Public Class SharedVariables
        Public Shared ssDisp() As String
    End Class

    ''' <summary>
    ''' Field order and types follow the Win32 COPYDATASTRUCT; structures default to sequential
    ''' layout, so dwData is pointer-sized and cbData is the byte count at lpData, including any
    ''' terminating null the sender chooses to send.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure


    Public Sub New()

        ' この呼び出しは、Windows フォーム デザイナーで必要です。
        InitializeComponent()

        ' InitializeComponent() 呼び出しの後で初期化を追加します。

    End Sub

    ' ウィンドウの設定をレジストリから読み込む
    Private Sub LoadWindowSettings()
        Try
            ' OpenSubKey returns Nothing when the key does not exist yet, so on a first run the
            ' designer bounds are kept.
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SYDARA\QTH_Checker")
                If key IsNot Nothing Then
                    ' Each GetValue falls back to the current bound, so a key holding only some of
                    ' the four values overrides only those.
                    Dim savedLeft As Integer = Convert.ToInt32(key.GetValue("Left", Me.Left))
                    Dim savedTop As Integer = Convert.ToInt32(key.GetValue("Top", Me.Top))
                    Dim savedWidth As Integer = Convert.ToInt32(key.GetValue("Width", Me.Width))
                    Dim savedHeight As Integer = Convert.ToInt32(key.GetValue("Height", Me.Height))

                    ' Manual start position is needed so the restored Left/Top are honoured when
                    ' the form is shown instead of being recomputed.
                    Me.StartPosition = FormStartPosition.Manual
                    Me.SetBounds(savedLeft, savedTop, savedWidth, savedHeight)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("ウィンドウの設定の読み込み中にエラーが発生しました: " & ex.Message)
        End Try
    End Sub

    Private Sub LoadStringSettings()
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SYDARA\QTH_Checker")
                If key IsNot Nothing Then
                    ' The port is stored as text; a missing value becomes "", which makes
                    ' Form1_Load ask the user to set it.
                    Dim UdpPort As String = key.GetValue("Port", "").ToString
                    TextBox1.Text = UdpPort

                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("文字列の設定の読み込み中にエラーが発生しました: " & ex.Message)
        End Try
    End Sub

    Private Sub ToolStripMenuItem_Click(sender As Object, e As EventArgs)
        If RichTextBox1.SelectedText <> "" Then
            Clipboard.SetText(RichTextBox1.SelectedText)
        End If
    End Sub

    Private Function ReadUInt32BE(br As BinaryReader) As UInteger
        ' Reverses the four bytes so a big-endian value decodes with BitConverter on a
        ' little-endian host, e.g. 00 00 01 2C gives 300.
        Dim a = br.ReadBytes(4) : Array.Reverse(a) : Return BitConverter.ToUInt32(a, 0)
    End Function

    Private Function ReadInt32BE(br As BinaryReader) As Integer
        Dim a = br.ReadBytes(4) : Array.Reverse(a) : Return BitConverter.ToInt32(a, 0)
    End Function

    Private Function ReadDoubleBE(br As BinaryReader) As Double
        ' Same byte reversal as above, applied to an eight-byte double.
        Dim a = br.ReadBytes(8) : Array.Reverse(a) : Return BitConverter.ToDouble(a, 0)
    End Function

    Private Function ReadQString(br As BinaryReader) As String
        ' The length prefix is a big-endian Int32; a negative value such as FF FF FF FF (-1)
        ' yields "", otherwise that many bytes are decoded as UTF-8.
        Dim length = ReadInt32BE(br)
        If length < 0 Then Return ""
        Dim data = br.ReadBytes(length)
        Return Encoding.UTF8.GetString(data)
    End Function

    Private Function CleanText(src As String) As String
        Dim sb As New StringBuilder(src.Length)
        For Each ch As Char In src
            ' Keeps CR and LF but drops every other control character, such as tab or null.
            If Not Char.IsControl(ch) OrElse ch = vbCr OrElse ch = vbLf Then sb.Append(ch)
        Next
        Return sb.ToString()
    End Function

    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        Running = True
        LoadWindowSettings()           ' 前回の位置サイズを復元
        LoadStringSettings()

        ' TextBox1からポート番号を取得
        If String.IsNullOrWhiteSpace(TextBox1.Text) OrElse TextBox1.Text = "Default" Then
            ' The port typed into TextBox1 is written to the registry only by SaveStringSettings
            ' at close, so the listener can bind only after a restart.
            MessageBox.Show("ポート番号をセットして、一度終了・再起動させてください。")
            ' Leaving here skips the listener, the Button4 styling and the timer, so nothing is
            ' received or shown for the rest of this run.
            Exit Sub
        End If

        Dim port As Integer
        ' TryParse rejects non-numeric text, and the range check keeps the value within valid UDP
        ' ports.
        If Not Integer.TryParse(TextBox1.Text, port) OrElse port <= 0 OrElse port > 65535 Then
            MessageBox.Show("有効なポート番号（1～65535）を入力してください。")
            Exit Sub
        End If

        ' UDP受信を開始
        Try

            ' IPAddress.Any binds every local interface; a port already in use throws here and is
            ' reported by the Catch.
            Dim endPoint As New Net.IPEndPoint(Net.IPAddress.Any, port)
            udpReceiver = New Net.Sockets.UdpClient(endPoint)
            ' The client is passed as the async state so the callback can re-arm itself; only one
            ' receive is pending at a time because each callback starts the next only when it
            ' finishes.
            udpReceiver.BeginReceive(New AsyncCallback(AddressOf ReceiveCallback), udpReceiver)
            Label2.ForeColor = Color.Blue  ' 青色に設定
            Label2.Text = "Ready"

        Catch ex As Exception
            ' After a failure the timer is still started below, but the buffers stay empty.
            MessageBox.Show("UDPソケットの初期化に失敗しました: " & ex.ToString(), "エラー", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Label2.ForeColor = Color.Red  ' 赤色に設定
            Label2.Text = "UDP初期化エラー"
        End Try

        ' --- ボタン4のスタイル設定 ---
        Button4.FlatStyle = FlatStyle.Flat              ' フラットスタイル
        Button4.BackColor = Color.White                 ' 背景色：白
        Button4.ForeColor = Color.Black                 ' 文字色：黒
        Button4.FlatAppearance.BorderSize = 1           ' 境界線の太さ
        Button4.FlatAppearance.BorderColor = Color.Blue ' 境界線の色：青
        Button4.FlatAppearance.MouseOverBackColor = Color.LightGray ' マウスオーバー時の色
        Button4.Font = New Drawing.Font("Segoe UI", 10, FontStyle.Bold) ' フォント（太字推奨）


        ' 「H」ボタンをEnterキーの代替にする
        Me.AcceptButton = Button1

        ' タイマー開始（0.4秒周期でUI更新）
        uiTimer.Interval = 400
        AddHandler uiTimer.Tick, AddressOf UiTimer_Tick
        uiTimer.Start()
    End Sub

    ' --- 非同期受信 ---
    Private Sub ReceiveCallback(ar As IAsyncResult)
        ' Runs on a thread-pool thread, so it only appends to the string buffers and leaves every
        ' control to UiTimer_Tick.
        Dim udp As UdpClient = CType(ar.AsyncState, UdpClient)
        Dim remote As IPEndPoint = Nothing
        Dim bytes As Byte()

        Try
            ' EndReceive throws once FormClosing has closed the client; leaving without calling
            ' BeginReceive ends the receive loop, and any other receive error ends it the same
            ' way.
            bytes = udp.EndReceive(ar, remote)
        Catch
            Exit Sub
        End Try

        ' --- 受信・下処理 ---
        Dim utf8 As String = Encoding.UTF8.GetString(bytes)
        ' Control characters are removed only from the text; the frequency below is still read
        ' from the raw bytes.
        utf8 = Regex.Replace(utf8, "[\x00-\x1F]", "").Trim()

        ' Datagrams carrying ADIF markers are skipped. Every early exit must call BeginReceive
        ' again, or listening stops.
        If Regex.IsMatch(utf8, "<\s*adif", RegexOptions.IgnoreCase) OrElse
           Regex.IsMatch(utf8, "<\s*eor", RegexOptions.IgnoreCase) OrElse
           Regex.IsMatch(utf8, "<\s*eof", RegexOptions.IgnoreCase) Then
            udp.BeginReceive(AddressOf ReceiveCallback, udp)
            Exit Sub
        End If

        ' Keeps only the text after the last "~", e.g. "abc ~ CQ JA1ABC PM95" becomes "CQ JA1ABC
        ' PM95"; text without "~" is kept whole.
        Dim idx As Integer = utf8.LastIndexOf("~"c)
        If idx >= 0 Then utf8 = utf8.Substring(idx + 1).Trim()

        Dim freq As String = "----"
        ' Index 42 is read below, so at least 43 bytes are needed; shorter datagrams keep "----".
        If bytes.Length > 42 Then
            Dim freqInt As Integer
            ' Byte 15 chooses which byte pair forms the two-byte big-endian value, e.g.
            ' bytes(41)=7 and bytes(42)=208 give 7*256+208=2000, "2000". D4 pads 300 to "0300", so
            ' Freq is always four characters.
            If bytes(15) = 4 Then
                freqInt = bytes(39) * 256 + bytes(40)
            Else
                freqInt = bytes(41) * 256 + bytes(42)
            End If
            freq = freqInt.ToString("D4")
        End If
        ' A zero frequency, or text containing the tested marker string, is dropped without
        ' buffering.
        If freq = "0000" OrElse utf8.Contains("WSJT-X") Then
            udp.BeginReceive(AddressOf ReceiveCallback, udp)
            Exit Sub
        End If

        ' 受信結果に応じてバッファに蓄積（UIには出さない）
        Dim line As String = freq & "  " & utf8 & vbCrLf

        ' ClassifyStation returns a plain Boolean, so isMobile is never Nothing. Every line that
        ' reaches this point goes to one of the two buffers.
        Dim isMobile As Boolean? = ClassifyStation(utf8)
        ' A buffered line is four frequency characters, two spaces, the text and CRLF.
        ' ProcessIdouData and ProcessKoteiData split on CRLF and read the text from index 6.
        If isMobile IsNot Nothing Then
            If isMobile Then
                IdouData &= line
            Else
                KoteiData &= line
            End If
        End If

        ' 次の受信へ
        udp.BeginReceive(AddressOf ReceiveCallback, udp)
    End Sub

    ' === タイマー処理 ===
    Private Sub UiTimer_Tick(sender As Object, e As EventArgs)

        ' "HH:mm " is six characters, so in each RichTextBox1 line the frequency starts at index 6
        ' and the text at index 12, which RichTextBox1_MouseDown relies on.
        Dim timeStr As String = DateTime.Now.ToString("HH:mm ")

        ' 移動局処理
        If IdouData.Length > lastIdouPos Then
            ' Only the unread tail is processed, e.g. a 120-character buffer with the offset at 80
            ' yields 40 characters and moves the offset to 120, so each line is handled once.
            Dim newIdou = IdouData.Substring(lastIdouPos)
            lastIdouPos += newIdou.Length
            Dim newLines = ProcessIdouData(newIdou)
            If newLines.Count > 0 Then
                For Each ln In newLines : RichTextBox1.AppendText(timeStr & ln & vbCrLf) : Next
                ' Moving the caret to the end before ScrollToCaret keeps the newest line in view.
                RichTextBox1.SelectionStart = RichTextBox1.TextLength
                RichTextBox1.SelectionLength = 0
                RichTextBox1.ScrollToCaret()
            End If
        End If

        ' 固定局処理
        If KoteiData.Length > lastKoteiPos Then
            Dim newKotei = KoteiData.Substring(lastKoteiPos)
            lastKoteiPos += newKotei.Length
            Dim newItems = ProcessKoteiData(newKotei)
            For Each item In newItems
                Dim freq As String = item.Freq
                Dim call1 As String = item.CallSign
                Dim prefix As String = call1.Substring(0, 2)
                Dim japanPrefixes = {
        "JA", "JB", "JC", "JD", "JE", "JF", "JG", "JH", "JI", "JJ", "JK", "JL", "JM", "JN", "JO", "JP", "JQ", "JR", "JS",
        "7J", "7K", "7L", "7M", "7N", "8J", "8K", "8N"
    }
                ' A call is listed only if its first two characters are in the Japanese prefix
                ' list, it has not been handled, and it is not already listed, e.g. "JA1ABC"
                ' passes on "JA" while "K1ABC" fails on "K1".
                If Array.IndexOf(japanPrefixes, prefix) >= 0 AndAlso
                    Not checkedCall.Contains(call1) AndAlso
                    Not koteiCalls.Contains(call1) Then
                    RichTextBoxExtensions.AppendTextIfNotExists(RichTextBox2, freq & "  " & call1)
                    ' Recording the call keeps it from being listed again until Button1 or Button2
                    ' releases it.
                    koteiCalls.Add(call1)
                End If
            Next
        End If

    End Sub

    ' === 判定 ===
    Private Function ClassifyStation(stationText As String) As Boolean
        ' Blank text is treated as fixed.
        If String.IsNullOrWhiteSpace(stationText) Then Return False ' ← Nothing を返さないように

        Dim s As String = stationText.ToUpper().Trim()
        ' Mode names are removed first so they never count toward the rules below.
        s = Regex.Replace(s, "(?i)\b(?:FT8|FT4|JTDX|PFT8)\b", "").Trim()

        ' Text left as only digits, spaces or hyphens, e.g. "-12", is treated as fixed.
        If String.IsNullOrWhiteSpace(s) OrElse Regex.IsMatch(s, "^[\d\s\-]+$") Then
            Return False ' ← 移動不明とし固定として扱う
        End If

        ' "PK" followed by an optional hyphen and digits, not preceded by a letter, marks mobile,
        ' e.g. "CQ PK-12".
        If Regex.IsMatch(s, "(^|[^A-Z])PK[-]?\d+", RegexOptions.IgnoreCase) Then Return True
        ' Any run of four or more digits marks mobile, e.g. "CQ JA1ABC 100110" is mobile while "CQ
        ' JA1ABC PM95" falls through to fixed.
        If Regex.IsMatch(s, "\d{4,}") Then Return True
        Return False
    End Function


    Private Function ProcessIdouData(data As String) As List(Of String)
        Dim newLines As New List(Of String)()
        ' Blank input yields an empty list, so nothing is appended.
        If String.IsNullOrWhiteSpace(data) Then Return newLines

        Dim lines As String() = data.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

        For Each ln In lines
            ' The key is the whole text after the frequency, so the same message on another
            ' frequency counts as a duplicate. The key is recorded before the blank check, so a
            ' line of exactly six characters gives an empty key and is never shown.
            If ln.Length >= 6 Then
                Dim senderCall = ln.Substring(6).Trim()

                ' すでに処理済みならスキップ
                If shownIdou.Contains(senderCall) Then Continue For
                shownIdou.Add(senderCall)

                If Not String.IsNullOrWhiteSpace(senderCall) Then
                    ' Trimより最初の文字列（周波数)を消さない
                    newLines.Add(ln.Trim())
                End If
            End If
        Next

        Return newLines
    End Function

    Private Function ProcessKoteiData(data As String) As List(Of KoteiItem)

        Dim newItems As New List(Of KoteiItem)()
        Dim lines As String() = data.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)

        For Each ln In lines
            If ln.Length >= 6 Then
                ' The frequency can be "----" when the datagram was too short.
                Dim FreqPart As String = ln.Substring(0, 4) ' 周波数 4桁を取得
                Dim rest As String = ln.Substring(6) ' コールサインを取得

                ' --- フィルター ---
                ' POTA/SOTA/QRP を除外（ただしコールが含まれる場合は残す）
                rest = Regex.Replace(rest, "(?i)\b(POTA|SOTA)\b|/QRP", "").Trim()

                ' Only calling or closing messages pass. The call is the second token, e.g. "CQ
                ' JA1ABC PM95" gives JA1ABC and "JA2XYZ JA1ABC RR73" gives JA1ABC, while "CQ DX
                ' JA1ABC" gives "DX", which the length test then drops.
                If rest.StartsWith("CQ", StringComparison.OrdinalIgnoreCase) OrElse
                           rest.Contains(" R-") OrElse rest.Contains(" R+") OrElse rest.Contains(" RR") OrElse rest.Contains(" 73") Then
                    Dim parts = rest.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                    If parts.Length >= 2 Then
                        Dim call1 As String = parts(1)
                        ' Each suffix is tested in list order against the current value, e.g.
                        ' "JA1ABC/P" becomes "JA1ABC".
                        For Each suffix In allowedSuffixes
                            If call1.EndsWith(suffix, StringComparison.OrdinalIgnoreCase) Then
                                call1 = call1.Substring(0, call1.Length - suffix.Length)
                            End If
                        Next
                        ' The listed suffixes are stripped first. Calls still containing "/" or of
                        ' 4 characters or fewer are dropped, so CallSign always has more than 4
                        ' characters when Substring(0, 2) reads the prefix.
                        If Not call1.Contains("/") AndAlso call1.Length > 4 Then
                            newItems.Add(New KoteiItem With {.Freq = FreqPart, .CallSign = call1})
                        End If
                    End If
                End If
            End If
        Next

        Return newItems
    End Function


    Private Sub SaveWindowSettings()
        Try
            ' CreateSubKey opens the key or creates it, so saving works on a first run.
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\SYDARA\QTH_Checker")
                If key IsNot Nothing Then
                    key.SetValue("Left", Me.Left)
                    key.SetValue("Top", Me.Top)
                    key.SetValue("Width", Me.Width)
                    key.SetValue("Height", Me.Height)
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("ウィンドウの設定の保存中にエラーが発生しました: " & ex.Message)
        End Try
    End Sub

    Private Sub SaveStringSettings()

        ' レジストリへ保存
        Try
            Using key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\SYDARA\QTH_Checker")
                If key IsNot Nothing Then
                    Dim UdpPort As String = TextBox1.Text
                    ' A blank port is not written, so the previously stored value is kept.
                    If Not String.IsNullOrWhiteSpace(UdpPort) Then
                        key.SetValue("Port", UdpPort)
                    End If
                End If
            End Using
        Catch ex As Exception
            MessageBox.Show("文字列の設定の保存中にエラーが発生しました: " & ex.Message)
        End Try

        ' checkedCall をテキストファイルに保存（上書き）
        Try
            Dim appDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Dim saveDir As String = IO.Path.Combine(appDataPath, "SYDARA", "MobileFinder")
            ' Same file that Button4 reads back.
            Dim savePath As String = IO.Path.Combine(appDataPath, "SYDARA", "MobileFinder", "checkedCall.txt")

            If Not IO.Directory.Exists(saveDir) Then
                IO.Directory.CreateDirectory(saveDir)
            End If

            ' Overwrites the file with one call per line; the order follows HashSet enumeration.
            IO.File.WriteAllLines(savePath, checkedCall)
        Catch ex As Exception
            MessageBox.Show("(H)保存に失敗しました: " & ex.Message)
        End Try
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        ' UDP リスナーの停止とリソースの解放
        If udpReceiver IsNot Nothing Then
            ' Closing makes the pending EndReceive throw, which ends the receive loop in
            ' ReceiveCallback.
            udpReceiver.Close()
        End If

        'タイマー停止＆廃棄
        If uiTimer IsNot Nothing Then
            uiTimer.Stop()
            uiTimer.Dispose()
            uiTimer = Nothing
        End If

        ' 通常表示状態（最小化していない）かつサイズが有効な場合のみ保存
        If Me.WindowState <> FormWindowState.Minimized AndAlso Me.Width > 0 AndAlso Me.Height > 0 Then
            ' A minimized form reports off-screen coordinates, so bounds are saved only while it
            ' is in a normal or maximized state.
            SaveWindowSettings()       ' ウィンドウの位置とサイズを保存
        End If
        ' The port and the handled calls are saved whatever the window state.
        SaveStringSettings()
    End Sub

    Private Sub RichTextBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBox1.MouseDown

        ' --- 右クリックでコピー／左クリックで6桁抽出→ハムログ送信 ---

        Dim HLhandle As Long

        ' 右クリックの時、コピーメニューを表示させます
        If e.Button = MouseButtons.Right Then
            ' A fresh menu is built on each right-click, and the previous one is disposed before
            ' replacing it so menus do not pile up.
            Dim menuStrip As New ContextMenuStrip
            Dim CopyMenuItem As New ToolStripMenuItem("コピー")
            AddHandler CopyMenuItem.Click, Sub()
                                               If RichTextBox1.SelectedText <> "" Then Clipboard.SetText(RichTextBox1.SelectedText)
                                           End Sub
            menuStrip.Items.Add(CopyMenuItem)
            RichTextBox1.ContextMenuStrip?.Dispose()
            RichTextBox1.ContextMenuStrip = menuStrip
        End If

        ' 左クリックの時
        If e.Button = MouseButtons.Left Then
            Try
                ' Maps the click point to the nearest character and then to its line.
                Dim CharIndex As Integer = RichTextBox1.GetCharIndexFromPosition(e.Location)
                Dim LineIndex As Integer = RichTextBox1.GetLineFromCharIndex(CharIndex)

                If RichTextBox1.Lines Is Nothing OrElse LineIndex < 0 OrElse LineIndex >= RichTextBox1.Lines.Length Then Exit Sub

                ' クリックされた行のテキストを取得
                Dim clickedLine As String = RichTextBox1.Lines(LineIndex).Trim()
                If String.IsNullOrWhiteSpace(clickedLine) Then Exit Sub

                ' The first 11 characters are the time and the frequency, e.g. "12:34 1500  CQ
                ' JA1ABC 100110" becomes "CQ JA1ABC 100110" after Substring and Trim.
                If clickedLine.Length > 11 Then
                    clickedLine = clickedLine.Substring(11).Trim()
                Else
                    Exit Sub
                End If

                Dim extractedValue As String = ""
                Dim containsJP As Boolean = Regex.IsMatch(clickedLine, "\bJP\d+\b", RegexOptions.IgnoreCase)

                ' --- 6桁優先抽出 ---
                Dim sixDigitMatch = Regex.Match(clickedLine, "\d{6}")
                ' A six-digit run wins first; a longer run yields its first six digits, e.g.
                ' "100110".
                If sixDigitMatch.Success Then
                    extractedValue = sixDigitMatch.Value

                Else
                    ' --- 5桁＋英1文字優先抽出 ---
                    Dim fiveDigitLetterMatch = Regex.Match(clickedLine, "(\d{5}[A-Z])", RegexOptions.IgnoreCase)
                    ' Next come five digits and a letter in either case, e.g. "12345A".
                    If fiveDigitLetterMatch.Success Then
                        extractedValue = fiveDigitLetterMatch.Groups(1).Value

                    Else
                        ' --- 4桁抽出（JP系を除外） ---
                        clickedLine = Regex.Replace(clickedLine, "JP\d{4}", "", RegexOptions.IgnoreCase).Trim()
                        clickedLine = Regex.Replace(clickedLine, "JP-\d{4}", "", RegexOptions.IgnoreCase).Trim()
                        ' Tokens of the form JP1234 or JP-1234 were removed just above so they
                        ' cannot match, and lookarounds keep the four digits from being part of a
                        ' longer run, e.g. "CQ JP-1234 4401" gives "4401".
                        Dim fourDigitMatch = Regex.Match(clickedLine, "(?<!\d)(\d{4})(?!\d)")
                        If fourDigitMatch.Success Then
                            extractedValue = fourDigitMatch.Groups(1).Value
                        End If
                    End If
                End If

                ' When nothing is found the clipboard is cleared and no message is sent.
                If String.IsNullOrEmpty(extractedValue) Then
                    Clipboard.Clear()
                    Exit Sub
                Else
                    Clipboard.SetText(extractedValue)
                End If

                HLhandle = FindWindow("TThwin", IntPtr.Zero)
                If HLhandle = IntPtr.Zero Then
                    MessageBox.Show("ハムログを開いてください。")
                    Exit Sub
                End If

                ' A message with code 16 and no text is sent before the value.
                Dim pText As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(Nothing)
                Dim lngMsg As Integer = 16

                Dim sendData As COPYDATASTRUCT
                sendData.dwData = lngMsg
                sendData.cbData = 1
                sendData.lpData = pText
                SendMessage(HLhandle, WM_COPYDATA, Me.Handle, sendData)
                Runtime.InteropServices.Marshal.FreeHGlobal(pText)

                ' --- 文字送信 ---
                pText = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(extractedValue)
                Try
                    ' cbData is the length plus one to cover the null terminator
                    ' StringToHGlobalAnsi appends; the buffer is freed only after SendMessage
                    ' returns, because the receiver reads it during the call.
                    Dim cnt As Integer = extractedValue.Length
                    lngMsg = 8
                    sendData.dwData = lngMsg
                    sendData.cbData = cnt + 1
                    sendData.lpData = pText
                    SendMessage(HLhandle, WM_COPYDATA, Me.Handle, sendData)
                Finally
                    Runtime.InteropServices.Marshal.FreeHGlobal(pText)
                End Try

            Catch ex As Exception
                MessageBox.Show("番号の送信中にエラーが発生しました: " & ex.Message)
            End Try
        End If
    End Sub

    Private Sub RichTextBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBox2.MouseDown
        ' Same per-click menu replacement as RichTextBox1_MouseDown.
        If e.Button = MouseButtons.Right Then
            Dim menuStrip As New ContextMenuStrip
            Dim CopyMenuItem As New ToolStripMenuItem("コピー")
            AddHandler CopyMenuItem.Click, Sub()
                                               If RichTextBox2.SelectedText <> "" Then Clipboard.SetText(RichTextBox2.SelectedText)
                                           End Sub
            menuStrip.Items.Add(CopyMenuItem)
            RichTextBox2.ContextMenuStrip?.Dispose()
            RichTextBox2.ContextMenuStrip = menuStrip
        End If
    End Sub

    ''' <summary>
    ''' Sends code 16 with no text, then takes the top RichTextBox2 line, marks its call as handled,
    ''' sends it with code 65537, and removes the line so the next press takes the next call.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click

        Dim HLhandle As Long
        ' 初期コマンド ： ハムログのコールサインを取得
        HLhandle = FindWindow("TThwin", IntPtr.Zero)
        If HLhandle = IntPtr.Zero Then
            MessageBox.Show("ハムログを開いてください。")
            Exit Sub
        End If

        Dim strData As String = Nothing
        ' ハムログへ送るためのポインタ型
        Dim lngPtr As IntPtr
        Dim lngMsg As Integer
        Dim MyData As COPYDATASTRUCT

        ' デキスト送信（ハムログへのコマンド送信）
        lngPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(strData)
        ' コマンドコード：文字列
        lngMsg = 16
        ' データ準備
        MyData.dwData = lngMsg
        MyData.cbData = 1
        MyData.lpData = lngPtr

        SendMessage(HLhandle, WM_COPYDATA, Me.Handle, MyData)
        Runtime.InteropServices.Marshal.FreeHGlobal(lngPtr)

        ' --- 固定局一覧の最初の行があれば、checkedCallへ送る。--------------------------
        If RichTextBox2.Lines.Length > 0 Then
            ' RichTextBoxの最上部のテキストを取得

            strData = RichTextBox2.Lines(0)

            RichTextBox3.Text = strData

            ' The line is "frequency, two spaces, call", so skipping six characters leaves the
            ' call, e.g. "1500  JA1ABC" gives "JA1ABC".
            strData = strData.Substring(6)
            TextBox2.Text = strData

            ' Adding the call to checkedCall keeps it out of future fixed lists and puts it in the
            ' saved file.
            If Not checkedCall.Contains(strData) Then
                checkedCall.Add(strData)
            End If

            Dim pText As IntPtr = Runtime.InteropServices.Marshal.StringToHGlobalAnsi(strData)
            Try

                ' 送信データ準備
                Dim cnt As Integer = strData.Length
                ' コマンドコード
                lngMsg = 1
                ' Code 1 combined with &H10000 gives 65537.
                lngMsg = lngMsg Or &H10000
                ' データ準備
                MyData.dwData = lngMsg
                ' Plus one covers the null terminator in the unmanaged copy.
                MyData.cbData = cnt + 1
                MyData.lpData = pText

                SendMessage(HLhandle, WM_COPYDATA, Me.Handle, MyData)
                ' RichTextBox2から最上部の文字を削除するコード
                RichTextBox2.Text = String.Join(vbCrLf, RichTextBox2.Lines.Skip(1))
            Finally
                Runtime.InteropServices.Marshal.FreeHGlobal(pText)
            End Try
            Dim s3 As String = RichTextBox2.Text.Remove(0, RichTextBox2.GetFirstCharIndexFromLine(0)) 'ファーストキャラクターを消して
            RichTextBox2.Text = s3.TrimStart()  ' 改行文字を取り除く

            ' 対応していたら INVALID を解除
            If koteiCalls.Contains(strData) Then
                koteiCalls.Remove(strData)
            End If


            ' The count rises on every press, even for a call already in checkedCall.
            checkedCount += 1
            Label4.Text = "固定局 (" & checkedCount.ToString() & ")"
        Else
            RichTextBox3.Text = "" ' RichTextBox2が空の場合、空文字列を設定
        End If

    End Sub

    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        ' Clearing koteiCalls lets any call not in checkedCall be listed again the next time it is
        ' heard.
        koteiCalls.Clear()
        RichTextBox2.Text = ""
    End Sub

    ''' <summary>
    ''' ボタン３押下時処理
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks></remarks>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        ' TextBox2 holds the call put there by Button1 or the double-click, already uppercased by
        ' TextChanged. Removing it from checkedCall lets that call be listed again; checkedCount
        ' is left unchanged.
        Dim Tb2Text As String = TextBox2.Text.Trim
        If Tb2Text = "" OrElse checkedCall.Count <= 0 Then Return

        ' チェックリストに選択した移動局が存在した場合のみ
        If checkedCall.Contains(Tb2Text) Then
            checkedCall.Remove(Tb2Text)
            MessageBox.Show(Tb2Text & " は復活しました")
        Else
            MessageBox.Show(Tb2Text & " は無かったですよ")
        End If
        TextBox2.Text = ""
    End Sub

    Private Function RemoveAndTrimString(inputString As String, substringToRemove As String) As String
        ' Replace()メソッドで指定した部分文字列を取り除き、Trim()メソッドで空白を除去します。
        Return inputString.Replace(substringToRemove, String.Empty).Trim()


    End Function

    ' TextBox2に入力が行われたときのイベントハンドラ
    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged
        ' Assigning Text moves the caret to the start, so its earlier position is restored
        ' afterwards.
        Dim cursorPosition As Integer = TextBox2.SelectionStart
        TextBox2.Text = TextBox2.Text.ToUpper() ' 入力された文字を大文字に変換
        TextBox2.SelectionStart = cursorPosition ' カーソルの位置を元に戻す
    End Sub

    ''' <summary>
    ''' 保存済みのチェック済みリスト(checkedCall.txt)を読み込んで上書き復活
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    ''' <remarks>開くボタンは非表示・無効にする</remarks>
    Private Sub Button4_Click(sender As Object, e As EventArgs) Handles Button4.Click

        ' === ファイルパスをApplicationData\SYDARA\MobileFinder へ統一 ===
        Dim appDataPath As String = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
        ' Same file that SaveStringSettings writes on close.
        Dim savePath As String = Path.Combine(appDataPath, "SYDARA", "MobileFinder", "checkedCall.txt")

        Try
            If File.Exists(savePath) Then
                ' The set is replaced, not merged, so calls handled earlier this run that are not
                ' in the file are lost; the count is reset to the file's size.
                checkedCall = New HashSet(Of String)(File.ReadAllLines(savePath))
                checkedCount = checkedCall.Count
                Label4.Text = "固定局 (" & checkedCount.ToString() & ")"
            Else
                MessageBox.Show("保存ファイルが見つかりません。")
            End If
        Catch ex As Exception
            MessageBox.Show("読み込み中にエラーが発生しました：" & ex.Message)
        End Try

        'ボタン４を無効にする。
        Button4.Enabled = False
        ' The button is disabled and hidden even when the file is missing or reading fails, so
        ' loading can be tried only once per run.
        Button4.Visible = False ' ボタンを非表示にする場合
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        ' メッセージを受信した時の処理
        Select Case m.Msg
            Case WM_COPYDATA
                ' 受信したデータを構造体に格納します
                Dim ReceivedData As COPYDATASTRUCT = DirectCast(Marshal.PtrToStructure(m.LParam, GetType(COPYDATASTRUCT)), COPYDATASTRUCT)

                ' 受信したデータを格納するためのバイト配列を確保し、受信したデータをコピー
                Dim ReceivedBytes(ReceivedData.cbData - 1) As Byte
                ' Copies exactly cbData bytes from the sender's memory, which is valid only while
                ' this message is being handled.
                Marshal.Copy(ReceivedData.lpData, ReceivedBytes, 0, ReceivedData.cbData)

                ' NULL文字を1つだけ取り除き、残りの部分を文字列に変換して格納します
                If ReceivedBytes(ReceivedData.cbData - 1) = 0 Then
                    ' A single trailing null is dropped, e.g. 7 bytes "JA1ABC" plus null become 6.
                    ReDim Preserve ReceivedBytes(ReceivedData.cbData - 2)
                End If
                ' The bytes are decoded as Shift_JIS.
                Dim ReceivedStr As String = Encoding.GetEncoding("shift_jis").GetString(ReceivedBytes)

                Dim dwData As Long = ReceivedData.dwData.ToInt32()

                ' Only replies with dwData 1 are stored; every message still goes on to the base
                ' WndProc.
                If dwData = 1 Then
                    hamCall = ReceivedStr
                End If

        End Select

        ' 既定のウィンドウプロシージャに処理を送信します
        MyBase.WndProc(m)
    End Sub
    ''' <summary>
    ''' Converts the text with the system default encoding plus a terminating null into unmanaged
    ''' memory and sends it with the given code.
    ''' </summary>
    Private Sub SendAnsiString(hWnd As IntPtr, msgCode As Integer, sendText As String)
        ' 文字列を ANSI（Shift_JIS）に変換
        Dim ansiBytes As Byte() = System.Text.Encoding.Default.GetBytes(sendText & vbNullChar)

        ' メモリ確保してコピー
        Dim pData As IntPtr = Marshal.AllocHGlobal(ansiBytes.Length)
        Marshal.Copy(ansiBytes, 0, pData, ansiBytes.Length)

        ' COPYDATASTRUCT 構造体を作成してセット
        Dim cds As New COPYDATASTRUCT()
        cds.dwData = CType(msgCode, IntPtr)
        ' cbData includes the terminator, so empty text sends a single null byte.
        cds.cbData = ansiBytes.Length
        cds.lpData = pData

        ' SendMessage
        SendMessageA(hWnd, WM_COPYDATA, Me.Handle, cds)
        ' Freeing after SendMessageA is valid because the call blocks until the receiver has
        ' handled the data.
        Marshal.FreeHGlobal(pData)
    End Sub

    ''' <summary>
    ''' target is passed ByRef, so here it refers to the hamCall field itself. Application.DoEvents
    ''' pumps messages, letting WndProc assign a reply during the loop. Returns True as soon as the
    ''' value is non-empty, or False after waitMs of busy-waiting on the UI thread.
    ''' </summary>
    Private Function WaitForValue(ByRef target As String, waitMs As Integer) As Boolean
        Dim sw = Stopwatch.StartNew()
        While target = "" AndAlso sw.ElapsedMilliseconds < waitMs
            Application.DoEvents()
        End While
        Return target <> ""
    End Function

    Private Sub TextBox2_DoubleClick(sender As Object, e As EventArgs) Handles TextBox2.DoubleClick
        Dim hwnd As Long = FindWindow("TThwin", IntPtr.Zero)
        If hwnd = IntPtr.Zero Then
            MessageBox.Show("ハムログを開いてください。")
            Return
        End If

        ' Cleared first so a stale reply cannot satisfy the wait.
        hamCall = ""
        ' "L" キーを送る（QSO局を返すキー）
        SendAnsiString(hwnd, 101, "")

        ' Waits up to 200 ms for a reply; when none arrives, TextBox2 is left unchanged.
        If WaitForValue(hamCall, 200) Then
            TextBox2.Text = hamCall
        End If

    End Sub

    Private Sub RichTextBox3_Click(sender As Object, e As EventArgs) Handles RichTextBox3.Click
        Dim txt As String = RichTextBox3.Text
        If txt.Length > 6 Then
            ' RichTextBox3 holds the full "frequency, two spaces, call" line set by Button1, so
            ' skipping six characters copies just the call.
            Clipboard.SetText(txt.Substring(6)) ' ← 先頭6文字を除いてコピー
        End If
    End Sub

End Class
