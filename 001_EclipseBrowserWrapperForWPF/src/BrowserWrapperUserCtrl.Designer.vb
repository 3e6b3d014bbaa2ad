<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class BrowserWrapperUserCtrl
    Inherits System.Windows.Forms.UserControl

    'UserControl overrides dispose to clean up the component list.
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
    Private Sub InitializeComponent()
        Me.BrowserElementHost = New System.Windows.Forms.Integration.ElementHost()
        Me.Browser1 = New EclipseBrowserWPF.EclipseBrowser.Browser()
        Me.SuspendLayout()
        '
        'BrowserElementHost
        '
        Me.BrowserElementHost.Dock = System.Windows.Forms.DockStyle.Fill
        Me.BrowserElementHost.Location = New System.Drawing.Point(0, 0)
        Me.BrowserElementHost.Name = "BrowserElementHost"
        Me.BrowserElementHost.Size = New System.Drawing.Size(938, 529)
        Me.BrowserElementHost.TabIndex = 0
        Me.BrowserElementHost.Child = Me.Browser1
        '
        'BrowserWrapperUserCtrl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.BrowserElementHost)
        Me.Name = "BrowserWrapperUserCtrl"
        Me.Size = New System.Drawing.Size(938, 529)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents BrowserElementHost As System.Windows.Forms.Integration.ElementHost
    Friend Browser1 As EclipseBrowserWPF.EclipseBrowser.Browser

End Class
