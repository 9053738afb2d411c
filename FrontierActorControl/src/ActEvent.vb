''' <summary>
''' Immutable animation event built only through the shared factories, which fill the fields a kind
''' doesn't use with -1 (ids) or 0 (delay).
''' </summary>
Public NotInheritable Class ActEvent
  Public Enum Kind
    Pose
    Sound
    EndOfAnim
  End Enum

  Public ReadOnly Type As Kind
  Public ReadOnly PoseId As Integer
  Public ReadOnly DelayMs As Integer
  Public ReadOnly SoundId As Integer

  Private Sub New(k As Kind, poseIdValue As Integer, delayMsValue As Integer, soundIdValue As Integer)
    Me.Type = k
    Me.PoseId = poseIdValue
    Me.SoundId = soundIdValue
    ' Negative delays are clamped, so Pose(3, -50) stores DelayMs 0.
    If (delayMsValue < 0) Then delayMsValue = 0
    Me.DelayMs = delayMsValue
  End Sub

  Public Shared Function Pose(poseId As Integer, delayMs As Integer) As ActEvent
    Return New ActEvent(Kind.Pose, poseId, delayMs, -1)
  End Function

  ''' <summary>
  ''' Sound events always have zero delay and PoseId -1.
  ''' </summary>
  Public Shared Function Sound(soundId As Integer) As ActEvent
    Return New ActEvent(Kind.Sound, -1, 0, soundId)
  End Function

  Public Shared Function EndOfAnim() As ActEvent
    Return New ActEvent(Kind.EndOfAnim, -1, 0, -1)
  End Function

End Class
