' Declares small helper types nested inside IronMan: a record with a display name, a model name
' and two positions, an on-screen message timer, a texture loaded from a file, a dart that is
' either attached to a ped or hidden, and per-ped state for TSuperGuy. TDisplayMsg is armed by
' Display and then drawn by calling Tick once per graphics frame until its count runs out. TDarts
' moves between attached and hidden: attach takes a hidden dart back through OH.releaseObject, and
' Hide hands it to OH.hideObject. TSuperGuy adds only a cached collision switch and a
' health-change check to its fields.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA

Partial Public Class IronMan
    Inherits Script

#Region "Custom Class"

    Private Class TArmorInTower
        Public displayName As String
        Public modelName As String
        Public positionModel As Vector3
        Public positionActivator As Vector3
    End Class

#End Region

#Region "Recorder"
#End Region

    Private Class TDisplayMsg
        Dim sMsg As String = ""
        ''' <summary>
        ''' time is the display budget and timeCount the amount used so far; Tick adds a fixed 20
        ''' per call rather than elapsed time, so the default 3000 lasts 150 calls.
        ''' </summary>
        Dim time As Double = 3000
        Dim timeCount As Double = 0
        Dim bDisplay As Boolean = False
        Dim x As Short

        ''' <summary>
        ''' Resets the count and recomputes x on every call, so a new message replaces the one on
        ''' screen and restarts its time.
        ''' </summary>
        Public Sub Display(ByVal sMessage As String, Optional ByVal display_time As Double = 3000)
            'Center message
            'increment of x = one character 10 px
            bDisplay = False
            time = display_time
            timeCount = 0
            ' Four spaces are appended, but Trim removes them before both length checks, so an
            ' empty or blank message leaves bDisplay False and nothing is drawn.
            sMsg = sMessage & "    "
            bDisplay = sMsg.Trim.Length > 0
            ' Shifts left from 840 by half the trimmed length at 10 px per character; e.g. "HELLO"
            ' has 5 characters, so x = 840 - 2.5 * 10 = 815. The / is floating division and the
            ' result is rounded when stored in the Short.
            x = 840 - (((sMsg.Trim.Length) / 2) * 10)
        End Sub

        Public Sub Tick(ByVal e As GTA.GraphicsEventArgs)
            If bDisplay AndAlso sMsg.Length > 0 AndAlso timeCount < time Then
                timeCount += 20
                ' x is scaled by height_Coef when drawn, while y stays fixed at 950.
                drawTextAuxEffect2(e, sMsg, (x * height_Coef), 950, Color.LightBlue)
            End If
        End Sub

    End Class

    Private Class TTexNumber
        Public tex As Texture

        Sub New(ByVal sFile As String)
            Try
                ' If reading or decoding the file throws, the exception is swallowed and tex stays
                ' Nothing.
                tex = New Texture(IO.File.ReadAllBytes(sFile))
            Catch ex As Exception
            End Try
        End Sub
    End Class

    Private Class TDarts
        Public dart As GTA.Object = Nothing
        Public launched As Boolean = False
        Public targetReady As Boolean = False
        Public readyToBlowUp As Boolean = False
        Public target As Ped = Nothing
        Public targetVeh As Vehicle = Nothing
        Public targetSuperGuy As Ped = Nothing
        Public PTFXFlight As Integer
        Public PTFXHit As Integer
        Public initial_direction As Vector3
        Public attachPos As Vector3
        Public IDsndMove As Integer = 0
        Public timeOut As Double = 0
        Public attachBone As Bone = CType(14752, Bone)
        Public attachRotation As Vector3 = Vector3.Zero
        Public diameterMulti As Double = 1
        Public hidden As Boolean = False
        Public attached As Boolean = False

        ''' <summary>
        ''' Returns at once when already attached, so repeated calls do not re-attach; a hidden dart
        ''' is first released from OH so it can be shown again.
        ''' </summary>
        Public Sub attach(ByVal tped As Ped)
            'If the object was hidden we take it
            If attached Then
                Exit Sub
            End If
            If hidden Then
                IronMan.OH.releaseObject(dart, True, False)
            End If

            'Stop flight ptfx
            stopPTFX(PTFXFlight)

            'Ignore darts collisions with owner
            Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", dart, False)

            'position in ped depends on weapon class
            If playerArmor.weaponSet = eWeaponSet.NONE Then
                dart.AttachToPed(tped, attachBone, attachPos, attachRotation)
            Else
                dart.AttachToPed(tped, CType(0, Bone), New Vector3(0.15F, 0.0F, 0.6F), attachRotation)
            End If
            dart.isOnFire = False
            ' hidden and attached are kept opposite: attach clears hidden and Hide clears
            ' attached.
            hidden = False
            attached = True

        End Sub

        ''' <summary>
        ''' Returns if already hidden; otherwise clears the launch, target-ready, blow-up and
        ''' attached flags and timeOut so a later launch starts fresh. The target, targetVeh and
        ''' targetSuperGuy references are left as they are.
        ''' </summary>
        Public Sub Hide()
            'Hide and release
            If hidden Then
                Exit Sub
            End If
            attached = False
            launched = False
            readyToBlowUp = False
            dart.isOnFire = False
            targetReady = False
            timeOut = 0
            Native.Function.Call("SET_OBJECT_RECORDS_COLLISIONS", dart, False)

            OH.hideObject(dart, True)
            hidden = True
        End Sub
    End Class

    Partial Private Class TSuperGuy
        Public p As Ped = Nothing
        Public r As GTA.Object = Nothing
        Public AimingTime As Double = 0
        Public AimCoolDown As Double = 0
        Public bLaunched As Boolean = False
        Public bLocked As Boolean = False
        Public flightDir As Vector3
        Public timeOut As Double = 0
        Public bReadyToBlowUp As Boolean = False
        Public IDMoveSound As Integer
        Public PTFXMove As Integer
        Public followTime As Double = 0
        Public heli As Vehicle = Nothing
        Public blip As Blip
        Public isRagDoll As Boolean = False
        Public unstableTime As Double = 0
        Public ptfxL As Integer
        Public ptfxR As Integer
        Public ptfxDamage As Integer
        Private bCollision As Boolean = True
        Public targetPed As Ped = Nothing
        Public targetPedSecondary As Ped = Nothing
        Public enemy As Boolean = True

        Public timeToReact As Double = 0
        Public timeReacting As Double = 0
        Public reactDir As Vector3

        Public explosionEffectTime As Double = 0
        Public stuckTime As Double = 0

        Public moveForce As Double = 1
        Private lastHealth As Short = -999

        Private ptfxCannon As Integer
        Private ptfxCannonMuz As Integer
        Private timeIntervalShootCannon As Double = 10

        Public timeToExplode As Double = 2000

        'Helicopter control
        Public heliPassenger As Boolean = False

        'Guns
        Public removeTime As Double = -666
        Public armor As TArmor
        Public rocketPos2D As Vector2
        Public rocketVisible As Boolean = False

        ''' <summary>
        ''' bCollision caches the last state sent and starts True, so set_char_collision is only
        ''' called when the requested state differs from it.
        ''' </summary>
        Public Sub collision(ByVal bcol As Boolean)
            If bCollision <> bcol Then
                Native.Function.Call("set_char_collision", p, bcol)
                bCollision = bcol
            End If
        End Sub

        ''' <summary>
        ''' lastHealth starts at -999, so the first call only records the health and returns False.
        ''' After that it returns True once per change: readings of 200, 180, 180 give False, True,
        ''' False.
        ''' </summary>
        Public Function lifeChanged() As Boolean
            If lastHealth <> -999 AndAlso lastHealth <> p.Health Then
                lastHealth = p.Health
                Return True
            End If
            lastHealth = p.Health
            Return False
        End Function

    End Class

#Region "GLOBAL FUNCTIONS"

#End Region

End Class
