' Converts contacts between vCard text and the Windows Mobile Outlook contact store, in both
' directions, and also rewrites a loaded vCard set in place. VcfToPim reads a file through vCards
' and can first index the existing contacts by FileAs, so that matching cards update those
' contacts instead of adding new ones. PimToVcf walks the store and fills a vCards collection, and
' KtaiToiPhone reshapes the name and reading fields of cards loaded from a file. GetAddress and
' SetAddress share one semicolon-separated home address layout, so the address survives a round
' trip. Each per-card loop writes progress to the form given to the constructor, and when an item
' fails it asks the user whether to go on, where Cancel ends the run by throwing.
Imports Microsoft.WindowsMobile.PocketOutlook


Public Class ConvVCF2
    ''' <summary>
    ''' Set only by the constructor; every conversion loop writes its "n/total" progress to this
    ''' form's lblStatus and repaints it.
    ''' </summary>
    Private MainForm As frmMain

    ''' <summary>
    ''' Removes every contact from the device store through a new OutlookSession; the wait cursor is
    ''' restored in Finally even when the exception is rethrown to the caller.
    ''' </summary>
    Public Sub ClearPim()
        Try
            Cursor.Current = Cursors.WaitCursor


            '連絡帳を全て削除
            Dim myOutlook As New OutlookSession
            myOutlook.Contacts.Items.Clear()


        Catch ex As Exception
            Throw

        Finally
            Cursor.Current = Cursors.Default

        End Try
    End Sub


    ''' <summary>
    ''' With marge True, a card whose FN value equals an existing contact's FileAs updates that
    ''' contact; any other card becomes a new Contact. Both parameters are ByRef, but neither is
    ''' assigned here.
    ''' </summary>
    Public Sub VcfToPim(ByRef FilePath As String, ByRef marge As Boolean)
        Dim vcf As New vCards
        vcf.InputText(vcf.ReadFile(FilePath))

        ' Maps FileAs to the contact's index in the store's item list; it is filled only when
        ' merging, so it stays empty otherwise.
        Dim pimDic As New Dictionary(Of String, Integer)
        Dim pim As New OutlookSession

        Dim cnt As Integer = 0
        If marge = True Then
            ' Walking from the last index down and skipping keys already present keeps the highest
            ' index for a duplicate FileAs, e.g. two "Tanaka" contacts at 3 and 7 leave 7 in the
            ' map.
            For i As Integer = pim.Contacts.Items.Count - 1 To 0 Step -1
                Dim fk As String = pim.Contacts.Items(i).FileAs
                If pimDic.ContainsKey(fk) = False Then
                    pimDic.Add(fk, i)
                End If
            Next
        End If

        For Each item As vCard In vcf.Items
            Try
                cnt = cnt + 1
                ' Shows the count as "current/total", e.g. "3/120"; Refresh repaints the form so
                ' the label changes while this loop is still running.
                MainForm.lblStatus.Text = cnt.ToString & "/" & vcf.Items.Count
                MainForm.Refresh()

                'キーでマージ
                Dim bkMarge As Boolean = False
                Dim con As Contact = Nothing
                If marge = True Then
                    ' The lookup key is the same RetValue(FN) that is written to FileAs below, so
                    ' importing the same file a second time finds the contacts that the first
                    ' import added.
                    Dim k As String = item.RetValue(item.FN)
                    If pimDic.ContainsKey(k) = True Then
                        bkMarge = True
                        con = pim.Contacts.Items(pimDic(k))
                    End If
                End If
                If con Is Nothing Then '新規
                    con = New Contact
                End If

                'コピー
                con.FileAs = item.RetValue(item.FN)

                ' Appending ";;;;" makes sure sp(0) and sp(1) exist even for an empty or one-part
                ' N, e.g. "Yamada" gives sp(0) "Yamada" and sp(1) "".
                Dim sp = Split(item.N & ";;;;", ";")
                con.LastName = sp(0)
                con.FirstName = sp(1)
                ' When the given name is empty and the family part holds a space, the name is
                ' split at the first space, so N "Yamada Taro;" gives LastName "Yamada" and
                ' FirstName "Taro".
                If con.LastName.IndexOf(" ") >= 0 And String.IsNullOrEmpty(con.FirstName) = True Then
                    con.FirstName = con.LastName.Substring(con.LastName.IndexOf(" ") + 1)
                    con.LastName = con.LastName.Substring(0, con.LastName.IndexOf(" "))
                End If

                con.Nickname = item.RetValue(item.NICKNAME)


                '名前（フリガナ）
                If String.IsNullOrEmpty(item.SORT_STRING) = False Then
                    ' SORT_STRING wins over SOUND, and SOUND over the X-PHONETIC readings. The
                    ' trailing space keeps sp(1) valid for a single word. Words after the second
                    ' are dropped.
                    sp = Split(item.SORT_STRING & " ", " ")
                    con.YomiLastName = item.RetValue(sp(0))
                    con.YomiFirstName = item.RetValue(sp(1))
                ElseIf String.IsNullOrEmpty(item.SOUND) = False Then
                    sp = Split(item.SOUND & " ", " ")
                    con.YomiLastName = item.RetValue(sp(0))
                    con.YomiFirstName = item.RetValue(sp(1))
                ElseIf String.IsNullOrEmpty(item.X_PHONETIC_LAST_NAME & item.X_PHONETIC_FIRST_NAME) = False Then
                    con.YomiLastName = item.ConvValue(item.X_PHONETIC_LAST_NAME)
                    con.YomiFirstName = item.ConvValue(item.X_PHONETIC_FIRST_NAME)
                End If

                '誕生日
                'ex)19780323
                Try
                    ' The length is checked on the raw BDAY, but RetValue(BDAY) is what gets
                    ' parsed. An 8-character "19780323" goes through CLng and the "0000/00/00"
                    ' format to become "1978/03/23". Any failure here is swallowed, including
                    ' non-digits or a Nothing BDAY, and Birthday is left as it was.
                    If item.BDAY.Length = 8 Then
                        con.Birthday = DateTime.Parse(Format(CLng(item.RetValue(item.BDAY)), "0000/00/00"))
                    Else
                        con.Birthday = DateTime.Parse(item.RetValue(item.BDAY))
                    End If
                Catch ex As Exception
                End Try

                '住所
                '(;;番地;市区町村;都道府県;郵便番号;国名)
                'enum {Business,Home,Other}
                SetAddress(con, item.ADR)


                'すでにある場合はいったんクリア
                If bkMarge = True Then
                    ' On a merge these four slots are emptied, so the slot-filling loops below
                    ' start from empty fields rather than keeping old numbers; the contact's other
                    ' phone fields are left untouched.
                    con.MobileTelephoneNumber = ""
                    con.RadioTelephoneNumber = ""
                    con.HomeTelephoneNumber = ""
                    con.Home2TelephoneNumber = ""
                End If

                '携帯番号(1件目)
                For Each telEntry In item.TEL
                    Dim tel As String
                    tel = item.RetValue(telEntry)
                    If String.IsNullOrEmpty(tel) = False Then
                        Dim isSet As Boolean = False
                        ' The three spaces of padding let Substring(0, 3) work on short numbers;
                        ' "07" becomes "07 ", which trims to "07". In this first pass, the first
                        ' "070" number goes to RadioTelephoneNumber and the pass then stops.
                        Dim prefix As String = (tel + "   ").Substring(0, 3).Trim

                        If prefix = "070" Then
                            If String.IsNullOrEmpty(con.RadioTelephoneNumber) = True Then
                                con.RadioTelephoneNumber = tel
                                isSet = True
                            End If
                        End If
                        If isSet = True Then
                            Exit For
                        End If
                    End If
                Next


                ' The second pass places everything else; it skips every "070" number, including
                ' any after the first, which are dropped unless they reach the fallback below.
                For Each telEntry In item.TEL
                    Dim tel As String
                    tel = item.RetValue(telEntry)
                    If String.IsNullOrEmpty(tel) = False Then
                        Dim isSet As Boolean = False
                        ' For 080 and 090 the number fills Mobile first and then Radio. Any other
                        ' prefix fills Home and then Home2.
                        Dim prefix As String = (tel + "   ").Substring(0, 3).Trim

                        If prefix = "070" Then
                            '携帯は除外
                            Continue For
                        ElseIf prefix = "080" OrElse prefix = "090" Then
                            'iphone,androidなどは第1番号に
                            If String.IsNullOrEmpty(con.MobileTelephoneNumber) = True Then
                                con.MobileTelephoneNumber = tel
                                isSet = True
                            ElseIf String.IsNullOrEmpty(con.RadioTelephoneNumber) = True Then
                                con.RadioTelephoneNumber = tel
                                isSet = True
                            End If
                        Else
                            '自宅電話
                            If String.IsNullOrEmpty(con.HomeTelephoneNumber) = True Then
                                con.HomeTelephoneNumber = tel
                                isSet = True
                            ElseIf String.IsNullOrEmpty(con.Home2TelephoneNumber) = True Then
                                con.Home2TelephoneNumber = tel
                                isSet = True
                            End If
                        End If
                        ' When the preferred slots are taken, the number goes to the first empty
                        ' of Mobile, Radio, Home and Home2, in that order. For example, three
                        ' "090" numbers land in Mobile, Radio and then Home. Once all four slots
                        ' are filled, any further number is dropped.
                        If isSet = False Then
                            If String.IsNullOrEmpty(con.MobileTelephoneNumber) = True Then
                                '無条件
                                con.MobileTelephoneNumber = tel
                                tel = ""
                            ElseIf String.IsNullOrEmpty(con.RadioTelephoneNumber) = True Then
                                con.RadioTelephoneNumber = tel
                                tel = ""
                            ElseIf String.IsNullOrEmpty(con.HomeTelephoneNumber) = True Then
                                con.HomeTelephoneNumber = tel
                                tel = ""
                            ElseIf String.IsNullOrEmpty(con.Home2TelephoneNumber) = True Then
                                con.Home2TelephoneNumber = tel
                                tel = ""
                            End If
                        End If
                    End If
                Next


                'すでにある場合はいったんクリア
                If bkMarge = True Then
                    ' Cleared on a merge for the same reason as the phone slots, so addresses from
                    ' the card replace the old ones instead of adding to them.
                    con.Email1Address = ""
                    con.Email2Address = ""
                    con.Email3Address = ""
                    con.IM1Address = ""
                    con.IM2Address = ""
                    con.IM3Address = ""
                End If

                ' Holds up to six addresses, filled in card order: three email slots and then
                ' three IM slots. A seventh non-empty address has nowhere to go and is dropped.
                For Each mailEntry In item.EMAIL
                    Dim eMail As String
                    eMail = item.RetValue(mailEntry)
                    If String.IsNullOrEmpty(eMail) = False Then
                        If String.IsNullOrEmpty(con.Email1Address) = True Then
                            con.Email1Address = eMail
                        ElseIf String.IsNullOrEmpty(con.Email2Address) = True Then
                            con.Email2Address = eMail
                        ElseIf String.IsNullOrEmpty(con.Email3Address) = True Then
                            con.Email3Address = eMail
                        ElseIf String.IsNullOrEmpty(con.IM1Address) = True Then
                            con.IM1Address = eMail
                        ElseIf String.IsNullOrEmpty(con.IM2Address) = True Then
                            con.IM2Address = eMail
                        ElseIf String.IsNullOrEmpty(con.IM3Address) = True Then
                            con.IM3Address = eMail
                        End If
                    End If
                Next
                con.JobTitle = item.RetValue(item.TITLE)
                con.Body = item.RetValue(item.NOTE)

                ' The ";;" padding makes sure sp(1) exists, so "ABC;Sales" gives company "ABC" and
                ' department "Sales", while "ABC" alone gives an empty department.
                sp = Split(item.ORG & ";;", ";")
                con.CompanyName = sp(0)
                con.Department = sp(1)

                Try
                    ' An empty, Nothing or malformed URL makes the Uri constructor throw; the
                    ' error is ignored and WebPage keeps its earlier value.
                    con.WebPage = New Uri(item.URL)
                Catch ex As Exception
                End Try

                con.Categories = item.RetValue(item.CATEGORIES)

                ' A merged contact already lives in the store and is saved with Update. A new one
                ' is stored by adding it to the collection.
                If bkMarge = True Then
                    con.Update()
                Else
                    pim.Contacts.Items.Add(con)
                End If

            Catch ex As Exception
                'エラー無視
                If MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel Then
                    ' Cancel ends the whole import, and cards already added or updated stay in the
                    ' store. OK skips only the failing card and the loop goes on.
                    Throw New Exception("VcfToPimでエラーが発生しました。")
                End If
            End Try

        Next


    End Sub


    ''' <summary>
    ''' Empties vcf, then appends one vCard per stored contact. Most values pass through ConvValue
    ''' and Trim, and REV is stamped with the current local time.
    ''' </summary>
    Public Sub PimToVcf(ByRef vcf As vCards)
        vcf.Items.Clear()

        Dim pim As New OutlookSession
        Dim cnt As Integer = 0
        For Each item As Contact In pim.Contacts.Items
            Try
                cnt = cnt + 1
                MainForm.lblStatus.Text = cnt.ToString & "/" & pim.Contacts.Items.Count
                MainForm.Refresh()

                Dim it As New vCard
                it.FN = it.ConvValue(item.FileAs).Trim
                ' N is written only when a name part exists, as "Last;First;;;". That is the
                ' layout VcfToPim splits back apart.
                If String.IsNullOrEmpty(item.LastName & item.FirstName) = False Then
                    it.N = it.ConvValue(item.LastName).Trim & ";" & it.ConvValue(item.FirstName).Trim & ";;;"
                End If

                it.NICKNAME = it.ConvValue(item.Nickname).Trim
                ' The same "Last First" reading goes to both SORT_STRING and SOUND, with the parts
                ' also written to the X-PHONETIC fields. VcfToPim and KtaiToiPhone split it back
                ' at the space.
                it.SORT_STRING = it.ConvValue(item.YomiLastName & " " & item.YomiFirstName).Trim
                it.SOUND = it.ConvValue(item.YomiLastName & " " & item.YomiFirstName).Trim
                it.X_PHONETIC_LAST_NAME = it.ConvValue(item.YomiLastName).Trim
                it.X_PHONETIC_FIRST_NAME = it.ConvValue(item.YomiFirstName).Trim

                Try
                    ' Birthdays before 1801/01/01 count as unset and are not exported. Others are
                    ' written as "yyyyMMdd", the 8-character form that VcfToPim parses.
                    If item.Birthday >= DateTime.Parse("1801/01/01") Then
                        it.BDAY = item.Birthday.ToString("yyyyMMdd")
                    End If
                Catch ex As Exception
                End Try

                '住所
                '(;;番地;市区町村;都道府県;郵便番号;国名)
                'enum {Business,Home,Other}
                it.ADR = it.ConvValue(GetAddress(item))

                '携帯番号
                If String.IsNullOrEmpty(item.MobileTelephoneNumber) = False Then
                    ' Each non-empty number is added only when its converted form is not already
                    ' in TEL, so a number stored in two fields is exported once. The order is
                    ' mobile, radio, home, home2, home fax, car, business, business2, business
                    ' fax, company, assistant, pager.
                    If it.TEL.IndexOf(it.ConvValue(item.MobileTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.MobileTelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.RadioTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.RadioTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.RadioTelephoneNumber))
                    End If
                End If

                '自宅電話
                If String.IsNullOrEmpty(item.HomeTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.HomeTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.HomeTelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.Home2TelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.Home2TelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.Home2TelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.HomeFaxNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.HomeFaxNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.HomeFaxNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.CarTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.CarTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.CarTelephoneNumber))
                    End If
                End If

                '会社
                If String.IsNullOrEmpty(item.BusinessTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.BusinessTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.BusinessTelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.Business2TelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.Business2TelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.Business2TelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.BusinessFaxNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.BusinessFaxNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.BusinessFaxNumber))
                    End If
                End If

                If String.IsNullOrEmpty(item.CompanyTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.CompanyTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.CompanyTelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.AssistantTelephoneNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.AssistantTelephoneNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.AssistantTelephoneNumber))
                    End If
                End If
                If String.IsNullOrEmpty(item.PagerNumber) = False Then
                    If it.TEL.IndexOf(it.ConvValue(item.PagerNumber)) = -1 Then
                        it.TEL.Add(it.ConvValue(item.PagerNumber))
                    End If
                End If

                ' Email and IM addresses get the same duplicate check and go in the Email1 to
                ' Email3 order and then IM1 to IM3, the same slot order VcfToPim fills on import.
                If String.IsNullOrEmpty(item.Email1Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.Email1Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.Email1Address))
                    End If
                End If
                If String.IsNullOrEmpty(item.Email2Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.Email2Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.Email2Address))
                    End If
                End If
                If String.IsNullOrEmpty(item.Email3Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.Email3Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.Email3Address))
                    End If
                End If
                If String.IsNullOrEmpty(item.IM1Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.IM1Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.IM1Address))
                    End If
                End If
                If String.IsNullOrEmpty(item.IM2Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.IM2Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.IM2Address))
                    End If
                End If
                If String.IsNullOrEmpty(item.IM3Address) = False Then
                    If it.EMAIL.IndexOf(it.ConvValue(item.IM3Address)) = -1 Then
                        it.EMAIL.Add(it.ConvValue(item.IM3Address))
                    End If
                End If

                it.TITLE = it.ConvValue(item.JobTitle)

                it.NOTE = it.ConvValue(item.Body)

                If String.IsNullOrEmpty(item.CompanyName & item.Department) = False Then
                    ' Written as "Company;Department;" whenever either part exists, so the split
                    ' in VcfToPim recovers both fields.
                    it.ORG = it.ConvValue(item.CompanyName) & ";" & item.Department & ";"
                End If

                ' For a UTC offset of nine hours this gives, for example, "+0900" after the
                ' time, and "-0500" west of UTC. Only whole hours of the offset are written.
                it.REV = Now.ToString("yyyy-MM-dd") & "T" & Now.ToString("HH:mm:ss") & TimeZone.CurrentTimeZone.GetUtcOffset(Date.Now).Hours.ToString("+00;-00") & "00"


                If IsNothing(item.WebPage) = False Then
                    ' The web page is exported as its absolute URI, which VcfToPim turns back into
                    ' a Uri.
                    it.URL = item.WebPage.AbsoluteUri
                End If
                it.CATEGORIES = item.Categories

                vcf.Items.Add(it)
            Catch ex As Exception
                'エラー無視
                If MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel Then
                    ' Cancel aborts with vcf holding the cards built so far. OK skips the failing
                    ' contact.
                    Throw New Exception("PimToVcfでエラーが発生しました。")
                End If
            End Try

        Next

    End Sub

    ''' <summary>
    ''' Returns ";;Street;City;State;PostalCode;Country", the fields at indexes 2 to 6 that
    ''' SetAddress reads. If all home parts are empty, it returns "".
    ''' </summary>
    Private Function GetAddress(ByRef con As Contact) As String
        GetAddress = ""
        ' All five home parts are joined here only to test whether any of them is non-empty;
        ' business and other addresses are never read.
        If String.IsNullOrEmpty(con.HomeAddressStreet & con.HomeAddressCity & con.HomeAddressState & con.HomeAddressPostalCode & con.HomeAddressCountry) = False Then
            GetAddress = ";;" & con.HomeAddressStreet & ";" & con.HomeAddressCity & ";" & con.HomeAddressState & ";" & con.HomeAddressPostalCode & ";" & con.HomeAddressCountry
        End If
    End Function

    Private Sub SetAddress(ByRef con As Contact, ByRef addstr As String)
        ' Six padding semicolons make sure indexes 2 to 6 exist. ";;Street;City;State;Zip;Country"
        ' fills all five fields, while "" sets all five to empty, which clears a merged contact's
        ' home address.
        Dim sp = Split(addstr & ";;;;;;", ";")
        'enum {Business,Home,Other}
        con.HomeAddressStreet = sp(2)
        con.HomeAddressCity = sp(3)
        con.HomeAddressState = sp(4)
        con.HomeAddressPostalCode = sp(5)
        con.HomeAddressCountry = sp(6)
    End Sub


    ''' <summary>
    ''' Stores the form that the conversion methods use for progress and repainting.
    ''' </summary>
    Public Sub New(ByRef frm As frmMain)
        MainForm = frm
    End Sub

    '20130812
    Public Sub KtaiToiPhone(ByVal inputFilePath As String, ByRef vcf As vCards)
        ' Reads the file into vcf and rewrites each card's fields in place. Nothing is saved to a
        ' file or to the store here, so the caller uses vcf afterwards.
        Dim sp() As String
        vcf.InputText(vcf.ReadFile(inputFilePath))

        Dim cnt As Integer = 0
        For Each item As vCard In vcf.Items
            Try
                cnt = cnt + 1
                MainForm.lblStatus.Text = cnt.ToString & "/" & vcf.Items.Count
                MainForm.Refresh()

                '苗字と名前の分割が逆なので戻す
                sp = Split(item.N & ";;;;", ";")
                ' Uses the same first-space split as VcfToPim. N is then rebuilt as
                ' "Last;First;;;", which drops any further N components.
                Dim LastName As String = sp(0)
                Dim FirstName As String = sp(1)
                If LastName.IndexOf(" ") >= 0 And String.IsNullOrEmpty(FirstName) = True Then
                    FirstName = LastName.Substring(LastName.IndexOf(" ") + 1)
                    LastName = LastName.Substring(0, LastName.IndexOf(" "))
                End If

                item.N = item.ConvValue(LastName).Trim & ";" & item.ConvValue(FirstName).Trim & ";;;"

                '2013.08.20追加
                'SORT_STRING=などを分析、X_PHONETIC_LAST_NAME、X_PHONETIC_FIRST_NAMEに編集
                Dim yLName As String = item.X_PHONETIC_LAST_NAME
                ' The readings already in the X-PHONETIC fields are the defaults, kept when
                ' neither SORT_STRING nor SOUND is set.
                Dim yFName As String = item.X_PHONETIC_FIRST_NAME
                ' SORT_STRING wins over SOUND, and either over readings already in X-PHONETIC
                ' lines. Its two words become the last and first reading.
                If String.IsNullOrEmpty(item.SORT_STRING) = False Then
                    sp = Split(item.SORT_STRING & " ", " ")
                    yLName = item.RetValue(sp(0))
                    yFName = item.RetValue(sp(1))
                ElseIf String.IsNullOrEmpty(item.SOUND) = False Then
                    sp = Split(item.SOUND & " ", " ")
                    yLName = item.RetValue(sp(0))
                    yFName = item.RetValue(sp(1))
                End If
                ' After this, the card keeps its reading only in the X-PHONETIC fields, because
                ' SORT_STRING and SOUND are emptied below, along with CATEGORIES and OPENCLASS.
                item.X_PHONETIC_FIRST_NAME = yFName
                item.X_PHONETIC_LAST_NAME = yLName

                item.SORT_STRING = ""
                item.SOUND = ""
                '2013.08.20追加
                item.CATEGORIES = ""
                item.OPENCLASS = ""

            Catch ex As Exception
                'エラー無視
                If MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OKCancel, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel Then
                    ' Cancel ends the loop, and cards before the failing one are already rewritten
                    ' in vcf. OK leaves the failing card partly changed and moves on.
                    Throw New Exception("KtaiToiPhoneでエラーが発生しました。")
                End If
            End Try

        Next

    End Sub

End Class
