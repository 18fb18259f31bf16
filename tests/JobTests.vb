Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32

''' <summary>Each thing the program does, run through Form1 as the program joins it.</summary>
Public Class JobTests

    <Fact>
    Public Sub StartListensOnStoredPortOrAsksForOne()
        ' The default driver stores a free port, so the first form starts listening with no
        ' message.
        Using d As New FormDriver()
            Assert.Equal("Ready", d.Ctl(Of Label)("Label2").Text)
            Assert.Equal(Color.Blue, d.Ctl(Of Label)("Label2").ForeColor)
            Assert.Empty(d.Messages)
            ' "5O911" contains a letter O. Restart closes the form, and closing saves the box as
            ' the port, so the new form is expected to start with an unusable port.
            d.Ctl(Of TextBox)("TextBox1").Text = "5O911"
            d.Restart()
            ' Messages fills only when the driver's timer closes a message box, so this waits for
            ' that.
            d.Pump(Function() d.Messages.Count > 0)
            Assert.Equal({"ポート番号をセットして、一度終了・再起動させてください。"}, d.Messages)
            Assert.Equal("Waiting ", d.Ctl(Of Label)("Label2").Text)
        End Using
        ' With no Port value stored at all, the same prompt and "Waiting " status are expected.
        Using d As New FormDriver(withPort:=False)
            d.Pump(Function() d.Messages.Count > 0)
            Assert.Equal({"ポート番号をセットして、一度終了・再起動させてください。"}, d.Messages)
            Assert.Equal("Waiting ", d.Ctl(Of Label)("Label2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub CloseSavesGeometryAndPortForNextStart()
        Using d As New FormDriver()
            ' Closing through Restart must write all four bounds and the port, and the new form
            ' must come back at those bounds.
            d.Form.Location = New Point(40, 50)
            d.Form.Size = New Size(300, 460)
            d.Restart()
            Dim key As RegistryKey = Registry.CurrentUser.OpenSubKey(FormDriver.KeyPath)
            Assert.Equal({40, 50, 300, 460}, {"Left", "Top", "Width", "Height"}.Select(Function(n) CInt(key.GetValue(n))))
            Assert.Equal(d.Port.ToString(), key.GetValue("Port"))
            Assert.Equal(New Rectangle(40, 50, 300, 460), d.Form.Bounds)
            Assert.Equal("Ready", d.Ctl(Of Label)("Label2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub MobileListShowsTokyoTimeOffsetAndMessageOnce()
        Using d As New FormDriver()
            ' Two senders with different ids and offsets; the third send repeats the first and
            ' must not add a line.
            d.Send("CQ JA1ABC 1001", "WSJT-X", 1500)
            d.Send("CQ JH1XYZ 100110", "JTDX", 850)
            d.Send("CQ JA1ABC 1001", "WSJT-X", 1500)
            d.Pump(Function() d.Lines("RichTextBox1").Length = 2)
            ' A full second of pumping gives the repeated message time to appear if it were not
            ' filtered.
            d.Pump()
            ' Times are expected in Tokyo time. The previous minute is also accepted because the
            ' minute can roll over between receipt and this check.
            Dim tokyo = TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, TimeZoneInfo.FindSystemTimeZoneById("Asia/Tokyo"))
            Dim times = {tokyo, tokyo.AddMinutes(-1)}.Select(Function(t) t.ToString("HH:mm")).ToArray()
            Dim lines = d.Lines("RichTextBox1")
            ' After the five-character time come two spaces, the offset padded to four digits (850
            ' becomes "0850"), and two more spaces.
            Assert.Equal({"  1500  CQ JA1ABC 1001", "  0850  CQ JH1XYZ 100110"}, lines.Select(Function(l) l.Substring(5)))
            Assert.All(lines, Sub(l) Assert.Contains(l.Substring(0, 5), times))
            Assert.Equal("移動局 (2)", d.Ctl(Of Label)("Label3").Text)
            Assert.Empty(d.Lines("RichTextBox2"))

            ' A message that arrives while a pass is listing is shown by the next one.
            Dim buffer = GetType(Form1).GetField("IdouData", BindingFlags.NonPublic Or BindingFlags.Instance)
            ' The flag makes the late send happen once, because Label3 changes again when later
            ' passes list.
            Dim sentLate = False
            AddHandler d.Ctl(Of Label)("Label3").TextChanged,
                Sub()
                    If sentLate Then Return
                    sentLate = True
                    d.Send("CQ JA9ZZZ 5555")
                    ' Blocking inside the handler keeps the current pass unfinished until JA9ZZZ
                    ' is in the IdouData buffer, so only the next pass can list it.
                    Threading.SpinWait.SpinUntil(Function() CStr(buffer.GetValue(d.Form)).Contains("JA9ZZZ"), 5000)
                End Sub
            d.Send("CQ JA3CCC 2002")
            ' Four lines means JA3CCC and the late JA9ZZZ both reached the list.
            d.Pump(Function() d.Lines("RichTextBox1").Length = 4)
        End Using
    End Sub

    <Fact>
    Public Sub FixedListTakesCallsFromCqAndFinalReplies()
        Using d As New FormDriver()
            d.Send("CQ JA2AAA PM85")
            ' An RR73 reply adds its second call, while the "-12" report on the next line adds
            ' nothing.
            d.Send("JA1ABC JR3BBB RR73")
            d.Send("JA1ABC JR4CCC -12")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 2)
            d.Pump()
            Assert.Equal({"JA2AAA", "JR3BBB"}, d.Lines("RichTextBox2"))
            Assert.Equal("固定局 (2)", d.Ctl(Of Label)("Label4").Text)
            Assert.Empty(d.Lines("RichTextBox1"))
        End Using
    End Sub

    <Fact>
    Public Sub HSendsFirstCallToLoggingProgram()
        ' The temp file, named in TTHWIN_FILE during the click, captures what the button writes.
        Dim sent As String = Path.GetTempFileName()
        Using d As New FormDriver()
            d.Send("CQ JA2AAA PM85")
            d.Send("CQ JR3BBB PM74")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 2)
            Try
                Environment.SetEnvironmentVariable("TTHWIN_FILE", sent)
                d.Ctl(Of Button)("Button1").PerformClick()
            Finally
                Environment.SetEnvironmentVariable("TTHWIN_FILE", Nothing)
            End Try
            ' Two lines are expected, the second ending with the first listed call.
            Assert.Equal({"16 1", "65537 7 JA2AAA"}, File.ReadAllLines(sent))
            Assert.Equal("JA2AAA", d.Ctl(Of TextBox)("TextBox2").Text)
            ' The sent call moves into TextBox2 and leaves the list; sending it again must not
            ' bring it back.
            Assert.Equal({"JR3BBB"}, d.Lines("RichTextBox2"))
            d.Send("CQ JA2AAA PM85")
            d.Pump()
            Assert.Equal({"JR3BBB"}, d.Lines("RichTextBox2"))

            ' With TTHWIN_FILE cleared, the click only shows a message, leaving the list and the
            ' file untouched.
            d.Ctl(Of Button)("Button1").PerformClick()
            Assert.Equal({"ハムログを開いてください。"}, d.Messages)
            Assert.Equal({"JR3BBB"}, d.Lines("RichTextBox2"))
            Assert.Equal(2, File.ReadAllLines(sent).Length)
        End Using
        File.Delete(sent)
    End Sub

    <Fact>
    Public Sub CEmptiesFixedList()
        Using d As New FormDriver()
            d.Send("CQ JA2AAA PM85")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 1)
            ' Clearing also counts as sending, as the next test relies on.
            d.Ctl(Of Button)("Button2").PerformClick()
            Assert.Equal("", d.Ctl(Of RichTextBox)("RichTextBox2").Text)
        End Using
    End Sub

    <Fact>
    Public Sub RevivalTakesCallOffSentList()
        Using d As New FormDriver()
            Dim box = d.Ctl(Of TextBox)("TextBox2")
            d.Send("CQ JA2AAA PM85")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 1)
            d.Ctl(Of Button)("Button2").PerformClick()
            ' JA2AAA was cleared by Button2, so it stays out when it arrives again.
            d.Send("CQ JA2AAA PM85")
            d.Pump()
            Assert.Empty(d.Lines("RichTextBox2"))

            box.Text = "JA2AAA"
            ' Button3 takes the typed call off the sent list and empties the box, so the next CQ
            ' from it is listed again.
            d.Ctl(Of Button)("Button3").PerformClick()
            Assert.Equal("", box.Text)
            d.Send("CQ JA2AAA PM85")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 1)

            box.Text = "JA9ZZZ"
            ' An unknown call gets a different message; the later click on the empty box adds
            ' none, so only two messages are expected.
            d.Ctl(Of Button)("Button3").PerformClick()
            Assert.Equal("", box.Text)
            d.Ctl(Of Button)("Button3").PerformClick()
            Assert.Equal({"JA2AAAは復活しました", "JA9ZZZは無かったですよ"}, d.Messages)
        End Using
    End Sub

    <Fact>
    Public Sub TypedCallTurnsUpperCaseKeepingCaret()
        Using d As New FormDriver()
            Dim box = d.Ctl(Of TextBox)("TextBox2")
            box.Text = "JA2AA"
            ' Inserting at index 2 gives "JAX2AA" in upper case, and the caret stays just after
            ' the insert, at 3.
            box.SelectionStart = 2
            box.SelectedText = "x"
            Assert.Equal("JAX2AA", box.Text)
            Assert.Equal(3, box.SelectionStart)
        End Using
    End Sub

    <Fact>
    Public Sub RightClickCopiesSelectionFromEitherList()
        Using d As New FormDriver()
            For Each name In {"RichTextBox1", "RichTextBox2"}
                Dim list = d.Ctl(Of RichTextBox)(name)
                list.Text = name & " JA2AAA"
                list.Select(0, name.Length)
                ' A right mouse-down is raised through the protected OnMouseDown, as a real click
                ' would do.
                GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).
                    Invoke(list, {New MouseEventArgs(MouseButtons.Right, 1, 5, 5, 0)})
                Dim copy = list.ContextMenuStrip.Items(0)
                Assert.Equal("コピー", copy.Text)
                copy.PerformClick()
                ' The first menu item copies only the selected text, which is the control's name.
                Assert.Equal(name, Clipboard.GetText())
            Next
        End Using
    End Sub
End Class
