' Tears down one tier-2 super guy: a living ped is ragdolled and released, a ped that is not a
' heli passenger is queued to explode, and its helicopter, sound and effects are let go. Its
' rocket is returned to the free pool and the entry leaves TSuperGuyList.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports GTA.Math
Imports System.Windows.Forms

Imports NAudio
Imports NAudio.Wave

Partial Public Class IronMan
    Inherits Script

    '###################################################  TIER 2 SUPER GUYS  ###################################################

    Private Sub removeSuperGuy(superGuy As TSuperGuy)

        If superGuy.heliPassenger Then
            createNewTSuperGuy(Nothing, False, False)
        End If

        If Exists(superGuy.p) Then
            If Not superGuy.heliPassenger Then
                ' The IndexOf guard stops a guy from being queued twice.
                If TSuperGuyExplodeList.IndexOf(superGuy) < 0 Then
                    TSuperGuyExplodeList.Add(superGuy)
                End If
            End If
            ' Only a living ped is stopped and ragdolled; a dead one is just released.
            If superGuy.p.Health > 0 Then
                superGuy.p.Task.ClearAllImmediately()

                superGuy.p.Animation.Play(animSetFlight, "", 10.0F)
                superGuy.p.isRagdoll = True
            End If
            superGuy.p.NoLongerNeeded()
        End If

        superGuy.removeTime = -666

        If Exists(superGuy.heli) Then
            superGuy.heli.NoLongerNeeded()
        End If

        getGameSoundID(superGuy.IDMoveSound)
        stopPTFX(superGuy.PTFXMove)

        ' The rocket is made frozen, invisible and non-colliding before pooling, so it stays inert
        ' until reused.
        superGuy.r.Detach()
        superGuy.r.FreezePosition = True
        superGuy.r.Visible = False
        Native.Function.Call("set_object_collision", superGuy.r, False)
        freeRocketList.Add(superGuy.r)

        superGuy.blip.Delete()

        ' A negative index means the entry is already gone, so repeating the removal does nothing.
        Dim index As Int16 = TSuperGuyList.IndexOf(superGuy)
        If index >= 0 Then TSuperGuyList.RemoveAt(index)
    End Sub

End Class
