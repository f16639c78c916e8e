<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MonitorForm
    Inherits System.Windows.Forms.Form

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

    Private components As System.ComponentModel.IContainer

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.mainListBox = New System.Windows.Forms.ListBox()
        Me.subListBox = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'mainListBox
        '
        Me.mainListBox.Dock = System.Windows.Forms.DockStyle.Top
        Me.mainListBox.IntegralHeight = False
        Me.mainListBox.Name = "mainListBox"
        Me.mainListBox.Size = New System.Drawing.Size(584, 200)
        '
        'subListBox
        '
        Me.subListBox.Dock = System.Windows.Forms.DockStyle.Fill
        Me.subListBox.IntegralHeight = False
        Me.subListBox.Name = "subListBox"
        '
        'MonitorForm
        '
        Me.ClientSize = New System.Drawing.Size(584, 411)
        Me.Controls.Add(Me.subListBox)
        Me.Controls.Add(Me.mainListBox)
        Me.Name = "MonitorForm"
        Me.Text = "MonitorForm"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents mainListBox As System.Windows.Forms.ListBox
    Friend WithEvents subListBox As System.Windows.Forms.ListBox
End Class
