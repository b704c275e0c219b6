' Wraps controller input natives: the constructor allocates four integer native pointers,
' UpdateAnalogueSticksData has the game fill them with stick positions, and isButtonDown queries
' one button code. Both call the game only while a controller is in use, and stick reads also
' require PacketNumber to be positive.
Imports System.Windows.Forms

Public Class XControls
    ''' <summary>
    ''' The game writes stick axis values into these; the constructor zeroes them.
    ''' </summary>
    Public leftStick_x As GTA.Native.Pointer
    Public leftStick_y As GTA.Native.Pointer
    Public rightStick_x As GTA.Native.Pointer
    Public rightStick_y As GTA.Native.Pointer

    ''' <summary>
    ''' Button codes passed to IS_BUTTON_PRESSED.
    ''' </summary>
    Public BUTTON_BACK As Short = 13
    Public BUTTON_START As Short = 12
    Public BUTTON_X As Short = 14
    Public BUTTON_Y As Short = 15
    Public BUTTON_A As Short = 16
    Public BUTTON_B As Short = 17
    Public BUTTON_DPAD_UP As Short = 8
    Public BUTTON_DPAD_DOWN As Short = 9
    Public BUTTON_DPAD_LEFT As Short = 10
    Public BUTTON_DPAD_RIGHT As Short = 11
    Public BUTTON_TRIGGER_LEFT As Short = 5
    Public BUTTON_TRIGGER_RIGHT As Short = 7
    Public BUTTON_BUMPER_LEFT As Short = 4
    Public BUTTON_BUMPER_RIGHT As Short = 6
    Public BUTTON_STICK_LEFT As Short = 18
    Public BUTTON_STICK_RIGHT As Short = 19
    ''' <summary>
    ''' Starts at 1, and each isButtonDown call with a controller counts it up, wrapping from 9999
    ''' to 0; at 0, stick reads pause until the next counted button query.
    ''' </summary>
    Public PacketNumber As Integer = 0

    Public Sub New()
        leftStick_x = New GTA.Native.Pointer(GetType(Integer))
        leftStick_y = New GTA.Native.Pointer(GetType(Integer))
        rightStick_x = New GTA.Native.Pointer(GetType(Integer))
        rightStick_y = New GTA.Native.Pointer(GetType(Integer))
        leftStick_x.SetValue(0)
        leftStick_y.SetValue(0)
        rightStick_x.SetValue(0)
        rightStick_y.SetValue(0)
        PacketNumber = 1
    End Sub
    Public Function usingController() As Boolean
        Return GTA.Native.Function.Call(Of Boolean)("IS_USING_CONTROLLER")
    End Function
    Public Sub UpdateAnalogueSticksData(Optional control_number As Short = 0)
        If usingController() AndAlso PacketNumber > 0 Then
            GTA.Native.Function.Call("GET_POSITION_OF_ANALOGUE_STICKS", control_number, leftStick_x, leftStick_y, rightStick_x, rightStick_y)
        End If
    End Sub
    ''' <summary>
    ''' Returns False with no controller, without touching PacketNumber.
    ''' </summary>
    Public Function isButtonDown(button As Short, Optional control_number As Short = 0) As Boolean
        If usingController() Then
            PacketNumber += 1
            If PacketNumber > 9999 Then PacketNumber = 0
            Return GTA.Native.Function.Call(Of Boolean)("IS_BUTTON_PRESSED", control_number, button)
        End If
        Return False
    End Function
End Class
