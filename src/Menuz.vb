Imports GTA
Imports System.Drawing
Imports System.Windows.Forms

''' <summary>
''' The mod's on-screen menu. Up/Down move the selection (wrapping at the ends), Enter or the pad's
''' A button picks the selected item; the caller acts on actualItem.
''' </summary>
Public Class Menuz

    ''' <summary>
    ''' caption is drawn on the left of its row and descriptionAdd on the right. description is
    ''' shown under the list only for the selected row. name is never drawn here.
    ''' </summary>
    Public Class TMenuItem
        Public name, caption, description, descriptionAdd As String
    End Class

    ''' <summary>
    ''' These ids are passed to XControls.isButtonJustPressed, always with pad index 0.
    ''' </summary>
    Private Const padDPadUp As Short = 8, padDPadDown As Short = 9, padAccept As Short = 16
    Private Const maxRows As Integer = 20

    Public bMenuON As Boolean = False
    Private ReadOnly title As String
    Private ReadOnly items As New List(Of TMenuItem)
    ''' <summary>
    ''' Index into items, starting at 0. actualItem reads items(selected) directly, so the menu
    ''' needs at least one item before it is read.
    ''' </summary>
    Private selected As Integer = 0
    Private ReadOnly pad As New XControls()
    Private ReadOnly titleFont, itemFont As GTA.Font

    Public Sub New(ByVal title As String)
        Me.title = title
        ' The fonts are sized once, from the height at construction, against a 720-pixel layout.
        ' Tick works out its positions again on each call.
        Dim hc As Single = Game.Resolution.Height / 720.0F
        titleFont = New GTA.Font(26 * hc, FontScaling.Pixel)
        itemFont = New GTA.Font(18 * hc, FontScaling.Pixel)
    End Sub

    ''' <summary>value is shown beside the caption (descriptionAdd).</summary>
    Public Sub addItem(ByVal name As String, ByVal caption As String, ByVal description As String, ByVal value As Object)
        items.Add(New TMenuItem With {.name = name, .caption = caption, .description = description,
                                      .descriptionAdd = If(value Is Nothing, "", value.ToString())})
    End Sub

    Public ReadOnly Property actualItem As TMenuItem
        Get
            Return items(selected)
        End Get
    End Property

    Public Sub Show()
        bMenuON = True
    End Sub

    Public Sub Hide()
        bMenuON = False
    End Sub

    Private Sub moveSelection(ByVal delta As Integer)
        If items.Count = 0 Then Return
        ' Adding items.Count keeps the sum non-negative before Mod, because VB's Mod keeps the
        ' sign of the dividend. With 5 items, selected 0 and delta -1 gives (0 - 1 + 5) Mod 5 = 4.
        selected = (selected + delta + items.Count) Mod items.Count
    End Sub

    ''' <summary>Up/Down move the selection; returns True when Enter picks the selected item.</summary>
    Public Function keydown(ByVal key As Keys) As Boolean
        If Not bMenuON Then Return False
        Select Case key
            Case Keys.Up
                moveSelection(-1)
            Case Keys.Down
                moveSelection(1)
            Case Keys.Enter
                ' Enter on an empty menu returns False, so the caller is never told to act on an
                ' item that does not exist.
                Return items.Count > 0
        End Select
        Return False
    End Function

    ''' <summary>Each frame: the pad's DPad moves the selection; returns True when A picks the item.</summary>
    Public Function main_tick() As Boolean
        If Not bMenuON Then Return False
        If pad.isButtonJustPressed(padDPadUp, 0) Then moveSelection(-1)
        If pad.isButtonJustPressed(padDPadDown, 0) Then moveSelection(1)
        ' With no items the accept button is not checked at all, which keeps actualItem from being
        ' read on an empty list.
        Return items.Count > 0 AndAlso pad.isButtonJustPressed(padAccept, 0)
    End Function

    ''' <summary>Draws the title, up to maxRows items around the selection and its description.</summary>
    Public Sub Tick(ByVal g As GTA.Graphics)
        If Not bMenuON Then Return
        Dim wc As Single = Game.Resolution.Width / 1280.0F
        Dim hc As Single = Game.Resolution.Height / 720.0F
        Dim left As Single = 60 * wc, width As Single = 420 * wc, rowH As Single = 26 * hc
        Dim y As Single = 70 * hc

        ' DrawRectangle takes a centre point, hence left + width / 2 and y plus half the height.
        g.DrawRectangle(left + width / 2, y + 20 * hc, width, 40 * hc, Color.FromArgb(230, 15, 15, 15))
        g.DrawText(title, New RectangleF(left + 10 * wc, y, width - 20 * wc, 40 * hc), TextAlignment.Left, Color.White, titleFont)
        y += 40 * hc

        ' Once the selection passes the first maxRows rows, the window scrolls to keep it on the
        ' last visible row. For example, selected 25 gives first 6 and rows 6 to 25.
        Dim first As Integer = System.Math.Max(0, selected - maxRows + 1)
        ' Min stops the loop at the last item when fewer than maxRows remain.
        For i As Integer = first To System.Math.Min(items.Count, first + maxRows) - 1
            Dim sel As Boolean = (i = selected)
            Dim textColor As Color = If(sel, Color.Black, Color.White)
            g.DrawRectangle(left + width / 2, y + rowH / 2, width, rowH, If(sel, Color.FromArgb(220, 255, 255, 255), Color.FromArgb(170, 0, 0, 0)))
            Dim r As New RectangleF(left + 10 * wc, y, width - 20 * wc, rowH)
            g.DrawText(items(i).caption, r, TextAlignment.Left, textColor, itemFont)
            g.DrawText(items(i).descriptionAdd, r, TextAlignment.Right, textColor, itemFont)
            y += rowH
        Next

        ' The description box is drawn directly under the last row drawn, because y has advanced
        ' past every row.
        If items.Count > 0 AndAlso Not String.IsNullOrEmpty(actualItem.description) Then
            g.DrawRectangle(left + width / 2, y + rowH / 2 + 4 * hc, width, rowH, Color.FromArgb(200, 30, 30, 30))
            g.DrawText(actualItem.description, New RectangleF(left + 10 * wc, y + 4 * hc, width - 20 * wc, rowH), TextAlignment.Left, Color.LightGray, itemFont)
        End If
    End Sub

End Class
