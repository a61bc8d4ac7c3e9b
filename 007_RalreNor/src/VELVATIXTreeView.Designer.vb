<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class VELVATIXTreeView
    Inherits System.Windows.Forms.UserControl

    'Control overrides dispose to clean up the component list.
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.flpTreeView = New System.Windows.Forms.FlowLayoutPanel
        Me.SuspendLayout()
        '
        'flpTreeView
        '
        Me.flpTreeView.AutoScroll = True
        Me.flpTreeView.BackColor = System.Drawing.Color.Gainsboro
        Me.flpTreeView.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle
        Me.flpTreeView.Dock = System.Windows.Forms.DockStyle.Fill
        Me.flpTreeView.FlowDirection = System.Windows.Forms.FlowDirection.TopDown
        Me.flpTreeView.Location = New System.Drawing.Point(0, 0)
        Me.flpTreeView.Name = "flpTreeView"
        Me.flpTreeView.Size = New System.Drawing.Size(250, 300)
        Me.flpTreeView.TabIndex = 5
        Me.flpTreeView.WrapContents = False
        '
        'VELVATIXTreeView
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.BackColor = System.Drawing.Color.Transparent
        Me.Controls.Add(Me.flpTreeView)
        Me.Name = "VELVATIXTreeView"
        Me.Size = New System.Drawing.Size(250, 300)
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents flpTreeView As System.Windows.Forms.FlowLayoutPanel


End Class
