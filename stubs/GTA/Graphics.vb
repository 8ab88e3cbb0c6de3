' Stand-in for the game (GTA IV's .NET ScriptHook): drawing onto a 1280x720 bitmap.
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO

Namespace GTA

    Public Class Texture
        Friend ReadOnly Image As Bitmap

        Public Sub New(bytes As Byte())
            Using ms As New MemoryStream(bytes)
                Image = New Bitmap(ms)
            End Using
        End Sub
    End Class

    Public Class Font
        Public Color As Color = Color.White
        Friend ReadOnly Face As Drawing.Font

        Public Sub New(fontName As String, size As Single, scaling As FontScaling)
            ' The scaling argument is ignored here, so size is always taken as pixels (and at
            ' least 1), whereas ScriptHook interprets the size according to the FontScaling given.
            Face = New Drawing.Font(fontName, System.Math.Max(size, 1), GraphicsUnit.Pixel)
        End Sub

        Public Sub New(size As Single, scaling As FontScaling)
            Me.New("Arial", size, scaling)
        End Sub
    End Class

    Public Class Graphics
        Private ReadOnly g As Drawing.Graphics
        Friend ReadOnly Texts As New List(Of String)

        Friend Sub New(target As Bitmap)
            g = Drawing.Graphics.FromImage(target)
        End Sub

        ' (x, y) is the sprite's centre; rotation in radians.
        Public Sub DrawSprite(tex As Texture, x As Single, y As Single, width As Single, height As Single, rotation As Single, Optional color As Color = Nothing)
            If tex Is Nothing Then Return
            If color = Nothing Then color = Color.White
            Dim m As New ColorMatrix(New Single()() {
                New Single() {color.R / 255.0F, 0, 0, 0, 0}, New Single() {0, color.G / 255.0F, 0, 0, 0},
                New Single() {0, 0, color.B / 255.0F, 0, 0}, New Single() {0, 0, 0, color.A / 255.0F, 0},
                New Single() {0, 0, 0, 0, 1}})
            Using attr As New ImageAttributes()
                attr.SetColorMatrix(m)
                Dim s = g.Save()
                g.TranslateTransform(x, y)
                g.RotateTransform(CSng(rotation * 180 / System.Math.PI))
                g.DrawImage(tex.Image, New Rectangle(CInt(-width / 2), CInt(-height / 2), CInt(System.Math.Abs(width)), CInt(System.Math.Abs(height))), 0, 0, tex.Image.Width, tex.Image.Height, GraphicsUnit.Pixel, attr)
                g.Restore(s)
            End Using
        End Sub

        ' (x, y) is the rectangle's centre.
        Public Sub DrawRectangle(x As Single, y As Single, width As Single, height As Single, color As Color)
            Using b As New SolidBrush(color)
                g.FillRectangle(b, x - width / 2, y - height / 2, width, height)
            End Using
        End Sub

        Public Sub DrawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, width As Single, color As Color)
            Using p As New Pen(color, width)
                g.DrawLine(p, x1, y1, x2, y2)
            End Using
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, color As Color, font As Font)
            Texts.Add(text)
            Using b As New SolidBrush(color)
                g.DrawString(text, font.Face, b, x, y)
            End Using
        End Sub

        Public Sub DrawText(text As String, x As Single, y As Single, font As Font)
            DrawText(text, x, y, font.Color, font)
        End Sub

        Public Sub DrawText(text As String, rect As RectangleF, alignment As TextAlignment, font As Font)
            DrawText(text, rect, alignment, font.Color, font)
        End Sub

        Public Sub DrawText(text As String, rect As RectangleF, alignment As TextAlignment, color As Color, font As Font)
            Texts.Add(text)
            Using b As New SolidBrush(color), f As New StringFormat()
                f.Alignment = If(alignment = TextAlignment.Center, StringAlignment.Center, If(alignment = TextAlignment.Right, StringAlignment.Far, StringAlignment.Near))
                g.DrawString(text, font.Face, b, rect, f)
            End Using
        End Sub

        Friend Sub Finish()
            g.Dispose()
        End Sub
    End Class

End Namespace
