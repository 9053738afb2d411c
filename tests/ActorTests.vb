''' <summary>
''' The actor control on a shown form, loading the builder's sample character from a file.
''' </summary>
Public Class ActorTests

  ''' <summary>
  ''' Handlers append to this log in the order the events arrive, and the tests compare whole
  ''' sequences; xUnit makes a new instance for each test, so every test starts with an empty log.
  ''' </summary>
  Private ReadOnly _log As New List(Of String)

  Private Function NewActor() As FrontierActorControl.FrontierActorControl
    ' SourceFile is set before the handlers are attached, yet the first test still logs one Loaded
    ' after the form is shown, so the load is reported only once the control is on a shown form.
    Dim a As New FrontierActorControl.FrontierActorControl With {.SourceFile = ActFile(ActBuilder.Sample()), .Location = New Point(20, 20)}
    AddHandler a.ActorLoaded, Sub() _log.Add("Loaded")
    AddHandler a.ActorLoadFailed, Sub(m) _log.Add("Failed: " & m)
    AddHandler a.ActionStarted, Sub(id) _log.Add("S" & id)
    AddHandler a.ActionFinished, Sub(id) _log.Add("F" & id)
    Return a
  End Function

  ''' <summary> Counts the log entries equal to s. </summary>
  Private Function Seen(s As String) As Integer
    Return _log.Where(Function(x) x = s).Count()
  End Function

  <Fact>
  Public Sub LoadsTheCharacterAndReportsFailures()
    Dim a = NewActor()
    Using f = ShowForm(a)
      Assert.Equal(1, Seen("Loaded"))
      Assert.Equal("Sample", a.CharacterName)
      Assert.Equal("A small sample character for the Frontier controls.", a.CharacterDescription)
      ' Built from the container header words 2 and 1 that ActBuilder.Build writes, plus the actor
      ' stream's version 3.
      Assert.Equal("2.1 (Actor 3)", a.CharacterVersion)
      ' One per action in the sample: 1, 10, 31 and 32.
      Assert.Equal(4, a.CharacterAnimationCount)
      ' The pixel size comes from the stream header's 192 and 144, not from the twips.
      Assert.Equal(New Size(192, 144), New Size(a.PixelWidth, a.PixelHeight))
      Assert.Equal({"Just a moment, please...", "Click me for a tip!"}, a.PickMePhrases)
      ' PickMeText joins the phrases with " | ".
      Assert.Equal("Just a moment, please... | Click me for a tip!", a.PickMeText)

      Dim other = ActBuilder.Sample()
      other.Name = "Other"
      a.SourceFile = ActFile(other)
      Assert.Equal("Other", a.CharacterName)
      a.Reload()
      ' One Loaded from showing the form, one from setting SourceFile on the live control and one
      ' from Reload make three.
      Assert.Equal(3, Seen("Loaded"))

      Dim bad = IO.Path.GetTempFileName()
      IO.File.WriteAllText(bad, "this is plainly not a character file")
      _log.Clear()
      ' A blank path, a missing file and a plain text file each fail with their own message, in
      ' that order; the cleared log holds only these failures.
      For Each path In {" ", bad & ".missing", bad}
        a.SourceFile = path
      Next
      Assert.Equal({"Failed: Source file is blank.", "Failed: ACT file not found: " & bad & ".missing",
                    "Failed: Not an ACT container (bad magic)."}, _log)
      ' After the failed load the earlier character's name is gone.
      Assert.Equal("", a.CharacterName)
    End Using
  End Sub

  <Fact>
  Public Sub IdleLoopsAndActionsPlayNowOrQueue()
    Dim a = NewActor()
    Dim poses As New List(Of Integer)
    AddHandler a.PoseChanged, Sub(id) poses.Add(id)
    Using f = ShowForm(a)
      ' Two starts of idle action 1 show that the idle has looped once; its first poses are 0 and
      ' 1, as in the sample's idle action.
      Assert.True(PumpUntil(Function() Seen("S1") = 2))
      Assert.Equal({0, 1}, poses.Take(2))

      ' Over idle, an action plays at once; behind a running action it waits its turn.
      _log.Clear()
      ' Action 10 starts at once over idle, while 32 and the second 10 queue behind it, so right
      ' after these calls the log holds only S10.
      a.PlayAction(10)
      a.PlayAction(32)
      a.PlayAction(10)
      Assert.Equal({"S10"}, _log)
      ' The queue runs in order, each action finishing before the next starts, and idle resumes
      ' afterwards; the three actions hold poses for 1200, 200 and 1200 ms, within the 6000 ms
      ' allowed.
      Assert.True(PumpUntil(Function() Seen("S1") = 1, 6000))
      Assert.Equal({"S10", "F10", "S32", "F32", "S10", "F10", "S1"}, _log)

      a.StopPlayback()
      _log.Clear()
      ' A second with nothing logged shows that idle does not restart by itself after
      ' StopPlayback; PlayIdle then starts it at once.
      PumpUntil(Function() False, 1000)
      Assert.Empty(_log)
      a.PlayIdle()
      Assert.Equal({"S1"}, _log)
    End Using
  End Sub

  <Fact>
  Public Sub HideLeavesOnlyTheParentAndShowBringsTheActorBack()
    Dim a = NewActor()
    Using f = ShowForm(a)
      a.HideActor()
      ' Hiding plays action 31, and IsHidden is checked only once it has finished.
      Assert.True(PumpUntil(Function() Seen("F31") = 1))
      Assert.True(a.Engine.IsHidden)
      PumpUntil(Function() False, 300)
      ' No idle follows the hide in the next 300 ms.
      Assert.Equal({"S31", "F31"}, _log.Skip(_log.IndexOf("S31")))
      Using bmp = OnScreen(a)
        ' Three points spread over the control all read &H80, the colour the keyed-out check below
        ' reads where the form shows through.
        Assert.All({New Point(10, 10), New Point(96, 72), New Point(180, 130)}, Sub(p) Assert.Equal(&H80, Rgb(bmp.GetPixel(p.X, p.Y))))
      End Using

      a.ShowActor()
      ' Showing restarts idle; this is the second S1, since the first came before the hide.
      Assert.True(PumpUntil(Function() Seen("S1") = 2))
      Assert.False(a.Engine.IsHidden)
      Using bmp = Render(a)
        Assert.NotEqual(&H80, Rgb(bmp.GetPixel(96, 72)))
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub DrawsEachPoseKindAndKeysOutTheTransparencyColor()
    Dim a = NewActor()
    ' With auto-idle off no pose is played, so the control keeps showing the ImageShow pose, 0.
    a.AutoIdleEnabled = False
    Using f = ShowForm(a)
      ' Poses 0 to 4 are the red BMP, lime BMP, blue info DIB, yellow core DIB and magenta
      ' metafile that ActBuilder.Sample adds.
      Dim expected = {&HFF0000, &HFF00, &HFF, &HFFFF00, &HFF00FF}
      For pose = 0 To 4
        Using bmp = DrawnPose(a.Engine, pose)
          Assert.Equal(expected(pose), Rgb(bmp.GetPixel(20, 20)))
        End Using
      Next
      ' The layered pose puts pose 0 on the left half of the stage and pose 2 on the right.
      Using bmp = DrawnPose(a.Engine, 5)
        Assert.Equal({&HFF0000, &HFF}, {Rgb(bmp.GetPixel(5, 20)), Rgb(bmp.GetPixel(35, 20))})
      End Using

      ' With no pose played the control shows the ImageShow pose, a red BMP; keyed out, the
      ' form behind it shows through.
      Using bmp = Render(a)
        Assert.Equal(&HFF0000, Rgb(bmp.GetPixel(96, 72)))
      End Using
      ' Red now matches the shown pose, so its pixels give way to the form's &H80.
      a.TransparencyColor = Color.Red
      Using bmp = Render(a)
        Assert.Equal(&H80, Rgb(bmp.GetPixel(96, 72)))
      End Using
    End Using
  End Sub

  <Fact>
  Public Sub SoundsReachPlaySound()
    Dim a = NewActor()
    Using f = ShowForm(a)
      ' Action 10's first step is Snd(0).
      Assert.Equal(ActEngine.ActEvent.Kind.Sound, a.Engine.GetActionEvents(10)(0).Type)
      ' The sample has one sound, so id 0 plays and id 1 is rejected.
      Assert.True(a.Engine.PlaySoundById(0, False))
      Assert.False(a.Engine.PlaySoundById(1))
    End Using
  End Sub

  <Fact>
  Public Sub DraggingMovesTheControlOrTheForm()
    Dim a = NewActor()
    ' Control's mouse handlers are protected, so they are called by reflection; the arguments
    ' carry 0,0, so the move the control makes follows Cursor.Position rather than the event
    ' coordinates.
    Dim invoke = Sub(name As String)
                   GetType(Control).GetMethod(name, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).
                     Invoke(a, {New MouseEventArgs(MouseButtons.Left, 1, 0, 0, 0)})
                 End Sub
    Dim drag = Sub(dx As Integer, dy As Integer)
                 Cursor.Position = New Point(200, 200)
                 invoke("OnMouseDown")
                 Cursor.Position = New Point(200 + dx, 200 + dy)
                 invoke("OnMouseMove")
                 invoke("OnMouseUp")
               End Sub
    Using f = ShowForm(a)
      ' From the start at 20,20 a drag of 30,40 gives 50,60.
      drag(30, 40)
      Assert.Equal(New Point(50, 60), a.Location)
      ' The raw result, -50,210, is held at 0,156.
      drag(-100, 150)
      Assert.Equal(New Point(0, 156), a.Location)

      a.DragEnabled = False
      ' With dragging off the control does not move.
      drag(10, -10)
      Assert.Equal(New Point(0, 156), a.Location)

      a.DragEnabled = True
      a.DragMode = FrontierActorControl.FrontierActorControl.ActorDragMode.FreeRoamForm
      Dim formAt = f.Location
      ' In FreeRoamForm mode the same kind of drag moves the form by 15,25 and leaves the control
      ' where it was.
      drag(15, 25)
      Assert.Equal(New Point(formAt.X + 15, formAt.Y + 25), f.Location)
      Assert.Equal(New Point(0, 156), a.Location)
    End Using
  End Sub

  <Fact>
  Public Sub PropertySheetShowsHidesAndReusesTheAboutWindow()
    Dim a = NewActor()
    Using f = ShowForm(a)
      ' Showing the property sheet opens one About window owned by the form.
      a.PropertySheet.Visible = True
      Application.DoEvents()
      Dim about = Assert.Single(f.OwnedForms)
      Assert.IsType(Of FrontierActorControl.About)(about)
      Assert.True(about.Visible)
      Assert.True(a.PropertySheet.Visible)

      a.PropertySheet.Visible = False
      Assert.False(about.Visible)

      a.PropertySheet.Visible = True
      ' Closing the window hides it instead of disposing it, and the sheet then reports itself as
      ' not visible.
      about.Close()
      Application.DoEvents()
      Assert.False(about.IsDisposed)
      Assert.False(a.PropertySheet.Visible)

      a.PropertySheet.Visible = True
      ' Showing again brings back the same instance, not a new one.
      Assert.Same(about, Assert.Single(f.OwnedForms))
      Assert.True(about.Visible)
    End Using
  End Sub

  <Fact>
  Public Sub InADesignerTheImageShowPoseIsPreviewedWithoutPlayback()
    Dim a As New FrontierActorControl.FrontierActorControl With {.Location = New Point(20, 20)}
    ' The design site goes in before SourceFile, so the load happens in design mode: no engine is
    ' made, yet the red ImageShow pose is still painted.
    a.Site = New DesignSite(a)
    a.SourceFile = ActFile(ActBuilder.Sample())
    Using f = ShowForm(a)
      Assert.Null(a.Engine)
      Using bmp = Render(a)
        Assert.Equal(&HFF0000, Rgb(bmp.GetPixel(96, 72)))
      End Using
    End Using
  End Sub

  ''' <summary> A site in design mode, as a form designer gives its components. </summary>
  Private Class DesignSite
    Implements ComponentModel.ISite
    Private ReadOnly _component As ComponentModel.IComponent
    Public Sub New(c As ComponentModel.IComponent)
      _component = c
    End Sub
    Public ReadOnly Property Component As ComponentModel.IComponent Implements ComponentModel.ISite.Component
      Get
        Return _component
      End Get
    End Property
    Public ReadOnly Property Container As ComponentModel.IContainer Implements ComponentModel.ISite.Container
    ''' <summary>
    ''' Component.DesignMode reads this value, which puts the control in design mode; GetService
    ''' gives Nothing for every type.
    ''' </summary>
    Public ReadOnly Property DesignMode As Boolean = True Implements ComponentModel.ISite.DesignMode
    Public Property Name As String = "actor" Implements ComponentModel.ISite.Name
    Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
      Return Nothing
    End Function
  End Class

  <Fact>
  Public Sub PlayActionQueuesBehindActionsAndShowHidePreemptsTheQueue()
    Dim a = NewActor()
    a.AutoIdleEnabled = False
    Using f = ShowForm(a)
      ' With nothing following, a finished action no longer holds back the next one.
      a.PlayAction(31)
      ' Once 31 has finished and nothing follows, 32 starts at once instead of queuing.
      Assert.True(PumpUntil(Function() Seen("F31") = 1))
      a.PlayAction(32)
      Assert.Equal("S32", _log.Last())
      Assert.True(PumpUntil(Function() Seen("F32") = 1))

      ' A show or hide asked for during another one drops everything queued behind it.
      _log.Clear()
      ' Hide starts 31, 10 queues behind it, and Show queues too but drops the queued 10, so the
      ' log shows 31 then 32 and no 10.
      a.HideActor()
      a.PlayAction(10)
      a.ShowActor()
      Assert.True(PumpUntil(Function() Seen("F32") = 1))
      PumpUntil(Function() False, 300)
      Assert.Equal({"S31", "F31", "S32", "F32"}, _log)
    End Using
  End Sub

  <Fact>
  Public Sub ACharacterWithoutAnIdleActionStaysUpAndPlaysItsActions()
    Dim b = ActBuilder.Sample()
    ' Removing the first action takes idle action 1 out of the character.
    b.Actions.RemoveAt(0)
    Dim a = NewActor()
    a.SourceFile = ActFile(b)
    Using f = ShowForm(a)
      ' The empty idle action finishes once and is not begun again.
      Assert.Equal({"S1", "F1", "Loaded"}, _log)
      a.PlayAction(10)
      Assert.True(PumpUntil(Function() Seen("F10") = 1))
      ' After action 10 finishes, the empty idle runs once more and then stops.
      Assert.Equal({"S1", "F1", "Loaded", "S10", "F10", "S1", "F1"}, _log)
    End Using
  End Sub

End Class
