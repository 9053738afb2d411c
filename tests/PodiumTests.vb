''' <summary>
''' Checks the podium control's painting, the placement of its EXIT button as the podium is resized,
''' its click events and the button's own drawing. Each test puts a new FrontierPodiumControl on a
''' shown form and compares pixels of rendered bitmaps as RGB numbers.
''' </summary>
Public Class PodiumTests

  <Fact>
  Public Sub PodiumDrawsAndLaysOutTheExitButton()
    Dim p As New FrontierPodiumControl.FrontierPodiumControl()
    Using f = ShowForm(p)
      Dim b = p.ExitButton
      Assert.Equal(New Rectangle(72, 8, 63, 18), b.Bounds)
      Using bmp = Render(p)
        Assert.Equal(&H5A0016, Rgb(bmp.GetPixel(20, 3)))   ' darker upper band
        Assert.Equal(&H800020, Rgb(bmp.GetPixel(20, 20)))  ' dark base
        Assert.Equal(0, Rgb(bmp.GetPixel(0, 20)))          ' black frame
        Assert.Equal(&HC64D66, Rgb(bmp.GetPixel(2, 20)))   ' pink bevel over the base
      End Using

      ' Resizing re-lays the button from the ratios, clamped to the min and max sizes.
      p.Size = New Size(800, 200)
      ' At 800 by 200 the button sits at 560,120, which is 70% across and 60% down.
      Assert.Equal(New Rectangle(560, 120, 160, 44), b.Bounds)
      p.Size = New Size(80, 24)
      ' At 80 by 24 the button keeps its smallest size, 44 by 16.
      Assert.Equal(New Size(44, 16), b.Size)
      Assert.Equal(New Point(28, 4), b.Location)

      p.LockHeightToRatio = True
      p.Width = 300
      ' A width of 300 gives 66, a ratio of 0.22; at 1000 that ratio would give 220, so the height
      ' stops at 90.
      Assert.Equal(66, p.Height)
      p.Width = 1000
      Assert.Equal(90, p.Height)
    End Using
  End Sub

  <Fact>
  Public Sub ExitRaisesExitClickedThenClickUnlessDisabled()
    Dim p As New FrontierPodiumControl.FrontierPodiumControl()
    Dim log As New List(Of String)
    AddHandler p.ExitClicked, Sub(s, e) log.Add("ExitClicked")
    AddHandler p.Click, Sub(s, e) log.Add("Click")
    Using f = ShowForm(p)
      p.ExitButton.PerformClick()
      p.PerformExitClick()
      ' Both the button's own click and PerformExitClick raise ExitClicked and then Click.
      Assert.Equal({"ExitClicked", "Click", "ExitClicked", "Click"}, log)

      p.Enabled = False
      p.PerformExitClick()
      ' A disabled podium raises neither event.
      Assert.Equal(4, log.Count)

      p.ExitText = "QUIT"
      Assert.Equal("QUIT", p.ExitButton.Text)
    End Using
  End Sub

  <Fact>
  Public Sub ExitButtonDrawsItsOwnStyle()
    Dim p As New FrontierPodiumControl.FrontierPodiumControl()
    Using f = ShowForm(p)
      Dim b = p.ExitButton
      b.Focus()
      Application.DoEvents()
      Using bmp = Render(b)
        ' Row 9 crosses the middle of the button, so x 0, 1 and 4 read border, outline and face,
        ' and the text colour &HFF00 appears somewhere along it.
        Assert.Equal(&H66CC, Rgb(bmp.GetPixel(0, 9)))      ' BorderColor border
        Assert.Equal(&HFFFF, Rgb(bmp.GetPixel(1, 9)))      ' CyanOutlineColor outline
        Assert.Equal(0, Rgb(bmp.GetPixel(4, 9)))           ' FaceColor face
        Assert.Contains(Enumerable.Range(0, b.Width).Select(Function(x) Rgb(bmp.GetPixel(x, 9))), Function(c) c = &HFF00)
        Dim focused = Enumerable.Range(3, 10).Select(Function(x) Rgb(bmp.GetPixel(x, 3))).ToArray()

        b.DrawFocus = False
        Using plain = Render(b)
          Assert.NotEqual(focused, Enumerable.Range(3, 10).Select(Function(x) Rgb(plain.GetPixel(x, 3))).ToArray())
          ' Without DrawFocus, row 3 from x 3 is plain face.
          Assert.All(Enumerable.Range(3, 10), Sub(x) Assert.Equal(0, Rgb(plain.GetPixel(x, 3))))
        End Using
      End Using
    End Using
  End Sub

End Class
