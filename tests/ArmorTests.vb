Imports System.IO
Imports GTA

Public Class ArmorTests
    ''' <summary>
    ''' These are rows of the armor list as Equip counts them. Equip presses Down (row - last row +
    ''' 4) Mod 4 times, so going from MarkIII (2) to Unequip (3) takes one press, and going from
    ''' Unequip back to Drone (0) takes (0 - 3 + 4) Mod 4 = 1.
    ''' </summary>
    Private Const Drone As Integer = 0, MarkIII As Integer = 2, Unequip As Integer = 3

    <Fact>
    Public Sub AnArmorIsEquippedAndTheLastRowGivesBackModelClothesAndAmmo()
        Dim host = GameHost.Started()
        ' Component 3 is set to drawable 5, texture 1 before equipping, so the checks after
        ' Unequip can show that these clothes come back exactly.
        GTA.Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", host.Character, 3, 5, 1)
        ' The 50 rounds are set before the armor goes on, so the last check proves the ammo is
        ' returned rather than kept at whatever the armor left.
        host.Character.Weapons(Weapon.Handgun_Glock).Ammo = 50
        host.Equip(MarkIII)
        Assert.Equal("im_mark3", host.Character.Model.Name)
        Assert.Equal(1000, host.Character.Health)
        Assert.Equal(1, host.Native(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", host.Character, 1))
        ' Ten objects of model cj_dart_6 must exist while Mark III is worn.
        Assert.Equal(10, host.ObjectsOf("cj_dart_6").Count)
        host.Equip(Unequip)
        Assert.Equal("player", host.Character.Model.Name)
        Assert.Equal(100, host.Character.Health)
        Assert.Equal(5, host.Native(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", host.Character, 3))
        Assert.Equal(1, host.Native(Of Integer)("GET_CHAR_TEXTURE_VARIATION", host.Character, 3))
        Assert.Equal(50, host.Character.Weapons(Weapon.Handgun_Glock).Ammo)
    End Sub

    ''' <summary>
    ''' MenuRow(8) opens the main menu and steps down to row 8, and Enter opens the armor options.
    ''' The returned frame text holds the option labels with their values, which the tests search.
    ''' Every test calls this only after an armor is equipped.
    ''' </summary>
    Private Shared Function OptionsMenu(host As GameHost) As String
        host.MenuRow(8)
        Return host.Run("key Enter", "frame")
    End Function

    <Fact>
    Public Sub TheArmorOptionsAreSavedToTheArmorFileAndReadAtTheNextStart()
        Dim host = GameHost.Started()
        host.Equip(MarkIII)
        OptionsMenu(host)
        ' The file checks below depend on this exact key sequence, so if the options menu changes
        ' its row order, these keys reach other options.
        host.Run("key Down", "key Enter", "key Down", "key Down", "key Down", "key Down", "key Down", "key Add")
        ' The armor file sits in the copied game folder under scripts, Iron Man files, Armors, and
        ' is named after the armor.
        Dim file As String = IO.File.ReadAllText(Path.Combine(host.Folder, "scripts", "Iron Man files", "Armors", "Mark III.ini"))
        Assert.Contains("shoulderCannon=True", file)
        Assert.Contains("handCannon=False", file)
        Assert.Contains("back_rep_x_off=0.16", file)
        ' Passing again:=host.Folder starts a fresh host on the same folder without copying, so
        ' the menu can only show these values if they were read back from the saved file.
        Dim again = GameHost.Started(again:=host.Folder)
        again.Equip(MarkIII)
        Dim menu As String = OptionsMenu(again)
        Assert.Contains("Shoulder cannon: True", menu)
        Assert.Contains("Hand cannon: False", menu)
        Assert.Contains("X offset: 0.16", menu)
    End Sub

    <Fact>
    Public Sub AddAndSubtractInTheOpenOptionsChangeNothingOnceTheArmorIsOff()
        Dim host = GameHost.Started()
        host.Equip(MarkIII)
        OptionsMenu(host)
        ' Once the player is moved to 16 56 232, E and five ticks take the armor off while the
        ' options menu opened above stays open, as the model check then shows.
        host.Run("pos 16 56 232", "tick", "key E", "tick 5")
        Assert.Equal("player", host.Character.Model.Name)
        ' With no armor left, Add and Subtract must print nothing containing "error".
        Assert.DoesNotContain("error", host.Run("key Add", "key Subtract", "tick"))
    End Sub

    <Fact>
    Public Sub AKeyMissingFromTheArmorFileTakesItsDefault()
        Dim host = GameHost.Started()
        host.Equip(Drone)
        ' The Drone armor file is expected to lack these keys, so the menu must show the default
        ' values True and 192.
        Dim menu As String = OptionsMenu(host)
        Assert.Contains("Hand cannon: True", menu)
        Assert.Contains("Z rot.: 192", menu)
    End Sub

    <Fact>
    Public Sub WithDeliveryTheHelicopterBringsTheCaseAndReachingItEquips()
        ' GameHost writes this text as the whole IronMan.net.ini, so the settings file holds only
        ' this one key.
        Dim host = GameHost.Started("[general]" & vbLf & "bUseArmorDelivery=1" & vbLf)
        host.Run("mouse 0 -1")
        host.Equip(MarkIII)
        ' With delivery on, equipping leaves the plain player model until the case is reached.
        Assert.Equal("player", host.Character.Model.Name)
        Dim armorCase As GTA.Object = host.ObjectsOf("cj_case_1").Single()
        ' The loop waits at most 1000 ticks for the case to be let go at height 0, so a delivery
        ' that never ends fails the next assert instead of hanging the test.
        For i As Integer = 1 To 1000
            If Not armorCase.isAttachedSomewhere AndAlso armorCase.Position.Z = 0 Then Exit For
            host.Run("tick")
        Next
        Assert.False(armorCase.isAttachedSomewhere)
        ' Standing on the case's position for one tick is enough to put the armor on.
        host.Character.Position = armorCase.Position
        host.Run("tick")
        Assert.Equal("im_mark3", host.Character.Model.Name)
    End Sub

    <Fact>
    Public Sub WithDeliveryEnterAfterTheWaitEquipsAtOnce()
        Dim host = GameHost.Started("[general]" & vbLf & "bUseArmorDelivery=1" & vbLf)
        ' Equip returns what the host printed for its Enter and tick, which must include the skip
        ' prompt.
        Assert.Contains("Press enter to skip delivery...", host.Equip(MarkIII))
        ' Enter is held for 25 ticks before release; after that the armor must already be on.
        host.Run("hold Enter", "tick 25", "release Enter")
        Assert.Equal("im_mark3", host.Character.Model.Name)
    End Sub
End Class
