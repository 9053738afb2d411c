''' <summary>
''' Shortest host for both controls: the actor, loaded from the first command-line argument,
''' stands on the podium. EXIT closes the form; a failed load shows its message in the title.
''' </summary>
Public Class ExampleForm
  Inherits Form

  Private WithEvents _podium As New FrontierPodiumControl.FrontierPodiumControl()
  Private WithEvents _actor As New FrontierActorControl.FrontierActorControl()

  Public Sub New(sourceFile As String)
    Text = "Frontier example"
    ClientSize = New Size(320, 240)
    _podium.Dock = DockStyle.Bottom
    Controls.Add(_podium)
    _actor.SourceFile = sourceFile
    _actor.Location = New Point((ClientSize.Width - _actor.Width) \ 2, _podium.Top - _actor.Height)
    Controls.Add(_actor)
  End Sub

  Private Sub Podium_ExitClicked(sender As Object, e As EventArgs) Handles _podium.ExitClicked
    Close()
  End Sub

  Private Sub Actor_ActorLoadFailed(message As String) Handles _actor.ActorLoadFailed
    Text = message
  End Sub

End Class

Module Program

  <STAThread>
  Sub Main(args As String())
    Application.Run(New ExampleForm(If(args.Length > 0, args(0), "")))
  End Sub

End Module
