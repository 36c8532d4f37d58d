Public Class LinkTests
    <Fact>
    Public Sub LinkOpensTheRegisteredBrowserWithTheAddress()
        ' A registry whose http handler is a command line as Windows writes it: a quoted program
        ' and "%1". The "browser" writes the address it was given to a file.
        Dim root = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        Dim keyDir = Directory.CreateDirectory(Path.Combine(root, "ClassesRoot", "http", "shell", "open", "command")).FullName
        Dim opened = Path.Combine(root, "opened")
        Dim command = """/bin/sh"" -c ""echo $0 &gt; " & opened & """ ""%1"""
        File.WriteAllText(Path.Combine(keyDir, "values.xml"), "<values><value name="""" type=""string"">" & command & "</value></values>")
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", root)

        Dim form As New frmMain
        GetType(frmMain).GetMethod("LinkLabel1_Click", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(form, {form, EventArgs.Empty})
        For i = 1 To 100
            If File.Exists(opened) AndAlso File.ReadAllText(opened) <> "" Then Exit For
            Threading.Thread.Sleep(100)
        Next
        Assert.Equal("http://blog.example/?mode=m&no=383" & vbLf, File.ReadAllText(opened))
    End Sub
End Class
