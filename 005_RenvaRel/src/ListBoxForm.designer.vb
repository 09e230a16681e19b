<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ListBoxForm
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
    Private Sub InitializeComponent()
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ListBoxForm))
        Me.ListBoxAttr = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'ListBoxAttr
        '
        Me.ListBoxAttr.Dock = System.Windows.Forms.DockStyle.Fill
        Me.ListBoxAttr.FormattingEnabled = True
        Me.ListBoxAttr.Location = New System.Drawing.Point(0, 0)
        Me.ListBoxAttr.Name = "ListBoxAttr"
        Me.ListBoxAttr.Size = New System.Drawing.Size(460, 477)
        Me.ListBoxAttr.TabIndex = 0
        '
        'ListBoxForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(460, 477)
        Me.Controls.Add(Me.ListBoxAttr)
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.Name = "ListBoxForm"
        Me.ShowIcon = False
        Me.ShowInTaskbar = False
        Me.Text = "ListBox"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub

    Friend WithEvents ListBoxAttr As ListBox
End Class
