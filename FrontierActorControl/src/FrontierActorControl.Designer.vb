<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class FrontierActorControl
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

    'Required by the Control Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Windows Form Designer
    ' It can be modified using the Windows Form Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
    Me.pb = New System.Windows.Forms.PictureBox()
    CType(Me.pb, System.ComponentModel.ISupportInitialize).BeginInit()
    Me.SuspendLayout()
    '
    'pb
    '
    Me.pb.Dock = System.Windows.Forms.DockStyle.Fill
    Me.pb.Location = New System.Drawing.Point(0, 0)
    Me.pb.Name = "pb"
    Me.pb.Size = New System.Drawing.Size(192, 144)
    Me.pb.TabIndex = 0
    Me.pb.TabStop = False
    '
    'FrontierActorControl
    '
    Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
    Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
    Me.Controls.Add(Me.pb)
    Me.Name = "FrontierActorControl"
    Me.Size = New System.Drawing.Size(192, 144)
    CType(Me.pb, System.ComponentModel.ISupportInitialize).EndInit()
    Me.ResumeLayout(False)

  End Sub

    Friend WithEvents pb As PictureBox
End Class
