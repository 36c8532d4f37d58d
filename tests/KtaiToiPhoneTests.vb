''' <summary>
''' Runs the two Shift_JIS sample cards through KtaiToiPhone and OutputTextforiPhone, then checks
''' the written file: it has no leading 0xEF byte, it is strict UTF-8 that throws on bad bytes, and
''' each card has a UTF8 N line plus phonetic last and first names from its SORT-STRING or SOUND
''' reading. The dropped fields are gone, X-GNO included through the "X-GN" check.
''' </summary>
Public Class KtaiToiPhoneTests
    <Fact>
    Public Sub ConvertsFeaturePhoneCardsToUtf8ForiPhone()
        Dim vCs As New vCards
        Dim conv As New ConvVCF2(New frmMain)
        conv.KtaiToiPhone(WriteFile(TwoCards), vCs)
        Dim outPath = Path.GetTempFileName()
        vCs.OutputTextforiPhone(outPath)

        Dim bytes = File.ReadAllBytes(outPath)
        Assert.NotEqual(&HEF, CInt(bytes(0)))
        Dim text = New UTF8Encoding(False, True).GetString(bytes)
        Assert.Contains(vbCrLf & "N;CHARSET=UTF8:山田;太郎;;;" & vbCrLf, text)
        Assert.Contains(vbCrLf & "N;CHARSET=UTF8:佐藤;花子;;;" & vbCrLf, text)
        Assert.Contains("X-PHONETIC-LAST-NAME;CHARSET=UTF8:ﾔﾏﾀﾞ" & vbCrLf & "X-PHONETIC-FIRST-NAME;CHARSET=UTF8:ﾀﾛｳ", text)
        Assert.Contains("X-PHONETIC-LAST-NAME;CHARSET=UTF8:ｻﾄｳ" & vbCrLf & "X-PHONETIC-FIRST-NAME;CHARSET=UTF8:ﾊﾅｺ", text)
        For Each gone In {"SORT-STRING", "SOUND", "CATEGORIES", "X-GN", "CLASS"}
            Assert.DoesNotContain(gone, text)
        Next
    End Sub
End Class
