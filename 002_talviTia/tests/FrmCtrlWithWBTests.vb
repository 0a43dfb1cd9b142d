''' <summary>
''' Tests FrmCtrlWithWB's configuration and its dict* key-value store, which keeps each project's
''' strings in a file under the plug-in directory, and tests the vbfdb file class directly. xUnit
''' builds a new class instance for each test, so pluginDir, and with it the store file, is fresh
''' every time. The dict* calls work after dictOpen; after dictClose the store file exists, and a
''' later dictOpen on the same form reads the data back.
''' </summary>
Public Class FrmCtrlWithWBTests
    Private ReadOnly pluginDir As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())

    Private Function NewForm() As FrmCtrlWithWB
        Dim frm As New FrmCtrlWithWB()
        Assert.True(frm.SetConfig(New Hashtable From {{"title", "Plug-in"}, {"plugin-dir", pluginDir}, {"domain", "example.org"}, {"project", "p1"}}))
        Return frm
    End Function

    ' Runs the call while a timer closes the message box that it shows.
    Friend Shared Sub DismissingMsgBox(call_ As Action)
        Using t As New Timer With {.Interval = 200}
            ' A Windows Forms timer ticks inside the message loop that the modal box runs. After
            ' 200 ms it closes every open form so the box returns, which needs the box to be
            ' listed in Application.OpenForms.
            AddHandler t.Tick, Sub() Application.OpenForms.Cast(Of Form)().ToList().ForEach(Sub(f) f.Close())
            t.Start()
            call_()
        End Using
    End Sub

    <Fact>
    Public Sub SetConfigNeedsPluginDirDomainAndProject()
        Using frm As New FrmCtrlWithWB()
            ' The project key is missing, so SetConfig refuses.
            Assert.False(frm.SetConfig(New Hashtable From {{"plugin-dir", pluginDir}, {"domain", "d"}}))
        End Using
    End Sub

    <Fact>
    Public Sub ImportHtmlBeforeAnyPageAndWithoutConfigStartsABlankPage()
        Using frm As New FrmCtrlWithWB()
            Assert.True(frm.ImportHtml("<p>x</p>"))
            ' The text holds just the fragment, with nothing wrapped around it.
            Assert.Equal("<p>x</p>", frm.WebBrowser.DocumentText)
        End Using
    End Sub

    <Fact>
    Public Sub SetGetExistsAndRemove()
        Using frm = NewForm()
            Assert.True(frm.dictOpen())
            ' Non-ASCII characters must round-trip unchanged.
            Assert.True(frm.dictSet("name", "值 value"))
            Assert.Equal("值 value", frm.dictGet("name"))
            Assert.True(frm.dictExists("name"))
            Assert.False(frm.dictExists("missing"))
            Assert.True(frm.dictRemove("name"))
            Assert.False(frm.dictExists("name"))
            ' A removed or missing key reads as Nothing, not as an empty string.
            Assert.Null(frm.dictGet("name"))
        End Using
    End Sub

    <Fact>
    Public Sub FirstKeyThenNextKeyVisitsEveryKeyOnce()
        Using frm = NewForm()
            frm.dictOpen()
            For Each k In {"a", "b", "c"}
                frm.dictSet(k, k & k)
            Next
            Dim seen As New List(Of String)
            ' Nothing starts the walk, and dictNextKey gives Nothing after the last key. The order
            ' isn't fixed, so the keys are sorted before comparing.
            Dim key = frm.dictFirstKey(Nothing)
            While key IsNot Nothing
                seen.Add(key)
                key = frm.dictNextKey(key)
            End While
            seen.Sort()
            Assert.Equal({"a", "b", "c"}, seen)
        End Using
    End Sub

    <Fact>
    Public Sub DataOutlivesCloseInTheProjectsFile()
        Using frm = NewForm()
            frm.dictOpen()
            frm.dictSet("k", "v")
            Assert.True(frm.dictClose())
            Assert.True(IO.File.Exists(IO.Path.Combine(pluginDir, ".tmpData", "p1@example.org.db")))
            Assert.True(frm.dictOpen())
            Assert.Equal("v", frm.dictGet("k"))
        End Using
    End Sub

    <Fact>
    Public Sub CheckBackupKeepsABackupAndTheData()
        Using frm = NewForm()
            frm.dictOpen()
            frm.dictSet("k1", "v1")
            frm.dictSet("k2", "v2")
            ' After the check, a .bak copy sits beside the store file, and reopening still finds
            ' both keys.
            frm.dictCheckBackup(24)
            Dim db = IO.Path.Combine(pluginDir, ".tmpData", "p1@example.org.db")
            Assert.True(IO.File.Exists(db & ".bak"))
            Assert.True(frm.dictOpen())
            Assert.Equal("v1", frm.dictGet("k1"))
            Assert.Equal("v2", frm.dictGet("k2"))
        End Using
    End Sub

    <Fact>
    Public Sub VbfdbRules()
        Dim file = IO.Path.Combine(pluginDir, "rules.db")
        IO.Directory.CreateDirectory(pluginDir)
        ' Constructing a vbfdb doesn't open the file: the calls below fail until Open.
        Dim db As New vbfdb(file, 2, "pw")
        ' Calls on a closed file show a message box and return their "nothing open" values.
        DismissingMsgBox(Sub()
                             Assert.False(db.Exists("k"))
                             Assert.Equal(0, db.StoreString("k", "v"))
                             ' On a closed file, FetchString returns the string "False", not
                             ' Nothing.
                             Assert.Equal("False", db.FetchString("k"))
                         End Sub)
        Assert.True(db.Open())
        ' A Nothing or empty key is refused before the file is asked.
        Assert.Equal(-4, db.StoreString("", "v"))
        Assert.False(db.Exists(Nothing))
        Assert.Null(db.FetchString(""))
        Assert.True(db.Delete(""))
        ' A zero-length value is stored, and reads back as Nothing.
        Assert.NotEqual(0, db.StoreString("empty", ""))
        Assert.True(db.Exists("empty"))
        ' FetchString can't tell an empty value from a missing key; only Exists can.
        Assert.Null(db.FetchString("empty"))
        Assert.NotEqual(0, db.Store("bytes", New Byte() {}))
        ' A second Close fails and sets the error number to -1.
        Assert.True(db.Close())
        Assert.False(db.Close())
        ' ErrorNo reports the last failure, here -1 from the second Close.
        Assert.Equal(-1, db.ErrorNo())
    End Sub
End Class
