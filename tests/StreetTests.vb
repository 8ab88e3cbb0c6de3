Imports System.Linq
Imports GTA
Imports Xunit

' Street hacks: cars, RC car, traffic lights, barriers, ATMs, trains, the targeted car.
' The player stands at the origin facing +Y; the game camera is 4 behind at height 1.5.
Public Class StreetTests
    Private Shared Function Peds(model As String) As Ped()
        Return Host.Entities.OfType(Of Ped)().Where(Function(p) p.Model.Name = model).ToArray()
    End Function

    ' Holds the hack key long enough for one full charge.
    Private Shared Sub Hack()
        Exec("hold E 600")
    End Sub

    <Fact> Public Sub CarHacksLockUnlockAndAlarmCycledByTheSwitchKey()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0 driver")
        Dim car = DirectCast(Ent(1), Vehicle)
        Exec("run 1000", "key Z")
        Hack()
        Assert.Equal(2, car.DoorLock)
        Exec("run 1200", "key Z")
        Hack()
        Assert.Equal(1, car.DoorLock)
        Assert.Empty(Calls("TRIGGER_VEH_ALARM"))
        Exec("run 1200", "key Z", "key Z") ' RC, then back to alarm
        Hack()
        Assert.Equal({"SET_VEH_ALARM vehicle 1 1", "SET_VEH_ALARM_DURATION vehicle 1 10000", "TRIGGER_VEH_ALARM vehicle 1"},
                     Host.NativeLog.Where(Function(l) l.Contains("ALARM")).ToArray())
        Assert.Empty(Peds("m_y_vendor"))
        NoErrors()
    End Sub

    <Fact> Public Sub RCCarTakesAHiddenDriverDrivesByNumpadTogglesItsCameraAndCancels()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0")
        Dim car = DirectCast(Ent(1), Vehicle)
        Exec("run 1000", "key Z", "key Z", "key Z")
        Hack()
        Exec("run 800")
        Dim driver = Assert.Single(Peds("m_y_vendor"))
        Assert.Same(car, driver.CurrentVehicle)
        Assert.False(driver.Visible)
        Assert.NotEmpty(Printed("text: Signal strength: 90 %"))
        Exec("hold NumPad8 200", "hold NumPad4 200")
        Assert.Contains("TASK_CAR_TEMP_ACTION ped " & driver.Number & " vehicle 1 9 500", Host.NativeLog)
        Assert.Contains("TASK_CAR_TEMP_ACTION ped " & driver.Number & " vehicle 1 10 200", Host.NativeLog)
        Exec("key B", "run 200")
        Assert.Contains("ATTACH_CAM_TO_VEHICLE camera vehicle 1", Host.NativeLog)
        Assert.True(Game.CurrentCamera.Position.DistanceTo(car.Position) < 2)
        Exec("key B", "run 200")
        Assert.Same(Host.GameCamera, Game.CurrentCamera)
        Exec("key X", "run 500")
        Assert.Null(driver.CurrentVehicle)
        Assert.False(car.EngineRunning)
        Assert.Contains("MARK_CHAR_AS_NO_LONGER_NEEDED ped " & driver.Number, Host.NativeLog)
        NoErrors()
    End Sub

    ' Range is 100 from the car's own camera view (mode 0) and 200 from the attached camera.
    <Fact> Public Sub RCCarEndsBeyondItsRangeWhichTheCameraModeSets()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0 driver")
        Dim car = DirectCast(Ent(1), Vehicle), driver = DirectCast(Ent(2), Ped)
        Exec("run 1000", "key Z", "key Z", "key Z")
        Hack()
        Exec("run 300", "key B", "player 0 -95 0 0", "run 300")
        Assert.NotEmpty(Printed("text: Signal strength: 47 %"))
        Assert.Empty(Peds("m_y_vendor")) ' the live driver stays on and visible
        Assert.True(driver.Visible)
        Exec("hold NumPad8 200")
        Assert.Contains("TASK_CAR_TEMP_ACTION ped 2 vehicle 1 9 500", Host.NativeLog)
        Exec("key B", "run 300")
        Assert.Contains("MARK_CHAR_AS_NO_LONGER_NEEDED ped 2", Host.NativeLog)
        Assert.False(car.EngineRunning)
        Assert.Same(driver, car.Driver)
        NoErrors()
    End Sub

    <Fact> Public Sub TrafficLightSendsCarsHeadingForTheJunctionIntoIt()
        ' The light's junction point lies 10 ahead and 6 left of it: (-6, 22).
        Start("player 0 0 0 0", "object bm_nytrafflite_11 0 12 0 0",
              "vehicle admiral -6 16 0 0 driver engine", "vehicle admiral -4 17 0 180 driver engine",
              "vehicle admiral -7 16 0 0 driver")
        Exec("run 1000")
        Hack()
        Exec("run 1500")
        Assert.StartsWith("DriveTo", DirectCast(Ent(3), Ped).Task.Current)
        Assert.Equal("", DirectCast(Ent(5), Ped).Task.Current) ' heading away
        Assert.Equal("", DirectCast(Ent(7), Ped).Task.Current) ' engine off
        Assert.Empty(Host.Entities.Where(Function(e) e.Model.Name = "bm_pipe12"))
        NoErrors()
    End Sub

    <Fact> Public Sub BarrierRisesFromTheStreetAndASecondHackLowersIt()
        Start("player 0 0 0 0", "object bm_nytrafflite_11 2 12 0 90")
        Exec("run 1000")
        Hack()
        Exec("run 500")
        Dim pipes = Host.Entities.Where(Function(e) e.Model.Name = "bm_pipe12").ToArray()
        Assert.Equal(10, pipes.Length)
        For Each p In pipes
            Assert.True(p.Position.Z > -1.5F AndAlso p.Position.DistanceTo2D(New Vector3(2, 6, 0)) < 7, p.Position.ToString())
        Next
        Exec("run 10000") ' the barrier's hack cool-down
        Hack()
        Exec("run 1000")
        Assert.All(pipes, Sub(p) Assert.True(p.Position.DistanceTo2D(New Vector3(2, 6, 0)) > 20, p.Position.ToString()))
        Assert.Empty(Printed("native SET_VEH_ALARM"))
        NoErrors()
    End Sub

    ' Each ATM waits 35 s after a hack, so the next one nearest the crosshair is the target.
    <Fact> Public Sub ATMsGiveFreeMoneyThatPedsRunForElectrocuteAndExplode()
        Start("player 0 0 0 0", "object cj_new_atm 0 10 1 180", "object cj_new_atm 2 10 1 180", "object cj_new_atm -4 10 1 180",
              "ped m_y_thief 0 4 0", "ped m_y_thief 2 9 0", "ped m_y_thief -4 9 0")
        Exec("run 1000")
        Hack()
        Exec("run 2000")
        Assert.True(Host.Entities.Where(Function(e) e.Model.Name = "cj_cash_pile_1").Count() >= 1)
        Assert.StartsWith("RunTo", DirectCast(Ent(4), Ped).Task.Current)
        Assert.Equal(200, Ent(5).Health)
        Exec("key Z") ' electrocute
        Hack()
        Dim shocked = Ent(5).Health
        Assert.True(shocked <= 150, shocked.ToString())
        Assert.Equal(200, Ent(6).Health)
        Assert.Empty(Printed("explosion"))
        Exec("run 1200", "key Z", "key Z") ' electrocute, explode
        Exec("hold E 1500") ' once, though the key stays down
        Assert.True(Ent(6).Health <= 175, Ent(6).Health.ToString())
        Assert.Single(Printed("explosion at -4 10 1"))
        Assert.Equal(shocked, Ent(5).Health)
        NoErrors()
    End Sub

    <Fact> Public Sub TrainHacksGoStopReturnMoveItsSpeedTowards25Then0ThenMinus20()
        Start("player 0 0 0 0", "vehicle subway_hi 0 15 0 0")
        Dim train = DirectCast(Ent(1), Vehicle)
        train.Speed = 22
        Exec("run 1000")
        Hack()
        Exec("run 1000")
        Assert.Equal(25, train.Speed)
        Exec("run 500", "key Z") ' stop
        Hack()
        train.Speed = 3
        Exec("run 1000")
        Assert.Equal(0, train.Speed)
        Exec("run 500", "key Z") ' return
        Hack()
        Exec("run 1000")
        Assert.InRange(train.Speed, -8, -2)
        NoErrors()
    End Sub

    ' Only a car within 1.35 of the crosshair's line becomes the car target.
    <Fact> Public Sub TargetedCarIsTheOneUnderTheCrosshair()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0 driver", "vehicle admiral 4 10 0.4 0 driver")
        Exec("run 1000")
        Assert.NotEmpty(Printed("text: E"))
        Assert.NotEmpty(Printed("text: +Z"))
        Hack()
        Assert.Equal({"TRIGGER_VEH_ALARM vehicle 1"}, Calls("TRIGGER_VEH_ALARM"))
        ' Looking away drops the car item, whose alarm cool-down would pass on to the next car.
        Exec("player 2 0 0 0", "run 1200", "player 4 0 0 0", "run 600")
        Hack()
        Assert.Equal({"TRIGGER_VEH_ALARM vehicle 1", "TRIGGER_VEH_ALARM vehicle 3"}, Calls("TRIGGER_VEH_ALARM"))
        NoErrors()
    End Sub

    ' A car whose driver is dead is dropped from the cars around the player.
    <Fact> Public Sub CarWithADeadDriverIsNoTarget()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0 driver", "hurt 2 0 250")
        Exec("run 1000")
        Hack()
        Assert.Empty(Printed("text: +Z"))
        Assert.Empty(Calls("TRIGGER_VEH_ALARM"))
        NoErrors()
    End Sub

    ' The alarm waits 10 s before the car can be hacked again; lock does not wait.
    <Fact> Public Sub AlarmHasACoolDownLockDoesNot()
        Start("player 0 0 0 0", "vehicle admiral 0 10 0.4 0 driver")
        Exec("run 1000", "key Z")
        Hack()
        Exec("run 1200")
        Hack()
        Assert.Equal({"LOCK_CAR_DOORS vehicle 1 2", "LOCK_CAR_DOORS vehicle 1 2"}, Calls("LOCK_CAR_DOORS"))
        Exec("run 1200", "key Z", "key Z", "key Z")
        Hack()
        Exec("run 1200")
        Hack()
        Assert.Single(Calls("TRIGGER_VEH_ALARM"))
        Assert.Equal(2, Calls("LOCK_CAR_DOORS").Length)
        NoErrors()
    End Sub
End Class
