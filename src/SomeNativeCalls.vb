Imports GTA
Imports GTA.Native

''' <summary>
''' Helpers over the host's natives and camera: wanted level, screen projection, fades and waits.
''' The drawing of the script is laid out on a 1680 x 1050 screen; the coefficients scale it to the
''' game's resolution.
''' </summary>
Public Class SomeNativeCalls

    ''' <summary>
    ''' Projects a world point through the current camera. X and Y are pixels of the game screen;
    ''' Z is the depth along the view, negative behind the camera.
    ''' </summary>
    Private Function project(ByVal coord As Vector3) As Vector3
        Dim cam As Camera = Game.CurrentCamera
        Dim f As Vector3 = Vector3.Normalize(cam.Direction)
        Dim r As Vector3 = Vector3.Normalize(New Vector3(f.Y, -f.X, 0))
        Dim u As New Vector3(r.Y * f.Z - r.Z * f.Y, r.Z * f.X - r.X * f.Z, r.X * f.Y - r.Y * f.X)
        Dim d As Vector3 = coord - cam.Position
        Dim depth As Double = d.X * f.X + d.Y * f.Y + d.Z * f.Z
        If depth <= 0 Then Return New Vector3(0, 0, CSng(depth))
        Dim tanHalf As Double = Math.Tan(Helper.DegreeToRadian(cam.FOV) / 2)
        Dim aspect As Double = Game.Resolution.Width / Game.Resolution.Height
        Dim nx As Double = (d.X * r.X + d.Y * r.Y + d.Z * r.Z) / (depth * tanHalf * aspect)
        Dim ny As Double = (d.X * u.X + d.Y * u.Y + d.Z * u.Z) / (depth * tanHalf)
        Return New Vector3(CSng((nx + 1) / 2 * Game.Resolution.Width), CSng((1 - ny) / 2 * Game.Resolution.Height), CSng(depth))
    End Function

    ''' <summary>
    ''' True when a sphere of the given radius around coord is in front of the camera and reaches
    ''' into the screen.
    ''' </summary>
    Public Function isCoordVisible(ByVal coord As Vector3, ByVal radius As Double) As Boolean
        Dim p As Vector3 = project(coord)
        If p.Z <= 0 Then Return False
        Dim margin As Double = radius / (p.Z * Math.Tan(Helper.DegreeToRadian(Game.CurrentCamera.FOV) / 2)) * Game.Resolution.Height / 2
        Return p.X >= -margin AndAlso p.X <= Game.Resolution.Width + margin AndAlso p.Y >= -margin AndAlso p.Y <= Game.Resolution.Height + margin
    End Function

    Public Function CoordToScreen(ByVal coord As Vector3) As Vector2
        Dim p As Vector3 = project(coord)
        Return New Vector2(p.X, p.Y)
    End Function

    ''' <summary>
    ''' Peds within radius of pos flee from the player, except the player and mission characters.
    ''' </summary>
    Public Sub scarePeds(ByVal pos As Vector3, ByVal radius As Double, ByVal fleeTime As Integer)
        For Each p As Ped In World.GetPeds(pos, CSng(radius))
            If Script.Exists(p) AndAlso p <> Game.LocalPlayer.Character AndAlso p.isAlive AndAlso Not p.isRequiredForMission Then
                p.Task.FleeFromChar(Game.LocalPlayer.Character, fleeTime)
            End If
        Next
    End Sub

    Public Function getWantedLevel() As Integer
        Dim level As New Pointer(GetType(Integer))
        [Function].Call("STORE_WANTED_LEVEL", Game.LocalPlayer, level)
        Return CInt(level.Value)
    End Function

    ''' <summary>
    ''' Sets the wanted level; bApplyNow makes it take effect at once instead of on the game's next
    ''' update.
    ''' </summary>
    Public Sub changeWantedLevel(ByVal level As Integer, ByVal bApplyNow As Boolean)
        [Function].Call("ALTER_WANTED_LEVEL", Game.LocalPlayer, level)
        If bApplyNow Then [Function].Call("APPLY_WANTED_LEVEL_CHANGE_NOW", Game.LocalPlayer)
    End Sub

    Public Function game_camera() As Camera
        Return Game.DefaultCamera
    End Function

    Public Function getWidthCoef() As Double
        Return Game.Resolution.Width / 1680
    End Function

    Public Function getHeightCoef() As Double
        Return Game.Resolution.Height / 1050
    End Function

    Public Shared Sub fadeScreenToBlack(ByVal time As Integer)
        Game.FadeScreenOut(time, True)
    End Sub

    Public Shared Sub fadeScreenBackToNormal(ByVal time As Integer)
        Game.FadeScreenIn(time, True)
    End Sub

    ''' <summary>
    ''' Waits in whatever script is running, so shared code can give the game time.
    ''' </summary>
    Public Shared Sub waitEx(ByVal time As Integer)
        Game.WaitInCurrentScript(time)
    End Sub

End Class
