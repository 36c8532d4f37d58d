Imports Microsoft.WindowsMobile.PocketOutlook

' The contact store is one store for every session, so these run in one class, one at a time.
Public Class PimStoreTests
    ''' <summary>
    ''' ConvVCF2 is built around a new frmMain; it is the object each test drives for import, export
    ''' and clearing.
    ''' </summary>
    Private ReadOnly conv As New ConvVCF2(New frmMain)
    Private ReadOnly vcfPath As String = WriteFile(TwoCards)

    ''' <summary>
    ''' xUnit builds a new instance of this class for each test, so ClearPim runs before every test
    ''' and each one starts from an empty shared store.
    ''' </summary>
    Public Sub New()
        conv.ClearPim()
    End Sub

    <Fact>
    Public Sub ImportsCardsIntoTheirSlots()
        conv.VcfToPim(vcfPath, False)

        ' A new session reads the store file again, so these checks see what was saved, not
        ' objects still held in memory.
        Dim items = New OutlookSession().Contacts.Items
        Assert.Equal(2, items.Count)
        Dim taro = items(0)
        ' FileAs comes from FN, and the two readings come from splitting SORT-STRING "ﾔﾏﾀﾞ ﾀﾛｳ" at
        ' its space.
        Assert.Equal({"山田 太郎", "山田", "太郎", "ﾔﾏﾀﾞ", "ﾀﾛｳ"}, {taro.FileAs, taro.LastName, taro.FirstName, taro.YomiLastName, taro.YomiFirstName})
        Assert.Equal(New Date(1978, 3, 23), taro.Birthday)
        Assert.Equal({"丸の内1-2-3", "千代田区", "東京都", "100-0001", "日本"},
                     {taro.HomeAddressStreet, taro.HomeAddressCity, taro.HomeAddressState, taro.HomeAddressPostalCode, taro.HomeAddressCountry})
        ' The card lists CELL, HOME, CELL; the first CELL fills the mobile slot, the second the
        ' radio slot, and HOME the home slot.
        Assert.Equal({"09011112222", "07033334444", "0312345678"}, {taro.MobileTelephoneNumber, taro.RadioTelephoneNumber, taro.HomeTelephoneNumber})
        ' Categories "1-友人" joins X-GNO 1 and X-GN 友人 with a hyphen.
        Assert.Equal({"taro@example.com", "山田商事", "営業部", "1-友人"}, {taro.Email1Address, taro.CompanyName, taro.Department, taro.Categories})
        Dim hanako = items(1)
        ' This card has no FN, so FileAs is built from its quoted-printable N, and the readings
        ' come from its SOUND line.
        Assert.Equal({"佐藤 花子", "佐藤", "花子", "ｻﾄｳ", "ﾊﾅｺ"}, {hanako.FileAs, hanako.LastName, hanako.FirstName, hanako.YomiLastName, hanako.YomiFirstName})
        Assert.Equal({"08055556666", "hanako@example.com", "hanako2@example.com"}, {hanako.MobileTelephoneNumber, hanako.Email1Address, hanako.Email2Address})

        ' This card has no N and no SORT-STRING; its readings are only in X-PHONETIC lines, and
        ' with False it is appended after the two existing contacts.
        conv.VcfToPim(WriteFile(Crlf("BEGIN:VCARD
FN;CHARSET=SHIFT_JIS:鈴木 一郎
X-PHONETIC-LAST-NAME;CHARSET=SHIFT_JIS:ｽｽﾞｷ
X-PHONETIC-FIRST-NAME;CHARSET=SHIFT_JIS:ｲﾁﾛｳ
END:VCARD
")), False)
        Dim ichiro = New OutlookSession().Contacts.Items(2)
        Assert.Equal({"ｽｽﾞｷ", "ｲﾁﾛｳ"}, {ichiro.YomiLastName, ichiro.YomiFirstName})
    End Sub

    <Fact>
    Public Sub MergeByNameRefillsInsteadOfAdding()
        conv.VcfToPim(vcfPath, False)
        Dim taro = New OutlookSession().Contacts.Items(0)
        taro.MobileTelephoneNumber = "0000"
        taro.Email1Address = "old@example.com"
        taro.Update()

        ' With True, contacts already in the store with the same name are refilled from the file,
        ' overwriting the stored values, so the count stays at two.
        conv.VcfToPim(vcfPath, True)
        Dim items = New OutlookSession().Contacts.Items
        Assert.Equal(2, items.Count)
        Assert.Equal("09011112222", items(0).MobileTelephoneNumber)
        Assert.Equal("taro@example.com", items(0).Email1Address)

        ' With False, the same two cards are added again, which gives four.
        conv.VcfToPim(vcfPath, False)
        Assert.Equal(4, New OutlookSession().Contacts.Items.Count)
    End Sub

    <Fact>
    Public Sub ExportsWhatWasImported()
        conv.VcfToPim(vcfPath, False)
        Dim vCs As New vCards
        conv.PimToVcf(vCs)
        Dim outPath = Path.GetTempFileName()
        vCs.OutputText(outPath)

        Dim back As New vCards
        back.InputText(back.ReadFile(outPath))
        Assert.Equal(2, back.Items.Count)
        Dim taro = back.Items(0)
        ' SORT_STRING joins the two readings with a space, BDAY is yyyyMMdd, ADR starts with two
        ' empty fields, and ORG ends with an empty field.
        Assert.Equal({"山田 太郎", "山田;太郎;;;", "ﾔﾏﾀﾞ ﾀﾛｳ", "19780323", ";;丸の内1-2-3;千代田区;東京都;100-0001;日本", "山田商事;営業部;"},
                     {taro.FN, taro.N, taro.SORT_STRING, taro.BDAY, taro.ADR, taro.ORG})
        ' The numbers come back in slot order (mobile, radio, home), not in the order of the
        ' imported card.
        Assert.Equal({"09011112222", "07033334444", "0312345678"}, taro.TEL)
        Assert.Equal({"hanako@example.com", "hanako2@example.com"}, back.Items(1).EMAIL)
    End Sub

    <Fact>
    Public Sub ClearEmptiesTheStore()
        conv.VcfToPim(vcfPath, False)
        conv.ClearPim()
        Assert.Equal(0, New OutlookSession().Contacts.Items.Count)
    End Sub
End Class
