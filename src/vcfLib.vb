' Reads vCard text, turns each card into fields, and writes the cards back out with Shift_JIS or
' UTF-8 labels and quoted-printable escapes. vCards.ReadFile picks the file's encoding from its
' first CHARSET= parameter. InputText then cuts the text at each END:VCARD and hands every block
' to vCard.Parse, which joins soft-broken quoted-printable lines, decodes them and stores each
' known property. vCard.FormatText writes the fields in a fixed order through AddItem, which adds
' CHARSET and quoted-printable where the value needs them, and AddQP folds long encoded lines.
' vCards.Items grows with every InputText call and is never cleared here.
Imports System.IO

''' <summary>
''' vCardの読込/変換/書出し
''' </summary>
''' <remarks></remarks>
Public Class vCard

    ''' <summary>
    ''' Holds the raw block given to Parse, returned unchanged by BlockText; FormatText does not
    ''' read it.
    ''' </summary>
    Private mBlockText As String = ""
    ''' <summary>
    ''' A card whose block has no VERSION line keeps this default and is still written with
    ''' VERSION:3.0.
    ''' </summary>
    Private mVERSION As String = "3.0"
    Private mUID As String
    Private mFN As String
    Private mN As String
    Private mNICKNAME As String
    Private mSORT_STRING As String
    Private mSOUND As String
    Private mPHOTO As String
    Private mBDAY As String
    Private mADR As String
    ''' <summary>
    ''' TEL and EMAIL collect every matching line in order, while the single-valued fields keep the
    ''' last line read; Parse never clears these lists, so parsing twice into one instance appends.
    ''' </summary>
    Private mTEL As New List(Of String)
    Private mEMAIL As New List(Of String)
    Private mTITLE As String
    Private mROLE As String
    Private mNOTE As String
    Private mORG As String
    Private mREV As String
    Private mURL As String
    Private mGEO As String
    Private mCATEGORIES As String
    Private mOPENCLASS As String
    Private mX_PHONETIC_LAST_NAME As String
    Private mX_PHONETIC_FIRST_NAME As String
    'GNとGNOだけ自動認識されない
    'CLASS:PUBLICもあり PRIVATEもあり？

    Sub Parse(ByVal BlockText As String)

        ' Parse reads one card block line by line, maps each recognised property to a field, and
        ' derives CATEGORIES from the group lines once the loop ends.
        mBlockText = BlockText

        Dim itemTitle As String
        Dim itemData As String
        ' isEncQP is set only from a header line and stays in force for continuation lines, which
        ' skip the header branch.
        Dim isEncQP As Boolean = False
        Dim isEncQPlastNG As Boolean = False '改行前の文字がQP記号で終わっている行か
        Dim buffer As String = ""
        Dim itemTitleOrg As String = ""
        Dim itemGNO As String = ""
        Dim itemGN As String = ""

        ' Only CR LF separates lines here.
        For Each ln As String In Split(BlockText, vbCrLf)
            Dim isIMODE As Boolean = False
            ' After a soft break the whole physical line, colons included, is appended to the
            ' pending value and the previous title is kept.
            If isEncQPlastNG Then
                '前回改行記号が含まれていた場合
                buffer += ln
            Else
                ' Lines with no colon are skipped, such as the empty line left before BEGIN once
                ' InputText has cut the text at END:VCARD.
                If ln.IndexOf(":") = -1 Then
                    Continue For
                End If
                ' The first colon splits title from value, so "TEL;TYPE=cell:090-0000" gives title
                ' "TEL;TYPE=cell" and value "090-0000"; later colons stay in the value.
                buffer = ln.Substring(ln.IndexOf(":") + 1)
                itemTitleOrg = ln.Substring(0, ln.IndexOf(":"))
                isEncQP = False
                ' Both words must appear, in upper case, somewhere in the title; itemTitleOrg is
                ' kept whole so DecodeQP can find its CHARSET.
                If (itemTitleOrg.IndexOf("ENCODING") >= 0 And itemTitleOrg.IndexOf("QUOTED-PRINTABLE") >= 0) Then
                    isEncQP = True
                End If
                itemTitle = itemTitleOrg
                ' Parameters are dropped for matching only, so "N;CHARSET=SHIFT_JIS" is matched as
                ' "N".
                If (itemTitle.IndexOf(";") >= 0) Then
                    itemTitle = itemTitle.Substring(0, itemTitle.IndexOf(";"))
                End If
                ' For X- titles other than the phonetic names only the text after the last hyphen is
                ' matched, so "X-GNO" becomes "GNO".
                If itemTitle.PadRight(2).Substring(0, 2) = "X-" And itemTitle.ToUpper.IndexOf("X-PHONETIC-") = -1 Then
                    '今回からiMode仕様
                    isIMODE = True
                    ' isIMODE marks that the title came from an X- line; the CATEGORIES case uses
                    ' it to ignore such a line.
                    itemTitle = itemTitle.Substring(itemTitle.LastIndexOf("-") + 1)
                End If
            End If
            ' A value ending in "=" is a soft break: the "=" is removed and decoding waits until
            ' the rest has arrived. For example "=82=A0=" followed by "=82=A2" is decoded once as
            ' "=82=A0=82=A2".
            If isEncQP Then
                isEncQPlastNG = False
                ' An empty value cannot end in "=", and taking its last character would throw.
                If Not String.IsNullOrEmpty(buffer) Then
                    If buffer.Substring(buffer.Length - 1, 1) = "=" Then
                        isEncQPlastNG = True
                    End If
                End If
                If isEncQPlastNG Then
                    buffer = buffer.Substring(0, buffer.Length - 1)
                    Continue For
                End If
                buffer = DecodeQP(buffer, itemTitleOrg)
            End If
            ' Matching ignores case; a repeated single-valued property overwrites the earlier one.
            Select Case itemTitle.ToUpper
                Case "VERSION"
                    VERSION = buffer
                Case "UID"
                    UID = buffer
                Case "FN"
                    FN = buffer
                Case "N"
                    N = buffer
                    ' FN falls back to the raw N, semicolons included, only when no FN line came
                    ' earlier; a later FN line replaces it.
                    If String.IsNullOrEmpty(FN) Then
                        FN = N
                    End If
                Case "NICKNAME"
                    NICKNAME = buffer
                Case "SORT-STRING"
                    SORT_STRING = buffer
                Case "SOUND"
                    SOUND = buffer
                Case "X-PHONETIC-LAST-NAME"
                    X_PHONETIC_LAST_NAME = buffer
                Case "X-PHONETIC-FIRST-NAME"
                    X_PHONETIC_FIRST_NAME = buffer
                Case "PHOTO"
                    PHOTO = buffer
                Case "BDAY"
                    BDAY = buffer
                Case "ADR"
                    ADR = buffer
                Case "TEL"
                    TEL.Add(buffer)
                Case "EMAIL"
                    EMAIL.Add(buffer)
                Case "TITLE"
                    TITLE = buffer
                Case "ROLE"
                    ROLE = buffer
                Case "NOTE"
                    NOTE = buffer
                Case "ORG"
                    ORG = buffer
                Case "REV"
                    REV = buffer
                Case "URL"
                    URL = buffer
                Case "GEO"
                    GEO = buffer
                Case "CATEGORIES"
                    ' A CATEGORIES line from an X- title leaves CATEGORIES unchanged.
                    If isIMODE Then
                    Else
                        CATEGORIES = buffer
                    End If
                ' The group values are held locally and used only after the loop.
                Case "GNO"
                    itemGNO = buffer
                Case "GN"
                    itemGN = buffer
                Case "CLASS"
                    OPENCLASS = buffer
            End Select
        Next

        ' The group lines fill CATEGORIES only when no CATEGORIES line set it: GNO "01" with GN
        ' "Friends" gives "01-Friends", GN alone gives "Friends", GNO alone gives "01". FormatText
        ' splits this back into X-GNO and X-GN.
        If String.IsNullOrEmpty(CATEGORIES) Then
            If Not String.IsNullOrEmpty(itemGNO) Then
                If Not String.IsNullOrEmpty(itemGN) Then
                    CATEGORIES = itemGNO & "-" & itemGN
                Else
                    CATEGORIES = itemGNO
                End If
            Else
                If Not String.IsNullOrEmpty(itemGN) Then
                    CATEGORIES = itemGN
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' 取込情報をそのまま返す
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    Function ConvValue(ByVal value As String) As String
        ' Nothing becomes ""; every other value is returned unchanged.
        If String.IsNullOrEmpty(value) Then
            Return ""
        End If
        Return value
    End Function

    ''' <summary>
    ''' 各要素の復元
    ''' </summary>
    ''' <param name="item"></param>
    ''' <returns></returns>
    Function RetValue(ByVal item As String) As String
        ' Turns a structured value into display text: "A;B;;;" becomes "A B   " and then "A B"
        ' after Trim. InputText uses an empty result to drop nameless cards.
        If String.IsNullOrEmpty(item) Then
            Return ""
        End If

        Return item.Replace(";", " ").Trim

    End Function

#Region "デラデラ属性"
    ''' <summary>
    ''' 取込元になっていたブロック全文取得
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property BlockText() As String
        Get
            Return mBlockText
        End Get
    End Property
    ''' <summary>
    ''' バージョン取得・設定
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property VERSION() As String
        Get
            Return mVERSION
        End Get
        Set(ByVal Value As String)
            mVERSION = Value
        End Set
    End Property

    Public Property UID() As String
        Get
            Return mUID
        End Get
        Set(ByVal value As String)
            mUID = value
        End Set
    End Property

    Function UIDFormatText() As String
        ' Adds the prefix once, so "123" gives "LIST ITEM 123" and "LIST ITEM 123" stays as it is.
        ' UID must be set; FormatText calls this only when it is non-empty.
        If UID.StartsWith("LIST ITEM ") Then Return UID
        Return "LIST ITEM " & UID
    End Function

    Public Property FN() As String
        Get
            Return mFN
        End Get
        Set(ByVal value As String)
            mFN = value
        End Set
    End Property

    Public Property N() As String
        Get
            Return mN
        End Get
        Set(ByVal value As String)
            mN = value
        End Set
    End Property


    Public Property NICKNAME() As String
        Get
            Return mNICKNAME
        End Get
        Set(ByVal value As String)
            mNICKNAME = value
        End Set
    End Property

    Public Property SORT_STRING() As String
        Get
            Return mSORT_STRING
        End Get
        Set(ByVal value As String)
            mSORT_STRING = value
        End Set
    End Property

    Public Property SOUND() As String
        Get
            Return mSOUND
        End Get
        Set(ByVal value As String)
            mSOUND = value
        End Set
    End Property

    Public Property PHOTO() As String
        Get
            Return mPHOTO
        End Get
        Set(ByVal value As String)
            mPHOTO = value
        End Set
    End Property

    Public Property BDAY() As String
        Get
            Return mBDAY
        End Get
        Set(ByVal value As String)
            mBDAY = value
        End Set
    End Property

    Public Property ADR() As String
        Get
            Return mADR
        End Get
        Set(ByVal value As String)
            mADR = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the live list, so callers add or remove numbers on the card itself.
    ''' </summary>
    Public ReadOnly Property TEL() As List(Of String)
        Get
            Return mTEL
        End Get
    End Property

    Public ReadOnly Property EMAIL() As List(Of String)
        Get
            Return mEMAIL
        End Get
    End Property

    Public Property TITLE() As String
        Get
            Return mTITLE
        End Get
        Set(ByVal value As String)
            mTITLE = value
        End Set
    End Property

    Public Property ROLE() As String
        Get
            Return mROLE
        End Get
        Set(ByVal value As String)
            mROLE = value
        End Set
    End Property

    Public Property NOTE() As String
        Get
            Return mNOTE
        End Get
        Set(ByVal value As String)
            mNOTE = value
        End Set
    End Property

    Public Property ORG() As String
        Get
            Return mORG
        End Get
        Set(ByVal value As String)
            mORG = value
        End Set
    End Property

    Public Property REV() As String
        Get
            Return mREV
        End Get
        Set(ByVal value As String)
            mREV = value
        End Set
    End Property

    Public Property URL() As String
        Get
            Return mURL
        End Get
        Set(ByVal value As String)
            mURL = value
        End Set
    End Property

    Public Property GEO() As String
        Get
            Return mGEO
        End Get
        Set(ByVal value As String)
            mGEO = value
        End Set
    End Property

    Public Property CATEGORIES() As String
        Get
            Return mCATEGORIES
        End Get
        Set(ByVal value As String)
            mCATEGORIES = value
        End Set
    End Property

    Public Property OPENCLASS() As String
        Get
            Return mOPENCLASS
        End Get
        Set(ByVal value As String)
            mOPENCLASS = value
        End Set
    End Property

    Public Property X_PHONETIC_LAST_NAME As String
        Get
            Return mX_PHONETIC_LAST_NAME
        End Get
        Set(value As String)
            mX_PHONETIC_LAST_NAME = value
        End Set
    End Property

    Public Property X_PHONETIC_FIRST_NAME As String
        Get
            Return mX_PHONETIC_FIRST_NAME
        End Get
        Set(value As String)
            mX_PHONETIC_FIRST_NAME = value
        End Set
    End Property

#End Region

#Region "出力素材"
    Function FormatText()
        'Shift_JISで出力
        Return FormatText("SHIFT_JIS")

    End Function

    ''' <summary>
    ''' Lines are written in a fixed order between BEGIN and END, skipping empty fields.
    ''' charsetString labels the CHARSET parameter, and a UTF-8 label makes quoted-printable
    ''' values UTF-8 too.
    ''' </summary>
    Function FormatText(charsetString As String)

        ' Collects physical lines; one quoted-printable value can take several.
        Dim listItem As New List(Of String)
        ' BEGIN and END are written for every card, even one with no fields; "VCARD" is plain
        ' ASCII, so neither gets CHARSET.
        AddItem(listItem, "BEGIN", "VCARD", charsetString)
        If Not String.IsNullOrEmpty(VERSION) Then
            AddItem(listItem, "VERSION", VERSION, charsetString)
        End If
        If Not String.IsNullOrEmpty(UID) Then
            ' The UID is written with a "LIST ITEM " prefix. Parse stores the value as read,
            ' prefix included, so a UID that has it already is written as it is.
            AddItem(listItem, "UID", UIDFormatText, charsetString)
        End If
        If Not String.IsNullOrEmpty(FN) Then
            AddItem(listItem, "FN", FN, charsetString)
        End If
        If Not String.IsNullOrEmpty(N) Then
            AddItem(listItem, "N", N, charsetString)
        End If
        If Not String.IsNullOrEmpty(NICKNAME) Then
            AddItem(listItem, "NICKNAME", NICKNAME, charsetString)
        End If
        If Not String.IsNullOrEmpty(SORT_STRING) Then
            AddItem(listItem, "SORT-STRING", SORT_STRING, charsetString)
        End If
        If Not String.IsNullOrEmpty(SOUND) Then
            AddItem(listItem, "SOUND;X-IRMC-N", SOUND, charsetString)
        End If
        If Not String.IsNullOrEmpty(X_PHONETIC_LAST_NAME) Then
            AddItem(listItem, "X-PHONETIC-LAST-NAME", X_PHONETIC_LAST_NAME, charsetString)
        End If
        If Not String.IsNullOrEmpty(X_PHONETIC_FIRST_NAME) Then
            AddItem(listItem, "X-PHONETIC-FIRST-NAME", X_PHONETIC_FIRST_NAME, charsetString)
        End If
        If Not String.IsNullOrEmpty(PHOTO) Then
            AddItem(listItem, "PHOTO", PHOTO, charsetString)
        End If
        If Not String.IsNullOrEmpty(BDAY) Then
            AddItem(listItem, "BDAY", BDAY, charsetString)
        End If
        If Not String.IsNullOrEmpty(ADR) Then
            AddItem(listItem, "ADR", ADR, charsetString)
        End If
        '形式を調査
        Dim isPrefAdded As Boolean = True
        ' The TYPE comes from the first three characters. For example "0312345678" followed by
        ' "09012345678" gives "TEL;TYPE=pref,home:0312345678" and then
        ' "TEL;TYPE=cell:09012345678".
        For Each telNo As String In TEL
            If Not String.IsNullOrEmpty(telNo) Then
                Try
                    Dim typeString As String = ""
                    ' A number shorter than three characters makes Substring throw, and the Catch
                    ' drops that number. isPrefAdded is then still True, so the next number gets
                    ' pref.
                    Select Case telNo.Substring(0, 3)
                        Case "070"
                            typeString = ",pref,cell"
                        Case "080", "090"
                            typeString = ",cell"
                        Case Else
                            typeString = ",home"
                    End Select
                    ' Only the first number written gets pref; a "070" number already carries it.
                    If isPrefAdded Then
                        If typeString.IndexOf(",pref") = -1 Then
                            typeString = ",pref" & typeString
                        End If
                        isPrefAdded = False
                    End If
                    If Not String.IsNullOrEmpty(typeString) Then
                        typeString = ";TYPE=" & typeString.Substring(1)
                    End If

                    ' TEL lines bypass AddItem, so they never get CHARSET or quoted-printable.
                    listItem.Add("TEL" & typeString & ":" & telNo)
                Catch ex As Exception

                End Try
            End If
        Next
        ' Reset so the first e-mail address also gets pref.
        isPrefAdded = True
        For Each mail As String In EMAIL
            If Not String.IsNullOrEmpty(mail) Then
                Try
                    Dim typeString As String = ""
                    typeString = ",internet"
                    If isPrefAdded Then
                        If typeString.IndexOf(",pref") = -1 Then
                            typeString = ",pref" & typeString
                        End If
                        isPrefAdded = False
                    End If
                    If Not String.IsNullOrEmpty(typeString) Then
                        typeString = ";TYPE=" & typeString.Substring(1)
                    End If
                    ' E-mail lines are written raw as well: the first as
                    ' "EMAIL;TYPE=pref,internet:…", and the rest with "TYPE=internet".
                    listItem.Add("EMAIL" & typeString & ":" & mail)
                Catch ex As Exception
                End Try
            End If
        Next
        If Not String.IsNullOrEmpty(TITLE) Then
            AddItem(listItem, "TITLE", TITLE, charsetString)
        End If
        If Not String.IsNullOrEmpty(ROLE) Then
            AddItem(listItem, "ROLE", ROLE, charsetString)
        End If
        If Not String.IsNullOrEmpty(NOTE) Then
            ' NOTE is the only field forced into quoted-printable.
            AddItem(listItem, "NOTE", NOTE, True, charsetString)
        End If
        If Not String.IsNullOrEmpty(ORG) Then
            AddItem(listItem, "ORG", ORG, charsetString)
        End If
        If Not String.IsNullOrEmpty(REV) Then
            AddItem(listItem, "REV", REV, charsetString)
        End If
        If Not String.IsNullOrEmpty(URL) Then
            AddItem(listItem, "URL", URL, charsetString)
        End If
        If Not String.IsNullOrEmpty(GEO) Then
            AddItem(listItem, "GEO", GEO, charsetString)
        End If
        If Not String.IsNullOrEmpty(CATEGORIES) Then
            ' The full value is written, and then only its first comma-separated item is split at
            ' its first hyphen. For example "01-Friends,Work" gives X-GNO:01 and X-GN:Friends,
            ' while "Work" alone gives only X-GN:Work.
            Dim buffer As String = CATEGORIES
            AddItem(listItem, "CATEGORIES", buffer, charsetString)
            If buffer.IndexOf(",") > -1 Then
                buffer = buffer.Substring(0, buffer.IndexOf(","))
            End If
            If buffer.IndexOf("-") = -1 Then
                AddItem(listItem, "X-GN", buffer, charsetString)
            Else
                AddItem(listItem, "X-GNO", buffer.Substring(0, buffer.IndexOf("-")), charsetString)
                AddItem(listItem, "X-GN", buffer.Substring(buffer.IndexOf("-") + "-".Length), charsetString)
            End If
        End If
        If Not String.IsNullOrEmpty(OPENCLASS) Then
            AddItem(listItem, "CLASS", OPENCLASS, charsetString)
        End If
        AddItem(listItem, "END", "VCARD", charsetString)

        ' Lines are joined with CR LF and no trailing break; vCards.FormatText adds the break
        ' between cards.
        Return Join(listItem.ToArray, vbCrLf)
    End Function

    ''' <summary>
    ''' ForceQP defaults to False here.
    ''' </summary>
    Private Sub AddItem(ByRef lines As List(Of String), ByVal title As String, ByVal value As String, charsetString As String)
        AddItem(lines, title, value, False, charsetString)
    End Sub

    ''' <summary>
    ''' The CHARSET label defaults to SHIFT_JIS here.
    ''' </summary>
    Private Sub AddItem(ByRef lines As List(Of String), ByVal title As String, ByVal value As String, ForceQP As Boolean)
        AddItem(lines, title, value, ForceQP, "SHIFT_JIS")
    End Sub

    Private Sub AddItem(ByRef lines As List(Of String), ByVal title As String, ByVal value As String, ForceQP As Boolean, charsetString As String)
        ' Detection always uses Shift_JIS whatever label is asked for. A character that becomes
        ' two bytes, or a single half-width kana byte, marks the value, and the label written is
        ' charsetString. For example "ABC" gets no CHARSET, while a value with kana under iPhone
        ' output gets ";CHARSET=UTF8", which later makes EncodeQP use UTF-8.
        Dim enc As System.Text.Encoding = _
                    System.Text.Encoding.GetEncoding("Shift_JIS")
        Dim isShiftJis As Boolean = False
        For i As Integer = 0 To value.Length - 1
            Dim encstring As String = value.Substring(i, 1)
            Dim bytStr As Byte() = enc.GetBytes(encstring)
            If bytStr.Length = 2 Then
                '全角
                isShiftJis = True
            Else
                If IsHalfKana(bytStr(0)) Then
                    isShiftJis = True
                End If
            End If
            ' The label is added once and the scan stops at the first marked character.
            If isShiftJis Then
                title = title & ";CHARSET=" & charsetString
                '1バイトでもCHARSET=SHIFT_JIS を挿入する。
                Exit For
            End If
        Next
        ' Quoted-printable is used only for forced items (NOTE) or values containing CR LF, and
        ' EncodeQP escapes the bytes of the CHARSET in the title. Every other value is written raw,
        ' with no escaping.
        If ForceQP Or value.IndexOf(vbCrLf) >= 0 Then
            'CR-LFを含む場合 、QPで記述する
            Dim buffer As String = title & ";ENCODING=QUOTED-PRINTABLE:" & EncodeQP(value, title)
            ' The whole line, title included, is folded.
            AddQP(lines, buffer)
        Else
            lines.Add(title & ":" & value)
        End If
    End Sub

    ''' <summary>
    ''' Splits one encoded line into chunks of up to 75 characters, each ending in "=", so every
    ''' physical line is at most 76 characters. A chunk ends before an "=XX" escape that would
    ''' straddle the break. For example a 160-character line with no escapes gives 75+"=", 75+"=",
    ''' then the last 10 characters. The title is counted in the first chunk.
    ''' </summary>
    Private Sub AddQP(ByRef lines As List(Of String), value As String, Optional returnByte As Integer = 76)
        ' One column is kept for the trailing "=" soft break.
        returnByte -= 1
        Do While value.Length > returnByte
            ' With returnByte at 75, this checks positions 74 and 73. An "=" at 73 means its
            ' escape fills 73 to 75 and would be cut, so the cut moves to 73; an "=" at 74 cuts at
            ' 74; otherwise the cut is at 75.
            Dim cut As Integer = value.LastIndexOf("="c, returnByte - 1, 2)
            If cut = -1 Then cut = returnByte
            lines.Add(value.Substring(0, cut) & "=")
            ' The remainder starts with any escape moved out of the cut; Parse rejoins the pieces
            ' by dropping each trailing "=".
            value = value.Substring(cut)
        Loop
        lines.Add(value)
    End Sub

    ''' <summary>
    ''' Turns one fully assembled quoted-printable value back into text, in the byte encoding that
    ''' the title's CHARSET selects through GetQPEncoding.
    ''' </summary>
    Private Function DecodeQP(ByVal value As String, ByVal title As String) As String
        'Quoted-Printableを文字に戻す
        Dim enc As System.Text.Encoding = GetQPEncoding(title)
        If enc.CodePage = System.Text.Encoding.UTF8.CodePage Then
            ' A UTF-8 character is two to four escaped bytes, so every byte is gathered and the
            ' value is decoded at once.
            Dim pieces() As String = Split(value, "=")
            ' Text before the first "=" is literal, and each later piece is two hex digits
            ' followed by literal text, so "a=3Db" gives the bytes 'a', 3D, 'b' and then "a=b".
            Dim bytes As New List(Of Byte)(enc.GetBytes(pieces(0)))
            For i As Integer = 1 To pieces.Length - 1
                bytes.Add(Convert.ToByte(pieces(i).Substring(0, 2), 16))
                bytes.AddRange(enc.GetBytes(pieces(i).Substring(2)))
            Next
            Return enc.GetString(bytes.ToArray)
        End If
        Dim isFirst As Boolean = True
        Dim retValue As String = ""
        Dim buf As String = ""

        ' Each piece after the first "=" starts with two hex digits. Escaped bytes gather in buf:
        ' a byte below 80 or in A1-DF is a single-byte character and is emitted at once, and any
        ' other byte waits as a lead byte for the next escape. For example "=82=A0" splits into
        ' "", "82", "A0", so buf becomes "82A0" and decodes as one two-byte character.
        For Each lnTmp As String In Split(value, "=")

            Dim ln As String = lnTmp

            If isFirst Then
                isFirst = False
                retValue &= ln
            Else
                ' A piece of exactly two characters is a bare escaped byte and has no literal text
                ' after it.
                If ln.Length = 2 Then
                    buf &= ln.Substring(0, 2)
                    ln = ""
                ElseIf ln.Length = 3 Then
                    buf &= ln.Substring(0, 2)
                    ln = ln.Substring(2, 1)
                    If buf.Length = 2 Then
                        If IsHalfKana(Convert.ToInt32(buf, 16)) Then
                        Else
                            Dim bytStr As Byte() = enc.GetBytes(ln)
                            If bytStr.Length = 1 Then
                                buf &= bytStr(0).ToString("X").PadLeft(2, "0")
                            End If
                            ln = ""
                        End If
                    End If
                Else
                    ' Longer pieces take two hex digits, and the rest stays literal text.
                    buf &= ln.Substring(0, 2)
                    ln = ln.Substring(2)
                End If
                If buf.Length = 2 Then
                    If IsHalfKana(Convert.ToInt32(buf, 16)) Or Convert.ToInt32(buf, 16) < &H80 Then
                        retValue &= enc.GetChars(New Byte() {Convert.ToInt32(buf, 16)})
                        buf = ""
                    End If
                ElseIf buf.Length = 4 Then
                    ' Two buffered bytes always make one Shift_JIS character, and buf is emptied
                    ' for the next one.
                    retValue &= enc.GetChars(New Byte() _
                                            {Convert.ToInt32(buf.Substring(0, 2), 16), _
                                            Convert.ToInt32(buf.Substring(2, 2), 16)})
                    buf = ""
                End If
                retValue &= ln
            End If
        Next
        Return retValue
    End Function

    Private Function EncodeQP(ByVal value As String, ByVal title As String) As String
        'Quoted-Printableに変換
        Dim enc As System.Text.Encoding = GetQPEncoding(title)
        Dim retValue As String = ""
        Dim buf As String = ""
        ' Every character is converted to Shift_JIS, or UTF-8 when the title names it. Every byte
        ' of a multi-byte character is escaped, and a single byte only when IsEncodingTarget says
        ' so. A space stays literal, while "=" becomes "=3D" and CR LF becomes "=0D=0A".
        For i As Integer = 0 To value.Length - 1
            buf = value.Substring(i, 1)
            Dim bytStr As Byte() = enc.GetBytes(buf)

            If bytStr.Length = 1 Then
                If IsEncodingTarget(bytStr(0)) Then
                    buf = "=" & bytStr(0).ToString("X").PadLeft(2, "0")
                End If
            Else
                buf = ""
                For Each byt As Byte In bytStr
                    buf &= "=" & byt.ToString("X").PadLeft(2, "0")
                Next
            End If
            retValue &= buf
        Next

        Return retValue
    End Function

    ''' <summary>
    ''' The encoding of a quoted-printable value: UTF-8 when its title holds CHARSET=UTF8 or
    ''' CHARSET=UTF-8, else Shift_JIS.
    ''' </summary>
    Private Function GetQPEncoding(ByVal title As String) As System.Text.Encoding
        ' The check ignores case and hyphens, so the label "utf-8" from Encoding.WebName becomes
        ' "CHARSET=UTF8" and matches.
        If title.ToUpper.Replace("-", "").IndexOf("CHARSET=UTF8") >= 0 Then
            Return New System.Text.UTF8Encoding(False)
        End If
        Return System.Text.Encoding.GetEncoding("Shift_JIS")
    End Function

    ''' <summary>
    ''' True means the byte must be escaped. Tab, space and printable ASCII 33 to 126 stay literal,
    ''' apart from "=" (61) and "_" (95), so "_" becomes "=5F". Half-width kana, control bytes and
    ''' every byte from 127 up are escaped.
    ''' </summary>
    Private Function IsEncodingTarget(ByVal code As Integer) As Boolean

        Select Case code
            Case Convert.ToInt32("A1", 16) To Convert.ToInt32("DF", 16)
                'Shift JIS 10進　161-223
                '半角カタカナ
                Return True
            Case 33 To 60
                Return False
            Case 62 To 94
                Return False
            Case 96 To 126
                Return False
            Case 32
                '半角SPACE
                Return False
            Case 9
                'Tab
                Return False
            Case Else
                Return True
        End Select


    End Function

    ''' <summary>
    ''' AddItem uses this to flag a single-byte half-width kana character, and DecodeQP uses it to
    ''' treat such a byte as a complete character rather than a lead byte.
    ''' </summary>
    Private Function IsHalfKana(ByVal code As Integer) As Boolean

        Select Case code
            Case Convert.ToInt32("A1", 16) To Convert.ToInt32("DF", 16)
                'Shift JIS 161-223
                Return True
            Case Else
                Return False
        End Select


    End Function

#End Region
End Class

Public Class vCards

    ''' <summary>
    ''' Cards from every InputText call build up here; nothing in this class removes them.
    ''' </summary>
    Private mItems As New List(Of vCard)
    ''' <summary>
    ''' Returns the file's text, or "" for an empty path, a missing file or any exception, so ""
    ''' does not tell an empty file from a failed read.
    ''' </summary>
    Function ReadFile(FilePath As String) As String

        If String.IsNullOrEmpty(FilePath) Then
            Return ""
        End If
        If File.Exists(FilePath) = False Then
            Return ""
        End If

        Try
            'まず、Shift_JISで読み込む
            Dim myReader As New StreamReader(FilePath, System.Text.Encoding.GetEncoding("Shift_JIS"))
            ' The first pass reads as Shift_JIS only to find the CHARSET; the file is then read
            ' again in that encoding, so the first CHARSET= in the file decides the encoding for
            ' all of it.
            Dim enc As System.Text.Encoding = GetVCFEncoding(myReader.ReadToEnd)

            myReader.Close()
            '取得したEncodingで読み直す
            myReader = New StreamReader(FilePath, enc)
            Dim ret As String = myReader.ReadToEnd
            myReader.Close()
            Return ret
        Catch ex As Exception
            Return ""
        End Try

    End Function


    ''' <summary>
    ''' Takes the text from the first "CHARSET=" up to the next ":" as the encoding name, so
    ''' "N;CHARSET=UTF-8:…" gives "UTF-8". Any exception from Substring or GetEncoding gives
    ''' Shift_JIS instead.
    ''' </summary>
    Private Function GetVCFEncoding(ByRef Target As String) As System.Text.Encoding

        Dim defText As String = "Shift_JIS"
        Try

            Target = Target.Substring(Target.IndexOf("CHARSET=") + "CHARSET=".Length)
            Target = Target.Substring(0, Target.IndexOf(":"))

            Return System.Text.Encoding.GetEncoding(Target)
        Catch ex As Exception
            Return System.Text.Encoding.GetEncoding(defText)
        End Try

    End Function

    Sub InputText(ByVal AllText As String)

        If String.IsNullOrEmpty(AllText) Then
            Exit Sub
        End If

        ' Splitting is case-sensitive, and each block gets END:VCARD put back before parsing.
        Dim endString As String = "END:VCARD"
        'vcfファイル全体を「END:VCARD」ごとに分割
        For Each Block As String In Split(AllText, endString)
            Try
                If Not String.IsNullOrEmpty(Block) Then
                    ' Skips blocks of whitespace only, such as the line break after the last card.
                    If Block.Trim = "" Then
                        Continue For
                    End If
                    Dim card As New vCard
                    ' Any exception from Parse is swallowed by the Catch, and that block adds no
                    ' card.
                    card.Parse(Block + endString)
                    ' FN is either the FN line or the N fallback from Parse, so a name such as
                    ' ";;;" reduces to "" and the card is not added.
                    If card.RetValue(card.FN) = "" Then Continue For
                    'パースしたデータ無名なら取り込まない
                    Items.Add(card)
                    'プロパティに１人のデータを加える
                End If
            Catch ex As Exception
            End Try
        Next


    End Sub

#Region "デラデラ属性"
    ''' <summary>
    ''' 取込済みのvCard一覧取得
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Items() As List(Of vCard)
        Get
            Return mItems
        End Get
    End Property
#End Region
#Region "出力"
    Function FormatText() As String
        'Shift_JISで出力
        Return FormatText("SHIFT_JIS")
    End Function

    ''' <summary>
    ''' Cards are joined with CR LF and a final CR LF is added, which puts each BEGIN:VCARD on the
    ''' line after the previous END:VCARD; with no cards the result is "".
    ''' </summary>
    Function FormatText(charsetString As String) As String

        Dim retList As New List(Of String)

        For Each card As vCard In Items
            retList.Add(card.FormatText(charsetString))
        Next
        If retList.Count > 0 Then
            Return Join(retList.ToArray, vbCrLf) & vbCrLf
        Else
            Return ""
        End If

    End Function

    Function OutputText(OutputPath As String) As Boolean
        'デフォルト Shift_JIS 使用
        Return OutputText(OutputPath, System.Text.Encoding.GetEncoding("shift_jis"))
    End Function

    Function OutputText(OutputPath As String, encoding As System.Text.Encoding) As Boolean

        ' Overwrites any existing file. The encoding's WebName becomes the CHARSET label, for
        ' example "shift_jis" or "utf-8", and GetQPEncoding recognises the latter. True is
        ' returned once the text is written, while errors from opening or writing surface as
        ' exceptions.
        Using wr As New StreamWriter(OutputPath, False, encoding)
            wr.Write(FormatText(encoding.WebName))
            wr.Flush()
        End Using
        Return True

    End Function

    Function OutputTextforiPhone(OutputPath As String) As Boolean

        'iPhone用
        'BOMなし、UTF-8
        Using wr As New StreamWriter(OutputPath, False, New System.Text.UTF8Encoding(False))
            ' The "UTF8" label matches GetQPEncoding, so the quoted-printable bytes are UTF-8 like
            ' the file itself.
            wr.Write(FormatText("UTF8"))
            wr.Flush()
        End Using
        Return True
    End Function

#End Region

End Class
