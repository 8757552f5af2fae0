' Runs a traffic callout in which a random vehicle and driver spawn on a street near the player
' and cruise until the player closes in, when an LSPDFR pursuit begins. OnBeforeCalloutDisplayed
' reads the language and difficulty settings and picks the spawn point. OnCalloutAccepted spawns
' the suspect and starts a fiber running MonitorSuspectBehavior once a second. That loop starts
' the pursuit and then calls UpdateAIDrivingBehavior, which makes the driver react to where the
' player's car sits relative to it. EndCallout clears CalloutActive, which stops the loop, then
' releases the entities and ends the callout.
Imports Rage
Imports Rage.Native
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports System.Drawing
Imports System.Windows.Forms

Namespace Callouts.Traffic
    <CalloutInfo("RecklessDriving", CalloutProbability.Medium)>
    Public Class RecklessDriving
        Inherits Callout

        Private Const DEBUG_MODE As Boolean = True

        Private SpawnPoint As Vector3
        Private CalloutVehicle As Vehicle
        Private CalloutPed As Ped
        Private CalloutBlip As Blip
        Private Difficulty As Integer
        ''' <summary>
        ''' This is the loop condition of MonitorSuspectBehavior; only EndCallout sets it to False,
        ''' so the fiber exits on its next check.
        ''' </summary>
        Private CalloutActive As Boolean = True
        Private i18n As i18nManager
        Private Player As Ped
        Private Pursuit As LHandle
        ''' <summary>
        ''' Set by StartPursuit so only one pursuit is created; it also gates
        ''' UpdateAIDrivingBehavior and the ForceEndPursuit call in EndCallout.
        ''' </summary>
        Private PursuitStarted As Boolean = False
        Private fleeSpeed As Single = 160.0F
        Private lastFleeTime As Integer = 0
        ''' <summary>
        ''' Game time in milliseconds of the last maneuver roll; from 0, the first roll can happen
        ''' once game time reaches 5000.
        ''' </summary>
        Private lastBehaviorTime As Integer = 0

        Private Shared ReadOnly VehicleModels As String() = {"SULTAN", "INFERNUS", "CHEETAH", "TURISMOR", "COMET", "BANSHEE", "BUFFALO", "FUTO", "DOMINATOR", "FUROREGT", "TAXI", "BUS", "RENTALBUS", "BLAZER", "BOXVILLE", "BOBCATXL", "CADDY", "PICADOR", "PACKER", "PATRIOT", "PEYOTE", "PRIMO", "RAPIDGT", "CASCO", "CAMPER", "TAILGATER2", "T20", "SABREGT2", "ASTEROPE", "STANIER", "EMPEROR", "INTRUDER", "REGINA", "STRATUM", "WASHINGTONT", "GAUNTLET", "PHOENIX", "BULLET", "ZENTORNO", "REAPER", "BTYPE", "HOTKNIFE", "COQUETTE", "RUBBLE", "TIPTRUCK", "DUMP", "PHANTOM", "MULE", "HAULER", "YOUGA", "BURRITO", "COACH", "AIRBUS", "TOURBUS", "BATI", "SANCHEZ", "NEMESIS", "DIABLOUS", "AKUMA", "SADLER", "DLOADER", "RANCHERXL", "REBEL", "BFINJECTION", "TRACTOR", "TRACTOR2", "TRACTOR3", "FAGGIO", "STRETCH", "ROMERO", "PANTO", "TACO", "CADDY2", "CADDY3"}
        Private Shared ReadOnly PedModels As String() = {"a_m_y_business_01", "a_f_y_hipster_02", "s_m_m_trucker_01", "a_m_y_skater_01"}
        ''' <summary>
        ''' One Random shared by all instances, used for the heading, the model picks and the four
        ''' chance rolls.
        ''' </summary>
        Private Shared ReadOnly rnd As New Random()

        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Try
                ' Missing settings fall back to English and difficulty 2.
                Dim lang As String = Main.LoadSetting("language", "en")
                i18n = New i18nManager(lang)

                ' Only the text before the first space is kept, so "3 extra" yields 3; non-numeric
                ' text makes CInt throw, and the catch returns False, so the callout is not
                ' offered.
                Dim diffStr As String = Main.LoadSetting("difficulty", "2").Split(" "c)(0)
                Difficulty = CInt(diffStr)

                Player = Game.LocalPlayer.Character
                ' A point 500 units from the player is snapped to a street position, which serves
                ' as both the callout position and the spawn point used on acceptance.
                SpawnPoint = World.GetNextPositionOnStreet(Player.Position.Around(500))
                CalloutPosition = SpawnPoint
                ShowCalloutAreaBlipBeforeAccepting(SpawnPoint, 50.0F)
                AddMinimumDistanceCheck(100.0F, SpawnPoint)

                CalloutMessage = i18n.GetText("recklessdriving_callout")
                CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & Difficulty

                ' Returning the base result lets LSPDFR go on to display the callout; the catch
                ' returns False instead.
                Return MyBase.OnBeforeCalloutDisplayed()
            Catch ex As Exception
                Game.LogTrivial("[GarmeMexs - RecklessDriving] Error in OnBeforeCalloutDisplayed! " & ex.Message)
                Return False
            End Try
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Try
                ' A whole degree from 0 to 359, shared by the car and the driver.
                Dim heading As Single = rnd.Next(0, 360)
                Dim vehicleModel As String = VehicleModels(rnd.Next(VehicleModels.Length))
                Dim pedModel As String = PedModels(rnd.Next(PedModels.Length))

                CalloutVehicle = New Vehicle(vehicleModel, SpawnPoint, heading)
                CalloutVehicle.IsPersistent = True

                CalloutPed = New Ped(pedModel, SpawnPoint, heading)
                ' Seat index -1 is the driver's seat.
                CalloutPed.WarpIntoVehicle(CalloutVehicle, -1)
                CalloutPed.IsPersistent = True
                ' Together with the blocking natives below, this keeps the driver's tasks from
                ' being replaced by ambient events.
                CalloutPed.BlockPermanentEvents = True
                CalloutPed.KeepTasks = True

                CalloutPed.RelationshipGroup = "CRIMINALS"
                ' StartPursuit sets these same flee and combat attributes again when the pursuit
                ' begins.
                NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", CUInt(CalloutPed.Handle), 0, True)
                NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CUInt(CalloutPed.Handle), 46, True)
                NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CUInt(CalloutPed.Handle), 17, False)
                NativeFunction.CallByName(Of Boolean)("SET_BLOCKING_OF_NON_TEMPORARY_EVENTS", CUInt(CalloutPed.Handle), True)
                NativeFunction.CallByName(Of Boolean)("TASK_SET_BLOCKING_OF_NON_TEMPORARY_EVENTS", CUInt(CalloutPed.Handle), True)
                CalloutPed.CanBePulledOutOfVehicles = False
                CalloutPed.CanRagdoll = False
                CalloutPed.KeepTasks = True

                ' The blip follows the vehicle rather than the ped and shows a route to it.
                CalloutBlip = CalloutVehicle.AttachBlip()
                CalloutBlip.Color = Color.Red
                CalloutBlip.EnableRoute(Color.Blue)

                ' A speed of 999 is far above any car's top speed, so only the car limits the
                ' driver.
                CalloutPed.Tasks.CruiseWithVehicle(CalloutVehicle, 999.0F, VehicleDrivingFlags.Normal)

                ' Runs in its own fiber so its sleeps don't block this method; it must start after
                ' both entities exist, because its first check reads them.
                GameFiber.StartNew(AddressOf MonitorSuspectBehavior)

                Return MyBase.OnCalloutAccepted()
            Catch ex As Exception
                Game.LogTrivial("[GarmeMexs - RecklessDriving] Error in OnCalloutAccepted! " & ex.Message)
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Each pass runs in order: existence check, pursuit start within 100 units, driving update
        ''' once the pursuit runs, then the arrest-or-death check. An exception ends the callout if
        ''' it is still active.
        ''' </summary>
        Private Sub MonitorSuspectBehavior()
            Try
                While CalloutActive
                    ' If either entity no longer exists, the callout ends.
                    If Not CalloutPed.Exists() OrElse Not CalloutVehicle.Exists() Then
                        EndCallout()
                        Exit While
                    End If

                    ' The PursuitStarted test keeps StartPursuit to one call while the player
                    ' stays close.
                    If Player.Position.DistanceTo(CalloutVehicle.Position) < 100.0F AndAlso Not PursuitStarted Then
                        StartPursuit()
                    End If

                    If PursuitStarted Then
                        UpdateAIDrivingBehavior()
                    End If

                    If CalloutPed.IsCuffed OrElse Not CalloutPed.IsAlive Then
                        EndCallout()
                        Exit While
                    End If

                    ' Yields the fiber so the game keeps running; a maneuver can add another 500
                    ' ms to a pass.
                    GameFiber.Sleep(1000)
                End While
            Catch ex As Exception
                Game.LogTrivial("[GarmeMexs - RecklessDriving] Error in MonitorSuspectBehavior! " & ex.Message)
                If CalloutActive Then EndCallout()
            End Try
        End Sub

        ''' <summary>
        ''' Projects the target's offset onto the vehicle's right, forward and up axes. Example: for
        ''' a car facing world +Y with right +X and up +Z, a target 10 east and 4 north of it gives
        ''' (10, 4, 0).
        ''' </summary>
        Private Function GetRelativePositionToVehicle(vehicle As Vehicle, targetPos As Vector3) As Vector3
            ' Normale Blickrichtung, Rechtsvektor, Aufwärtsvektor, Ursprungsposition
            Dim forward = vehicle.ForwardVector
            Dim right = vehicle.RightVector
            Dim up = vehicle.UpVector
            Dim origin = vehicle.Position

            ' Differenz zwischen Ziel und Fahrzeugposition
            Dim relativePos = targetPos - origin

            ' Relativer Punkt in lokalen Fahrzeugkoordinaten (X = rechts/links, Y = vorn/hinten)
            Dim x = Vector3.Dot(relativePos, right)    ' nach rechts positiv
            Dim y = Vector3.Dot(relativePos, forward)  ' nach vorne positiv
            Dim z = Vector3.Dot(relativePos, up)       ' oben/unten

            Return New Vector3(x, y, z)
        End Function

        ''' <summary>
        ''' Only when the player is in a vehicle within 30 units, and at most once every 5000 ms,
        ''' does this roll for a maneuver based on where the player's car sits. It then reissues the
        ''' cruise task.
        ''' </summary>
        Private Sub UpdateAIDrivingBehavior()
            Try
                If Not Player.Exists() OrElse Not CalloutVehicle.Exists() OrElse Not CalloutPed.Exists() Then Return
                ' With False, a vehicle the player is still getting into does not count.
                If Not Player.IsInAnyVehicle(False) Then Return

                Dim playerVeh As Vehicle = Player.CurrentVehicle
                If playerVeh Is Nothing OrElse Not playerVeh.Exists() Then Return

                Dim distance As Single = playerVeh.Position.DistanceTo(CalloutVehicle.Position)

                ' 📏 Entfernung prüfen
                If distance > 30.0F Then
                    Game.DisplaySubtitle("📏 Spieler zu weit entfernt: " & distance.ToString("0.0") & "m")
                    Return
                End If

                ' The cooldown is checked after the distance, so passes made while the player is
                ' far away leave lastBehaviorTime unchanged.
                If Game.GameTime < lastBehaviorTime + 5000 Then Return
                lastBehaviorTime = CInt(Game.GameTime)

                ' 📐 Richtung to coords

                Dim relativePos As Vector3 = GetRelativePositionToVehicle(CalloutVehicle, playerVeh.Position)

                ' Debug-Ausgabe
                Game.DisplaySubtitle($"📍 X: {relativePos.X:0.00} | Y: {relativePos.Y:0.00} | Distanz: {distance:0.0}m")

                ' Projecting toPlayer onto these axes gives the same side and forward values as
                ' relativePos.X and relativePos.Y above.
                Dim suspectForward As Vector3 = CalloutVehicle.ForwardVector
                Dim suspectRight As Vector3 = CalloutVehicle.RightVector
                Dim toPlayer As Vector3 = playerVeh.Position - CalloutVehicle.Position

                Dim sideDot As Single = Vector3.Dot(toPlayer, suspectRight)
                Dim forwardDot As Single = Vector3.Dot(toPlayer, suspectForward)

                ' Four independent rolls from 0 to 99; each branch reads only its own roll.
                Dim chanceReverse As Integer = rnd.Next(0, 100)
                Dim chanceBrake As Integer = rnd.Next(0, 100)
                Dim chanceRam As Integer = rnd.Next(0, 100)
                Dim chanceTurn As Integer = rnd.Next(0, 100)

                ' Branches are tested in order, so a forward or rear offset beyond 5 units wins
                ' over any side offset. Example: forwardDot 8 with sideDot 6 lands here, and the
                ' action fires only for chanceReverse 86 to 99, a 14 percent chance.
                If forwardDot > 5.0F Then
                    If chanceReverse > 85 Then
                        Game.DisplayNotification("🔁 Spieler vorne → Umdrehen! (" & chanceReverse & ")")
                        NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_TEMP_ACTION", CUInt(CalloutPed.Handle), CUInt(CalloutVehicle.Handle), 7, 2500)
                    End If
                ElseIf forwardDot < -5.0F Then
                    ' The player is more than 5 units behind, and only rolls of 91 to 99 fire, a 9
                    ' percent chance.
                    If chanceBrake > 90 Then
                        Game.DisplayNotification("🛑 Spieler hinten → Vollbremsung! (" & chanceBrake & ")")
                        CalloutPed.Tasks.PerformDrivingManeuver(CalloutVehicle, VehicleManeuver.HandBrakeTurnLeftAndReverse)
                        ' The sleep runs inside the monitor fiber, delaying that pass, between the
                        ' maneuver and the second action.
                        GameFiber.Sleep(500)
                        NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_TEMP_ACTION", CUInt(CalloutPed.Handle), CUInt(CalloutVehicle.Handle), 33, 2500)
                    End If
                ElseIf Math.Abs(sideDot) > 2.0F Then
                    Dim sideLabel As String = If(sideDot > 0, "rechts", "links")
                    ' The sign of sideDot picks one action code for right and another for left;
                    ' the turn and the ram use the same code and differ only in duration, 3000
                    ' against 1000 ms.
                    Dim maneuver As Integer = If(sideDot > 0, 11, 10)

                    ' The turn is tried first: it needs a nearby intersection and chanceTurn of 80
                    ' or more (20 percent). Otherwise the ram needs chanceRam of 85 or more (15
                    ' percent).
                    If IsNearIntersection(CalloutVehicle.Position) AndAlso chanceTurn >= 80 Then
                        Game.DisplayNotification("↪️ Spieler " & sideLabel & " → Abbiegen! (" & chanceTurn & ")")
                        NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_TEMP_ACTION", CUInt(CalloutPed.Handle), CUInt(CalloutVehicle.Handle), maneuver, 3000)
                    ElseIf chanceRam >= 85 Then
                        Game.DisplayNotification("💥 Spieler " & sideLabel & " → Rammen! (" & chanceRam & ")")
                        NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_TEMP_ACTION", CUInt(CalloutPed.Handle), CUInt(CalloutVehicle.Handle), maneuver, 1000)
                    End If
                Else
                    ' Within 5 units forward or back and 2 units sideways, nothing is done.
                    Game.DisplayNotification("😐 Position unklar – keine Aktion")
                End If

                ' Reissued after every roll, whether or not an action was given.
                CalloutPed.Tasks.CruiseWithVehicle(CalloutVehicle, 999.0F, VehicleDrivingFlags.Normal)

            Catch ex As Exception
                ' Errors are only logged here, so the monitor loop keeps running.
                Game.LogTrivial("[GarmeMexs - RecklessDriving] Fehler in UpdateAIDrivingBehavior: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' The probes run 20 units along the world X and Y axes, not the vehicle's axes. A probe
        ''' counts when the street point nearest to it lies within 15 units of the probe. Three
        ''' or more counts mean an intersection.
        ''' </summary>
        Private Function IsNearIntersection(position As Vector3) As Boolean
            Dim dir1 = position + New Vector3(20, 0, 0)
            Dim dir2 = position + New Vector3(-20, 0, 0)
            Dim dir3 = position + New Vector3(0, 20, 0)
            Dim dir4 = position + New Vector3(0, -20, 0)

            Dim streetDirections As Integer = 0

            If World.GetNextPositionOnStreet(dir1).DistanceTo(dir1) < 15 Then streetDirections += 1
            If World.GetNextPositionOnStreet(dir2).DistanceTo(dir2) < 15 Then streetDirections += 1
            If World.GetNextPositionOnStreet(dir3).DistanceTo(dir3) < 15 Then streetDirections += 1
            If World.GetNextPositionOnStreet(dir4).DistanceTo(dir4) < 15 Then streetDirections += 1

            ' Example: if street points lie within 15 units of the east, west and north probes,
            ' but the nearest to the south probe is 18 away, the count is 3 and the result is
            ' True.
            Return streetDirections >= 3
        End Function

        ''' <summary>
        ''' Creates the pursuit with the suspect, makes it active for the player and sets
        ''' PursuitStarted before requesting backup by difficulty.
        ''' </summary>
        Private Sub StartPursuit()
            Game.DisplayNotification(i18n.GetText("recklessdriving_suspect_fleeing"))

            Pursuit = Functions.CreatePursuit()
            Functions.AddPedToPursuit(Pursuit, CalloutPed)
            Functions.SetPursuitIsActiveForPlayer(Pursuit, True)
            PursuitStarted = True
            CalloutPed.RelationshipGroup = "CRIMINALS"

            NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", CUInt(CalloutPed.Handle), 0, True)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CUInt(CalloutPed.Handle), 46, True)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CUInt(CalloutPed.Handle), 17, False)

            ' Difficulty-based backups
            Select Case Difficulty
                ' Difficulties 2, 3 and any unlisted value request no backup. All responses go to
                ' SpawnPoint, not to the suspect's current position.
                Case 4
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.LocalUnit)
                Case 5
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.LocalUnit)
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.LocalUnit)
                Case 6
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.AirUnit)
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.LocalUnit)
                Case 7
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.AirUnit)
                    Functions.RequestBackup(SpawnPoint, EBackupResponseType.Pursuit, EBackupUnitType.NooseTeam)
            End Select
        End Sub

        ''' <summary>
        ''' CalloutActive is cleared first so the monitor loop stops even when it is the caller. The
        ''' pursuit is force-ended only if it was started and is still running. The blip is deleted,
        ''' and the car and driver are dismissed before End is called.
        ''' </summary>
        Private Sub EndCallout()
            CalloutActive = False
            Game.DisplayNotification(i18n.GetText("recklessdriving_callout_completed"))

            If PursuitStarted AndAlso Pursuit IsNot Nothing AndAlso Functions.IsPursuitStillRunning(Pursuit) Then
                Functions.ForceEndPursuit(Pursuit)
            End If

            If CalloutBlip IsNot Nothing AndAlso CalloutBlip.Exists() Then CalloutBlip.Delete()
            If CalloutVehicle IsNot Nothing AndAlso CalloutVehicle.Exists() Then CalloutVehicle.Dismiss()
            If CalloutPed IsNot Nothing AndAlso CalloutPed.Exists() Then CalloutPed.Dismiss()

            [End]()
        End Sub
    End Class
End Namespace
