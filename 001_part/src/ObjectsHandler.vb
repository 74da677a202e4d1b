' Creates world objects, vehicles and peds, and hides them by attaching them to a single
' invisible, frozen, collision-free anchor object. The release methods detach them again and set
' their collision and visibility, then unfreeze them. Hiding depends on the anchor made in the
' constructor; if creating it throws, attachMaster stays Nothing.
Imports GTA

Public Class ObjectsHandler
    Public attachMaster As GTA.Object = Nothing

    Public Sub New()
        Try
            ' Any exception here is swallowed, so the hide methods then attach to Nothing.
            attachMaster = createObject("cj_dart_1", Vector3.Zero.Around(1000))
            attachMaster.FreezePosition = True
            attachMaster.Collision = False
            attachMaster.Visible = False
        Catch ex As Exception
        End Try
    End Sub
    Public Function createObject(modelName As String, position As Vector3) As GTA.Object
        Return World.CreateObject(modelName, position)
    End Function
    Public Sub releaseObject(o As GTA.Object, bCollision As Boolean, bVisible As Boolean)
        o.Detach()
        o.Collision = bCollision
        o.Visible = bVisible
        o.FreezePosition = False
    End Sub
    Public Sub hideObject(o As GTA.Object)
        ' The object is detached first so it can be attached again to the anchor at zero offset
        ' and rotation.
        Native.Function.Call("DETACH_OBJECT", o)
        Native.Function.Call("ATTACH_OBJECT_TO_OBJECT", o, attachMaster, False, 0, 0, 0, 0, 0, 0)
        o.Visible = False
    End Sub

    Public Function createVehicle(modelName As String, position As Vector3) As Vehicle
        ' With an empty model name, the CreateVehicle overload that takes no model is called.
        If modelName <> "" Then
            Return World.CreateVehicle(modelName, position)
        Else
            Return World.CreateVehicle(position)
        End If
    End Function
    Public Sub releaseVehicle(v As Vehicle, bCollision As Boolean, bVisible As Boolean)
        ' Vehicles are detached and their collision is set through native calls, not through
        ' wrapper properties.
        Native.Function.Call("DETACH_CAR", v)
        Native.Function.Call("SET_CAR_COLLISION", v, bCollision)
        v.Visible = bVisible
        v.FreezePosition = False
    End Sub
    Public Sub hideVehicle(v As Vehicle)
        Native.Function.Call("DETACH_CAR", v)
        Native.Function.Call("ATTACH_CAR_TO_OBJECT", v, attachMaster, False, 0, 0, 0, 0, 0, 0)
        v.Visible = False
    End Sub

    Public Function createPed(modelName As String, position As Vector3) As Ped
        ' With an empty model name, the CreatePed overload that takes no model is called.
        If modelName <> "" Then
            Return World.CreatePed(modelName, position)
        Else
            Return World.CreatePed(position)
        End If
    End Function
    Public Sub releasePed(p As Ped, bCollision As Boolean, bVisible As Boolean)
        p.Detach()
        Native.Function.Call("SET_CHAR_COLLISION", p, bCollision)
        p.Visible = bVisible
        p.FreezePosition = False
    End Sub
    Public Sub hidePed(p As Ped)
        p.Detach()
        Native.Function.Call("ATTACH_PED_TO_OBJECT", p, attachMaster, False, 0, 0, 0, 0, 0, False, False)
        p.Visible = False
    End Sub

End Class
