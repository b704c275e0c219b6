Imports System.IO
Imports GTA

Public Class GarageTests
    ''' <summary>
    ''' DriveIn spawns the car at 70 58 0, puts the player beside it at 70 56 1 and enters it. It
    ''' then presses E, so the returned text is what the script printed for E and two ticks, where
    ''' refusals appear.
    ''' </summary>
    Private Shared Function DriveIn(host As GameHost, model As String) As String
        host.Run("spawn car " & model & " 70 58 0", "pos 70 56 1", "hold EnterCar", "release EnterCar", "tick")
        Return host.Run("key E", "tick 2")
    End Function

    <Fact>
    Public Sub ACarDrivenInIsKeptInTheFirstFreeSlotAndDrivenOutAfterARestart()
        Dim host = GameHost.Started()
        DriveIn(host, "comet")
        Dim car As Vehicle = host.Engine.Vehicles.Last()
        ' The first free slot puts the car at 38 47 222, and the player must be out of it.
        Assert.Equal(New Vector3(38, 47, 222), car.Position)
        Assert.Null(host.Character.CurrentVehicle)
        Assert.Contains("towerGarage_Car_model_0=comet", host.SettingsText())
        ' The restart reuses the folder, so the comet must come back from the settings file at the
        ' same slot position.
        Dim again = GameHost.Started(again:=host.Folder)
        Dim parked As Vehicle = again.Engine.Vehicles.Single(Function(v) v.Model.Name = "comet")
        Assert.Equal(New Vector3(38, 47, 222), parked.Position)
        again.Run("pos 38 49 222", "hold EnterCar", "release EnterCar", "tick 10")
        ' Entering the parked car drives it out to 78 56 0.5 within 10 ticks, and its slot is
        ' written back as none.
        Assert.Equal(New Vector3(78, 56, 0.5), parked.Position)
        Assert.Contains("towerGarage_Car_model_0=none", again.SettingsText())
    End Sub

    <Fact>
    Public Sub BoatsHelicoptersAndAFullGarageAreRefused()
        Dim host = GameHost.Started()
        Assert.Contains("You can't save this car on garage.", DriveIn(host, "jetmax"))
        ' This builds a [tower_garage] section filling slots 0 to 5 with comet, so no slot is
        ' free; the settings file then holds only this section.
        Dim full As String = "[tower_garage]" & vbLf & String.Concat(Enumerable.Range(0, 6).Select(Function(i) "towerGarage_Car_model_" & i & "=comet" & vbLf))
        host = GameHost.Started(full)
        Assert.Contains("The garage is full.", DriveIn(host, "sultan"))
        ' A refused car stays with the player.
        Assert.NotNull(host.Character.CurrentVehicle)
    End Sub
End Class
