''' <summary>
''' A WinForms form that hosts a WebBrowser driven by a host through IExtWebbrowser. SetConfig
''' copies the settings and prepares a per-project key-value store, and ImportHtml or LoadHtml then
''' shows the form and fills the browser. Because the form is the page's scripting object, page
''' script can call its public members (the dict methods, getConfig, showMsgbox, sendSignal), while
''' HandleResponse pushes messages back into the page. SetConfig must succeed before any dict or
''' getConfig call, since Config, dictDB and dictFile are set only there.
''' </summary>
Public Class FrmCtrlWithWB
    Implements IExtWebbrowser
    Protected Friend Event Signal As SignalHandler
    Public StartUrl As String
    Protected Config As Hashtable
    Private dictDB As vbfdb
    Private dictFile As String


    Public Overridable Function ImportHtml(shtml As String) As Boolean Implements IExtWebbrowser.ImportHtml
        Me.Show()
        ' When the browser has no document yet, a blank page is requested first so the HTML is
        ' written into an empty page.
        If WebBrowser.Document Is Nothing Then WebBrowser.Navigate("about:blank")
        WebBrowser.Document.Write(shtml)
        Return True
    End Function

    Public Overridable Function SetConfig(ByRef hs As Hashtable) As Boolean Implements IExtWebbrowser.SetConfig
        ' Makes this form's public members reachable from page script as window.external.
        WebBrowser.ObjectForScripting = Me
        Config = New Hashtable
        Dim k As Object
        ' The entries are copied into a fresh table, and a "title" entry also becomes the window
        ' caption.
        For Each k In hs.Keys
            Config(k) = hs(k)
            If CStr(k) = "title" Then
                Me.Text = Config(k)
            End If
        Next
        Dim pdir As String = Config("plugin-dir")
        Dim domain As String = Config("domain")
        Dim project As String = Config("project")
        ' If any of the three settings is missing, the call returns False before dictFile and
        ' dictDB are assigned.
        If pdir = Nothing Or domain = Nothing Or project = Nothing Then
            Return False
        End If
        If IO.Directory.Exists(pdir & "\.tmpData") = False Then
            IO.Directory.CreateDirectory(pdir & "\.tmpData")
        End If
        dictFile = pdir & "\.tmpData\" & project & "@" & domain & ".db"
        dictDB = New vbfdb(dictFile, 2, 230211)
        Return True
    End Function

    Public Overridable Function LoadHtml(url As String) As Boolean Implements IExtWebbrowser.LoadHtml
        Me.StartUrl = url
        Me.Show()
        WebBrowser.Navigate(StartUrl)
        Return True
    End Function

    Public Overridable Sub HandleResponse(code As Integer, msg As String, subcode As Integer) Implements IExtWebbrowser.HandleResponse
        ' Calls the page's handleExternalMessage function with the code, the message and the
        ' subcode, so the loaded page must define it.
        WebBrowser.Document.InvokeScript("handleExternalMessage", New Object() {code, msg, subcode})
    End Sub

    Public Sub sendSignal(code As Integer, msg As String, subcode As Integer)
        RaiseEvent Signal(code, msg, subcode)
    End Sub


    Public Sub showWebBrowser()
        SpliterFrame.SplitterDistance = Me.Width - 50
    End Sub

    Public Sub hideWebBrowser()
        SpliterFrame.SplitterDistance = 50
    End Sub

    Public Sub showMsgbox(ByVal msg As String)
        MsgBox(msg)
    End Sub


    Public Function getConfig(ByVal k As String) As String
        ' An unknown key returns Nothing instead of throwing, so script can test whether a setting
        ' is absent.
        If Config.ContainsKey(k) Then
            Return Config(k)
        Else
            Return Nothing
        End If
    End Function

    Public Function dictOpen() As Boolean
        Return dictDB.Open()
    End Function
    Public Function dictClose() As Boolean
        Return dictDB.Close()
    End Function
    Public Function dictGet(k As String) As String
        Return dictDB.FetchString(k)
    End Function
    ''' <summary>
    ''' The argument is ignored here and in dictNextKey. Script walks the keys by calling
    ''' dictFirstKey and then dictNextKey until Nothing comes back, as dictCheckBackup does.
    ''' </summary>
    Public Function dictFirstKey(k As String) As String
        Return dictDB.FirstKey()
    End Function
    Public Function dictNextKey(k As String) As String
        Return dictDB.NextKey()
    End Function
    Public Function dictRemove(k As String) As Boolean
        Return dictDB.Delete(k)
    End Function
    Public Function dictExists(k As String) As Boolean
        Return dictDB.Exists(k)
    End Function
    Public Function dictSet(k As String, v As String) As Boolean
        Return dictDB.StoreString(k, v)
    End Function


    ''' <summary>
    ''' Rebuilds the store by copying every key into a new file, then swaps the files. This runs
    ''' when no .bak file exists, or when the live file was written more than the given number of
    ''' hours after the backup.
    ''' </summary>
    Public Sub dictCheckBackup(Optional ByVal hours As Integer = 24)
        Dim bakfile As String = dictFile & ".bak"
        Dim needBackup As Boolean = False
        Dim fi As IO.FileInfo = New IO.FileInfo(dictFile)
        Dim fibak As IO.FileInfo
        If IO.File.Exists(bakfile) = False Then
            needBackup = True
        Else
            fibak = New IO.FileInfo(bakfile)
            ' Example: with hours=24, a backup written at 08:00 and the live file written at 09:00
            ' the next day differ by 25 hours, which is more than 24, so a backup is made. A value
            ' of zero or less counts as 1.
            If DateDiff(DateInterval.Hour, fibak.LastWriteTime, fi.LastWriteTime) > IIf(hours > 0, hours, 1) Then
                needBackup = True
            End If
        End If
        fi = Nothing
        fibak = Nothing
        If needBackup Then
            '创建备份
            If dictDB.IsOpen() Then
                dictDB.Close()
            End If
            Try
                IO.File.Delete(bakfile)
            Catch ex As Exception
                ' If the old backup cannot be deleted, the method stops and leaves the live file
                ' untouched.
                Return
            End Try
            ' The suffix is the seconds since a fixed reference day, modulo 90000, so the
            ' temporary name differs between runs.
            Dim newbakfile As String = bakfile & DateDiff(DateInterval.Second, New Date(2023, 2, 13), Date.Now) Mod 90000
            Dim dbnew As vbfdb = New vbfdb(newbakfile, 2, 230211)
            If dictDB.Open() Then
                dbnew.Open()
                Dim k As String = dictDB.FirstKey()
                ' VB compares a string with Nothing as an empty string, so an empty key also ends
                ' the copy.
                While k <> Nothing
                    Dim v As String = dictDB.FetchString(k)
                    dbnew.StoreString(k, v)
                    k = dictDB.NextKey
                End While
            End If
            dictDB.Close()
            dbnew.Close()
            System.Threading.Thread.Sleep(150)
            Try
                ' The live file becomes the .bak and the copy becomes the live file. If a move
                ' fails and no live file remains, the backup is moved back into place.
                IO.File.Move(dictFile, bakfile)
                IO.File.Move(newbakfile, dictFile)
            Catch ex As Exception
                If Not IO.File.Exists(dictFile) Then IO.File.Move(bakfile, dictFile)
            End Try
        End If
    End Sub
    Private Sub FrmCtrlWithWB_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub

    Private Sub WebBrowser_DocumentCompleted(sender As Object, e As WebBrowserDocumentCompletedEventArgs) Handles WebBrowser.DocumentCompleted
        ' Each finished page load closes the store, so script must call dictOpen before it reads
        ' or writes entries.
        If dictDB IsNot Nothing Then dictClose()
    End Sub

    Private Sub SpliterFrame_Click(sender As Object, e As EventArgs) Handles SpliterFrame.Click
        ' Clicking the splitter switches between its two extremes. A wider Panel1 shrinks to 50
        ' pixels, and otherwise it grows to the form width less 50.
        If SpliterFrame.Panel1.Width > SpliterFrame.Panel2.Width Then
            SpliterFrame.SplitterDistance = 50
        Else
            SpliterFrame.SplitterDistance = Me.Width - 50
        End If

    End Sub

    Private Sub FrmCtrlWithWB_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

    End Sub
End Class
