' Listens for UDP datagrams on a port read from the registry, keeps the text after the last "~" in
' each one, and sorts it. Text with a run of four or more digits becomes a 移動局 line, prefixed with
' a number taken from two packet bytes; other text becomes a 固定局 line. The receive callback runs
' off the UI thread, appends to shared buffers under bufferLock and arms a one-shot 400 ms timer.
' The timer callback moves to the UI thread, takes both buffers, and writes new lines to
' RichTextBox1 and filtered callsigns to RichTextBox2 through ShowCall. Button1 sends the first
' listed call to another window with WM_COPYDATA and records it in checkedCall, and Button3 takes
' a call back out of checkedCall.
Imports System.Net.Sockets
Imports System.Net
Imports System.Text
Imports System.Collections.Generic
Imports System.Threading
Imports System.Text.RegularExpressions
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class Form1

    Public Class SharedVariables
        Public Shared ssDisp() As String

    End Class

    ''' <summary>
    ''' Stays Nothing until Form1_Load binds it, so FormClosing closes it only if binding succeeded.
    ''' </summary>
    Private udpClient As UdpClient = Nothing
    Private contextMenuStrip1 As New ContextMenuStrip()
    ''' <summary>
    ''' One-shot timer; a non-Nothing value means a flush is already scheduled, so the receive
    ''' callback only creates one when none is pending.
    ''' </summary>
    Private timer As System.Threading.Timer
    'hamlog用
    <DllImport("user32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal Msg As UInteger, ByVal wParam As IntPtr, ByRef lParam As COPYDATASTRUCT) As IntPtr
    End Function
    ''' <summary>
    ''' SendMessage is synchronous, so the receiving window has finished reading the COPYDATASTRUCT
    ''' data before the call returns; Button1_Click relies on this when it frees the string buffer
    ''' right after sending.
    ''' </summary>
    Private Const WM_COPYDATA As UInt32 = &H4A
    ''' <summary>
    ''' Marshalled in declaration order to match the Win32 COPYDATASTRUCT: a pointer-sized value, a
    ''' byte count, then a pointer to the data, so the fields must not be reordered.
    ''' </summary>
    Public Structure COPYDATASTRUCT
        Public dwData As IntPtr
        Public cbData As Integer
        Public lpData As IntPtr
    End Structure
    ''' <summary>
    ''' The window title is passed as IntPtr so that 0 becomes a null pointer and the search matches
    ''' by class name alone.
    ''' </summary>
    Public Declare Function FindWindow Lib "user32" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As IntPtr) As IntPtr
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function MarshalFreeHGlobal(ByVal hGlobal As System.IntPtr) As System.IntPtr
    End Function
    <DllImport("kernel32.dll", SetLastError:=True, CharSet:=CharSet.Auto)>
    Private Shared Function StringToHGlobalAnsi(ByVal s As String) As System.IntPtr
    End Function

    Private Running As Boolean
    ''' <summary>
    ''' Space-separated calls already sent by Button1; ShowCall tests it by substring, so a call
    ''' contained in any sent call is skipped.
    ''' </summary>
    Private checkedCall As String = ""
    ' Guards IdouData, KoteiData and timer, which the receive thread and the UI thread share.
    Private ReadOnly bufferLock As New Object()
    ''' <summary>
    ''' Pending lines separated by vbCrLf, built by ReceiveCallback and emptied by
    ''' ShowReceivedString; the 移動局 lines carry the number prefix.
    ''' </summary>
    Private IdouData As String = ""
    Private KoteiData As String = ""
    ''' <summary>
    ''' Running totals shown in Label3 and Label4; neither is reset by clearing the boxes.
    ''' </summary>
    Private IdouCount As Integer = 0
    Private KoteiCount As Integer = 0
    ''' <summary>
    ''' Each value falls back to the form's current bound when it is absent, and a missing key
    ''' leaves the designer position untouched.
    ''' </summary>
    Private Sub LoadWindowSettings()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SYDARA\QTH_Checker", True)

            If key IsNot Nothing Then
                Dim savedLeft As Integer = CInt(key.GetValue("Left", Me.Left))
                Dim savedTop As Integer = CInt(key.GetValue("Top", Me.Top))
                Dim savedWidth As Integer = CInt(key.GetValue("Width", Me.Width))
                Dim savedHeight As Integer = CInt(key.GetValue("Height", Me.Height))

                Me.Location = New Point(savedLeft, savedTop)
                Me.Size = New Size(savedWidth, savedHeight)

                key.Close()

            End If
        Catch ex As Exception
            MessageBox.Show("ウィンドウの設定の読み込み中にエラーが発生しました。")
        End Try
    End Sub
    ''' <summary>
    ''' A missing Port value gives "Default", which Form1_Load treats like an empty box.
    ''' </summary>
    Private Sub LoadStringSettings()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey("Software\SYDARA\QTH_Checker", True)

            If key IsNot Nothing Then
                TextBox1.Text = CStr(key.GetValue("Port", "Default"))
                key.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("文字列の設定の読み込み中にエラーが発生しました。")
        End Try

    End Sub

    Private Sub コピーToolStripMenuItem_Click(sender As Object, e As EventArgs)
        ' 選択されたテキストをクリップボードにコピー
        If RichTextBox1.SelectedText <> "" Then
            Clipboard.SetText(RichTextBox1.SelectedText)
        End If
    End Sub
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        'UDPサーバーを立てる
        Running = True
        ' Settings must be loaded before the port text is read below, since TextBox1 gets its
        ' value here.
        LoadWindowSettings()
        LoadStringSettings()

        ' In VB, comparing a string with Nothing is true for an empty string, so a blank box also
        ' counts as unset.
        If TextBox1.Text = Nothing Or TextBox1.Text = "Default" Then
            MessageBox.Show("ポート番号をセットして、一度終了・再起動させてください。")
        Else
            ' Port text that is not a number, or a port already in use, gets the same request as a
            ' missing port, and nothing is received.
            Try
                ' The socket is bound only here, and the port is saved only on closing, so an
                ' edited port takes effect after a restart.
                Dim endPoint As New IPEndPoint(IPAddress.Any, Int32.Parse(TextBox1.Text))
                udpClient = New UdpClient(endPoint)
                ' The client is passed as the state object, so ReceiveCallback gets it from
                ' AsyncState instead of reading the field.
                udpClient.BeginReceive(New AsyncCallback(AddressOf ReceiveCallback), udpClient)
                Label2.ForeColor = Color.Blue
                Label2.Text = "Ready"
            Catch ex As Exception
                MessageBox.Show("ポート番号をセットして、一度終了・再起動させてください。")
            End Try
        End If

    End Sub

    ''' <summary>
    ''' Runs on a thread-pool thread, so it never touches controls; it only fills the buffers under
    ''' bufferLock and leaves display to ShowReceivedString.
    ''' </summary>
    Private Sub ReceiveCallback(ByVal ar As IAsyncResult)
        Dim udp As UdpClient = CType(ar.AsyncState, UdpClient)

        Dim qsyValue As Integer
        Dim qsyString As String
        Dim highValue As Integer
        Dim lowValue As Integer
        Dim remoteEP As IPEndPoint = Nothing
        Dim receivedBytes As Byte()
        Dim startIndex As Integer
        Dim length As Integer

        Dim ssDisp As String
        Dim data As String
        Dim dispbuff As String


        'UDPデータを受信する
        Try
            ' EndReceive fills remoteEP; either caught exception returns without a new
            ' BeginReceive, so nothing more is received after it.
            receivedBytes = udp.EndReceive(ar, remoteEP)
            ' 以下、データを処理する処理...
        Catch ex As SocketException
            Console.WriteLine("受信エラー({0}/{1})", ex.Message, ex.ErrorCode)
            Return
        Catch ex As ObjectDisposedException
            Console.WriteLine("Socketは閉じられています。")
            Return
        End Try

        '受信したデータを文字列に変換する
        data = System.Text.Encoding.UTF8.GetString(receivedBytes)

        'データに送信元の情報を付加する
        dispbuff = String.Format("[{0} ({1})] > {2}", _
            remoteEP.Address, remoteEP.Port, data)

        ' The "[address (port)] > " prefix holds no "~", so the first "~" found lies in the
        ' received data; a datagram with no "~" is not buffered, but receiving still restarts.
        startIndex = dispbuff.IndexOf("~")
        If startIndex >= 0 Then
            length = dispbuff.Length - startIndex
            ' length - 1 characters from startIndex + 1 is the rest of the string after the "~".
            ssDisp = dispbuff.Substring(startIndex + 1, length - 1)

            ssDisp = ssDisp.Replace(vbNullChar, "")

            Dim again As Boolean = False ' 再度探す必要があるか示すフラグ
            ' Repeats until no "~" remains, leaving the text after the last one; for data
            ' "abc~def~JA1ABC" the first cut gives "def~JA1ABC" and this loop gives "JA1ABC".
            Do
                ' 区切り文字 "~" を探す
                startIndex = ssDisp.IndexOf("~")

                If startIndex >= 0 Then
                    length = ssDisp.Length - startIndex
                    ssDisp = ssDisp.Substring(startIndex + 1, length - 1)
                    again = True ' 再度探す必要がある
                Else
                    Exit Do ' 区切り文字が見つからない場合はループを抜ける
                End If
            Loop While again

            ' 制御文字を除去した文字列を作成する
            Dim resultString As String = ""

            ' 文字列を1文字ずつ処理し、制御文字を除去して結果に追加
            For Each c As Char In ssDisp
                ' Dropping control characters removes any CR or LF, so one datagram cannot become
                ' several lines in the vbCrLf-separated buffers.
                If Not Char.IsControl(c) Then
                    resultString += c
                End If
            Next

            ' 制御文字を除去した文字列
            ssDisp = resultString.TrimEnd()

            ' Matches four or more consecutive digits anywhere, so "JA1ABC 1234" goes to the 移動局
            ' path and "JA1ABC" to the 固定局 path.
            Dim re As New Regex("\d{4,}")
            If re.Match(ssDisp).Success Then
                '移動局を表示
                If receivedBytes.Length > 15 AndAlso receivedBytes.Length > If(receivedBytes(15) = 4, 40, 42) Then
                    If receivedBytes(15) = 4 Then
                        highValue = receivedBytes(39)
                        lowValue = receivedBytes(40)
                    Else
                        highValue = receivedBytes(41)
                        lowValue = receivedBytes(42)
                    End If
                    ' The two bytes form a big-endian value: high 1 and low 44 give 300, which D4
                    ' formats as "0300" before the two spaces are added.
                    qsyValue = (highValue << 8) + lowValue
                    qsyString = qsyValue.ToString("D4") & "  "

                    SyncLock bufferLock
                        'timer未設定（Nothing)ならば設定する
                        If timer Is Nothing Then
                            ' dueTime 400 with period Infinite fires once, so every message that
                            ' arrives within 400 ms of the first joins the same batch.
                            timer = New System.Threading.Timer(AddressOf ShowReceivedString, Nothing, 400, Timeout.Infinite)
                        End If

                        ' Appended on the receive thread, then taken and cleared on the UI thread in
                        ' ShowReceivedString.
                        IdouData += qsyString & ssDisp & vbCrLf
                    End SyncLock
                End If
            Else
                SyncLock bufferLock
                    'timer未設定（Nothing)ならば設定する
                    If timer Is Nothing Then
                        timer = New System.Threading.Timer(AddressOf ShowReceivedString, Nothing, 400, Timeout.Infinite)
                    End If

                    ' 固定局 lines carry no number prefix; ShowReceivedString splits them on spaces
                    ' to find the call.
                    KoteiData += ssDisp & vbCrLf
                End SyncLock

            End If
        End If


        '再度受信を開始する
        udp.BeginReceive(AddressOf ReceiveCallback, udp)
    End Sub
    Private Sub ShowReceivedString(ByVal state As Object)
        ' Invoke runs the body on the UI thread and blocks the timer thread until the batch has
        ' been written.
        Me.Invoke(Sub()
                      '東京の現在時刻を取得し文字列をセット
                      Dim timeZoneId As String = "Tokyo Standard Time" ' 東京のタイムゾーンID
                      Dim tokyoTimeZone As TimeZoneInfo = TimeZoneInfo.FindSystemTimeZoneById(timeZoneId)
                      Dim tokyoTime As DateTime = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, tokyoTimeZone)
                      ' 時刻をHH:mm形式でフォーマット
                      ' Always Tokyo time in HH:mm, whatever the machine's time zone.
                      Dim timeString As String = String.Format("{0:D2}:{1:D2} ", tokyoTime.Hour, tokyoTime.Minute)

                      ' Takes the batch and clears the buffers and the timer at once, so a message
                      ' received during this pass arms a new timer and is shown by the next pass.
                      Dim idouBatch As String
                      Dim koteiBatch As String
                      SyncLock bufferLock
                          idouBatch = IdouData
                          koteiBatch = KoteiData
                          timer = Nothing
                          IdouData = ""
                          KoteiData = ""
                      End SyncLock

                      'ボタンを禁止する
                      Button1.Enabled = False
                      Button2.Enabled = False

                      ' Lines that are empty after splitting are skipped by RemoveEmptyEntries.
                      For Each line As String In idouBatch.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                          ' While RichTextBox1 is empty, the first line is added with no
                          ' filtering, in the Else branch below.
                          If RichTextBox1.Text <> "" Then
                              ' Skips the four digits and two spaces added in ReceiveCallback, for
                              ' numbers below 10000, leaving the received text.
                              Dim targetStr As String = line.Substring(6)

                              ' Rejects lines whose second word starts with 8N or 8J and two more
                              ' word characters; "JA1ABC 8J1XYZ" is not shown.
                              Dim re8NJ As New Regex("^(8[NJ]\w{2})")
                              Dim spaceIndex As Integer = targetStr.IndexOf(" ")
                              If spaceIndex <> -1 Then
                                  'スペースが存在する場合
                                  Dim textAfterSpace As String = targetStr.Substring(spaceIndex + 1)

                                  ' textAfterSpaceが正規表現パターンにマッチするか確認
                                  If Not re8NJ.IsMatch(textAfterSpace) Then
                                      ' The duplicate test ignores the time and number, so the
                                      ' same text arriving with a different number is not shown
                                      ' again.
                                      If RichTextBox1.Text.Contains(targetStr) = False Then
                                          ' Moving the caret to the end and scrolling keeps the
                                          ' newest line in view as text is appended.
                                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                                          RichTextBox1.ScrollToCaret()
                                          RichTextBox1.AppendText(timeString & " " & line & vbCrLf)
                                          IdouCount += 1
                                          Label3.Text = "移動局 (" & IdouCount.ToString & ")"
                                      End If
                                  End If
                              Else
                                  '14文字よりは短い文字数を移動局としてマッチさせる
                                  If targetStr.Length < 14 Then
                                      If RichTextBox1.Text.Contains(targetStr) = False Then
                                          RichTextBox1.SelectionStart = RichTextBox1.TextLength
                                          RichTextBox1.ScrollToCaret()
                                          RichTextBox1.AppendText(timeString & " " & line & vbCrLf)
                                          IdouCount += 1
                                          Label3.Text = "移動局 (" & IdouCount.ToString & ")"
                                      End If
                                  End If
                              End If

                          Else
                              RichTextBox1.AppendText(timeString & " " & line & vbCrLf)
                              IdouCount += 1
                              Label3.Text = "移動局 (" & IdouCount.ToString & ")"
                          End If
                      Next

                      ' Takes the second space-separated word as the call, using 1-based Mid: in
                      ' "JA1ABC JA2DEF RR73" the spaces are at 7 and 14, giving "JA2DEF".
                      For Each line As String In koteiBatch.Split(New String() {vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
                          Dim senderCall As String
                          Dim spaceIndex1 As Integer = 0
                          Dim spaceIndex2 As Integer = 0

                          For i As Integer = 1 To Len(line)
                              If Mid(line, i, 1) = " " Then
                                  spaceIndex1 = i
                                  Exit For
                              End If
                          Next

                          ' With no space at all, spaceIndex1 stays 0, this loop also finds
                          ' nothing, and the whole line becomes the call.
                          For i As Integer = spaceIndex1 + 1 To Len(line)
                              If Mid(line, i, 1) = " " Then
                                  spaceIndex2 = i
                                  Exit For
                              End If
                          Next

                          'コールサインを確認する
                          If spaceIndex2 > 0 Then
                              senderCall = Mid(line, spaceIndex1 + 1, spaceIndex2 - spaceIndex1 - 1)
                          Else
                              ' With one space only, the call is everything after it, and
                              ' reportString below is the whole line.
                              senderCall = Mid(line, spaceIndex1 + 1)
                          End If

                          ' Calls of four characters or fewer, and any containing "/", are never
                          ' passed on.
                          If senderCall.Length > 4 Then
                              If senderCall.Contains("/") = False Then

                                  If line.StartsWith("CQ") Then
                                      ' BeginInvoke queues ShowCall on the UI thread, so each call
                                      ' is handled after this pass finishes, in line order.
                                      RichTextBox2.BeginInvoke(New Action(Of String)(AddressOf ShowCall), senderCall)
                                  Else

                                      ' Text after the second space; for "JA1ABC JA2DEF RR73" this
                                      ' is Right(line, 18 - 14) = "RR73", which is accepted.
                                      Dim reportString As String = Strings.Right(line, line.Length - spaceIndex2)
                                      If reportString.StartsWith("R-") OrElse reportString.StartsWith("R+") OrElse reportString.StartsWith("RR") OrElse reportString.StartsWith("73") Then
                                          RichTextBox2.BeginInvoke(New Action(Of String)(AddressOf ShowCall), senderCall)
                                      End If
                                  End If
                              End If
                          End If

                      Next
                      Button1.Enabled = True
                      Button2.Enabled = True
                      Button1.Focus()
                  End Sub)
    End Sub
    ''' <summary>
    ''' Adds a call to RichTextBox2 after filtering by form and by duplicates; the box is then the
    ''' queue that Button1 takes from.
    ''' </summary>
    Private Sub ShowCall(ByVal str As String)
        Dim maxLine As Integer = 300

        ' 現在のテキストの行数を取得
        Dim lineCount As Integer = RichTextBox2.Lines.Length

        ' New calls are added only while Lines reports at most 299 entries.
        If lineCount + 1 <= maxLine Then
            ' The third character must be a digit and the call at least five long: "JA1ABC" and
            ' "7K1XYZ" pass the prefix test, while "JT1ABC" fails because T is outside A to S.
            If IsNumericCharacter(str, 2) Then
                If str.Length >= 5 Then
                    ' 第3バイト目(3rd Bit)が数値の場合、klにアルファベット2文字以上が揃った場合の処理
                    If (str(0) = "J"c AndAlso str(1) >= "A"c AndAlso str(1) <= "S"c) OrElse
               ((str(0) = "7"c OrElse str(0) = "8"c) AndAlso (str(1) >= "J"c AndAlso str(1) <= "N"c)) Then

                        ' While checkedCall is empty (at start, or after 復活 has taken off its last
                        ' call), the next accepted call not yet in the box is added and becomes
                        ' checkedCall.
                        If checkedCall = "" AndAlso str.Length < 11 AndAlso Not RichTextBox2.Lines.Contains(str) Then
                            RichTextBox2.AppendText(str & vbCrLf)
                            checkedCall = str
                            KoteiCount += 1
                            Label4.Text = "固定局 (" & KoteiCount.ToString & ")"
                            Return
                        End If

                        'すでにcheckedCallに同じコールが含まれていたらスルー
                        If checkedCall.Contains(str) = True Then
                            ' 何もしない         
                        ElseIf str.Length >= 11 Then
                        ElseIf RichTextBox2.Lines.Contains(str) Then
                        Else

                            ' RichTextBox2にテキストを追加
                            RichTextBox2.AppendText(str & vbCrLf)

                            ' Reached only when the call is shorter than 11 characters, is not
                            ' found as a substring in checkedCall, and is no line of the box.
                            KoteiCount += 1
                            Label4.Text = "固定局 (" & KoteiCount.ToString & ")"
                        End If

                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' position is zero-based; Char.IsDigit also accepts Unicode decimal digits beyond 0 to 9.
    ''' </summary>
    Private Function IsNumericCharacter(inputString As String, position As Integer) As Boolean
        ' positionが範囲外の場合、Falseを返す
        If position >= 0 AndAlso position < inputString.Length Then
            ' 指定の位置の文字が数値であるかをチェックする
            ' 文字が数値であればTrueを返す
            Return [Char].IsDigit(inputString(position))
        Else
            ' positionが範囲外の場合、Falseを返す
            Return False
        End If
    End Function
    Private Sub SaveWindowSettings()
        Try
            ' CreateSubKey opens the key or creates it, so the first save also works.
            Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\SYDARA\QTH_Checker")

            If key IsNot Nothing Then
                key.SetValue("Left", Me.Left)
                key.SetValue("Top", Me.Top)
                key.SetValue("Width", Me.Width)
                key.SetValue("Height", Me.Height)

                key.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("ウィンドウの設定の保存中にエラーが発生しました。")
        End Try
    End Sub
    ''' <summary>
    ''' The text is saved as typed, even if it is not a number; Form1_Load shows the port prompt for
    ''' it at the next start.
    ''' </summary>
    Private Sub SaveStringSettings()
        Try
            Dim key As RegistryKey = Registry.CurrentUser.CreateSubKey("Software\SYDARA\QTH_Checker")

            If key IsNot Nothing Then
                key.SetValue("Port", TextBox1.Text)
                key.Close()
            End If
        Catch ex As Exception
            MessageBox.Show("文字列の設定の保存中にエラーが発生しました。")
        End Try
    End Sub
    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' サーバーを停止する
        If udpClient IsNot Nothing Then
            ' Closing the client ends the receive chain through the exceptions caught in
            ' ReceiveCallback.
            udpClient.Close()
        End If

        ' タイマーを停止する
        If timer IsNot Nothing Then
            ' Stops a pending flush, so lines still buffered when the form closes are not shown.
            timer.Change(Timeout.Infinite, Timeout.Infinite)
            timer.Dispose()
        End If

        ' A minimized window reports minimized bounds, which are not saved as the position to
        ' restore.
        If Me.WindowState <> FormWindowState.Minimized AndAlso Me.Width > 0 AndAlso Me.Height > 0 Then
            SaveWindowSettings()
        End If
        SaveStringSettings()
    End Sub

    Private Sub RichTextBox1_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBox1.MouseDown
        ' The menu is made on the first right click and kept for the next ones.
        If e.Button = MouseButtons.Right AndAlso RichTextBox1.ContextMenuStrip Is Nothing Then
            Dim copyMenuStrip As New ContextMenuStrip()
            Dim copyMenuItem As New ToolStripMenuItem("コピー")

            ' コピーメニュー項目が選択された時の処理を定義
            AddHandler copyMenuItem.Click, Sub(sender2, e2)
                                               ' 選択されたテキストをクリップボードにコピー
                                               If RichTextBox1.SelectedText <> "" Then
                                                   Clipboard.SetText(RichTextBox1.SelectedText)
                                               End If
                                           End Sub

            copyMenuStrip.Items.Add(copyMenuItem)
            RichTextBox1.ContextMenuStrip = copyMenuStrip
        End If
    End Sub

    Private Sub RichTextBox2_MouseDown(sender As Object, e As MouseEventArgs) Handles RichTextBox2.MouseDown
        ' The menu is made on the first right click and kept for the next ones.
        If e.Button = MouseButtons.Right AndAlso RichTextBox2.ContextMenuStrip Is Nothing Then
            Dim copyMenuStrip As New ContextMenuStrip()
            Dim copyMenuItem As New ToolStripMenuItem("コピー")

            ' コピーメニュー項目が選択された時の処理を定義
            AddHandler copyMenuItem.Click, Sub(sender2, e2)
                                               ' 選択されたテキストをクリップボードにコピー
                                               If RichTextBox2.SelectedText <> "" Then
                                                   Clipboard.SetText(RichTextBox2.SelectedText)
                                               End If
                                           End Sub

            copyMenuStrip.Items.Add(copyMenuItem)
            RichTextBox2.ContextMenuStrip = copyMenuStrip
        End If
    End Sub

    ''' <summary>
    ''' Only the box is cleared; checkedCall keeps the sent calls, so they stay filtered afterwards.
    ''' </summary>
    Private Sub Button2_Click(sender As Object, e As EventArgs) Handles Button2.Click
        If RichTextBox2.Lines.Length > 0 Then

            RichTextBox2.Text = ""
        End If
    End Sub

    ''' <summary>
    ''' Finds the target window by class name, sends a first message with dwData 16, then sends the
    ''' first call in RichTextBox2 and removes that call from the list.
    ''' </summary>
    Private Sub Button1_Click(sender As Object, e As EventArgs) Handles Button1.Click
        Dim WindowHandle As IntPtr

        Dim WindowClassName As String = "TThwin"
        WindowHandle = FindWindow(WindowClassName, 0)
        If WindowHandle = IntPtr.Zero Then
            MessageBox.Show("ハムログを開いてください。")
        Else

            '現在のキーローディング

            Dim ssQsoKey As String = Nothing
            Dim nFlag As Integer = 16
            Dim data As COPYDATASTRUCT

            ' 文字列を設定する
            data.dwData = nFlag
            data.cbData = 1
            data.lpData = ssQsoKey
            '文字列のアドレスがlpDataに入る
            SendMessage(WindowHandle, WM_COPYDATA, Me.Handle, data)

            If RichTextBox2.Lines.Length > 0 Then
                Dim ssTXCall As String = RichTextBox2.Lines(0)

                TextBox2.Text = ssTXCall
                ' The trailing space separates entries, and Button3 trims it again after removing
                ' a call.
                checkedCall = checkedCall & ssTXCall & " "

                ' Unmanaged ANSI copy of the call; it is freed in Finally after the synchronous
                ' SendMessage has returned.
                Dim lpAddr As IntPtr = Marshal.StringToHGlobalAnsi(ssTXCall)
                Try
                    nFlag = 1
                    nFlag = nFlag Or &H10000

                    ' 文字列を設定する
                    data.dwData = nFlag
                    ' Plus one so that the terminating NUL written by StringToHGlobalAnsi is
                    ' included in the sent bytes.
                    data.cbData = ssTXCall.Length + 1
                    data.lpData = lpAddr
                    '文字列のアドレスがlpDataに入る
                    SendMessage(WindowHandle, WM_COPYDATA, Me.Handle, data)

                    ' Drops the first line, so the next click sends what was the second call.
                    RichTextBox2.Text = String.Join(vbCrLf, RichTextBox2.Lines.Skip(1))

                Finally
                    ' アンマネージドメモリの解放
                    Marshal.FreeHGlobal(lpAddr)
                End Try

                Dim ssInfoBuffer As String = RichTextBox2.Text
                ssInfoBuffer = ssInfoBuffer.Remove(0, RichTextBox2.GetFirstCharIndexFromLine(0))
                ' TrimStart removes blank lines or spaces left at the start after the removal.
                RichTextBox2.Text = ssInfoBuffer.TrimStart()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Lets a call sent by Button1 be accepted by ShowCall again, by removing it from checkedCall.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        Dim searchString As String = TextBox2.Text

        ' 検索文字列が存在するか確認
        If searchString <> "" And checkedCall <> "" Then
            If checkedCall.Contains(searchString) Then
                ' 見つかった場合は置換して結果を表示
                checkedCall = RemoveAndTrimString(checkedCall, searchString)
                MessageBox.Show(searchString & "は復活しました")
            Else
                '無かった場合は見つからないと表示する
                MessageBox.Show(searchString & "は無かったですよ")
            End If

            'サーチストリングを初期化
            TextBox2.Text = ""

        End If

    End Sub
    ''' <summary>
    ''' Replace removes every occurrence, and Trim only strips outer spaces, so removing a middle
    ''' call leaves a double space between its neighbours.
    ''' </summary>
    Private Function RemoveAndTrimString(inputString As String, substringToRemove As String) As String
        ' 除外したい文字列を削除してトリミングする
        Return inputString.Replace(substringToRemove, String.Empty).Trim()
    End Function

    Private Sub TextBox2_TextChanged(sender As Object, e As EventArgs) Handles TextBox2.TextChanged
        ' 現在のカーソル位置を保存
        Dim cursorPos As Integer = TextBox2.SelectionStart

        ' テキストボックスの文字列を大文字に変換
        TextBox2.Text = TextBox2.Text.ToUpper()

        ' カーソル位置を元に戻す
        TextBox2.SelectionStart = cursorPos
    End Sub
End Class
