<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives the controls as a program does: on a shown Form under Xvfb, with the message loop
''' pumped by Application.DoEvents.
''' </summary>
Public Module Ui

  ''' <summary> Writes the builder's bytes to a new temporary .act file. </summary>
  Public Function ActFile(b As ActBuilder) As String
    Dim path = IO.Path.GetTempFileName()
    IO.File.WriteAllBytes(path, b.Build())
    Return path
  End Function

  Public Function ShowForm(ParamArray controls As Control()) As Form
    Dim f As New Form With {.BackColor = Color.Navy, .ClientSize = New Size(400, 300),
                            .StartPosition = FormStartPosition.Manual, .Location = New Point(10, 10)}
    f.Controls.AddRange(controls)
    f.Show()
    Application.DoEvents()
    Return f
  End Function

  ''' <summary> Pumps messages until done answers True; False after timeoutMs. </summary>
  Public Function PumpUntil(done As Func(Of Boolean), Optional timeoutMs As Integer = 3000) As Boolean
    Dim sw = Diagnostics.Stopwatch.StartNew()
    While Not done()
      If sw.ElapsedMilliseconds > timeoutMs Then Return False
      Application.DoEvents()
      Threading.Thread.Sleep(2)
    End While
    Return True
  End Function

  Public Function Render(c As Control) As Bitmap
    Dim bmp As New Bitmap(c.Width, c.Height)
    c.DrawToBitmap(bmp, New Rectangle(Point.Empty, c.Size))
    Return bmp
  End Function

  ''' <summary> What the screen shows where the control is. </summary>
  Public Function OnScreen(c As Control) As Bitmap
    Dim bmp As New Bitmap(c.Width, c.Height)
    Using g = Graphics.FromImage(bmp)
      g.CopyFromScreen(c.PointToScreen(Point.Empty), Point.Empty, c.Size)
    End Using
    Return bmp
  End Function

  ''' <summary> The engine's pose drawn over navy into a 40x40 bitmap. </summary>
  Public Function DrawnPose(e As ActEngine, pose As Integer) As Bitmap
    Dim bmp As New Bitmap(40, 40)
    Using g = Graphics.FromImage(bmp)
      g.Clear(Color.Navy)
      e.DrawPoseInto(g, pose, New Rectangle(0, 0, 40, 40))
    End Using
    Return bmp
  End Function

  Public Function Rgb(c As Color) As Integer
    Return c.ToArgb() And &HFFFFFF
  End Function

End Module
