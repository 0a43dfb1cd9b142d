' The shortest host: a form deriving from FrmCtrlWithWB that writes each Signal to standard
' output, configured for one plug-in and showing the HTML file named on the command line.
Public Class HostForm
    Inherits talviTia.FrmCtrlWithWB

    Private Sub OnSignal(code As Integer, msg As String, subcode As Integer) Handles Me.Signal
        Console.WriteLine("signal {0} {1} {2}", code, msg, subcode)
    End Sub
End Class

Module Program
    <STAThread>
    Sub Main(args As String())
        Dim form As New HostForm()
        form.SetConfig(New Hashtable From {
            {"title", "Example plug-in"},
            {"plugin-dir", IO.Path.Combine(IO.Path.GetTempPath(), "example-plugin")},
            {"domain", "example.org"},
            {"project", "demo"}
        })
        form.LoadHtml(IO.Path.GetFullPath(args(0)))
        Application.Run(form)
    End Sub
End Module
