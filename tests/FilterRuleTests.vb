''' <summary>The rules that sort messages into the mobile list and the fixed list, a test a list.</summary>
Public Class FilterRuleTests

    <Fact>
    Public Sub MobileListDropsSpecialCallsAndLongUnspacedText()
        Using d As New FormDriver()
            d.Send("CQ JA1ABC 1001")
            d.Pump(Function() d.Lines("RichTextBox1").Length = 1)
            d.Send("CQ 8J1ABC 1001")
            d.Send("JA1ABC1234")
            d.Send("ABCDEFGHIJ1234")
            d.Send("CQ JA9ZZZ 5555")
            d.Pump(Function() d.Lines("RichTextBox1").Length = 3)
            ' Pump with no condition always runs a full second, so a message that should have been
            ' dropped has time to show up before the check.
            d.Pump()
            ' Substring(13) drops the leading "HH:mm" plus "  1500  " (5 + 8 = 13 characters). Of
            ' the five messages, "CQ 8J1ABC 1001" and the 14-character unspaced "ABCDEFGHIJ1234"
            ' are missing, while the 10-character "JA1ABC1234" stays.
            Assert.Equal({"CQ JA1ABC 1001", "JA1ABC1234", "CQ JA9ZZZ 5555"}, d.Lines("RichTextBox1").Select(Function(l) l.Substring(13)))
            Assert.Equal("移動局 (3)", d.Ctl(Of Label)("Label3").Text)
        End Using
    End Sub

    <Fact>
    Public Sub FixedListKeepsOnlyNewJapaneseCallsUpTo300Lines()
        Using d As New FormDriver()
            d.Send("CQ JA2AAA PM85")
            d.Pump(Function() d.Lines("RichTextBox2").Length = 1)
            ' Only JR3BBB, 7K1CCC and JH4DDD are expected from these ten. JR3BBB arrives twice but
            ' must be listed once.
            For Each message In {"JA1ABC JR3BBB R-09", "JA1ABC 7K1CCC 73", "CQ JA1A PM85", "CQ JA1ABC/1 PM85",
                                 "CQ JA1ABCDEFGH PM85", "CQ JAA1BC PM85", "CQ JT1ABC PM85", "CQ 7A1ABC PM85",
                                 "CQ JR3BBB PM74", "CQ JH4DDD PM74"}
                d.Send(message)
            Next
            d.Pump(Function() d.Lines("RichTextBox2").Length = 4)
            d.Pump()
            ' Calls are expected one per line, in the order they first arrived.
            Assert.Equal({"JA2AAA", "JR3BBB", "7K1CCC", "JH4DDD"}, d.Lines("RichTextBox2"))
            Assert.Equal("固定局 (4)", d.Ctl(Of Label)("Label4").Text)

            ' Filling the list with 300 lines ("JA100" to "JA399") sets it at its limit, so the
            ' next new call must not be appended.
            d.Ctl(Of RichTextBox)("RichTextBox2").Text = String.Join(vbCrLf, Enumerable.Range(100, 300).Select(Function(n) "JA" & n))
            d.Send("CQ JE5EEE PM85")
            d.Pump()
            Assert.DoesNotContain("JE5EEE", d.Ctl(Of RichTextBox)("RichTextBox2").Text)
        End Using
    End Sub
End Class
