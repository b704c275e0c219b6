Imports GTA
Imports GTA.Native

''' <summary>
''' Keeps a ped's clothes, the drawable and texture of each component 0 to 10, so they can be put
''' back after a model change.
''' </summary>
Public Class ClothesBackup
    Private drawable(10) As Integer
    Private texture(10) As Integer

    Public Sub getClothesInfo(ByVal ped As Ped)
        For i As Integer = 0 To 10
            drawable(i) = [Function].Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", ped, i)
            texture(i) = [Function].Call(Of Integer)("GET_CHAR_TEXTURE_VARIATION", ped, i)
        Next
    End Sub

    Public Sub reloadClothesInfo(ByVal ped As Ped)
        For i As Integer = 0 To 10
            [Function].Call("SET_CHAR_COMPONENT_VARIATION", ped, i, drawable(i), texture(i))
        Next
    End Sub
End Class
