' Wraps an ActEngine in a WinForms UserControl that loads an actor file, passes on the engine's
' events, paints the current pose and lets the user drag the control or its top-level form. At
' runtime, OnCreateControl, a SourceFile change or Reload calls TryLoadActor. TryLoadActor
' disposes any old engine, resolves the path, builds a new engine, copies the idle and
' transparency settings into it, wires its events and starts playback. Engine pose changes
' invalidate the control, and OnPaint then draws the engine's pose. In the designer no live engine
' is created; instead EnsureDesignPreview renders a cached bitmap with a throwaway engine. Mouse
' handlers attached to this control and its child controls drive dragging, and a nested proxy owns
' the About form that serves as a property sheet.
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Drawing.Design
Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.Windows.Forms.Design

''' <summary>
''' ActorControl is a UI wrapper over <see cref="ActEngine"/>
''' </summary>
<DefaultEvent("Click")>
<DefaultProperty("SourceFile")>
<ToolboxItem(True)>
<ToolboxBitmap(GetType(FrontierActorControl), "ActorControlIcon.bmp")>
Public Class FrontierActorControl : Inherits UserControl

  ''' <summary>
  ''' Drag modes for Control
  ''' </summary>
  Public Enum ActorDragMode
    ''' <summary>
    ''' Moves the control's own Location, clamped so the control stays inside its parent's client
    ''' area.
    ''' </summary>
    ContainedInParent
    ''' <summary>
    ''' Moves the top-level Form; if the top-level control is not a Form, dragging falls back to
    ''' moving the control itself.
    ''' </summary>
    FreeRoamForm
  End Enum

  ' ============================================
  ' Core engine + backing properties
  ' ============================================

  ' Core: the ACT engine
  Private _engine As ActEngine

  ' Backing fields
  Private _sourceFile As String = ""
  ''' <summary>
  ''' Controls both the load in OnCreateControl and the immediate reload when SourceFile changes at
  ''' runtime; with it off, only Reload loads.
  ''' </summary>
  Private _autoStart As Boolean = True
  ''' <summary>
  ''' Copied into each new engine before Load and passed to StartAutoPlayback.
  ''' </summary>
  Private _autoIdle As Boolean = True
  ''' <summary>
  ''' Because this starts True, the constructor sets BackColor to Transparent.
  ''' </summary>
  Private _transparentBackground As Boolean = True

  ' Drag configuration + state
  Private _dragEnabled As Boolean = True
  Private _dragMode As ActorDragMode = ActorDragMode.ContainedInParent
  Private _dragging As Boolean = False
  ''' <summary>
  ''' Screen position of the mouse at MouseDown; each move computes the origin plus the total mouse
  ''' delta from here, so no error builds up over many moves.
  ''' </summary>
  Private _dragStartScreen As Point
  ''' <summary>
  ''' Control location at MouseDown, used in ContainedInParent mode.
  ''' </summary>
  Private _dragOriginControl As Point
  ''' <summary>
  ''' Form location at MouseDown, used in FreeRoamForm mode.
  ''' </summary>
  Private _dragOriginForm As Point

  ' Designer preview cache (render actual pose while in design mode)
  Private _designPreviewBmp As Bitmap = Nothing
  ''' <summary>
  ''' Combines resolved path, file length, last write ticks and size, e.g.
  ''' "path|4096|&lt;ticks&gt;|192x144"; any difference forces a re-render.
  ''' </summary>
  Private _designPreviewKey As String = ""
  ''' <summary>
  ''' Cleared on its own when a setting that is not part of the key changes (transparency,
  ''' SourceFile), so the next paint rebuilds even if the key matches.
  ''' </summary>
  Private _designPreviewValid As Boolean = False

  ' ============================================
  ' Public lifecycle
  ' ============================================

  Public Sub New()
    MyBase.New()
    InitializeComponent()

    ' Render at native bitmap sizes; avoid implicit DPI scaling that can cause seams/blur.
    Me.SetStyle(
        ControlStyles.UserPaint Or
        ControlStyles.ResizeRedraw Or
        ControlStyles.SupportsTransparentBackColor Or
        ControlStyles.AllPaintingInWmPaint Or
        ControlStyles.OptimizedDoubleBuffer, True)

    ' Applies the style bits just set to the control's window so they take effect now.
    Me.UpdateStyles()

    ' Site is not yet assigned inside the constructor, so IsInDesigner can detect the designer
    ' here only through LicenseManager.
    If (Not IsInDesigner()) Then
      ' Reasonable default size for ACT sprites at runtime.
      ' In the designer, preserve whatever size the developer actually chose.
      Me.Size = New Size(192, 144)
    End If

    ' Default to parent-background simulation if requested
    If _transparentBackground Then
      ' Assigning Color.Transparent works only because SupportsTransparentBackColor was enabled
      ' above; without it WinForms rejects the value.
      Me.BackColor = Color.Transparent
    End If

    'Stash props for actor design and such
    _propertySheet.Attach(Me)
    ' Runs after InitializeComponent so that child controls it created already exist and receive
    ' the drag handlers.
    HookDragForwarding()
  End Sub

  ''' <summary>
  ''' Nothing until a load succeeds, and again after a failed load or disposal; each reload replaces
  ''' the instance, so callers should not cache it.
  ''' </summary>
  <Browsable(False)>
  Public ReadOnly Property Engine As ActEngine
    Get
      Return _engine
    End Get
  End Property

  ' ============================================
  ' Control behavior / load properties
  ' ============================================

  ''' <summary>
  ''' Path to the .ACT file to load. Can be absolute or relative to the application folder.
  ''' </summary>
  <Category("Actor")>
  <Description("Path to the .ACT file to load. Can be absolute or relative to the application folder.")>
  <Editor(GetType(FileNameEditor), GetType(UITypeEditor))>
  <RefreshProperties(RefreshProperties.All)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Visible)>
  Public Property SourceFile As String
    Get
      Return _sourceFile
    End Get
    Set(value As String)
      ' Null becomes empty so the comparison below and the blank-path check in TryLoadActor see
      ' one value.
      If value Is Nothing Then value = ""
      ' Case-insensitive, so changing "a.act" to "A.ACT" counts as no change and triggers no
      ' reload or repaint.
      If String.Equals(_sourceFile, value, StringComparison.OrdinalIgnoreCase) Then Exit Property
      ' At runtime the new path loads immediately only when the handle exists and AutoStart is on;
      ' otherwise OnCreateControl picks it up later, or only Reload does if AutoStart is off.
      _sourceFile = value

      ' Drop any cached design preview
      If IsInDesigner() Then
        ' The preview is rebuilt lazily by the next OnPaint through EnsureDesignPreview.
        InvalidateDesignPreview()

        ' Tell the designer the property actually changed so the Properties Window refreshes
        Me.Invalidate()
        ' Forces the invalidated area to paint synchronously instead of waiting for the message
        ' queue.
        Me.Update()

        Dim changeService = TryCast(Me.GetService(GetType(IComponentChangeService)), IComponentChangeService)
        If changeService IsNot Nothing Then
          ' Reports the change to the designer so the form is marked modified and the new value is
          ' serialized; the old value is passed as Nothing.
          changeService.OnComponentChanged(Me, TypeDescriptor.GetProperties(Me)("SourceFile"), Nothing, value)
        End If

        ' Design-time property clicks can still end up invalidating only this control
        If (Me.Parent IsNot Nothing) Then Me.Parent.Invalidate(True)
      Else
        ' NOTE -- Do not call invalidate here as control may not be fully materialized.
        If Me.IsHandleCreated AndAlso _autoStart AndAlso Not IsInDesigner() Then TryLoadActor()
      End If
    End Set
  End Property

  ''' <summary>
  ''' Automatically loads/starts when the control is created/loaded.
  ''' </summary>
  <Category("Actor")>
  <Description("Automatically loads/starts when the control is created/loaded.")>
  <DefaultValue(True)>
  Public Property AutoStart As Boolean
    Get
      Return _autoStart
    End Get
    Set(value As Boolean)
      ' Affects only later loads; an engine that is already running is not started or stopped.
      _autoStart = value
    End Set
  End Property

  ''' <summary>
  ''' If enabled, the engine will loop the idle action when finished.
  ''' </summary>
  <Category("Actor")>
  <Description("If enabled, the engine will loop the idle action when finished.")>
  <DefaultValue(True)>
  Public Property AutoIdleEnabled As Boolean
    Get
      Return _autoIdle
    End Get
    Set(value As Boolean)
      _autoIdle = value
      ' Pushed to a live engine at once, and reapplied on every load.
      If _engine IsNot Nothing Then _engine.AutoIdleEnabled = value
    End Set
  End Property

  ''' <summary>
  ''' If True, the control paints its parent behind it to simulate transparency (useful over images).
  ''' </summary>
  <Category("Appearance")>
  <Description("If True, the control paints its parent behind it to simulate transparency (useful over images).")>
  <DefaultValue(True)>
  Public Property TransparentBackground As Boolean
    Get
      Return _transparentBackground
    End Get
    Set(value As Boolean)
      _transparentBackground = value
      ' Turning this off leaves BackColor as it is, and OnPaintBackground then falls back to base
      ' painting.
      If value Then Me.BackColor = Color.Transparent
      Me.Invalidate()
    End Set
  End Property

  ' ============================================
  ' Dragging behavior
  ' ============================================

  ''' <summary>
  ''' Enable dragging at runtime.
  ''' </summary>
  <Category("Actor")>
  <Description("Enable dragging at runtime.")>
  <DefaultValue(True)>
  Public Property DragEnabled As Boolean
    Get
      Return _dragEnabled
    End Get
    Set(value As Boolean)
      _dragEnabled = value
      If Not value Then
        _dragging = False
        ' Releasing capture ends any drag in progress; OnMouseCaptureChanged clears the drag flag
        ' as well.
        Capture = False
      End If
    End Set
  End Property

  ''' <summary>
  ''' Drag behavior. ContainedInParent drags the control within its parent; FreeRoamForm drags the top-level form (you do this yourself!
  ''' </summary>
  <Category("Actor")>
  <Description("Drag behavior. ContainedInParent drags the control within its parent; FreeRoamForm drags the top-level form (you do this yourself!")>
  <DefaultValue(GetType(ActorDragMode), "ContainedInParent")>
  Public Property DragMode As ActorDragMode
    Get
      Return _dragMode
    End Get
    Set(value As ActorDragMode)
      _dragMode = value
    End Set
  End Property

  ' ============================================
  ' Engine callback events
  ' ============================================

  Public Event PoseChanged(poseId As Integer)
  ''' <summary>
  ''' Like PoseChanged, these are raised on whatever thread the engine fires on; only the repaint
  ''' after a pose change is marshalled, so UI-touching subscribers must marshal themselves.
  ''' </summary>
  Public Event ActionStarted(actionId As Integer)
  Public Event ActionFinished(actionId As Integer)
  ''' <summary>
  ''' Fired when ACT file is completely loaded.
  ''' </summary>
  Public Event ActorLoaded()
  ''' <summary>
  ''' Fired when there is a load problem.
  ''' </summary>
  ''' <param name="message"></param>
  Public Event ActorLoadFailed(message As String)

  ' ============================================
  ' Lifecycle / loading helpers
  ' ============================================

  Protected Overrides Sub OnCreateControl()
    MyBase.OnCreateControl()
    ' Runs once when the control is first created; the load happens only at runtime and only with
    ' AutoStart on.
    If _autoStart AndAlso Not IsInDesigner() Then TryLoadActor()
  End Sub

  Private Sub FrontierActorControl_Disposed(sender As Object, e As EventArgs) Handles Me.Disposed
    ' Engine first, then preview bitmap; both helpers tolerate being called when nothing is
    ' allocated.
    CleanupEngine()
    CleanupDesignPreview()
  End Sub

  Private Sub CleanupEngine()
    Try
      If _engine IsNot Nothing Then
        ' Handlers are detached before Dispose so the engine no longer holds references back into
        ' this control.
        RemoveHandler _engine.PoseChanged, AddressOf Engine_PoseChanged
        RemoveHandler _engine.ActionStarted, AddressOf Engine_ActionStarted
        RemoveHandler _engine.ActionFinished, AddressOf Engine_ActionFinished
        _engine.Dispose()
        _engine = Nothing
      End If
    Catch
      ' Swallow cleanup on shutdown.
    End Try
  End Sub

  Private Sub CleanupDesignPreview()
    Try
      If _designPreviewBmp IsNot Nothing Then
        _designPreviewBmp.Dispose()
        _designPreviewBmp = Nothing
      End If
    Catch
    End Try
    ' Key and flag are reset even if disposing the bitmap threw.
    _designPreviewKey = ""
    _designPreviewValid = False
  End Sub

  Private Sub InvalidateDesignPreview()
    ' Keeps the bitmap and key and clears only the flag, so EnsureDesignPreview rebuilds on the
    ' next paint even when the key still matches.
    _designPreviewValid = False
  End Sub

  Public Sub Reload()
    ' Does nothing in the designer; at runtime it loads regardless of AutoStart.
    If IsInDesigner() Then Exit Sub
    TryLoadActor()
  End Sub

  Public Sub PlayAction(actionId As Integer)
    ' Silently does nothing until a load has succeeded; the same guard applies to StopPlayback and
    ' PlayIdle.
    If _engine Is Nothing Then Exit Sub
    _engine.PlayAction(actionId, True)
  End Sub

  Public Sub StopPlayback()
    If _engine Is Nothing Then Exit Sub
    _engine.StopAutoPlayback()
    ' Repaints so the control reflects the engine's state after playback stops.
    Me.Invalidate()
  End Sub

  Public Sub PlayIdle()
    If _engine Is Nothing Then Exit Sub
    _engine.PlayIdle()
  End Sub

  Public Sub ShowActor()
    ' Fixed action ids passed through PlayAction, so these also do nothing before a load.
    PlayAction(32)
  End Sub

  Public Sub HideActor()
    PlayAction(31)
  End Sub

  Private Sub TryLoadActor()
    ' Keeps a live engine from ever being built in the designer, whichever caller arrives here.
    If IsInDesigner() Then Exit Sub

    ' The old engine is disposed first, so a failed load leaves no engine and OnPaint shows the
    ' placeholder rather than the previous actor.
    CleanupEngine()

    ' A whitespace-only path counts as blank and is reported without touching the file system.
    If String.IsNullOrWhiteSpace(_sourceFile) Then
      RaiseEvent ActorLoadFailed("Source file is blank.")
      Me.Invalidate()
      Exit Sub
    End If

    ' A relative path such as "actors\x.act" is joined to the application base directory; a rooted
    ' path is used as given.
    Dim path = ResolvePath(_sourceFile)
    If Not System.IO.File.Exists(path) Then
      RaiseEvent ActorLoadFailed("ACT file not found: " & path)
      Me.Invalidate()
      Exit Sub
    End If

    Try
      ' Order matters: AutoIdle is set before Load, transparency after Load, and handlers after
      ' Load but before StartAutoPlayback, so the first pose change during playback is relayed.
      _engine = New ActEngine
      _engine.AutoIdleEnabled = _autoIdle
      _engine.Load(path)
      _engine.TransparencyColor = _transparencyColor
      _engine.TransparencyTolerance = _transparencyTolerance

      AddHandler _engine.PoseChanged, AddressOf Engine_PoseChanged
      AddHandler _engine.ActionStarted, AddressOf Engine_ActionStarted
      AddHandler _engine.ActionFinished, AddressOf Engine_ActionFinished

      _engine.StartAutoPlayback(_autoIdle)

      RaiseEvent ActorLoaded()
      Me.Invalidate()
    Catch ex As Exception
      ' Any exception from construction, Load or start disposes the partly built engine and
      ' reports only its message.
      CleanupEngine()
      RaiseEvent ActorLoadFailed(ex.Message)
      Me.Invalidate()
    End Try
  End Sub

  Private Shared Function ResolvePath(inputPath As String) As String
    ' Trims first, so "  " returns empty and a leading space does not spoil the rooted check.
    Dim p = inputPath.Trim()
    If p.Length = 0 Then Return p

    If System.IO.Path.IsPathRooted(p) Then
      Return p
    End If

    ' Relative to the application's base directory, not the current working directory.
    Return System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, p)
  End Function

  Private Function IsInDesigner() As Boolean
    ' LicenseManager covers construction time, before a Site exists; unlike IsInDesignMode, the
    ' Site check looks only at this control and not at its parents.
    If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True
    If Site IsNot Nothing AndAlso Site.DesignMode Then Return True
    Return False
  End Function

  ''' <summary>
  ''' Renders the current pose into designer-time bitmap so it reflects in the Designer.
  ''' </summary>
  Private Sub EnsureDesignPreview()
    If Not IsInDesigner() Then Exit Sub

    ' With no source file, or a file that does not exist, the cached preview is dropped so OnPaint
    ' draws the placeholder.
    If String.IsNullOrEmpty(_sourceFile) Then
      CleanupDesignPreview()
      Exit Sub
    End If

    Dim path As String = ResolvePath(_sourceFile)
    If Not System.IO.File.Exists(path) Then
      CleanupDesignPreview()
      Exit Sub
    End If

    ' Include the file stamp and dimensions in the cache key so we regenerate when the
    ' file or the control size changes.
    Dim fi As New IO.FileInfo(path)
    ' File length and write time make an edited file re-render; width and height make a resize
    ' re-render.
    Dim key As String = path & "|" & fi.Length.ToString() & "|" & fi.LastWriteTimeUtc.Ticks.ToString() & "|" &
        Me.Width.ToString() & "x" & Me.Height.ToString()

    ' A cache hit needs all three: the valid flag, an equal key and an existing bitmap.
    If _designPreviewValid AndAlso String.Equals(_designPreviewKey, key, StringComparison.Ordinal) AndAlso _designPreviewBmp IsNot Nothing Then
      Exit Sub
    End If

    ' If rendering fails, the catch clears the key again, so every later paint retries the load
    ' until it succeeds.
    CleanupDesignPreview()
    _designPreviewKey = key
    Try
      ' The temporary engine gets no handlers and no playback and is disposed at the end of the
      ' Using block; only the bitmap survives.
      Using temp As New ActEngine
        temp.Load(path)
        temp.TransparencyColor = _transparencyColor
        temp.TransparencyTolerance = _transparencyTolerance

        Dim pose = temp.ImageShow
        ' A negative starting pose is clamped to 0 so DrawPoseInto gets a usable index.
        If pose < 0 Then pose = 0

        ' Clamped to at least 1 because a Bitmap cannot have a zero width or height, which happens
        ' for a collapsed control.
        Dim w = Math.Max(1, Me.ClientRectangle.Width)
        Dim h = Math.Max(1, Me.ClientRectangle.Height)

        ' 32bpp ARGB cleared to transparent, so areas the pose leaves untouched show the parent
        ' background painted in OnPaintBackground.
        Dim bmp As New Bitmap(w, h, Imaging.PixelFormat.Format32bppArgb)
        Using g As Graphics = Graphics.FromImage(bmp)
          g.Clear(Color.Transparent)
          temp.DrawPoseInto(g, pose, New Rectangle(0, 0, w, h))
        End Using

        ' The control now owns the bitmap; CleanupDesignPreview disposes it.
        _designPreviewBmp = bmp
        _designPreviewValid = True
      End Using
    Catch
      CleanupDesignPreview()
    End Try

  End Sub

  ' ============================================
  ' Engine event handlers
  ' ============================================

  Private Sub Engine_PoseChanged(poseId As Integer)
    RaiseEvent PoseChanged(poseId)
    ' InvokeRequired is only reliable once a handle exists; without one, Invalidate is called
    ' directly. BeginInvoke queues the repaint without blocking the engine's thread.
    If Me.IsHandleCreated AndAlso Me.InvokeRequired Then
      Me.BeginInvoke(CType(Sub() Me.Invalidate(), MethodInvoker))
    Else
      Me.Invalidate()
    End If
  End Sub

  Private Sub Engine_ActionStarted(actionId As Integer)
    RaiseEvent ActionStarted(actionId)
  End Sub

  Private Sub Engine_ActionFinished(actionId As Integer)
    RaiseEvent ActionFinished(actionId)
    ' A finished hide action leaves the actor hidden, so its last pose is painted over now.
    Me.Invalidate()
  End Sub

  ' ============================================
  ' Background + painting
  ' ============================================

  Protected Overrides Sub OnPaintBackground(pevent As PaintEventArgs)
    ' Simulate transparency by painting the parent's background/image behind this control
    If _transparentBackground AndAlso Me.Parent IsNot Nothing Then
      ' Saves the graphics state so the translation below does not leak into this control's own
      ' painting.
      Dim state = pevent.Graphics.Save()
      Try
        ' Shifts drawing by the control's offset: with the control at (50,30), the parent's point
        ' (50,30) lands at this control's (0,0).
        pevent.Graphics.TranslateTransform(-Me.Left, -Me.Top)
        Dim pea As New PaintEventArgs(pevent.Graphics, Me.Parent.ClientRectangle)
        InvokePaintBackground(Me.Parent, pea)
        ' Only the parent's background and its Paint output appear; sibling controls overlapped by
        ' this one are not drawn.
        InvokePaint(Me.Parent, pea)
      Finally
        pevent.Graphics.Restore(state)
      End Try
    Else
      ' Without simulated transparency, the standard BackColor fill is used.
      MyBase.OnPaintBackground(pevent)
    End If
  End Sub

  Protected Overrides Sub OnPaint(e As PaintEventArgs)
    MyBase.OnPaint(e)

    ' A hidden actor draws nothing beyond the background, so the parent shows through.
    If _engine IsNot Nothing AndAlso _engine.IsHidden Then Exit Sub

    ' With no engine, the designer shows the cached preview when it has one; otherwise, including
    ' a failed or pending runtime load, a grey "ACT" placeholder is drawn.
    If (_engine Is Nothing) Then
      If IsInDesigner() Then
        EnsureDesignPreview()
        If _designPreviewBmp IsNot Nothing Then
          e.Graphics.DrawImageUnscaled(_designPreviewBmp, 0, 0)
          Return
        End If
      End If

      ' Alpha 60 of 255 keeps the placeholder mostly see-through.
      Using b As New SolidBrush(Color.FromArgb(60, Color.Gray))
        e.Graphics.FillRectangle(b, Me.ClientRectangle)
      End Using
      Using p As New Pen(Color.Gray)
        ' Width-1 and Height-1 keep the right and bottom edges of the border inside the client
        ' area.
        e.Graphics.DrawRectangle(p, 0, 0, Me.Width - 1, Me.Height - 1)
      End Using
      TextRenderer.DrawText(e.Graphics, "ACT", Me.Font, Me.ClientRectangle,
                            Color.Black,
                            TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter)
      Exit Sub
    End If

    Dim poseToDraw = _engine.CurrentPoseId
    ' A negative current pose (none yet) falls back to the engine's ImageShow pose, the same start
    ' pose the designer preview uses.
    If poseToDraw < 0 Then poseToDraw = _engine.ImageShow
    ' Drawn into the whole client rectangle, the same target the designer preview renders into.
    _engine.DrawPoseInto(e.Graphics, poseToDraw, Me.ClientRectangle)
  End Sub

  ' ============================================
  ' Drag forwarding (entire surface of user control)
  ' ============================================

  Private Sub HookDragForwarding()
    HookDragForwardingRecursive(Me)
    ' ControlAdded is watched only on this control, so controls later added inside a child are not
    ' hooked.
    AddHandler Me.ControlAdded, AddressOf FrontierActorControl_ControlAdded
  End Sub

  Private Sub FrontierActorControl_ControlAdded(sender As Object, e As System.Windows.Forms.ControlEventArgs)
    HookDragForwardingRecursive(e.Control)
  End Sub

  Private Sub HookDragForwardingRecursive(root As Control)
    If root Is Nothing Then Exit Sub
    ' Every surface shares these handlers and the sender is ignored; positions come from
    ' screen-space MousePosition, so it does not matter which surface raised the event.
    AddHandler root.MouseDown, AddressOf AnySurface_MouseDown
    AddHandler root.MouseMove, AddressOf AnySurface_MouseMove
    AddHandler root.MouseUp, AddressOf AnySurface_MouseUp
    For Each child As Control In root.Controls
      HookDragForwardingRecursive(child)
    Next
  End Sub

  Private Sub AnySurface_MouseDown(sender As Object, e As MouseEventArgs)
    If Not _dragEnabled Then Exit Sub
    If IsInDesigner() Then Exit Sub
    If e.Button <> MouseButtons.Left Then Exit Sub

    _dragging = True
    ' Screen coordinates, which stay valid even when a FreeRoamForm drag moves the window under
    ' the pointer.
    _dragStartScreen = MousePosition
    Dim form = TryCast(Me.TopLevelControl, Form)
    If _dragMode = ActorDragMode.FreeRoamForm AndAlso form IsNot Nothing Then
      _dragOriginForm = form.Location
    Else
      _dragOriginControl = Me.Location
    End If
    ' Capturing on this control keeps move events arriving here even when the press began over a
    ' child or the pointer leaves the control.
    Me.Capture = True
  End Sub

  Private Sub AnySurface_MouseMove(sender As Object, e As MouseEventArgs)
    If Not _dragEnabled OrElse Not _dragging Then Exit Sub
    If IsInDesigner() Then Exit Sub

    Dim cur = MousePosition
    ' Example: start (100,100), now (130,90) and origin (10,20) give dx=30, dy=-10 and a new
    ' location of (40,10).
    Dim dx = cur.X - _dragStartScreen.X
    Dim dy = cur.Y - _dragStartScreen.Y

    Dim form = TryCast(Me.TopLevelControl, Form)
    If _dragMode = ActorDragMode.FreeRoamForm AndAlso form IsNot Nothing Then
      form.Location = New Point(_dragOriginForm.X + dx, _dragOriginForm.Y + dy)
    Else
      Dim np = New Point(_dragOriginControl.X + dx, _dragOriginControl.Y + dy)
      If Me.Parent IsNot Nothing Then
        ' Example: parent 300 wide and control 192 give maxX=108, so X=150 becomes 108 and X=-5
        ' becomes 0; a parent smaller than the control pins it to 0.
        Dim maxX = Me.Parent.ClientSize.Width - Me.Width
        Dim maxY = Me.Parent.ClientSize.Height - Me.Height
        If maxX < 0 Then maxX = 0
        If maxY < 0 Then maxY = 0
        np.X = Math.Max(0, Math.Min(maxX, np.X))
        np.Y = Math.Max(0, Math.Min(maxY, np.Y))
      End If
      Me.Location = np
    End If
  End Sub

  Private Sub AnySurface_MouseUp(sender As Object, e As MouseEventArgs)
    ' Only a left-button release ends the drag, matching the left-button check in MouseDown.
    If e.Button <> MouseButtons.Left Then Exit Sub
    _dragging = False
    Me.Capture = False
  End Sub

  Protected Overrides Sub OnMouseCaptureChanged(e As EventArgs)
    MyBase.OnMouseCaptureChanged(e)
    ' Losing capture, whether taken by another window or released in code, ends the drag so later
    ' moves do nothing.
    If Not Me.Capture Then _dragging = False
  End Sub

  ' ============================================
  ' Transparency color-key forwarding
  ' ============================================

  Private _transparencyColor As Color = Color.Empty

  ''' <summary>
  ''' Optional color-key transparency applied to rendered frames (e.g., Magenta). Set to Empty to disable.
  ''' </summary>
  <Category("Appearance")>
  <Description("Optional color-key transparency applied to rendered frames (e.g., Magenta). Set to Empty to disable.")>
  Public Property TransparencyColor As Color
    Get
      Return _transparencyColor
    End Get
    Set(value As Color)
      _transparencyColor = value
      If _engine IsNot Nothing Then
        ' The engine's render cache is invalidated because cached frames depend on the key color.
        _engine.TransparencyColor = value
        _engine.InvalidateRenderCache()
      End If
      ' The color is not part of the preview key, so the preview is marked stale explicitly.
      InvalidateDesignPreview()
      Me.Invalidate()
    End Set
  End Property

  ''' <summary>
  ''' Byte range 0-255; 0 means only the exact key color matches.
  ''' </summary>
  Private _transparencyTolerance As Byte = 0

  ''' <summary>
  ''' Tolerance for color-key matching (0 = exact match). Useful if WMF rendering dithers slightly.
  ''' </summary>
  <Category("Appearance")>
  <Description("Tolerance for color-key matching (0 = exact match). Useful if WMF rendering dithers slightly.")>
  <DefaultValue(CByte(0))>
  Public Property TransparencyTolerance As Byte
    Get
      Return _transparencyTolerance
    End Get
    Set(value As Byte)
      _transparencyTolerance = value
      If _engine IsNot Nothing Then
        ' Same forwarding as TransparencyColor: live engine, its render cache and the designer
        ' preview are all refreshed.
        _engine.TransparencyTolerance = value
        _engine.InvalidateRenderCache()
      End If
      InvalidateDesignPreview()
      Me.Invalidate()
    End Set
  End Property

  ' ============================================
  ' Metadata surfaces
  ' ============================================

  ''' <summary>
  ''' Character name parsed from the ACT container header.
  ''' </summary>
  <Category("Actor")>
  <Description("Character name parsed from the ACT container header.")>
  <Browsable(True)>
  Public ReadOnly Property CharacterName As String
    Get
      ' Without an engine these metadata getters return neutral defaults: empty strings, 0 counts,
      ' -1 for PickMePhraseId and an empty array for the phrases.
      If _engine Is Nothing Then Return ""
      Return _engine.CharacterName
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property CharacterDescription As String
    Get
      If _engine Is Nothing Then Return ""
      Return _engine.CharacterDescription
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property CharacterVersion As String
    Get
      If _engine Is Nothing Then Return ""
      Return _engine.CharacterVersion
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property CharacterAnimationCount As Integer
    Get
      If _engine Is Nothing Then Return 0
      Return _engine.CharacterAnimationCount
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PixelWidth As Integer
    Get
      If _engine Is Nothing Then Return 0
      Return _engine.PixelWidth
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PixelHeight As Integer
    Get
      If _engine Is Nothing Then Return 0
      Return _engine.PixelHeight
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PickMePhraseId As Integer
    Get
      If _engine Is Nothing Then Return -1
      Return _engine.PickMePhraseId
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PickMePhrases As String()
    Get
      If _engine Is Nothing Then Return New String() {}
      Return _engine.PickMePhrases
    End Get
  End Property

  <Browsable(False)>
  <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
  Public ReadOnly Property PickMeText As String
    Get
      If _engine Is Nothing Then Return ""
      Dim phrases = _engine.PickMePhrases
      If phrases Is Nothing OrElse phrases.Length = 0 Then Return ""
      ' Example: {"Hi","Pick me"} becomes "Hi | Pick me"; a missing or empty array yields "".
      Return String.Join(" | ", phrases)
    End Get
  End Property

  ' ============================================
  ' Property sheet glue
  ' ============================================

  Private ReadOnly _propertySheet As New PropertySheetProxy()
  Public ReadOnly Property PropertySheet As PropertySheetProxy
    Get
      ' The same proxy instance for the control's whole life; it was attached to this control in
      ' the constructor.
      Return _propertySheet
    End Get
  End Property

  ''' <summary>
  ''' Sets property sheet show on this control.
  ''' </summary>
  Friend Sub ShowPropertySheet()
    ' Never shown at design time; this check also walks parent controls.
    If IsInDesignMode() Then
      Return
    End If
    If InvokeRequired Then
      ' Re-enters itself on the UI thread, because the form must be created and shown there.
      BeginInvoke(New MethodInvoker(AddressOf ShowPropertySheet))
    Else
      _propertySheet.EnsureFormCreated()

      ' Pass the actor control's parent form as the owner window.
      _propertySheet.AboutFormRef.Show(FindForm())

      ' Brings the form forward when it was already visible behind other windows.
      _propertySheet.AboutFormRef.BringToFront()
    End If
  End Sub

  ''' <summary>
  ''' Sets property sheet hide on this control.
  ''' </summary>
  Friend Sub HidePropertySheet()
    If InvokeRequired Then
      BeginInvoke(New MethodInvoker(AddressOf HidePropertySheet))
    Else
      ' Hiding never creates the form; if none exists or it was disposed, this does nothing.
      If _propertySheet.AboutFormRef IsNot Nothing AndAlso Not _propertySheet.AboutFormRef.IsDisposed Then
        _propertySheet.AboutFormRef.Hide()
      End If
    End If
  End Sub

  ''' <summary>
  ''' Returns TRUE if we are in design mode.
  ''' </summary>
  Friend Function IsInDesignMode() As Boolean
    'Handle designer/runtime mode detection.
    If LicenseManager.UsageMode = LicenseUsageMode.Designtime Then Return True

    'Walk up in case we live inside a hosting control.
    Dim cur As Control = Me
    ' Walks up the Parent chain so a control nested in a sited container counts as design mode
    ' even when its own Site is Nothing.
    Do While cur IsNot Nothing
      If cur.Site IsNot Nothing AndAlso cur.Site.DesignMode Then Return True
      cur = cur.Parent
    Loop

    Return False
  End Function

  ''' <summary>
  ''' Simple proxy class used for custom PropertySheet.
  ''' </summary>
  Public NotInheritable Class PropertySheetProxy
    ''' <summary>
    ''' Set by Attach from the control's constructor; until then the Visible setter does nothing.
    ''' </summary>
    Private _owner As FrontierActorControl
    Friend Sub Attach(owner As FrontierActorControl)
      _owner = owner
    End Sub

    Friend Property AboutFormRef As About = Nothing

    ''' <summary>
    ''' Determines if the PropertySheet is visible or hidden (True/False).
    ''' </summary>
    Public Property Visible As Boolean
      Get
        ' False when the form was never created, has been disposed or is hidden.
        Return (AboutFormRef IsNot Nothing) AndAlso (Not AboutFormRef.IsDisposed) AndAlso AboutFormRef.Visible
      End Get
      Set(value As Boolean)
        If _owner Is Nothing Then Exit Property
        If value Then
          _owner.ShowPropertySheet()
        Else
          _owner.HidePropertySheet()
        End If
      End Set
    End Property
    ''' <summary>
    ''' Assures the actor property form is instantiated one time only.
    ''' </summary>
    Friend Sub EnsureFormCreated()
      ' A new About form is built only when none exists or the previous one was disposed.
      If AboutFormRef Is Nothing OrElse AboutFormRef.IsDisposed Then
        AboutFormRef = New About
        ' A user close is cancelled and turned into a hide, so the same instance is reused; other
        ' close reasons let the form close and dispose, and the next show builds a new one.
        AddHandler AboutFormRef.FormClosing, Sub(s, e2)
                                               If e2.CloseReason = CloseReason.UserClosing Then
                                                 e2.Cancel = True
                                                 AboutFormRef.Hide()
                                               End If
                                             End Sub
      End If
    End Sub
  End Class

End Class
