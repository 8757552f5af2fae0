' Runs a traffic callout in which a tractor-type vehicle and its driver spawn at one of three
' fixed road positions and, depending on a difficulty setting, drive waypoints, act drunk or
' hostile, or flee in a pursuit. OnBeforeCalloutDisplayed picks the spawn point and scenario, and
' OnCalloutAccepted spawns the vehicle and driver, then calls SetupScenario. SetupScenario starts
' background fibers for waypoint driving, honking traffic and player-proximity triggers, while
' Monitor polls every two seconds for end conditions. The fibers share two flags: StartPursuit
' sets PursuitStarted, which stops the waypoint and proximity loops, and EndCallout or Cleanup
' clear calloutActive, which ends the Monitor, traffic and proximity loops.
Imports System.Drawing
Imports Rage
Imports Rage.Native
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts

Namespace Callouts.Traffic
<CalloutInfo("TractorOnHighway", CalloutProbability.Medium)>
Public Class TractorOnHighway
    Inherits Callout

    ''' <summary>
    ''' One fixed spawn entry; its Location is later matched against CalloutPosition to recover its
    ''' Heading and Waypoints.
    ''' </summary>
    Private Structure TractorSpawn
        Public Property Location As Vector3
        Public Property Heading As Single
        Public Property Waypoints As List(Of Vector3)
    End Structure

    ''' <summary>
    ''' Passed as the driving style to CruiseWithVehicle in StartPursuit.
    ''' </summary>
    Private Enum DrivingStyle
        Normal = 786603
        Careful = 786603
        AvoidTrafficExtremely = 6
    End Enum

    Private tractor As Vehicle
    Private driver As Ped
    Private i18n As i18nManager
    Private Player As Ped
    Private Difficulty As Integer
    ''' <summary>
    ''' 0 adds no behaviour beyond the waypoints, 1 is drunk and 2 is hostile, as handled in
    ''' SetupScenario and Monitor.
    ''' </summary>
    Private ScenarioType As Integer
    Private calloutBlip As Blip
    ''' <summary>
    ''' Shared by all instances and by every fiber of this callout for spawn, scenario, pursuit and
    ''' honking rolls.
    ''' </summary>
    Private Shared ReadOnly rnd As New Random()
    ''' <summary>
    ''' Polled by the Monitor, traffic and player-exit fibers; clearing it makes them leave their
    ''' loops on their next pass.
    ''' </summary>
    Private calloutActive As Boolean = True
    Private ReadOnly tractorModels As String() = {"TRACTOR", "TRACTOR2", "BULLDOZER"}
    ''' <summary>
    ''' Each entry has exactly two waypoints, which the driver follows in list order until a pursuit
    ''' starts.
    ''' </summary>
    Private Shared ReadOnly SpawnPoints As New List(Of TractorSpawn) From {
        New TractorSpawn With {
            .Location = New Vector3(-2003.518, -449.478, 11.52748),
            .Heading = 228.5912,
            .Waypoints = New List(Of Vector3) From {
                New Vector3(-727.2488, -536.4643, 25.12255),
                New Vector3(-414.5345, -1345.548, 37.30873)
            }
        },
        New TractorSpawn With {
            .Location = New Vector3(-415.5778, -688.5044, 36.60964),
            .Heading = 183.2516,
            .Waypoints = New List(Of Vector3) From {
                New Vector3(-426.0375, -1333.711, 21.71773),
                New Vector3(-542.6187, -2247.468, 59.11095)
            }
        },
        New TractorSpawn With {
            .Location = New Vector3(1388.776, 701.7195, 78.21879),
            .Heading = 139.16,
            .Waypoints = New List(Of Vector3) From {
                New Vector3(506.9913, -390.474, 36.48437),
                New Vector3(-382.4511, -491.6216, 24.64174)
            }
        }
    }

    Private Pursuit As LHandle
    ''' <summary>
    ''' Set only by StartPursuit; it stops the waypoint fiber and keeps Monitor and
    ''' MonitorPlayerExit from starting a second pursuit.
    ''' </summary>
    Private PursuitStarted As Boolean = False

    Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
        Try
            Dim lang As String = Main.LoadSetting("language", "en")
            i18n = New i18nManager(lang)

            ' Only the text before the first space is parsed, so a setting of "3 hard" gives 3; a
            ' non-numeric value throws, and the Catch below rejects the callout.
            Difficulty = CInt(Main.LoadSetting("difficulty", "2").Split(" "c)(0))
            Player = Game.LocalPlayer.Character

            Dim spawn = SpawnPoints(rnd.Next(SpawnPoints.Count))
            CalloutPosition = spawn.Location

            ' The upper bound is exclusive, so difficulty 1 gives scenario 0 or 1, and difficulty
            ' 2 or higher gives 0 to 2.
            ScenarioType = rnd.Next(Math.Min(3, Difficulty + 1))

            ShowCalloutAreaBlipBeforeAccepting(CalloutPosition, 35.0F)

            CalloutMessage = i18n.GetText("tractor_callout")
            CalloutAdvisory = i18n.GetText("menu_difficulty") & ": " & CStr(Difficulty)

            Return MyBase.OnBeforeCalloutDisplayed()
        Catch ex As Exception
            Game.LogTrivial("[TractorOnHighway] Error in OnBeforeCalloutDisplayed: " & ex.Message)
            ' Returning False here keeps the callout from being shown.
            Return False
        End Try
    End Function

    Public Overrides Function OnCalloutAccepted() As Boolean
        Try
            Game.DisplayNotification(i18n.GetText("tractor_start", Difficulty))

            Dim spawnPos = CalloutPosition
            ' CalloutPosition was copied from a spawn entry, so matching within 1 unit finds that
            ' same entry and its heading.
            Dim spawnHeading = SpawnPoints.First(Function(s) s.Location.DistanceTo(CalloutPosition) < 1.0F).Heading

            Dim vehicleModel = New Model(tractorModels(rnd.Next(tractorModels.Length)))
            ' Each early Return False refuses acceptance before any entity exists, so there is
            ' nothing to clean up.
            If Not vehicleModel.IsValid OrElse Not vehicleModel.IsVehicle Then
                Game.LogTrivial("[TractorOnHighway] Invalid vehicle model.")
                Return False
            End If
            vehicleModel.Load()
            If Not vehicleModel.IsLoaded Then
                Game.LogTrivial("[TractorOnHighway] Failed to load model. " & vehicleModel.Name)
                Return False
            End If
            tractor = New Vehicle(vehicleModel, spawnPos, spawnHeading)

            ' Persistence and blocked events keep the driver from being removed by the game or
            ' reacting on its own before the scenario tasks run.
            driver = tractor.CreateRandomDriver()
            driver.IsPersistent = True
            driver.BlockPermanentEvents = True

            calloutBlip = driver.AttachBlip()
            calloutBlip.IsFriendly = False
            calloutBlip.Color = Color.Red
            calloutBlip.EnableRoute(Color.Yellow)

            SetupScenario()

            ' Monitor runs on its own fiber because it loops until the callout ends.
            GameFiber.StartNew(AddressOf Monitor)
            Return MyBase.OnCalloutAccepted()
        Catch ex As Exception
            Game.LogTrivial("[TractorOnHighway] Error in OnCalloutAccepted: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Called from Monitor and from MonitorPlayerExit; callers check PursuitStarted first, but this
    ''' method does not.
    ''' </summary>
    Private Sub StartPursuit()
        If Not driver.Exists OrElse Not tractor.Exists Then
            Game.LogTrivial("[TractorOnHighway] StartPursuit aufgerufen, aber driver oder tractor ist ungültig.")
            Return
        End If

        Try
            ' Starte LSPDFR-Verfolgung
            Pursuit = LSPD_First_Response.Mod.API.Functions.CreatePursuit()
            LSPD_First_Response.Mod.API.Functions.AddPedToPursuit(Pursuit, driver)
            LSPD_First_Response.Mod.API.Functions.SetPursuitIsActiveForPlayer(Pursuit, True)
            PursuitStarted = True

            ' Fahrverhalten je nach Schwierigkeitsgrad
            Select Case Difficulty
                ' Difficulty values outside 1 to 7 give the driver no new task here, so the
                ' previous task keeps running.
                Case 1 To 2 ' Sehr langsam
                    driver.Tasks.CruiseWithVehicle(tractor, 15, DrivingStyle.Normal)

                Case 3 To 4 ' Mittleres Tempo
                    driver.Tasks.CruiseWithVehicle(tractor, 25, DrivingStyle.AvoidTrafficExtremely)

                Case 5 To 7 ' Schneller
                    driver.Tasks.CruiseWithVehicle(tractor, 40, DrivingStyle.AvoidTrafficExtremely)
            End Select

            ' Feindseligkeit setzen
            driver.RelationshipGroup = "CRIMINALS"

            ' Backup beim Level 7
            If Difficulty = 7 Then
                ' The air unit is only requested at the top difficulty level.
                LSPD_First_Response.Mod.API.Functions.RequestBackup(driver.Position, EBackupResponseType.Pursuit, EBackupUnitType.AirUnit)
            End If

        Catch ex As Exception
            Game.LogTrivial("[TractorOnHighway] Fehler beim Start der Verfolgung: " & ex.Message)
        End Try
    End Sub

    Private Sub SetupScenario()
        ' Looks up the same spawn entry as OnCalloutAccepted to get the waypoints for this
        ' position.
        Dim lookup = SpawnPoints.FirstOrDefault(Function(s) s.Location.DistanceTo(CalloutPosition) < 1.0F)
        Dim validWaypoints = lookup.Waypoints

        If tractor Is Nothing OrElse Not tractor.Exists OrElse driver Is Nothing OrElse Not driver.Exists Then
            Game.LogTrivial("[TractorOnHighway] SetupScenario: tractor oder driver existiert nicht.")
            Exit Sub
        End If

        driver.IsPersistent = True
        driver.BlockPermanentEvents = True

        ' Flee attributes off and combat attribute 46 on are applied here and again further below,
        ' using the handle form.
        NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", driver, 0, False)
        NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", driver, 46, True)

        If validWaypoints IsNot Nothing AndAlso validWaypoints.Count > 0 Then
            ' The drive orders run on their own fiber so waiting for each waypoint does not hold up
            ' the rest of the setup. Once a pursuit has started, its tasks are left alone.
            GameFiber.StartNew(
                Sub()
                    For Each wp In validWaypoints
                        If driver.Exists AndAlso tractor.Exists AndAlso Not PursuitStarted Then
                            ' Each waypoint is handed out once; the loop re-checks every 5 seconds
                            ' until the tractor is within 20 m, then moves to the next one. A
                            ' pursuit or a missing entity skips the remaining waypoints.
                            driver.Tasks.DriveToPosition(wp, 30, CType(262710, VehicleDrivingFlags))
                            Do
                                GameFiber.Sleep(5000)
                            Loop While driver.Exists AndAlso tractor.Exists AndAlso Not PursuitStarted AndAlso tractor.DistanceTo(wp) > 20.0F
                        End If
                    Next
                End Sub)
        End If

        ' Scenario 0 falls through with only the waypoint fiber driving; scenarios 1 and 2 also
        ' issue a 30-speed cruise task.
        Select Case ScenarioType
            Case 1 ' Drunk
                NativeFunction.CallByName(Of Boolean)("SET_PED_MOVEMENT_CLIPSET", CInt(driver.Handle), "move_m@drunk@verydrunk", 1.0F)
                driver.Tasks.CruiseWithVehicle(tractor, 30, CType(262710, VehicleDrivingFlags))
            Case 2 ' Hostile
                driver.RelationshipGroup = "CRIMINALS"
                driver.Tasks.CruiseWithVehicle(tractor, 30, CType(262710, VehicleDrivingFlags))
        End Select

        NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", CInt(driver.Handle), 0, False)
        NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CInt(driver.Handle), 17, False)
        NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CInt(driver.Handle), 46, True)
        NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", CInt(driver.Handle), 3, False)
        NativeFunction.CallByName(Of Boolean)("SET_PED_CAN_BE_DRAGGED_OUT", CInt(driver.Handle), False)
        NativeFunction.CallByName(Of Boolean)("SET_BLOCKING_OF_NON_TEMPORARY_EVENTS", CInt(driver.Handle), True)

        ' Both helpers start their own fibers and return at once, so SetupScenario returns to
        ' OnCalloutAccepted without waiting.
        StartAnnoyedTraffic()
        MonitorPlayerExit()
    End Sub

    ''' <summary>
    ''' The loop checks a missing tractor first, then the pursuit trigger, then a missing, cuffed or
    ''' dead driver; any of these exits end the callout.
    ''' </summary>
    Private Sub Monitor()
        Try
            While calloutActive
                ' A tractor that is gone ends the callout; a missing driver is handled below.
                If Not tractor.Exists Then
                    EndCallout()
                    Exit While
                End If

                ' Abstand zu Spieler prüfen (< 100m => Verfolgung starten, falls Szenario 2 und noch nicht gestartet)
                Dim dist = Player.Position.DistanceTo(tractor.Position)
                ' Only hostile scenarios start a pursuit from distance alone, once the player is
                ' within 100 m.
                If ScenarioType = 2 AndAlso dist < 100.0F AndAlso Not PursuitStarted Then
                    StartPursuit()
                End If
                If driver Is Nothing OrElse Not driver.Exists Then
                    Game.LogTrivial("[TractorOnHighway] Driver no longer exists.")
                    EndCallout()
                    Exit While
                End If

                If driver.IsCuffed Then
                    Game.LogTrivial("[TractorOnHighway] Driver is cuffed.")
                    EndCallout()
                    Exit While
                End If

                If Not driver.IsAlive Then
                    Game.LogTrivial("[TractorOnHighway] Driver is dead.")
                    EndCallout()
                    Exit While
                End If

                GameFiber.Sleep(2000)
            End While
        Catch ex As Exception
            Game.LogTrivial("[TractorOnHighway] Error in Monitor: " & ex.Message)
            If calloutActive Then EndCallout()
        End Try
    End Sub

    ''' <summary>
    ''' Gives two other pursuit triggers for any scenario, each checked once per second until some
    ''' pursuit has started.
    ''' </summary>
    Private Sub MonitorPlayerExit()
        GameFiber.StartNew(
            Sub()
                Dim wasInVehicle As Boolean = False
                Dim pursuitTriggered As Boolean = False

                ' A missing player character ends the fiber without starting a pursuit.
                While calloutActive AndAlso driver IsNot Nothing AndAlso driver.Exists AndAlso Not PursuitStarted
                    Dim playerPed = Rage.Game.LocalPlayer.Character
                    If playerPed Is Nothing OrElse Not playerPed.Exists() Then Exit Sub

                    ' Nahbereich prüfen (näher als 30m)
                    If playerPed.Position.DistanceTo(driver.Position) < 30 AndAlso Not pursuitTriggered AndAlso rnd.NextDouble() < (0.2 + 0.1 * Difficulty) Then
                        StartPursuit()
                        pursuitTriggered = True
                        Exit Sub
                    End If

                    ' Spieler verlässt das Fahrzeug
                    If playerPed.IsInAnyVehicle(False) Then
                        wasInVehicle = True
                    ElseIf wasInVehicle AndAlso Not pursuitTriggered AndAlso rnd.NextDouble() < 0.75 Then
                        StartPursuit()
                        pursuitTriggered = True
                        Exit Sub
                    End If

                    If PursuitStarted Then Exit While ' falls über andere Wege gestartet
                    GameFiber.Sleep(1000)
                End While
            End Sub)
    End Sub

    ''' <summary>
    ''' Cleanup also clears calloutActive, so any fibers already started stop looping.
    ''' </summary>
    Public Overrides Sub OnCalloutNotAccepted()
        MyBase.OnCalloutNotAccepted()
        Cleanup()
    End Sub

    ''' <summary>
    ''' Cleanup runs before the base End so that the blip and entities are released first.
    ''' </summary>
    Public Overrides Sub [End]()
        Cleanup()
        MyBase.[End]()
    End Sub

    ''' <summary>
    ''' Clearing calloutActive first stops the polling fibers before the entities are dismissed.
    ''' </summary>
    Private Sub EndCallout()
        calloutActive = False
        Game.DisplayNotification(i18n.GetText("tractor_callout_completed"))

        ' The pursuit is only force-ended if it is still running.
        If PursuitStarted AndAlso Pursuit IsNot Nothing AndAlso LSPD_First_Response.Mod.API.Functions.IsPursuitStillRunning(Pursuit) Then
            LSPD_First_Response.Mod.API.Functions.ForceEndPursuit(Pursuit)
        End If

        If calloutBlip IsNot Nothing AndAlso calloutBlip.Exists Then calloutBlip.Delete()
        If driver IsNot Nothing AndAlso driver.Exists Then driver.Dismiss()
        If tractor IsNot Nothing AndAlso tractor.Exists Then tractor.Dismiss()

        ' End runs Cleanup again; its Exists checks make the second pass skip anything already
        ' removed.
        [End]()
    End Sub

    ''' <summary>
    ''' Every 3 to 6 seconds, each vehicle within 20 m behind the tractor has a 50 % chance to honk
    ''' after a 1 to 4 second delay.
    ''' </summary>
    Private Sub StartAnnoyedTraffic()
        GameFiber.StartNew(
            Sub()
                While calloutActive AndAlso tractor IsNot Nothing AndAlso tractor.Exists
                    Dim tractorPosition = tractor.Position
                    Dim allVehicles = World.GetAllVehicles()

                    For Each nearbyVehicle In allVehicles
                        If nearbyVehicle Is Nothing OrElse Not nearbyVehicle.Exists Then Continue For
                        ' Skips the tractor itself and whatever vehicle the player is currently
                        ' in.
                        If nearbyVehicle Is tractor OrElse nearbyVehicle Is Rage.Game.LocalPlayer.Character.CurrentVehicle Then Continue For
                        If nearbyVehicle.Position.DistanceTo(tractorPosition) < 20 AndAlso IsBehind(nearbyVehicle, tractor) AndAlso rnd.NextDouble() < 0.5 Then
                            GameFiber.StartNew(
                                Sub()
                                    Try
                                        ' Each honk runs on its own short fiber, so the delay does
                                        ' not block the scanning loop.
                                        GameFiber.Sleep(rnd.Next(1000, 4000))
                                        If nearbyVehicle.Exists Then
                                            If rnd.NextDouble() < 0.5 Then
                                                NativeFunction.CallByName(Of Boolean)("START_VEHICLE_HORN", CInt(nearbyVehicle.Handle), 3000, Game.GetHashKey("NORMAL"), False)
                                            Else
                                                NativeFunction.CallByName(Of Boolean)("START_VEHICLE_HORN", CInt(nearbyVehicle.Handle), 5000, Game.GetHashKey("HELDDOWN"), False)
                                            End If
                                        End If
                                    Catch ex As Exception
                                        Game.LogTrivial("[StartAnnoyedTraffic] Fehler in HornFiber: " & ex.Message)
                                    End Try
                                End Sub)
                        End If
                    Next

                    GameFiber.Sleep(rnd.Next(3000, 6000)) ' Gelegentlich hupen, nicht gleich sofort
                End While
            End Sub)
    End Sub


    ''' <summary>
    ''' Returns False if either vehicle is gone.
    ''' </summary>
    Private Function IsBehind(otherVehicle As Vehicle, target As Vehicle) As Boolean
        If Not otherVehicle.Exists OrElse Not target.Exists Then Return False
        Dim dirToVehicle = (otherVehicle.Position - target.Position).ToNormalized()
        ' A dot product below -0.3 means the other vehicle lies more than about 107° from the
        ' target's forward direction, so a car directly behind gives -1 and counts.
        Return Vector3.Dot(target.ForwardVector, dirToVehicle) < -0.3
    End Function

    ''' <summary>
    ''' Shared by OnCalloutNotAccepted and End; each step checks for Nothing and Exists, so it works
    ''' on partly spawned state and when run twice.
    ''' </summary>
    Private Sub Cleanup()
        If calloutBlip IsNot Nothing AndAlso calloutBlip.Exists Then calloutBlip.Delete()
        If driver IsNot Nothing AndAlso driver.Exists Then driver.Dismiss()
        If tractor IsNot Nothing AndAlso tractor.Exists Then tractor.Dismiss()
        calloutActive = False
    End Sub
End Class
End Namespace
