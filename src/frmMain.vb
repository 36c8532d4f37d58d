' Main window that runs contact conversions between VCF files and the contact store through
' ConvVCF2 and vCards, and opens a browser for the link label. The import, export and clear
' handlers follow one pattern. They disable the buttons, ask for a file or a confirmation, create
' a ConvVCF2 bound to this form, and show the result or the exception message. A Finally block
' then turns the buttons back on. Button1 skips the button locking and converts one VCF file into
' a new file in the same folder.
Imports System.Text

Public Class frmMain

    ''' <summary>
    ''' Matches only controls placed directly on the form whose runtime class name is exactly
    ''' "Button", so buttons inside containers or of subclassed types are left unchanged.
    ''' </summary>
    Private Sub ButtonEnabledChange(ByVal Enabled As Boolean)
        Dim cn As Control
        For Each cn In Me.Controls
            If cn.GetType.Name = "Button" Then
                cn.Enabled = Enabled
            End If
        Next
    End Sub

    Private Sub btnEnd_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnEnd.Click

        Me.Close()

    End Sub

    Private Sub btnVcfToPim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnVcfToPim.Click

        ' The outer Finally also runs when an Exit Sub below leaves early on cancel, so the
        ' buttons are re-enabled on every path out of this handler.
        Try
            Me.ButtonEnabledChange(False)

            Me.lblStatus.Text = ""

            'VCFファイル選択
            Dim sVcfPath As String = Me.GetInputVcfPath()
            ' Repaints the form once the dialog has closed, so the area it covered is redrawn
            ' before the conversion holds the UI thread.
            Me.Refresh()
            ' GetInputVcfPath returns "" when the dialog is cancelled, and Trim makes a
            ' whitespace-only path count as a cancel too.
            If Trim(sVcfPath)="" Then  'キャンセル
                Exit Sub
            End If
            'ファイルチェック
            If System.IO.File.Exists(sVcfPath) = False Then
                MessageBox.Show("ファイルが存在しません。", Me.Text)
                Exit Sub
            End If
            'インポート確認
            If MessageBox.Show("連絡先が追加されます。処理を開始してよろしいですか？", "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            '変換処理
            Try
                ' Cursor.Current is set back to the default in the Finally below, whether or not
                ' the conversion throws.
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                ' The state of CheckBox1 is passed to VcfToPim as its name-merge flag.
                Dim bIsNameMerge As Boolean = Me.CheckBox1.Checked
                Dim converter As New ConvVCF2(Me)
                converter.VcfToPim(sVcfPath, bIsNameMerge)
                MessageBox.Show("連絡先を追加しました。", Me.Text)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Finally
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End Try
        Catch ex As Exception
        Finally
            Me.ButtonEnabledChange(True)
        End Try

    End Sub

    Private Sub btnPimToVcf_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnPimToVcf.Click

        Try
            Me.ButtonEnabledChange(False)

            Me.lblStatus.Text = ""

            'VCFファイル選択
            Dim sVcfPath As String = Me.GetOutputVcfPath()
            Me.Refresh()
            If Trim(sVcfPath)="" Then  'キャンセル
                Exit Sub
            End If
            Try
                System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
                Dim converter As New ConvVCF2(Me)
                Dim vCs As New vCards
                converter.PimToVcf(vCs)
                ' UTF8Encoding(False) writes UTF-8 without a byte order mark; otherwise the
                ' single-argument OutputText overload picks the encoding.
                If CheckBox2.Checked Then
                    vCs.OutputText(sVcfPath, New UTF8Encoding(False))
                Else
                    vCs.OutputText(sVcfPath)
                End If
                MessageBox.Show("ファイルを出力しました。" & vbCrLf & sVcfPath, Me.Text)
            Catch ex As Exception
                MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
            Finally
                System.Windows.Forms.Cursor.Current = Cursors.Default
            End Try

        Catch ex As Exception
        Finally
            Me.ButtonEnabledChange(True)
        End Try
    End Sub

    ''' <summary>
    ''' Resets FileName so no earlier choice is prefilled, and returns "" unless the dialog ends
    ''' with OK and a non-empty file name.
    ''' </summary>
    Private Function GetInputVcfPath() As String
        Dim sVcfPath As String = ""
        With Me.OpenFileDialog1
            .Filter = "VCFファイル (*.VCF)|*.VCF"
            .FileName = ""
            Dim dr As System.Windows.Forms.DialogResult = _
                .ShowDialog()
            If dr = Windows.Forms.DialogResult.OK Then
                If .FileName <> "" Then
                    sVcfPath = .FileName
                End If
            End If
        End With
        Return sVcfPath
    End Function

    Private Function GetOutputVcfPath() As String
        Dim sVcfPath As String = ""
        With Me.SaveFileDialog1
            .Filter = "VCFファイル (*.VCF)|*.VCF"
            ' Suggests a name made of the current date as eight digits (year, month, day) plus
            ' ".VCF"; the user can change it before saving.
            .FileName = DateTime.Now.ToString("yyyyMMdd") & ".VCF"
            Dim dr As System.Windows.Forms.DialogResult = _
                .ShowDialog()
            If dr = Windows.Forms.DialogResult.OK Then
                If .FileName <> "" Then
                    sVcfPath = .FileName
                End If
            End If
        End With
        Return sVcfPath
    End Function

    Private Sub btnClearPim_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles btnClearPim.Click

        Try
            Me.ButtonEnabledChange(False)
            'クリア確認
            If MessageBox.Show("この処理を実行すると、連絡先に登録されている全てのデータがクリアされます。元に戻す事は出来ません。処理を開始しますか？", "確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            If MessageBox.Show("本当によろしいですか？", "最終確認", MessageBoxButtons.OKCancel, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.Cancel Then
                Exit Sub
            End If
            'クリア
            Try
                Dim converter As New ConvVCF2(Me)
                converter.ClearPim()
                MessageBox.Show("連絡先をクリアしました。")
            Catch ex As Exception
                MessageBox.Show(ex.Message)
            End Try
        Catch ex As Exception
        Finally
            Me.ButtonEnabledChange(True)
        End Try

    End Sub

    Private Sub LinkLabel1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles LinkLabel1.Click

        Dim hkey As Microsoft.Win32.RegistryKey = _
        Microsoft.Win32.Registry.ClassesRoot.OpenSubKey( _
        "http\Shell\Open\Command")
        ' The unnamed default value of the registry key holds the command line that the parsing
        ' below splits.
        Dim browserPath As String = CType(hkey.GetValue(""), String)
        hkey.Close()
        ' The default value is a command line such as "C:\Program Files\Browser\browser.exe" "%1":
        ' the program, quoted when its path has spaces, then its arguments, where %1 stands for the
        ' address. With no %1, the address goes after the arguments.
        Dim command As System.Text.RegularExpressions.Match = _
            System.Text.RegularExpressions.Regex.Match(browserPath, "^\s*(""[^""]*""|\S+)\s*(.*)$")
        browserPath = command.Groups(1).Value.Trim(""""c)
        Dim browserArgs As String = command.Groups(2).Value
        ' The address comes from the link label's Tag, cast to String.
        Dim url As String = CType(Me.LinkLabel1.Tag, String)
        'ブラウザを起動するプロセスを作成する
        System.Diagnostics.Process.Start(browserPath, If(browserArgs.Contains("%1"), browserArgs.Replace("%1", url), (browserArgs & " " & url).Trim))
    End Sub

    ''' <summary>
    ''' Unlike the other handlers, this one neither disables the buttons nor asks for confirmation
    ''' before converting.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) _
        Handles Button1.Click

        Try
            'VCFファイル選択
            Dim sVcfPath As String = Me.GetInputVcfPath()
            If sVcfPath = "" Then  'キャンセル
                Exit Sub
            End If
            ' The output goes in the input's folder under a name built from the current time to
            ' the second, so the input file itself is not overwritten.
            Dim sVcfNewPath As String = System.IO.Path.Combine( _
                        System.IO.Path.GetDirectoryName(sVcfPath), _
                        DateTime.Now.ToString("yyyyMMdd_HHmmss") & ".vcf")
            System.Windows.Forms.Cursor.Current = Cursors.WaitCursor
            Dim converter As New ConvVCF2(Me)
            Dim vCs As New vCards
            ' KtaiToiPhone reads the chosen file and fills vCs, which OutputTextforiPhone then
            ' writes to the new path.
            converter.KtaiToiPhone(sVcfPath, vCs)
            vCs.OutputTextforiPhone(sVcfNewPath)
            MessageBox.Show("変換しました。", Me.Text)

        Catch ex As Exception
            MessageBox.Show(ex.Message, "エラー", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        Finally
            System.Windows.Forms.Cursor.Current = Cursors.Default
        End Try

    End Sub

End Class
