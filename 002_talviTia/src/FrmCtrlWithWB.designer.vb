<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrmCtrlWithWB
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Friend Sub InitializeComponent()
        Me.PanelHeader = New System.Windows.Forms.Panel()
        Me.PanelFooter = New System.Windows.Forms.Panel()
        Me.PanelMain = New System.Windows.Forms.Panel()
        Me.SpliterFrame = New System.Windows.Forms.SplitContainer()
        Me.WebBrowser = New System.Windows.Forms.WebBrowser()
        Me.PanelMain.SuspendLayout()
        CType(Me.SpliterFrame, System.ComponentModel.ISupportInitialize).BeginInit()
        Me.SpliterFrame.Panel1.SuspendLayout()
        Me.SpliterFrame.SuspendLayout()
        Me.SuspendLayout()
        '
        'PanelHeader
        '
        Me.PanelHeader.Dock = System.Windows.Forms.DockStyle.Top
        Me.PanelHeader.Location = New System.Drawing.Point(0, 0)
        Me.PanelHeader.Margin = New System.Windows.Forms.Padding(4)
        Me.PanelHeader.Name = "PanelHeader"
        Me.PanelHeader.Size = New System.Drawing.Size(1203, 35)
        Me.PanelHeader.TabIndex = 0
        '
        'PanelFooter
        '
        Me.PanelFooter.Dock = System.Windows.Forms.DockStyle.Bottom
        Me.PanelFooter.Location = New System.Drawing.Point(0, 656)
        Me.PanelFooter.Margin = New System.Windows.Forms.Padding(4)
        Me.PanelFooter.Name = "PanelFooter"
        Me.PanelFooter.Size = New System.Drawing.Size(1203, 25)
        Me.PanelFooter.TabIndex = 1
        '
        'PanelMain
        '
        Me.PanelMain.Controls.Add(Me.SpliterFrame)
        Me.PanelMain.Dock = System.Windows.Forms.DockStyle.Fill
        Me.PanelMain.Location = New System.Drawing.Point(0, 35)
        Me.PanelMain.Margin = New System.Windows.Forms.Padding(4)
        Me.PanelMain.Name = "PanelMain"
        Me.PanelMain.Size = New System.Drawing.Size(1203, 621)
        Me.PanelMain.TabIndex = 2
        '
        'SpliterFrame
        '
        Me.SpliterFrame.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.SpliterFrame.Dock = System.Windows.Forms.DockStyle.Fill
        Me.SpliterFrame.Location = New System.Drawing.Point(0, 0)
        Me.SpliterFrame.Margin = New System.Windows.Forms.Padding(4)
        Me.SpliterFrame.Name = "SpliterFrame"
        '
        'SpliterFrame.Panel1
        '
        Me.SpliterFrame.Panel1.Controls.Add(Me.WebBrowser)
        Me.SpliterFrame.Panel1MinSize = 20
        Me.SpliterFrame.Panel2MinSize = 20
        Me.SpliterFrame.Size = New System.Drawing.Size(1203, 621)
        Me.SpliterFrame.SplitterDistance = 421
        Me.SpliterFrame.SplitterWidth = 20
        Me.SpliterFrame.TabIndex = 0
        '
        'WebBrowser
        '
        Me.WebBrowser.Dock = System.Windows.Forms.DockStyle.Fill
        Me.WebBrowser.Location = New System.Drawing.Point(0, 0)
        Me.WebBrowser.Margin = New System.Windows.Forms.Padding(4)
        Me.WebBrowser.MinimumSize = New System.Drawing.Size(27, 25)
        Me.WebBrowser.Name = "WebBrowser"
        Me.WebBrowser.ScrollBarsEnabled = False
        Me.WebBrowser.Size = New System.Drawing.Size(419, 619)
        Me.WebBrowser.TabIndex = 0
        Me.WebBrowser.WebBrowserShortcutsEnabled = False
        '
        'FrmCtrlWithWB
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(8.0!, 15.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(1203, 681)
        Me.Controls.Add(Me.PanelMain)
        Me.Controls.Add(Me.PanelFooter)
        Me.Controls.Add(Me.PanelHeader)
        Me.Margin = New System.Windows.Forms.Padding(4)
        Me.Name = "FrmCtrlWithWB"
        Me.ShowIcon = False
        Me.WindowState = System.Windows.Forms.FormWindowState.Maximized
        Me.PanelMain.ResumeLayout(False)
        Me.SpliterFrame.Panel1.ResumeLayout(False)
        CType(Me.SpliterFrame, System.ComponentModel.ISupportInitialize).EndInit()
        Me.SpliterFrame.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents PanelMain As System.Windows.Forms.Panel
    Protected Friend WithEvents SpliterFrame As System.Windows.Forms.SplitContainer
    Protected Friend WithEvents WebBrowser As System.Windows.Forms.WebBrowser
    Protected Friend WithEvents PanelHeader As System.Windows.Forms.Panel
    Protected Friend WithEvents PanelFooter As System.Windows.Forms.Panel

End Class
