''' <summary>
''' ActEngine as a caller uses it: loading and its errors, action steps, phrases and colour keys.
''' </summary>
Public Class EngineTests

  ''' <summary>
  ''' Builds the bytes and loads them without a file.
  ''' </summary>
  Private Shared Function Loaded(b As ActBuilder) As ActEngine
    Dim e As New ActEngine()
    e.LoadFromBytes(b.Build())
    Return e
  End Function

  ''' <summary>
  ''' Each event becomes its kind name, with pose id and hold ms for poses or the sound id for
  ''' sounds, such as "Pose2/300" or "Sound0".
  ''' </summary>
  Private Shared Function Steps(events As List(Of ActEngine.ActEvent)) As String()
    Return events.Select(Function(ev) ev.Type.ToString() & If(ev.Type = ActEngine.ActEvent.Kind.Pose, ev.PoseId & "/" & ev.DelayMs,
                                                              If(ev.Type = ActEngine.ActEvent.Kind.Sound, CStr(ev.SoundId), ""))).ToArray()
  End Function

  <Fact>
  Public Sub LoadsActionsAndPhrasesThenClears()
    Dim e As New ActEngine()
    e.Load(ActFile(ActBuilder.Sample()))
    Assert.Equal({1, 10, 31, 32}, e.GetActions())
    ' Action 10's steps come back in order, with an EndOfAnim appended.
    Assert.Equal({"Sound0", "Pose2/300", "Pose3/300", "Pose4/300", "Pose5/300", "EndOfAnim"}, Steps(e.GetActionEvents(10)))
    ' Phrase 2 expands its token for phrase 3 and its escaped "!" into one string.
    Assert.Equal({"Hello, friend!"}, e.GetPhraseVariants(2))

    e.Clear()
    ' After Clear the lookups return empty results rather than failing.
    Assert.Empty(e.GetActions())
    Assert.Empty(e.GetActionEvents(10))
    Assert.Empty(e.GetPhraseVariants(2))
    Assert.Equal("", e.CharacterName)

    ' With two parts a third offset comes before the name, and the actor stream moves by 4.
    Dim one = ActBuilder.Sample().Build()
    ' Inserting a dword at 18 makes room for a third offset, and the part count at 6 becomes 2;
    ' the name "Sample" plus NUL is 7 bytes, so the stream moves from 25 to 29 and both later
    ' offsets point at the new end.
    Dim two = one.Take(18).Concat(BitConverter.GetBytes(one.Length + 4)).Concat(one.Skip(18)).ToArray()
    two(6) = 2
    BitConverter.GetBytes(29).CopyTo(two, 10) : BitConverter.GetBytes(one.Length + 4).CopyTo(two, 14)
    e.LoadFromBytes(two)
    Assert.Equal("Sample", e.CharacterName)
    ' Blank and missing paths throw rather than returning.
    Assert.Throws(Of ArgumentNullException)(Sub() e.Load(""))
    Assert.Throws(Of FileNotFoundException)(Sub() e.Load(Path.GetTempFileName() & ".missing"))
  End Sub

  <Fact>
  Public Sub LoadFromBytesRejectsBrokenContainersAndStrictImageDirectories()
    Dim good = ActBuilder.Sample().Build()
    ' Copies the good bytes and overwrites the four bytes at pos with value.
    Dim patched = Function(pos As Integer, value As Integer)
                    Dim copy = CType(good.Clone(), Byte())
                    BitConverter.GetBytes(value).CopyTo(copy, pos)
                    Return copy
                  End Function
    Dim e As New ActEngine()
    Dim fails = Sub(bytes As Byte(), message As String)
                  Assert.Equal(message, Assert.Throws(Of InvalidDataException)(Sub() e.LoadFromBytes(bytes)).Message)
                End Sub
    ' The actor stream starts after "Sample" and its NUL, at 25; its part offsets at 63.
    fails(New Byte(22) {}, "File too small.")
    fails(patched(0, &H4D42), "Not an ACT container (bad magic).")
    ' Writing &H10000 at 6 leaves the part count word at 0.
    fails(patched(6, &H10000), "ACT container has no files.")
    ' The end offset points one byte past the data.
    fails(patched(14, good.Length + 1), "ACT container offsets are invalid.")
    ' The offset table starts at 25 + 38 = 63; its third dword, at +8, is the sound data offset,
    ' here set to 0.
    fails(patched(63 + 8, 0), "Invalid sound offsets.")

    Dim b = ActBuilder.Sample()
    ' An eight-byte image directory with end offset 0 does not match the images' total size, and
    ' unlike the sound directory this is fatal.
    b.ImageDir = BitConverter.GetBytes(0L)
    fails(b.Build(), "Image directory end offset does not match data size.")
  End Sub

  <Fact>
  Public Sub ABadSoundDirectoryOnlyTurnsSoundsOff()
    Dim b = ActBuilder.Sample()
    ' A three-byte sound directory leaves no sounds, yet the four actions still load.
    b.SoundDir = {1, 2, 3}
    Dim e = Loaded(b)
    Assert.Equal(0, e.SoundCount)
    Assert.False(e.PlaySoundById(0))
    Assert.Equal(4, e.CharacterAnimationCount)
  End Sub

  <Fact>
  Public Sub GetActionEventsRunsPoseSoundAndJumpSteps()
    Dim b = ActBuilder.Sample()
    ' Steps by index: 0 Pose 5, 1 unknown kind 7, 2 Snd 3, 3 Jump(5,0), 4 Pose 6, 5 Jump(7,32767),
    ' 6 Pose 99, 7 Pose 8. The unknown kind is dropped, the threshold-0 jump is not taken, and the
    ' 32767 one goes to step 7, skipping pose 99.
    b.Actions.Add(ActBuilder.Act(2, ActBuilder.Pose(5, 50), {7US, 1US, 1US}, ActBuilder.Snd(3), ActBuilder.Jump(5, 0),
                                 ActBuilder.Pose(6, 60), ActBuilder.Jump(7, 32767), ActBuilder.Pose(99, 1), ActBuilder.Pose(8, 70)))
    b.Actions.Add(ActBuilder.Act(3, ActBuilder.Pose(1, 10), ActBuilder.Jump(0, 32767)))
    Dim e = Loaded(b)
    Assert.Equal({"Pose5/50", "Sound3", "Pose6/60", "Pose8/70", "EndOfAnim"}, Steps(e.GetActionEvents(2)))

    ' A jump that always loops back stops after 10000 steps: 5000 poses, then the end.
    Dim looped = e.GetActionEvents(3)
    ' Action 3 alternates a pose and a jump back to 0, so the 10000-step cap gives 5000 poses and
    ' the EndOfAnim.
    Assert.Equal(5001, looped.Count)
    Assert.Equal(ActEngine.ActEvent.Kind.EndOfAnim, looped.Last().Type)

    ' Idle gets one more pose before its end: IdleEndPoseA or IdleEndPoseB by their chance.
    e.IdleEndPoseAChance = 1
    ' In this sample IdleEndPoseA gives pose 1 and IdleEndPoseB gives pose 9, each added with 0 ms
    ' before the end.
    Assert.Equal({"Sound0", "Pose0/400", "Pose1/400", "Pose1/0", "EndOfAnim"}, Steps(e.GetActionEvents(1, True)))
    e.IdleEndPoseAChance = 0
    Assert.Equal("Pose9/0", Steps(e.GetIdleEvents())(3))
  End Sub

  <Fact>
  Public Sub PhraseTokensExpandAndThePickMePhraseIsDetected()
    Dim b = ActBuilder.Sample()
    ' A token shorter than its own header is stepped over, an unknown one dropped, and one
    ' that runs past the end stops the text there.
    b.Phrases.Add(ActBuilder.Phrase(7, ActBuilder.Cat({1, 0, 0}, ActBuilder.Text("Hi"), {5, 4, 0, 65}, ActBuilder.Text(" there"), {1, 9, 0}),
                                    ActBuilder.Text("   ")))
    ' A phrase that names itself is expanded ten levels deep, then stops.
    b.Phrases.Add(ActBuilder.Phrase(8, ActBuilder.Cat(ActBuilder.Text("x"), ActBuilder.PhraseToken(8))))
    Dim e = Loaded(b)
    ' The zero-length token is stepped over, kind 5 is dropped and the token claiming 9 bytes runs
    ' past the end, ending the text; the all-space definition gives no variant.
    Assert.Equal({"Hi there"}, e.GetPhraseVariants(7))
    Assert.Equal({"Just a moment, please...", "Click me for a tip!"}, e.PickMePhrases)
    Assert.Equal(1, e.PickMePhraseId)
    ' Eleven x's: the phrase itself plus ten nested levels.
    Assert.Equal({New String("x"c, 11)}, e.GetPhraseVariants(8))

    Dim plain As New ActBuilder()
    plain.Images.Add(ActBuilder.Bmp(Color.Red))
    plain.Phrases.Add(ActBuilder.Phrase(0, ActBuilder.Text("Goodbye")))
    e = Loaded(plain)
    ' A character whose only phrase is "Goodbye" has no pick-me phrase, and its id is -1.
    Assert.Empty(e.PickMePhrases)
    Assert.Equal(-1, e.PickMePhraseId)
  End Sub

  <Fact>
  Public Sub TheColourKeyMatchesWithinItsTolerance()
    Dim b As New ActBuilder()
    b.Images.AddRange({ActBuilder.Bmp(Color.FromArgb(250, 5, 252)), ActBuilder.Wmf(Color.Magenta), ActBuilder.Dib(Color.Magenta, False)})
    Dim e = Loaded(b)
    e.TransparencyColor = Color.Magenta
    Dim centre = Function(pose As Integer)
                   Using bmp = DrawnPose(e, pose)
                     Return Rgb(bmp.GetPixel(20, 20))
                   End Using
                 End Function
    ' The BMP's 250,5,252 differs from magenta by at most 5 per channel, so tolerance 4 keeps it
    ' and 5 keys it out; the metafile and DIB are exact magenta.
    e.TransparencyTolerance = 4
    Assert.Equal(&HFA05FC, centre(0))
    e.TransparencyTolerance = 5
    Assert.Equal(&H80, centre(0))
    Assert.Equal(&H80, centre(1))
    Assert.Equal(&H80, centre(2))
  End Sub

End Class
