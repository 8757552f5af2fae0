' Stand-in for RAGE Plugin Hook's native calls (namespace Rage.Native). Every native answers
' default(T), except those whose answer the plug-in reads, which follow the stand-in world.
Imports System.Runtime.InteropServices

Namespace Rage.Native

    Public NotInheritable Class NativeFunction
        Private Shared keyboardState As Integer = -1
        Private Shared keyboardText As IntPtr = IntPtr.Zero

        ''' <summary>Called by the host's keyboard command: the text confirmed, or Nothing to cancel.</summary>
        Friend Shared Function AnswerKeyboard(text As String) As Boolean
            If keyboardState <> 0 Then Return False
            If keyboardText <> IntPtr.Zero Then Marshal.FreeHGlobal(keyboardText)
            keyboardText = If(text Is Nothing, IntPtr.Zero, Marshal.StringToHGlobalAnsi(text))
            keyboardState = If(text Is Nothing, 2, 1)
            Return True
        End Function

        Private Shared Function Target(arg As Object) As Object
            If TypeOf arg Is Entity Then Return arg
            If TypeOf arg Is PoolHandle Then Return World.FromHandle(DirectCast(arg, PoolHandle).Value)
            If TypeOf arg Is Integer OrElse TypeOf arg Is UInteger Then Return World.FromHandle(CUInt(Convert.ToInt64(arg) And &HFFFFFFFFL))
            Return Nothing
        End Function

        Private Shared Function Point(args As Object(), first As Integer) As Vector3
            Return New Vector3(Convert.ToSingle(args(first)), Convert.ToSingle(args(first + 1)), Convert.ToSingle(args(first + 2)))
        End Function

        Public Shared Function CallByName(Of T)(name As String, ParamArray args As Object()) As T
            Dim answer As Object = Nothing
            Dim ped = TryCast(If(args.Length > 0, Target(args(0)), Nothing), Ped)
            Select Case name
                Case "HAS_MODEL_LOADED", "HAS_ANIM_DICT_LOADED"
                    ' These are true at once because nothing is streamed here, whereas in the game
                    ' they stay false until the earlier load request completes.
                    answer = True
                Case "ADD_BLIP_FOR_ENTITY"
                    answer = CInt(New Blip(DirectCast(Target(args(0)), Entity)).Handle.Value)
                Case "SET_BLIP_DISPLAY"
                    DirectCast(Target(args(0)), Blip).Hidden = Convert.ToInt32(args(1)) = 0
                Case "SET_ENTITY_COORDS_NO_OFFSET"
                    DirectCast(Target(args(0)), Entity).Position = Point(args, 1)
                Case "SET_PED_INTO_VEHICLE"
                    ped.WarpIntoVehicle(DirectCast(Target(args(1)), Vehicle), Convert.ToInt32(args(2)))
                Case "TASK_LEAVE_VEHICLE"
                    ped.LeaveVehicle()
                    ped.TaskName = name
                Case "TASK_FOLLOW_NAV_MESH_TO_COORD"
                    ped.TravelTo(Point(args, 1), "walk to " & Point(args, 1).ToString())
                Case "TASK_VEHICLE_DRIVE_TO_COORD"
                    ped.TravelTo(Point(args, 2), "drive to " & Point(args, 2).ToString())
                Case "ATTACH_VEHICLE_TO_TOW_TRUCK"
                    DirectCast(Target(args(1)), Vehicle).TowTruck = DirectCast(Target(args(0)), Vehicle)
                Case "IS_VEHICLE_ATTACHED_TO_TOW_TRUCK"
                    answer = DirectCast(Target(args(1)), Vehicle).TowTruck Is Target(args(0))
                Case "GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS"
                    Dim e = DirectCast(Target(args(0)), Entity)
                    Dim offset = Point(args, 1)
                    answer = e.Position + e.RightVector * offset.X + e.ForwardVector * offset.Y + e.UpVector * offset.Z
                Case "HAS_ENTITY_CLEAR_LOS_TO_ENTITY"
                    Dim other = TryCast(Target(args(1)), Entity)
                    ' No line of sight is traced: an existing ped and any existing entity always
                    ' count as in view, whereas the game checks for obstacles between them.
                    answer = ped IsNot Nothing AndAlso ped.Exists() AndAlso other IsNot Nothing AndAlso other.Exists()
                Case "SET_VEHICLE_NUMBER_PLATE_TEXT"
                    DirectCast(Target(args(0)), Vehicle).LicensePlate = CStr(args(1))
                Case "DISPLAY_ONSCREEN_KEYBOARD"
                    ' The native's arguments, such as the title and the default text, are ignored;
                    ' the host's keyboard command gives the answer that the game would take from
                    ' the player.
                    keyboardState = 0
                    Game.Print("keyboard", "open: answer with 'keyboard TEXT', or 'keyboard' to cancel")
                Case "UPDATE_ONSCREEN_KEYBOARD"
                    answer = keyboardState
                Case "GET_ONSCREEN_KEYBOARD_RESULT"
                    answer = keyboardText
                Case Else
                    If name.StartsWith("TASK_") AndAlso ped IsNot Nothing Then ped.TaskName = name
            End Select
            Return If(answer Is Nothing, Nothing, DirectCast(answer, T))
        End Function
    End Class

End Namespace
