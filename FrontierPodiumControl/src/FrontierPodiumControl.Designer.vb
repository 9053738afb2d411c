<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()>
Partial Class FrontierPodiumControl
    Inherits System.Windows.Forms.UserControl

    ''' <summary> Required designer variable. </summary>
    Private components As System.ComponentModel.IContainer = Nothing

    ''' <summary> Clean up any resources being used. </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then components.Dispose()
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

#Region "Component Designer generated code"

    ''' <summary> Required method for Designer support - do not modify. </summary>
    <System.Diagnostics.DebuggerStepThrough>
    Private Sub InitializeComponent()
        ' Minimal designer parts. We don't add children in the designer,
        ' as we instantiate them in code (so users can't mis-parent them in the surface).
        Me.SuspendLayout()
        '
        'FrontierPodiumControl
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.Name = "FrontierPodiumControl"
        Me.Size = New System.Drawing.Size(800, 450)
        Me.ResumeLayout(False)

    End Sub

#End Region

End Class
