' Declares a hackable world item that wraps a game object or vehicle. It holds a wrapping id, icon
' and distance settings, a battery cost, one Boolean per possible hack action, barrier and
' affected-object lists, and a re-hack cooldown. The constructor takes a fresh id from the shared
' itensCounter, stores the object and vehicle, takes affectPos from whichever is present,
' backdates the cooldown stamp and then runs tick once.
Imports GTA
Imports System.Windows.Forms

Partial Public Class WatchDogsMod

    Partial Private Class TItem

        Public id As Integer = 0
        Public obj As [Object] = Nothing, veh As Vehicle = Nothing
        Public bDrawIcon As Boolean = False
        Public iconSizeCoef As Double = 1
        Public multipleOptions As Boolean = False
        Public maxDistance As Double = 30
        Public batteryRequired As Short = 0

        'actions
        Public bCamera As Boolean = False
        Public fakeCamera As Boolean = False
        Public bExplode As Boolean = False
        Public bBurst As Boolean = False
        Public bBurstCellphone As Boolean = False
        Public bAlarm As Boolean = False
        Public bTrafficL As Boolean = False
        Public bBarrier As Boolean = False
        Public bATMFreeMoney As Boolean = False
        Public bATMExplode As Boolean = False
        Public bATMElectrocute As Boolean = False
        Public bTrainGo As Boolean = False
        Public bTrainStop As Boolean = False
        Public bTrainReturn As Boolean = False
        Public bPopMachine As Boolean = False
        Public bHelicopter As Boolean = False
        Public bCarLock As Boolean = False
        Public bCarUnLock As Boolean = False
        Public bCarRC As Boolean = False
        Public bElectricChock As Boolean = False
        Public barrierUp As Boolean = False
        Public barrierList As New List(Of [Object])

        Public iconOffsetBase As Vector3 = Vector3.RelativeBottom
        Public timeWaitHackAgain As DateTime = Now
        Public timeToWaitToHackAgain As Integer = 10000
        Public groupAffectedList As New List(Of [Object])
        Public Sub New(ByVal o As [Object], ByVal v As Vehicle)
            ' Ids wrap: when the counter reaches 1000001 it resets to 1, so ids stay in the range
            ' 1 to 1000000.
            itensCounter += 1
            If itensCounter > 1000000 Then
                itensCounter = 1
            End If
            id = itensCounter
            obj = o
            veh = v
            ' The object takes precedence over the vehicle. With both Nothing, affectPos is left
            ' unassigned.
            If o Is Nothing = False Then
                affectPos = o.Position
            ElseIf v Is Nothing = False Then
                affectPos = v.Position
            End If

            ' Backdated by 1 h 1 min 1 s, which is about 3661000 ms, far above the default
            ' timeToWaitToHackAgain of 10000.
            timeWaitHackAgain = Now - New TimeSpan(1, 1, 1)

            ' tick runs only after every field and affectPos are set.
            tick()
        End Sub
    End Class
End Class
