' The forms of both test classes share Mono's one X connection: run them one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The browser jobs, through a host that derives from FrmCtrlWithWB (engine: stubs/webbrowser).
Public Class HostTests
    Implements IDisposable

    ''' <summary>
    ''' Records each Signal as "code msg subcode" and counts DocumentCompleted events, so tests can
    ''' assert on both after each call returns.
    ''' </summary>
    Public Class Host
        Inherits FrmCtrlWithWB
        Public ReadOnly Signals As New List(Of String)
        Public Completed As Integer

        Private Sub OnSignal(code As Integer, msg As String, subcode As Integer) Handles Me.Signal
            Signals.Add(code & " " & msg & " " & subcode)
        End Sub

        Private Sub OnCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser.DocumentCompleted
            Completed += 1
        End Sub
    End Class

    ''' <summary>
    ''' xUnit creates a new HostTests for each test, so each gets its own form, page file and random
    ''' plug-in directory, and Dispose releases the form.
    ''' </summary>
    Private ReadOnly frm As New Host()
    Private ReadOnly page As String = IO.Path.GetTempFileName()

    Public Sub New()
        IO.File.WriteAllText(page, "<p>page</p>")
        frm.SetConfig(New Hashtable From {{"title", "Plug-in"}, {"plugin-dir", IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())}, {"domain", "d"}, {"project", "p"}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        frm.Dispose()
    End Sub

    <Fact>
    Public Sub LoadHtmlCompletesTheDocumentAndClosesTheStore()
        Assert.True(frm.dictOpen())
        Assert.True(frm.LoadHtml(page))
        ' The engine raises its load events during Go, so DocumentCompleted has fired once by the
        ' time LoadHtml returns.
        Assert.Equal(1, frm.Completed)
        Assert.Equal("<p>page</p>", frm.WebBrowser.DocumentText)
        ' LoadHtml closed the store, so this Close finds nothing open.
        Assert.False(frm.dictClose())
    End Sub

    <Fact>
    Public Sub ImportHtmlWritesIntoThePage()
        frm.LoadHtml(page)
        Assert.True(frm.ImportHtml("<p>more</p>"))
        ' The engine's Write appends, so the imported HTML follows the loaded page.
        Assert.Equal("<p>page</p><p>more</p>", frm.WebBrowser.DocumentText)
    End Sub

    <Fact>
    Public Sub HandleResponseCallsThePagesHandler()
        frm.LoadHtml("about:blank")
        Dim out As New IO.StringWriter()
        Dim stdout = Console.Out
        Console.SetOut(out)
        Try
            ' The engine's InvokeScript prints the call to standard output, so capturing
            ' Console.Out shows the page's handler being called with the string argument quoted.
            frm.HandleResponse(3, "done", 7)
        Finally
            Console.SetOut(stdout)
        End Try
        Assert.Contains("handleExternalMessage(3,""done"",7)", out.ToString())
    End Sub

    <Fact>
    Public Sub SendSignalReachesTheHost()
        ' Signal is raised synchronously, so the list holds the entry as soon as sendSignal
        ' returns.
        frm.sendSignal(5, "clicked", 1)
        Assert.Equal({"5 clicked 1"}, frm.Signals)
    End Sub

    <Fact>
    Public Sub ShowAndHideMoveTheSplitter()
        frm.hideWebBrowser()
        Assert.Equal(50, frm.SpliterFrame.SplitterDistance)
        frm.showWebBrowser()
        ' Width - 50, as far right as the splitter goes.
        Assert.InRange(frm.SpliterFrame.SplitterDistance, frm.Width - 60, frm.Width - 50)
    End Sub

    <Fact>
    Public Sub ConfigAndTitleComeFromSetConfig()
        Assert.Equal("Plug-in", frm.Text)
        ' getConfig returns what SetConfig was given and Nothing for an unknown key.
        Assert.Equal("d", frm.getConfig("domain"))
        Assert.Null(frm.getConfig("missing"))
    End Sub
End Class
