''' <summary>
''' EXIT button that paints its own style: a FaceColor face, a BorderColor border, a
''' CyanOutlineColor outline inside the border, the Text centred in TextColor, and a focus cue
''' when DrawFocus is set.
''' </summary>
<ComponentModel.DesignerCategory("Code")>
Public Class FrontierBobExitButton
    Inherits Button

    ' ---------------- Appearance ----------------
    <ComponentModel.Category("Appearance")>
    Public Property FaceColor As Color
    <ComponentModel.Category("Appearance")>
    Public Property BorderColor As Color
    <ComponentModel.Category("Appearance")>
    Public Property CyanOutlineColor As Color
    <ComponentModel.Category("Appearance")>
    Public Property TextColor As Color
    <ComponentModel.Category("Appearance")>
    Public Property DrawFocus As Boolean

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        Dim w = ClientSize.Width
        Dim h = ClientSize.Height
        If w <= 0 OrElse h <= 0 Then Exit Sub

        ' ---- Face ----
        Using face As New SolidBrush(FaceColor)
            e.Graphics.FillRectangle(face, 0, 0, w, h)
        End Using

        ' ---- Border, then the cyan outline one pixel inside it ----
        Using border As New Pen(BorderColor)
            e.Graphics.DrawRectangle(border, 0, 0, w - 1, h - 1)
        End Using
        Using outline As New Pen(CyanOutlineColor)
            e.Graphics.DrawRectangle(outline, 1, 1, w - 3, h - 3)
        End Using

        ' ---- Centred text ----
        TextRenderer.DrawText(e.Graphics, Text, Font, ClientRectangle, TextColor,
                              TextFormatFlags.HorizontalCenter Or TextFormatFlags.VerticalCenter Or
                              TextFormatFlags.SingleLine)

        ' ---- Focus cue inside the outline ----
        If DrawFocus AndAlso Focused AndAlso w > 6 AndAlso h > 6 Then
            ControlPaint.DrawFocusRectangle(e.Graphics, New Rectangle(3, 3, w - 6, h - 6), TextColor, FaceColor)
        End If
    End Sub

End Class
