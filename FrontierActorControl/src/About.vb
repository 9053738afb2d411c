''' <summary>
''' Property sheet window of <see cref="FrontierActorControl"/>. It names this control library
''' and its version, read from its own assembly.
''' </summary>
Public Class About

  Private Sub About_Load(sender As Object, e As EventArgs) Handles MyBase.Load
    Dim asm = GetType(About).Assembly.GetName()
    lblProduct.Text = asm.Name & " " & asm.Version.ToString()
  End Sub

End Class
