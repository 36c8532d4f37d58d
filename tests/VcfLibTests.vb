''' <summary>
''' Tests vCards on its own, without ConvVCF2 or the contact store. Parse turns every line ending
''' into CRLF before InputText reads the text. The tests cover quoted-printable decoding, dropping
''' nameless cards, formatting and folding, UTF8 output that parses back to the same values, and
''' ReadFile choosing a charset.
''' </summary>
Public Class VcfLibTests
    Private Shared Function Parse(text As String) As vCards
        Dim vCs As New vCards
        vCs.InputText(Crlf(text))
        Return vCs
    End Function

    <Fact>
    Public Sub ParsesQuotedPrintableNamesAndGroups()
        ' The second card holds only a TEL and the third an N of empty fields, and the count of
        ' one shows both are dropped.
        Dim vCs = Parse("BEGIN:VCARD
FN:A
NOTE;CHARSET=SHIFT_JIS;ENCODING=QUOTED-PRINTABLE:=82=A0=82=A2=
=82=A4=B1=0D=0Aa=3Dbc
END:VCARD
BEGIN:VCARD
TEL:0311112222
END:VCARD
BEGIN:VCARD
N:;;;;
END:VCARD
")
        Assert.Equal(1, vCs.Items.Count)
        ' The "=" at the end of the NOTE line is a soft break that joins the next line, and =0D=0A
        ' and =3D decode to CRLF and "=".
        Assert.Equal("あいうｱ" & vbCrLf & "a=bc", vCs.Items(0).NOTE)

        vCs = Parse(TwoCards)
        Assert.Equal(2, vCs.Items.Count)
        Assert.Equal("佐藤 花子", vCs.Items(1).FN)
        Assert.Equal("1-友人", vCs.Items(0).CATEGORIES)
        ' Parsing keeps TEL values in file order.
        Assert.Equal({"09011112222", "0312345678", "07033334444"}, vCs.Items(0).TEL)
    End Sub

    <Fact>
    Public Sub FormatsTypesGroupsCharsetAndQuotedPrintable()
        Dim card = Parse(TwoCards).Items(0)
        ' Each "あ" is two Shift_JIS bytes, so the 40 characters become 80 escapes of three
        ' characters each, 240 characters that must be folded.
        card.NOTE = New String("あ"c, 40)
        card.TITLE = "a" & vbCrLf & "b"
        Dim lines = Split(CStr(card.FormatText()), vbCrLf)

        Assert.Contains("N;CHARSET=SHIFT_JIS:山田;太郎;;;", lines)
        Assert.Contains("EMAIL;TYPE=pref,internet:taro@example.com", lines)
        ' CELL numbers gain "pref" while HOME does not, and TEL lines keep their file order.
        Assert.Equal({"TEL;TYPE=pref,cell:09011112222", "TEL;TYPE=home:0312345678", "TEL;TYPE=pref,cell:07033334444"},
                     lines.Where(Function(l) l.StartsWith("TEL")).ToArray())
        Assert.Contains("CATEGORIES;CHARSET=SHIFT_JIS:1-友人", lines)
        Assert.Contains("X-GNO:1", lines)
        Assert.Contains("X-GN;CHARSET=SHIFT_JIS:友人", lines)
        Assert.Contains("TITLE;ENCODING=QUOTED-PRINTABLE:a=0D=0Ab", lines)
        Dim noteStart = Array.FindIndex(lines, Function(l) l.StartsWith("NOTE;CHARSET=SHIFT_JIS;ENCODING=QUOTED-PRINTABLE:=82=A0"))
        Assert.True(noteStart >= 0)
        Assert.All(lines, Sub(l) Assert.True(l.Length <= 76))
        Assert.All(lines, Sub(l) Assert.DoesNotMatch("=.?=$", l)) ' no escape split by a soft break
        ' The NOTE spans four lines: the line two after its start still ends in a soft break, and
        ' ORG comes four lines after the start.
        Assert.EndsWith("=", lines(noteStart + 2))
        Assert.StartsWith("ORG", lines(noteStart + 4))

        Dim utf8Text = CStr(card.FormatText("UTF8"))
        Dim again = Parse(utf8Text).Items(0)
        Assert.Equal(card.NOTE, again.NOTE)
        Assert.Equal(card.TITLE, again.TITLE)
        Assert.Contains("N;CHARSET=UTF8:山田;太郎;;;", utf8Text)
        ' In UTF8 each "あ" is three bytes, so the escapes change while the parsed values stay the
        ' same.
        Assert.Contains("NOTE;CHARSET=UTF8;ENCODING=QUOTED-PRINTABLE:=E3=81=82", utf8Text)
    End Sub

    <Fact>
    Public Sub ReadFileUsesTheFilesCharset()
        Dim vCs As New vCards
        Dim text = "BEGIN:VCARD" & vbCrLf & "FN;CHARSET=UTF-8:山田" & vbCrLf & "END:VCARD"
        Dim utf8Path = Path.GetTempFileName()
        File.WriteAllText(utf8Path, text) ' UTF-8 with no byte-order mark, so only CHARSET names it
        Assert.Equal(text, vCs.ReadFile(utf8Path))
        ' A missing file gives an empty string.
        Assert.Equal("", vCs.ReadFile(Path.Combine(Path.GetTempPath(), "missing-card.vcf")))
    End Sub
End Class
