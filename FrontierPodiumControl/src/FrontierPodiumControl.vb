Imports System.Drawing.Drawing2D

''' <summary>
''' Frontier podium with a dark base and bottom-right EXIT button.
''' Owns a FrontierBobExitButton and forwards ExitText as a property.
''' Raises ExitClicked when the EXIT button is pressed.
''' </summary>
<ComponentModel.DesignerCategory("Code")>
<System.Drawing.ToolboxBitmap(GetType(FrontierPodiumControl), "FrontierPodiumControlIcon.bmp")>
Public Partial Class FrontierPodiumControl
    Inherits UserControl

    ' ---------------- Embedded EXIT button control -----------------
    Private ReadOnly _exitButton As New FrontierBobExitButton()
    Private _exitFont As Font

    ' ---------------- Layout knobs (scalable) -----------------
    <ComponentModel.Category("Layout")>
    Public Property PodiumThicknessRatio As Single = 0.22F   ' thin default; adjust as you like
    ''' <summary>
    ''' Changing a layout property does not re-run layout. New values apply on the next size
    ''' change.
    ''' </summary>
    <ComponentModel.Category("Layout")>
    Public Property MinPodiumHeight As Integer = 24          ' guard when squashing small
    <ComponentModel.Category("Layout")>
    Public Property MaxPodiumHeight As Integer = 90          ' cap when stretched big

    <ComponentModel.Category("Layout")>
    Public Property ButtonWidthRatio As Single = 0.42F       ' fraction of podium width for button
    <ComponentModel.Category("Layout")>
    Public Property ButtonHeightRatio As Single = 0.55F      ' fraction of podium height for button
    <ComponentModel.Category("Layout")>
    Public Property MinButtonSize As Size = New Size(44, 16)
    <ComponentModel.Category("Layout")>
    Public Property MaxButtonSize As Size = New Size(160, 44)

    <ComponentModel.Category("Layout")>
    Public Property PadRightRatio As Single = 0.1F           ' fraction of podium width from right edge
    <ComponentModel.Category("Layout")>
    Public Property PadBottomRatio As Single = 0.18F         ' fraction of podium height from bottom edge

    <ComponentModel.Category("Layout")>
    Public Property LockHeightToRatio As Boolean = False     ' if True, clamp Height from width each time

    ' ---------------- Appearance (podium back) ----------------
    <ComponentModel.Category("Appearance")>
    Public Property PodiumBackColor As Color = Color.FromArgb(128, 0, 32) ' dark base

    ' ---------------- Exposed button API (backed onto _exitButton) ----------------
    <ComponentModel.Category("Appearance")>
    Public Property ExitText As String
        Get
            Return _exitButton.Text
        End Get
        Set(value As String)
            _exitButton.Text = value
        End Set
    End Property

    ''' <summary>
    ''' Direct access to the embedded EXIT button for advanced tweaks.
    ''' </summary>
    <ComponentModel.Browsable(False)>
    Public ReadOnly Property ExitButton As FrontierBobExitButton
        Get
            Return _exitButton
        End Get
    End Property

    ' ---------------- Events ----------------
    <ComponentModel.Category("Action")>
    Public Event ExitClicked As EventHandler


    ''' <summary>
    ''' Hides UserControl.Click and is raised only from the EXIT button. Code holding this
    ''' control as a Control subscribes to the base Click instead, and that event never fires
    ''' because OnClick does not call the base.
    ''' </summary>
    Public Shadows Event Click As EventHandler

    Public Sub New()
        InitializeComponent()

        ' Let our OnPaint draw the tinted body; children draw themselves afterwards.
        SetStyle(ControlStyles.AllPaintingInWmPaint Or
                 ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.UserPaint Or
                 ControlStyles.ResizeRedraw, True)

        ' OnPaint fills from PodiumBackColor, not BackColor. This copy is taken only once, at
        ' construction.
        BackColor = PodiumBackColor
        TabStop = False
        Size = New Size(150, 32)
        MinimumSize = New Size(80, 24)

        ' Configure embedded button defaults (Vista/7-leaning)
        _exitButton.Text = "EXIT"
        _exitButton.FaceColor = Color.Black
        _exitButton.BorderColor = Color.FromArgb(0, 102, 204)
        _exitButton.CyanOutlineColor = Color.FromArgb(0, 255, 255)
        _exitButton.TextColor = Color.FromArgb(0, 255, 0)
        _exitButton.DrawFocus = True
        _exitButton.Cursor = Cursors.Hand

        ' Wire proxying: button clicks raise podium ExitClicked & generic Click
        AddHandler _exitButton.Click, AddressOf ExitButton_Click

        Controls.Add(_exitButton)

        ApplyScaledLayout()
    End Sub

    Public Sub PerformExitClick()

        ' OnEnabledChanged copies Enabled to the button, so this does nothing while the podium
        ' is disabled.
        If _exitButton IsNot Nothing AndAlso _exitButton.Enabled Then
            _exitButton.Focus()
            _exitButton.PerformClick()
        End If
    End Sub

    ' --------------- Overrides / housekeeping ----------------

    Protected Overrides Sub OnEnabledChanged(e As EventArgs)
        MyBase.OnEnabledChanged(e)
        If _exitButton IsNot Nothing Then _exitButton.Enabled = Enabled
        Invalidate()
    End Sub

    Protected Overrides Sub OnSizeChanged(e As EventArgs)
        MyBase.OnSizeChanged(e)
        ApplyScaledLayout()
    End Sub

    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
        MyBase.OnBackColorChanged(e)
        Invalidate()
    End Sub

    ' Prevent parent click forwarding conflicts
    Protected Overrides Sub OnMouseDown(e As MouseEventArgs)
        ' be silent
    End Sub

    Protected Overrides Sub OnMouseUp(e As MouseEventArgs)
        ' be silent
    End Sub

    ''' <summary>
    ''' None of these three overrides call the base, so the podium's own MouseDown, MouseUp and
    ''' base Click events are not raised.
    ''' </summary>
    Protected Overrides Sub OnClick(e As EventArgs)
        ' be silent (button owns its own click)
    End Sub

    ' ---------------- Layout (scalable) ----------------
    Private Sub ApplyScaledLayout()
        ' Setting Height here raises OnSizeChanged, which runs this method again. The second
        ' pass computes the same height, so it stops there. Example: width 150 gives
        ' CInt(33.0) = 33, which is within 24..90.
        If LockHeightToRatio Then
            Dim h = CInt(Width * PodiumThicknessRatio)
            h = ClampInt(h, MinPodiumHeight, MaxPodiumHeight)
            Height = h
        End If

        Dim w = Math.Max(1, ClientSize.Width)
        Dim h2 = Math.Max(1, ClientSize.Height)

        ' Button size from ratios, then clamp with min/max
        Dim btnW = CInt(w * ButtonWidthRatio)
        Dim btnH = CInt(h2 * ButtonHeightRatio)

        ' Each minimum must not exceed its maximum. ClampInt checks the low bound first, so a
        ' crossed pair returns either bound depending on v.
        btnW = ClampInt(btnW, MinButtonSize.Width, MaxButtonSize.Width)
        btnH = ClampInt(btnH, MinButtonSize.Height, MaxButtonSize.Height)

        _exitButton.Size = New Size(btnW, btnH)

        ' Bottom-right padding from ratios
        Dim padR = Math.Max(4, CInt(w * PadRightRatio))
        Dim padB = Math.Max(3, CInt(h2 * PadBottomRatio))

        ' Clamping to 0 keeps the button's left and top edges inside the client area when
        ' button plus padding exceed the size. Example: 150x32 gives a 63x18 button with padR
        ' 15 and padB 6, so Left = 72 and Top = 8.
        _exitButton.Left = Math.Max(0, w - _exitButton.Width - padR)
        _exitButton.Top = Math.Max(0, h2 - _exitButton.Height - padB)

        ' Font scale for EXIT (relative to button height)
        Dim fontPt As Single = Math.Max(7.0F, Math.Min(16.0F, _exitButton.Height * 0.55F))
        ' The font made by the previous pass is disposed once the button has the new one.
        Dim oldFont As Font = _exitFont
        _exitFont = New Font("Times New Roman", fontPt, FontStyle.Bold, GraphicsUnit.Point)
        _exitButton.Font = _exitFont
        If oldFont IsNot Nothing Then oldFont.Dispose()

        ' Ensure button also strokes cyan, but handled by its own style.
        Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' Crisp GDI
        e.Graphics.SmoothingMode = SmoothingMode.None
        e.Graphics.InterpolationMode = InterpolationMode.NearestNeighbor
        e.Graphics.PixelOffsetMode = PixelOffsetMode.Half

        Dim w = ClientSize.Width
        Dim h = ClientSize.Height
        ' This skips painting when the control is collapsed to zero size.
        If w <= 0 OrElse h <= 0 Then Exit Sub

        ' ---- Base color fill ----
        Using bg As New SolidBrush(PodiumBackColor)
            e.Graphics.FillRectangle(bg, 0, 0, w, h)
        End Using

        ' ---- Outer black frame ----
        Dim frameW = If(w >= 100 AndAlso h >= 30, 2, 1)
        Using outerPen As New Pen(Color.Black, frameW)
            e.Graphics.DrawRectangle(outerPen, 0, 0, w - 1, h - 1)
        End Using

        ' ---- Darker band across the upper third ----
        Dim ovH As Integer = Math.Max(4, CInt(h * 0.32F))
        Using ov As New SolidBrush(Color.FromArgb(90, 0, 22)) ' slightly darker than base
            ' Simple solid slab; keeps CPU low.
            e.Graphics.FillRectangle(ov, 0, 0, w, ovH)
        End Using

        ' ---- Thin pinkish inner bevel for depth ----
        If w > 8 AndAlso h > 8 Then
            ' Alpha 140 blends the bevel over the base. The size guard keeps the inset
            ' rectangle from going empty or negative.
            Using bevel As New Pen(Color.FromArgb(140, 255, 140, 160), 1!)
                e.Graphics.DrawRectangle(bevel, 2, 2, w - 5, h - 5)
            End Using
        End If

        ' Called last, so Paint handlers draw over the podium. The child button paints
        ' separately.
        MyBase.OnPaint(e)
    End Sub

    Private Sub ExitButton_Click(sender As Object, e As EventArgs)
        ' ExitClicked is raised before Click. Handlers relying on that order must keep it.
        RaiseEvent ExitClicked(Me, EventArgs.Empty) ' explicit semantic event
        RaiseEvent Click(Me, EventArgs.Empty)       ' generic proxy
    End Sub

    ' ---------------- Helpers ----------------
    Private Shared Function ClampInt(v As Integer, lo As Integer, hi As Integer) As Integer
        If v < lo Then Return lo
        If v > hi Then Return hi
        Return v
    End Function

End Class
