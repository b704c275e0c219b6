' Hides game objects, vehicles and peds, and later restores them. createObjects spawns a frozen,
' invisible, non-colliding vehicle, attachMaster, to serve as a parking spot. Each hide call
' either attaches the entity to that vehicle or, with bOnlyFreeze, freezes it in place without
' collision; it then makes the entity invisible and records it in the matching list. Release calls
' act only on recorded entities: they detach them, apply the given collision and visibility,
' unfreeze them and drop them from the list. createObjects must succeed before any non-freeze
' hide, because that hide attaches to attachMaster.
Imports GTA

Public Class ObjectsHandler
    Public attachMaster As Vehicle = Nothing
    Public objects As New List(Of GTA.Object)
    Public peds As New List(Of Ped)
    Public vehicles As New List(Of Vehicle)

    Function createObjects() As Boolean
        Try
            ' The holder is spawned only once, at Vector3.Zero.Around(1000); later calls reuse the
            ' existing one.
            If attachMaster Is Nothing Then attachMaster = createVehicle("dukes", Vector3.Zero.Around(1000))
            If attachMaster IsNot Nothing Then
                attachMaster.FreezePosition = True
                GTA.Native.Function.Call("SET_CAR_COLLISION", attachMaster, False)
                attachMaster.Visible = False
            End If
        Catch : End Try
        ' Any failure in the block above is swallowed. The result only tells whether the holder
        ' exists, even if freezing or hiding it did not finish.
        Return attachMaster IsNot Nothing
    End Function

#Region "Objects"
    Function createObject(modelName As String, position As Vector3) As GTA.Object
        Return World.CreateObject(modelName, position)
    End Function
    Sub releaseObject(o As GTA.Object, bCollision As Boolean, bVisible As Boolean)
        ' Entities that were not hidden through this handler are left untouched.
        If objects.Contains(o) = False Then Exit Sub
        o.Detach()
        o.Collision = bCollision
        o.Visible = bVisible
        o.FreezePosition = False
        objects.Remove(o)
    End Sub
    Sub hideObject(o As GTA.Object, Optional bOnlyFreeze As Boolean = False)
        If o Is Nothing Then Exit Sub
        ' Entities already recorded are skipped, so hiding one twice neither re-attaches it nor
        ' adds a second list entry.
        If objects.Contains(o) Then Exit Sub
        GTA.Native.Function.Call("DETACH_OBJECT", o)
        If bOnlyFreeze = False Then
            ' Zero offsets and zero rotation put the object on the hidden holder, which carries it
            ' out of view.
            GTA.Native.Function.Call("ATTACH_OBJECT_TO_CAR", o, attachMaster, False, 0, 0, 0, 0, 0, 0)
        Else
            o.FreezePosition = True
            o.Collision = False
        End If
        o.Visible = False
        objects.Add(o)
    End Sub
#End Region

#Region "Vehicles"
    Function createVehicle(modelName As String, position As Vector3) As Vehicle
        ' An empty model name falls back to the overload that takes only a position.
        Return If(modelName <> "", World.CreateVehicle(modelName, position), World.CreateVehicle(position))
    End Function
    Sub releaseVehicle(v As Vehicle, bCollision As Boolean, bVisible As Boolean)
        If vehicles.Contains(v) = False Then Exit Sub
        GTA.Native.Function.Call("DETACH_CAR", v)
        GTA.Native.Function.Call("SET_CAR_COLLISION", v, bCollision)
        v.Visible = bVisible
        v.FreezePosition = False
        vehicles.Remove(v)
    End Sub
    Sub hideVehicle(v As Vehicle, Optional bOnlyFreeze As Boolean = False)
        If v Is Nothing Then Exit Sub
        If vehicles.Contains(v) Then Exit Sub
        GTA.Native.Function.Call("DETACH_CAR", v)
        If bOnlyFreeze = False Then
            GTA.Native.Function.Call("ATTACH_CAR_TO_CAR", v, attachMaster, False, 0, 0, 0, 0, 0, 0)
        Else
            v.FreezePosition = True
            GTA.Native.Function.Call("SET_CAR_COLLISION", v, False)
        End If
        v.Visible = False
        vehicles.Add(v)
    End Sub
#End Region

#Region "Peds"
    Function createPed(modelName As String, position As Vector3) As Ped
        Return If(modelName <> "", World.CreatePed(modelName, position), World.CreatePed(position))
    End Function
    Sub releasePed(p As Ped, bCollision As Boolean, bVisible As Boolean)
        If peds.Contains(p) = False Then Exit Sub
        p.Detach()
        GTA.Native.Function.Call("SET_CHAR_COLLISION", p, bCollision)
        p.Visible = bVisible
        p.FreezePosition = False
        peds.Remove(p)
    End Sub
    Sub hidePed(p As Ped, Optional bOnlyFreeze As Boolean = False)
        If p Is Nothing Then Exit Sub
        If peds.Contains(p) Then Exit Sub
        p.Detach()
        If bOnlyFreeze = False Then
            ' The ped is parked the same way as objects, with this native's two extra trailing
            ' flags set to False.
            GTA.Native.Function.Call("ATTACH_PED_TO_CAR", p, attachMaster, False, 0, 0, 0, 0, 0, False, False)
        Else
            p.FreezePosition = True
            GTA.Native.Function.Call("SET_CHAR_COLLISION", p, False)
        End If
        p.Visible = False
        peds.Add(p)
    End Sub
#End Region
End Class
