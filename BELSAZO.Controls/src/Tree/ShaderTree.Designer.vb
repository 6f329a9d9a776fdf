Namespace Tree
<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class ShaderTree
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
        Dim resources As System.ComponentModel.ComponentResourceManager = New System.ComponentModel.ComponentResourceManager(GetType(ShaderTree))
        Me.tvwEditor = New System.Windows.Forms.TreeView()
        Me.ToolStrip1 = New System.Windows.Forms.ToolStrip()
        Me.tsType = New System.Windows.Forms.ToolStripButton()
        Me.tsValue = New System.Windows.Forms.ToolStripButton()
        Me.ToolStrip1.SuspendLayout()
        Me.SuspendLayout()
        '
        'tvwEditor
        '
        Me.tvwEditor.HideSelection = False
        Me.tvwEditor.Location = New System.Drawing.Point(0, 28)
        Me.tvwEditor.Name = "tvwEditor"
        Me.tvwEditor.Size = New System.Drawing.Size(212, 158)
        Me.tvwEditor.TabIndex = 0
        '
        'ToolStrip1
        '
        Me.ToolStrip1.GripStyle = System.Windows.Forms.ToolStripGripStyle.Hidden
        Me.ToolStrip1.Items.AddRange(New System.Windows.Forms.ToolStripItem() {Me.tsType, Me.tsValue})
        Me.ToolStrip1.LayoutStyle = System.Windows.Forms.ToolStripLayoutStyle.HorizontalStackWithOverflow
        Me.ToolStrip1.Location = New System.Drawing.Point(0, 0)
        Me.ToolStrip1.Name = "ToolStrip1"
        Me.ToolStrip1.Size = New System.Drawing.Size(212, 25)
        Me.ToolStrip1.TabIndex = 1
        Me.ToolStrip1.Text = "ToolStrip1"
        '
        'tsType
        '
        Me.tsType.CheckOnClick = True
        Me.tsType.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsType.Image = CType(resources.GetObject("tsType.Image"), System.Drawing.Image)
        Me.tsType.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsType.Name = "tsType"
        Me.tsType.Size = New System.Drawing.Size(43, 22)
        Me.tsType.Text = "(Type)"
        '
        'tsValue
        '
        Me.tsValue.CheckOnClick = True
        Me.tsValue.DisplayStyle = System.Windows.Forms.ToolStripItemDisplayStyle.Text
        Me.tsValue.Image = CType(resources.GetObject("tsValue.Image"), System.Drawing.Image)
        Me.tsValue.ImageTransparentColor = System.Drawing.Color.Magenta
        Me.tsValue.Name = "tsValue"
        Me.tsValue.Size = New System.Drawing.Size(47, 22)
        Me.tsValue.Text = "{value}"
        '
        'N3DShaderTree
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Controls.Add(Me.ToolStrip1)
        Me.Controls.Add(Me.tvwEditor)
        Me.Name = "N3DShaderTree"
        Me.Size = New System.Drawing.Size(212, 195)
        Me.ToolStrip1.ResumeLayout(False)
        Me.ToolStrip1.PerformLayout()
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents tvwEditor As System.Windows.Forms.TreeView
    Friend WithEvents ToolStrip1 As System.Windows.Forms.ToolStrip
    Friend WithEvents tsType As System.Windows.Forms.ToolStripButton
    Friend WithEvents tsValue As System.Windows.Forms.ToolStripButton

End Class
End Namespace
