' The tests make forms and share the contact store: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Samples
    ' Two feature-phone cards: the second has a quoted-printable N, a SOUND reading and no FN.
    Public ReadOnly TwoCards As String = Crlf("BEGIN:VCARD
VERSION:2.1
N;CHARSET=SHIFT_JIS:山田;太郎;;;
FN;CHARSET=SHIFT_JIS:山田 太郎
SORT-STRING;CHARSET=SHIFT_JIS:ﾔﾏﾀﾞ ﾀﾛｳ
BDAY:19780323
ADR;HOME;CHARSET=SHIFT_JIS:;;丸の内1-2-3;千代田区;東京都;100-0001;日本
TEL;CELL:09011112222
TEL;HOME:0312345678
TEL;CELL:07033334444
EMAIL;INTERNET:taro@example.com
ORG;CHARSET=SHIFT_JIS:山田商事;営業部
X-GNO:1
X-GN;CHARSET=SHIFT_JIS:友人
CLASS:PUBLIC
END:VCARD
BEGIN:VCARD
VERSION:2.1
N;CHARSET=SHIFT_JIS;ENCODING=QUOTED-PRINTABLE:=8D=B2=93=A1 =89=D4=8E=71
SOUND;X-IRMC-N;CHARSET=SHIFT_JIS:ｻﾄｳ ﾊﾅｺ
TEL:08055556666
EMAIL;INTERNET:hanako@example.com
EMAIL;INTERNET:hanako2@example.com
END:VCARD
")

    Public Function Crlf(text As String) As String
        Return text.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf)
    End Function

    Public Function WriteFile(text As String) As String
        Dim path = System.IO.Path.GetTempFileName()
        File.WriteAllText(path, text, Encoding.GetEncoding("Shift_JIS"))
        Return path
    End Function
End Module
