Imports GTA

''' <summary>
''' The game pad, read through the game. Button codes are the game's pad codes (4..19).
''' </summary>
Public Class XControls

    Private Shared ReadOnly buttonNames As New Dictionary(Of Short, String) From {
        {4, "LB"}, {5, "LT"}, {6, "RB"}, {7, "RT"},
        {8, "DPad Up"}, {9, "DPad Down"}, {10, "DPad Left"}, {11, "DPad Right"},
        {12, "Start"}, {13, "Back"}, {14, "X"}, {15, "Y"}, {16, "A"}, {17, "B"},
        {18, "LS"}, {19, "RS"}}

    Private padSeen As Boolean = False

    ' Per pad and button: game time of the last read, state then and state the read before.
    Private Class TButtonState
        Public time As Integer = -1
        Public down, prevDown As Boolean
    End Class
    Private ReadOnly states As New Dictionary(Of Integer, TButtonState)

    ''' <summary>True once a pad button has been seen down.</summary>
    Public Function usingController() As Boolean
        If Not padSeen Then
            For Each b As Short In buttonNames.Keys
                isButtonDown(b, 0)
            Next
        End If
        Return padSeen
    End Function

    Public Function isButtonDown(ByVal button As Short, ByVal pad As Integer) As Boolean
        Dim down As Boolean = Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", pad, CInt(button))
        If down Then padSeen = True
        Return down
    End Function

    ''' <summary>True on the first frame the button is down (reads within one frame agree).</summary>
    Public Function isButtonJustPressed(ByVal button As Short, ByVal pad As Integer) As Boolean
        Dim id As Integer = pad * 1000 + button
        Dim st As TButtonState = Nothing
        If Not states.TryGetValue(id, st) Then
            st = New TButtonState()
            states(id) = st
        End If
        Dim t As New Native.Pointer(GetType(Integer))
        Native.Function.Call("GET_GAME_TIMER", t)
        If CInt(t.Value) <> st.time Then
            st.time = CInt(t.Value)
            st.prevDown = st.down
            st.down = isButtonDown(button, pad)
        End If
        Return st.down AndAlso Not st.prevDown
    End Function

    Public Function getButtonName(ByVal button As Short) As String
        Dim n As String = Nothing
        If buttonNames.TryGetValue(button, n) Then Return n
        Return "Button " & button
    End Function

End Class
