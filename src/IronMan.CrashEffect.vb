' Handles two parts of the flight behaviour: a landing impact that damages the player and nearby
' cars, and per-call easing of the flight rotation toward the default game camera. crashEffect
' compares the player's height with lastFlightZ2 and applies damage. It then polls nearby cars for
' up to one second and damages the first one the player touches. tryFixRotation eases pitch,
' heading and roll, clamps them, updates speed and turning fields, and stores the result in
' vRotation.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media
Imports NAudio.Wave


Partial Public Class IronMan
    Inherits Script

#Region "Fields"

#End Region

#Region "Properties"

#End Region

#Region "Functions"

    Private Sub crashEffect()

        ' Runs when lastXFlight is -30 or lower, or when the height has changed by more than half
        ' a unit since lastFlightZ2 was stored.
        If lastXFlight <= -30 OrElse (Math.Abs(lastFlightZ2 - Player.Character.Position.Z) > 0.5) OrElse (Math.Abs(lastFlightZ2 - Player.Character.Position.Z) > 5) Then

            Dim oldHealth As Double, oldEngineHealth As Double, oldPetrolTankHealth As Double
            Dim vTemp As Vector3
            Dim mydiff As Double
            Dim mydamage As Short

            mydiff = Math.Abs(lastFlightZ2 - Player.Character.Position.Z)

            ' Only drops over 10 units hurt the player: a drop of 12.4 rounds to 12 and gives 60
            ' damage.
            If mydiff > 10 Then
                mydamage = Math.Abs(Math.Round(mydiff)) * 5
                Native.Function.Call("damage_char", Player.Character, mydamage, 1)
            End If

            Dim CarsInProximity As New List(Of GTA.Vehicle)
            Dim currentVehicle As GTA.Vehicle
            vTemp = Player.Character.Position

            ' Cars within 15 units are gathered once, leaving out myFlyHabs and
            ' grabbedpoleHitObject, so the polling loop checks a fixed list.
            For Each currentVehicle In World.GetVehicles(Player.Character.Position, 15)
                If Exists(currentVehicle) AndAlso currentVehicle <> myFlyHabs AndAlso currentVehicle <> grabbedpoleHitObject Then
                    CarsInProximity.Add(currentVehicle)
                End If
            Next

            Dim TimeStarted As System.DateTime = Now()
            Dim currentCar As GTA.Vehicle

            ' Polls every 20 ms for up to one second. Wait yields to the game so the player can
            ' still move into contact.
            While Now().Subtract(TimeStarted).TotalMilliseconds < 1000

                vTemp = Player.Character.Position

                For Each currentCar In CarsInProximity
                    If Exists(currentCar) AndAlso Player.Character.isTouching(currentCar) Then
                        ' Health values are saved so that any value DAMAGE_CAR drives below zero
                        ' is put back afterwards.
                        oldHealth = currentCar.Health
                        oldPetrolTankHealth = currentCar.PetrolTankHealth
                        oldEngineHealth = currentCar.EngineHealth

                        currentCar.ApplyForce(Vector3.WorldDown * mydiff * 0.2)
                        ' The damage point is the player's X and Y at the car's mid-height. Force
                        ' and damage scale with the drop: a drop of 3 gives a downward force of
                        ' 0.6 and 300 damage.
                        Native.Function.Call("DAMAGE_CAR", currentCar, vTemp.X, vTemp.Y, currentCar.Position.Z + currentCar.Model.GetDimensions.Z * 0.5, mydiff * 100, 200.0)

                        If currentCar.Health < 0 Then currentCar.Health = oldHealth
                        If currentCar.PetrolTankHealth < 0 Then currentCar.PetrolTankHealth = oldPetrolTankHealth
                        If currentCar.EngineHealth < 0 Then currentCar.EngineHealth = oldEngineHealth

                        ' Leaves the loop after the first touched car, so one impact damages at
                        ' most one car.
                        Exit While
                    End If
                Next

                Wait(20)

            End While

        End If

    End Sub

    ''' <summary>
    ''' rot is passed by value and the result is published through vRotation. item picks the axes: 0
    ''' for pitch and heading, 1 for pitch only, 3 for heading only. ease is the share of the
    ''' heading gap closed per call.
    ''' </summary>
    Private Sub tryFixRotation(rot As Vector3, item As Short, ease As Double)

        ' The unlock key or game key 7 sets a pause of 100. It counts down by intervalFix on each
        ' call, which returns early until the pause is used up.
        If Game.isKeyPressed(hkUnlockFlightCam) OrElse Game.isGameKeyPressed(CType(7, GameKey)) Then
            timeDisableMouseControl = 100
        End If

        If timeDisableMouseControl > 0 Then
            timeDisableMouseControl = timeDisableMouseControl - intervalFix()
            Exit Sub
        End If

        If Not Exists(GTA.Game.DefaultCamera) Then Exit Sub
        ' Below height 3 counts as landing, and the camera follow may not lower the pitch.
        Dim bIsLanding As Boolean = Player.Character.Position.Z < 3
        Dim oldRot As Double

        If item = 0 OrElse item = 1 Then
            If ((XControl.rightStick_y.Value <> 0) OrElse Game.Mouse.Movement.Y <> 0) Then
                oldRot = rot.X
                ' Pitch moves halfway to the camera pitch, for example from 10 to 20 when the
                ' camera is at 30, but only while the stick or mouse moves vertically.
                rot.X = rot.X - ((rot.X - Game.DefaultCamera.Rotation.X) * 0.5)
                If bIsLanding And rot.X < oldRot Then
                    rot.X = oldRot
                End If
            End If
        End If


        If item = 0 OrElse item = 3 Then
            Dim ease_z As Double = (rot.Z - Game.DefaultCamera.Rotation.Z) * ease

            ' Heading steps 10 degrees per call toward the camera while the gap is over 20. The
            ' flag clears on overshoot or once the gap is within 20.
            If bAdaptToFlightHeading Then
                If rot.Z - Game.DefaultCamera.Rotation.Z < -20.0F Then
                    rot.Z = rot.Z + 10.0F
                    If rot.Z > Game.DefaultCamera.Rotation.Z Then
                        rot.Z = GTA.Game.DefaultCamera.Rotation.Z
                        bAdaptToFlightHeading = False
                    End If
                ElseIf rot.Z - Game.DefaultCamera.Rotation.Z > 20.0F Then
                    rot.Z = rot.Z - 10.0F
                    If rot.Z < Game.DefaultCamera.Rotation.Z Then
                        rot.Z = GTA.Game.DefaultCamera.Rotation.Z
                        bAdaptToFlightHeading = False
                    End If
                Else
                    bAdaptToFlightHeading = False
                End If
            ElseIf Math.Abs(GTA.Game.DefaultCamera.Rotation.Z - rot.Z) > 100 Then
                rot.Z = GTA.Game.DefaultCamera.Rotation.Z
            Else
                rot.Z = rot.Z - ease_z 'Pan
            End If

            ' Above speedSlow, roll grows 2 degrees per call in the turn direction, capped at ±60.
            ' Roll past ±8 sets the turning counters to 50.
            If myRealSpeed > speedSlow Then

                If ease_z > 0.2 AndAlso rot.Y < ease_z Then
                    rot.Y = rot.Y + 2.0F 'Roll
                End If
                If ease_z < -0.2 AndAlso rot.Y > ease_z Then
                    rot.Y = rot.Y - 2.0F 'Roll
                End If
                If rot.Y > 60.0F Then rot.Y = 60.0F
                If rot.Y < -60.0F Then rot.Y = -60.0F

                If rot.Y < -8.0F Then
                    FlightTurningLeft = 50
                End If
                If rot.Y > 8.0F Then
                    FlightTurningRight = 50
                End If

            End If

            ' Once the heading gap is nearly closed, roll decays by 1.5 per call to exactly zero.
            If Math.Abs(ease_z) <= 0.1 Then

                If rot.Y > 0.0F Then
                    rot.Y = rot.Y - 1.5
                    If rot.Y <= 0.0F Then
                        rot.Y = 0.0F
                    End If
                End If
                If rot.Y < 0.0F Then
                    rot.Y = rot.Y + 1.5
                    If rot.Y >= 0.0F Then
                        rot.Y = 0.0F
                    End If
                End If


            End If

        End If

        If Not bAimDown And myFlyHabs.Speed > speedSlow Then

            ' While landing, negative pitch rises by 20% per call, for example from -10 to -8, and
            ' stops at zero.
            If bIsLanding Then
                If rot.X < 0 Then
                    rot.X = rot.X + (rot.X * -0.2)
                    If rot.X > 0 Then rot.X = 0
                End If
            Else
                If rot.X > 70.0F Then rot.X = 70.0F
                If rot.X < -80.0F Then rot.X = -80.0F
            End If

            ' mySpeed keeps the speed from the moment fast flight began. timeKeepHighSpeed grows
            ' toward 1000.
            If bFast = False Then
                bFast = True
                mySpeed = myFlyHabs.Speed
            End If

            If timeKeepHighSpeed < 1000 Then
                timeKeepHighSpeed = timeKeepHighSpeed + myInterval
            End If

        Else

            If rot.X > 15.0F Then rot.X = 15.0F
            If rot.X < -40.0F Then rot.X = -40.0F

            bFast = False

        End If

        ' Aiming down at speed replaces the pitch with the camera's pitch, after all the clamps
        ' above.
        If bAimDown AndAlso myRealSpeed > speedSlow Then
            rot.X = Game.DefaultCamera.Rotation.X
        End If

        vRotation = rot

    End Sub

#End Region

End Class
