' Runs an LSPD First Response callout in which a crowd of demonstrators, escorted by police on
' foot and in two cars, walks a fixed route, with a chance that part of the crowd turns violent.
' OnBeforeCalloutDisplayed picks the route whose spawn point is nearest the player, snaps its
' waypoints to streets and chooses a random checkpoint. After acceptance, work passes along a
' chain of fibers: MonitorArrival starts SpawnParticipants, which starts StartRouteFollowing,
' which in turn starts one fiber per walker, per foot cop and per car, plus a monitor and two
' traffic fibers. The long-running fibers poll the shared calloutActive flag and stop once it is
' false, and the walkers also read demoEscalated. EndCalloutSafe clears calloutActive first, then
' dismisses everything recorded in demoPeds, copPeds and spawnedVehicles.
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage
Imports Rage.Native
Imports System.Drawing

Namespace Callouts.Disturbance
    ''' <summary>
    ''' High probability tells the callout manager to offer this callout often; the display name is
    ''' "Demo".
    ''' </summary>
    <CalloutInfo("Demo", CalloutProbability.High)>
    Public Class Demo
        Inherits Callout

        ' ── Settings ─────────────────────────────────────────────────────────────
        Private NumDemo As Integer = 15
        ''' <summary>
        ''' Number of foot cops in the escort. The two car drivers spawned in StartRouteFollowing
        ''' come on top of this count.
        ''' </summary>
        Private NumCops As Integer = 4
        ''' <summary>
        ''' Probability from 0 to 1, rolled once per monitor tick after someone has left the start.
        ''' At 0.0 it never fires, because NextDouble is never below 0; at 1.0 it fires on the first
        ''' qualifying tick.
        ''' </summary>
        Private EscalationChance As Single = 0.25F
        ''' <summary>
        ''' Passed as the speed argument of every TASK_FOLLOW_NAV_MESH_TO_COORD call, for
        ''' demonstrators and foot cops alike.
        ''' </summary>
        Private WalkSpeed As Single = 1.2F
        ''' <summary>
        ''' Fraction of the demonstrator list that EscalateSubset turns on a cop or the player.
        ''' </summary>
        Private AggressorPercent As Single = 0.4F

        ''' <summary>
        ''' Only decides whether StartRouteFollowing marks each route point with a yellow blip. The
        ''' blips are tracked in activeDebugMarkers so that ClearDebugMarkers can remove them.
        ''' </summary>
        Private DebugMode As Boolean = False
        Private activeDebugMarkers As New List(Of Blip)

        ''' <summary>
        ''' Each demonstrator takes one of these models, picked uniformly at random.
        ''' </summary>
        Private ReadOnly PedModels() As String = {
            "a_m_y_business_01", "a_f_y_hipster_01", "a_f_y_roadcyc_01",
            "a_m_m_tourist_01", "a_f_m_tourist_01", "a_m_y_stbla_01",
            "a_m_y_streetpunk_01", "a_f_y_streamer_01", "a_m_y_stwhi_01",
            "a_f_y_business_01"
        }

        ' ── i18n ─────────────────────────────────────────────────────────────────
        Private i18n As i18nManager
        ''' <summary>
        ''' Parsed from the settings. Values 1 to 7 pick a preset in ApplyDifficulty, and any other
        ''' number gets the same values as 4.
        ''' </summary>
        Private Difficulty As Integer

        ' ── Runtime ──────────────────────────────────────────────────────────────
        Private Player As Ped
        ''' <summary>
        ''' The selected route's waypoints after street snapping. StartRouteFollowing receives a
        ''' copy of this list, not the field itself.
        ''' </summary>
        Private routePoints As New List(Of Vector3)
        ''' <summary>
        ''' Serves both as the callout position and as the arrival target that MonitorArrival checks
        ''' against within 25 m.
        ''' </summary>
        Private playerCheckpoint As Vector3
        Private checkpointBlip As Blip
        ''' <summary>
        ''' These three lists record everything the callout owns so that EndCalloutSafe can dismiss
        ''' it. copPeds also gets the two car drivers later on.
        ''' </summary>
        Private demoPeds As New List(Of Ped)
        Private copPeds As New List(Of Ped)
        Private spawnedVehicles As New List(Of Vehicle)
        ''' <summary>
        ''' A shared stop flag read by every polling fiber. Only EndCalloutSafe and the monitor's
        ''' completion branch set it to False.
        ''' </summary>
        Private calloutActive As Boolean = True
        ''' <summary>
        ''' Set once by the monitor. It stops walkers from being re-tasked, skips their closing
        ''' chant and turns off the completion check.
        ''' </summary>
        Private demoEscalated As Boolean = False

        ''' <summary>
        ''' One generator shared by all fibers, for positions, models, delays and escalation rolls.
        ''' </summary>
        Private rnd As New Random()
        ''' <summary>
        ''' A copy of one DemoRoutes entry, set in OnBeforeCalloutDisplayed and read when spawning.
        ''' </summary>
        Private selectedRoute As DemoRoute

        ' ── Routen ───────────────────────────────────────────────────────────────
        Private Structure DemoRoute
            ''' <summary>
            ''' The centre of the spawn area for demonstrators and foot cops, and the point that
            ''' route selection measures distance to.
            ''' </summary>
            Public Property Location As Vector3
            ''' <summary>
            ''' Waypoints walked in order. The last one is the goal that the completion check
            ''' measures against.
            ''' </summary>
            Public Property Route As List(Of Vector3)
            ''' <summary>
            ''' Candidate player checkpoints. The list must not be empty: rnd.Next(0) returns 0,
            ''' indexing an empty list then throws, and OnBeforeCalloutDisplayed catches that and
            ''' returns False.
            ''' </summary>
            Public Property Intersections As List(Of Vector3)
        End Structure

        ''' <summary>
        ''' Shared by every instance. The route whose Location is closest to the player is chosen
        ''' each time the callout is offered.
        ''' </summary>
        Private Shared ReadOnly DemoRoutes As New List(Of DemoRoute) From {
            New DemoRoute With {
                .Location = New Vector3(-712.9931F, -25.61205F, 37.46616F),
                .Route = New List(Of Vector3) From {
                    New Vector3(-841.4871F, -92.28069F, 37.45215F),
                    New Vector3(-1006.355F, -178.5679F, 37.42811F),
                    New Vector3(-1153.362F, -258.7278F, 37.26963F)
                },
                .Intersections = New List(Of Vector3) From {
                    New Vector3(-1033.582F, -196.8677F, 37.45214F),
                    New Vector3(-884.3914F, -114.4364F, 37.52219F)
                }
            },
            New DemoRoute With {
                .Location = New Vector3(215.9F, -810F, 30.7F),
                .Route = New List(Of Vector3) From {
                    New Vector3(145F, -765F, 31F),
                    New Vector3(35F, -720F, 31.5F),
                    New Vector3(-95F, -680F, 32F)
                },
                .Intersections = New List(Of Vector3) From {
                    New Vector3(90F, -740F, 31.2F),
                    New Vector3(-30F, -700F, 31.7F)
                }
            }
        }

        ' ── Schwierigkeitsgrad anwenden ──────────────────────────────────────────
        Private Sub ApplyDifficulty()
            ' Each case sets all five tuning fields, so no default from the field declarations
            ' survives. For example, at difficulty 3 the result is 45 demonstrators, 8 foot cops,
            ' a 10 % escalation roll and 20 % aggressors.
            Select Case Difficulty
                ' Difficulties 1 and 2 have zero escalation chance and zero aggressors, so the
                ' demo can only end through completion or End.
                Case 1 : NumDemo = 25 : NumCops = 4 : EscalationChance = 0.0F : WalkSpeed = 0.9F : AggressorPercent = 0.0F
                Case 2 : NumDemo = 35 : NumCops = 6 : EscalationChance = 0.0F : WalkSpeed = 1.0F : AggressorPercent = 0.0F
                Case 3 : NumDemo = 45 : NumCops = 8 : EscalationChance = 0.1F : WalkSpeed = 1.1F : AggressorPercent = 0.2F
                Case 4 : NumDemo = 60 : NumCops = 10 : EscalationChance = 0.25F : WalkSpeed = 1.2F : AggressorPercent = 0.3F
                Case 5 : NumDemo = 75 : NumCops = 12 : EscalationChance = 0.4F : WalkSpeed = 1.3F : AggressorPercent = 0.45F
                Case 6 : NumDemo = 90 : NumCops = 14 : EscalationChance = 0.6F : WalkSpeed = 1.4F : AggressorPercent = 0.6F
                ' At difficulty 7 the chance of 1.0 makes escalation certain on the first monitor
                ' tick after any demonstrator is more than 15 m from the start.
                Case 7 : NumDemo = 120 : NumCops = 16 : EscalationChance = 1.0F : WalkSpeed = 1.5F : AggressorPercent = 0.8F
                ' This branch catches unparsed or out-of-range values, such as 0 or 8, and uses
                ' the difficulty 4 preset.
                Case Else : NumDemo = 60 : NumCops = 10 : EscalationChance = 0.25F : WalkSpeed = 1.2F : AggressorPercent = 0.3F
            End Select
        End Sub

        ' ── Helfer ───────────────────────────────────────────────────────────────
        Private Function SafeStreet(pos As Vector3) As Vector3
            ' A zero result is treated as "no street found", and the input position is returned
            ' unchanged instead.
            Dim r = World.GetNextPositionOnStreet(pos)
            Return If(r <> Vector3.Zero, r, pos)
        End Function

        Private Sub LoadAnimDict(dict As String)
            ' Asks the game to stream the animation dictionary. Loading can take several frames,
            ' so the result is polled below.
            NativeFunction.CallByName(Of Boolean)("REQUEST_ANIM_DICT", dict)
            Dim t = CInt(Game.GameTime)
            ' Yields the fiber until the dictionary is loaded or 1000 ms of game time have passed.
            ' It returns in both cases without signalling a timeout, and the caller goes on
            ' regardless.
            While Not NativeFunction.CallByName(Of Boolean)("HAS_ANIM_DICT_LOADED", dict) AndAlso Game.GameTime - t < 1000
                GameFiber.Yield()
            End While
        End Sub

        ' Jubel-Animation als Erkennungsmerkmal
        Private Sub PlayChant(chantPed As Ped)
            ' A walker may have been deleted by the game or by cleanup while its fiber slept, so
            ' existence is checked before any native call.
            If Not chantPed.Exists() Then Return
            Try
                LoadAnimDict("amb@world_human_cheering@male@base")
                ' Plays the "base" clip of the cheering dictionary on the ped, with a duration
                ' argument of 2500 ms.
                NativeFunction.CallByName(Of Boolean)("TASK_PLAY_ANIM", chantPed.Handle.Value,
                    "amb@world_human_cheering@male@base", "base",
                    8.0F, -8.0F, 2500, 1, 0.0F, False, False, False)
            Catch ex As Exception
                ' A failed chant is only logged, so the walker's route continues.
                Game.LogTrivial("[Demo] PlayChant: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Each deletion is guarded on its own, so one stale blip cannot stop the others from being
        ''' removed.
        ''' </summary>
        Private Sub ClearDebugMarkers()
            For Each b In activeDebugMarkers
                Try
                    If b.Exists() Then b.Delete()
                Catch
                End Try
            Next
            ' Emptying the list afterwards keeps a second call, for example from both End and
            ' OnCalloutNotAccepted, from touching deleted blips.
            activeDebugMarkers.Clear()
        End Sub

        ' ════════════════════════════════════════════════════════════════════════
        ' CALLOUT LIFECYCLE
        ' ════════════════════════════════════════════════════════════════════════

        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            ' Any exception in the setup below makes the method return False, which keeps the
            ' callout from being offered.
            Try
                Player = Game.LocalPlayer.Character

                ' Language and difficulty come from the plugin settings, with "en" and "2" as
                ' defaults.
                Dim lang = Main.LoadSetting("language", "en")
                i18n = New i18nManager(lang)
                ' Only the first space-separated token is parsed, so a value like "4 hard" gives
                ' 4. A non-numeric token makes CInt throw, and the Catch returns False.
                Dim diff = Main.LoadSetting("difficulty", "2").Split(" "c)(0)
                Difficulty = CInt(diff)
                ApplyDifficulty()

                ' Nächste Route finden
                If DemoRoutes.Count = 0 Then
                    ' With no routes there is nothing to place, so the callout is not shown.
                    Game.LogTrivial("[Demo] FEHLER: DemoRoutes leer!")
                    Return False
                End If

                ' A linear nearest search. Starting at Single.MaxValue means the first route
                ' always becomes the first candidate, and on ties the earlier index wins.
                Dim closestIdx As Integer = 0
                Dim closestDist As Single = Single.MaxValue
                For i As Integer = 0 To DemoRoutes.Count - 1
                    Dim r = DemoRoutes(i)
                    Dim d = r.Location.DistanceTo(Player.Position)
                    If d < closestDist Then
                        closestDist = d
                        closestIdx = i
                    End If
                Next
                ' Distance is measured from each route's spawn Location, not from its waypoints or
                ' intersections.
                selectedRoute = DemoRoutes(closestIdx)

                ' Route als Straßenpositionen ermitteln
                routePoints.Clear()
                ' Each waypoint is moved to the nearest street position; SafeStreet keeps the raw
                ' point when none is found.
                For Each pt In selectedRoute.Route
                    routePoints.Add(SafeStreet(pt))
                Next

                ' Spieler-Checkpoint
                playerCheckpoint = SafeStreet(selectedRoute.Intersections(rnd.Next(selectedRoute.Intersections.Count)))

                ' Callout-Positionierung
                Me.CalloutPosition = playerCheckpoint
                ' Shows a 50 m area around the checkpoint on the map while the player decides
                ' whether to accept.
                Me.ShowCalloutAreaBlipBeforeAccepting(playerCheckpoint, 50.0F)
                Me.CalloutMessage = i18n.GetText("demo_message")
                ' The difficulty number is passed in as a value for the advisory text.
                Me.CalloutAdvisory = i18n.GetText("demo_advisory", Difficulty)

                Game.LogTrivial("[Demo] Route " & closestIdx.ToString() &
                    " gewählt. Checkpoint: " & playerCheckpoint.ToString() &
                    " | Spawn: " & selectedRoute.Location.ToString())

                ' The base class result decides whether the callout is displayed after this setup.
                Return MyBase.OnBeforeCalloutDisplayed()
            Catch ex As Exception
                Game.LogTrivial("[Demo] OnBeforeCalloutDisplayed: " & ex.Message)
                ' A failed setup hides the callout instead of letting the exception escape.
                Return False
            End Try
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Try
                ' Once the callout is accepted, the player gets a notification and a cyan GPS
                ' route to the checkpoint.
                Game.DisplayNotification(i18n.GetText("demo_accepted"))

                checkpointBlip = New Blip(playerCheckpoint)
                checkpointBlip.Color = Color.Cyan
                checkpointBlip.Scale = 1.2F
                ' Turns on GPS routing to the blip in the same cyan colour.
                checkpointBlip.EnableRoute(Color.Cyan)

                ' Arrival is polled on its own fiber, so this method returns at once; spawning
                ' happens only after the player reaches the checkpoint.
                GameFiber.StartNew(AddressOf MonitorArrival)
                Game.LogTrivial("[Demo] Angenommen. Warte auf Spieler-Ankunft.")
                Return MyBase.OnCalloutAccepted()
            Catch ex As Exception
                Game.LogTrivial("[Demo] OnCalloutAccepted: " & ex.Message)
                ' A failure here returns False, so the acceptance is refused.
                Return False
            End Try
        End Function

        Public Overrides Sub OnCalloutNotAccepted()
            ' This runs even though nothing has spawned yet. Setting calloutActive to False also
            ' stops MonitorArrival if it was somehow started.
            EndCalloutSafe()
            MyBase.OnCalloutNotAccepted()
        End Sub

        Public Overrides Sub [End]()
            ' Cleanup runs before the base End. The monitor's completion branch and the no-spawn
            ' branch of StartRouteFollowing both end the callout through here.
            EndCalloutSafe()
            MyBase.End()
        End Sub

        ' ════════════════════════════════════════════════════════════════════════
        ' ANKUNFT → SPAWN
        ' ════════════════════════════════════════════════════════════════════════

        Private Sub MonitorArrival()
            ' Polls every 500 ms until the callout ends or the player is within 25 m of the
            ' checkpoint.
            While calloutActive
                GameFiber.Sleep(500)
                ' If the player ped is gone, the fiber ends without spawning anything.
                If Not Player.Exists() Then Exit Sub
                If Player.Position.DistanceTo(playerCheckpoint) < 25.0F Then
                    Try
                        If checkpointBlip IsNot Nothing AndAlso checkpointBlip.Exists() Then
                            checkpointBlip.Delete()
                        End If
                    Catch
                    End Try
                    ' The checkpoint blip has been removed above, so from here on only the help
                    ' text guides the player.
                    Game.DisplayHelp(i18n.GetText("demo_approach_hint"))
                    ' The 1.5 s pause lets the hint show before spawning starts. A callout ended
                    ' meanwhile spawns nothing.
                    GameFiber.Sleep(1500)
                    If Not calloutActive Then Exit Sub
                    ' Spawning runs on a separate fiber, and this fiber exits right after starting
                    ' it.
                    GameFiber.StartNew(AddressOf SpawnParticipants)
                    Exit Sub
                End If
            End While
        End Sub

        ' ════════════════════════════════════════════════════════════════════════
        ' SPAWN DEMONSTRANTEN + POLIZEIESKORTE
        ' ════════════════════════════════════════════════════════════════════════

        Private Sub SpawnParticipants()
            ' All demonstrators and foot cops are placed around this snapped spawn point.
            Dim spawnPos = SafeStreet(selectedRoute.Location)

            Game.LogTrivial("[Demo] Spawne bei: " & spawnPos.ToString())

            ' ── Demonstranten spawnen ──────────────────────────────────────────
            For i As Integer = 0 To NumDemo - 1
                ' Cleanup has already run once the callout ended, so nothing more may spawn.
                If Not calloutActive Then Exit Sub
                Dim modelName = PedModels(rnd.Next(PedModels.Length))
                ' Each offset is (NextDouble − 0.5) × 8, so demonstrators scatter up to 4 m either
                ' way on X and Y, then get snapped to a street.
                Dim offset = New Vector3(CSng((rnd.NextDouble() - 0.5) * 8),
                                         CSng((rnd.NextDouble() - 0.5) * 8), 0.0F)
                Try
                    ' Each ped faces a random heading between 0 and 360 degrees.
                    Dim p As New Ped(modelName, SafeStreet(spawnPos + offset), CSng(rnd.NextDouble() * 360))
                    If p.Exists() Then
                        ' Persistent peds are not removed by the game. With permanent events
                        ' blocked they ignore their surroundings, and KeepTasks holds the route
                        ' tasks given later.
                        p.IsPersistent = True
                        p.BlockPermanentEvents = True
                        p.KeepTasks = True
                        demoPeds.Add(p)
                    End If
                Catch ex As Exception
                    ' A failed spawn is skipped, so demoPeds can end up with fewer than NumDemo
                    ' entries.
                    Game.LogTrivial("[Demo] Ped-Spawn fehlgeschlagen (" & modelName & "): " & ex.Message)
                End Try
                ' Kleines Stagger gegen Spawn-Spikes
                GameFiber.Sleep(30)
            Next

            ' Both the log and the notification report the number actually spawned, not the number
            ' requested.
            Game.LogTrivial("[Demo] " & demoPeds.Count.ToString() & "/" & NumDemo.ToString() & " Demonstranten gespawnt.")
            Game.DisplayNotification(i18n.GetText("demo_spawned", demoPeds.Count))

            ' ── Polizeiestorte spawnen ─────────────────────────────────────────
            ' Cops links/rechts am Anfang der Route platziert
            If NumCops > 0 Then
                For i As Integer = 0 To NumCops - 1
                    If Not calloutActive Then Exit Sub
                    ' Even indices go left and odd indices go right, and each pair steps 3 m
                    ' further back. For i = 0..3 this gives offsets (−4.5, 0), (4.5, 0), (−4.5,
                    ' −3), (4.5, −3).
                    Dim sideOffset = If(i Mod 2 = 0, -4.5F, 4.5F)
                    Dim backOffset = -CSng(i \ 2) * 3.0F
                    Try
                        ' Cops spawn with heading 0; they get their direction later from their
                        ' walking tasks.
                        Dim c As New Ped("s_m_y_cop_01", SafeStreet(spawnPos + New Vector3(sideOffset, backOffset, 0.0F)), 0.0F)
                        If c.Exists() Then
                            c.IsPersistent = True
                            c.BlockPermanentEvents = True
                            c.KeepTasks = True
                            copPeds.Add(c)
                        End If
                    Catch ex As Exception
                        Game.LogTrivial("[Demo] Cop-Spawn fehlgeschlagen: " & ex.Message)
                    End Try
                    GameFiber.Sleep(30)
                Next
            End If

            ' This count includes only the foot cops, because the car drivers do not exist yet.
            Game.LogTrivial("[Demo] " & copPeds.Count.ToString() & " Cops gespawnt. Starte Route.")

            ' Gives the spawned peds half a second before routing starts, then checks again
            ' whether the callout ended in the meantime.
            GameFiber.Sleep(500)
            If Not calloutActive Then Exit Sub
            ' The fibers get snapshots of these lists. When EndCalloutSafe clears the fields, the
            ' lists the fibers loop over stay the same, and drivers later added to copPeds are not
            ' among the foot cops.
            Dim routeCopy = New List(Of Vector3)(routePoints)
            Dim allPeds = New List(Of Ped)(demoPeds)
            Dim copsCopy = New List(Of Ped)(copPeds)
            ' The lambda captures the snapshots and runs the routing on a fresh fiber.
            GameFiber.StartNew(Sub() Me.StartRouteFollowing(routeCopy, allPeds, copsCopy))
        End Sub

        ' ════════════════════════════════════════════════════════════════════════
        ' ROUTE FOLGEN + POLIZEIFAHRZEUGE
        ' ════════════════════════════════════════════════════════════════════════

        Private Sub StartRouteFollowing(pts As List(Of Vector3), peds As List(Of Ped), cops As List(Of Ped))
            ' Entry point of the routing stage. It receives the snapshots built in
            ' SpawnParticipants.
            Game.LogTrivial("[Demo] StartRouteFollowing: peds=" & peds.Count.ToString() & " pts=" & pts.Count.ToString())
            If Not calloutActive Then Return
            ' With no walkers or no waypoints there is nothing to lead, so the callout ends at
            ' once.
            If peds.Count = 0 OrElse pts.Count = 0 Then
                Game.LogTrivial("[Demo] Kein Spawn möglich – Callout wird beendet.")
                Game.DisplayNotification("~r~Demo:~w~ Keine Teilnehmer konnten gespawnt werden.")
                ' End runs EndCalloutSafe, which dismisses any cops that did spawn.
                [End]()
                Return
            End If

            ' Richtung der ersten Route-Teilstrecke
            Dim heading As Single = 0.0F
            If pts.Count >= 2 Then
                Dim dir = pts(1) - pts(0)
                ' Converts the first route segment into a game heading. With route 2's raw points,
                ' dir = (−110, 45), and Atan2(110, 45) ≈ 67.8°. Snapping shifts this a little.
                heading = CSng(Math.Atan2(-dir.X, dir.Y) * (180.0 / Math.PI))
            End If

            ' DebugMode: Route-Marker setzen
            If DebugMode Then
                ' Marks each route point with a yellow blip without GPS routing. ClearDebugMarkers
                ' removes them during cleanup.
                For Each wp In pts
                    Dim mkr As New Blip(wp)
                    mkr.Color = Color.Yellow
                    mkr.Scale = 0.6F
                    mkr.IsRouteEnabled = False
                    activeDebugMarkers.Add(mkr)
                Next
            End If

            ' Polizeiescort-Fahrzeuge: 1 vorne, 1 hinten (links/rechts)
            Dim leadCarVeh As Vehicle = Nothing
            Dim followCarVeh As Vehicle = Nothing
            Dim leadCarPed As Ped = Nothing
            Dim followCarPed As Ped = Nothing

            Try
                ' The two escort cars spawn 10 m either side of the first waypoint along X, both
                ' facing the first segment's heading.
                leadCarVeh = New Vehicle("police3", pts(0) - New Vector3(10.0F, 0.0F, 0.0F), heading)
                If leadCarVeh.Exists() Then
                    leadCarVeh.IsPersistent = True
                    spawnedVehicles.Add(leadCarVeh)
                    leadCarPed = New Ped("s_m_y_cop_01", leadCarVeh.Position, leadCarVeh.Heading)
                    If leadCarPed.Exists() Then
                        ' Seat −1 is the driver's seat, so the cop can drive the car.
                        leadCarPed.WarpIntoVehicle(leadCarVeh, -1)
                        leadCarPed.BlockPermanentEvents = True
                        leadCarPed.IsPersistent = True
                        leadCarPed.KeepTasks = True
                        ' The driver goes into the copPeds field for cleanup only. The cops
                        ' snapshot does not contain it, so it gets no walking task and is never an
                        ' escalation target.
                        copPeds.Add(leadCarPed)
                    End If
                End If

                ' Hinteres Polizeifahrzeug (leicht seitlich versetzt für Breite)
                followCarVeh = New Vehicle("police3", pts(0) + New Vector3(10.0F, 0.0F, 0.0F), heading)
                If followCarVeh.Exists() Then
                    followCarVeh.IsPersistent = True
                    spawnedVehicles.Add(followCarVeh)
                    followCarPed = New Ped("s_m_y_cop_01", followCarVeh.Position, followCarVeh.Heading)
                    If followCarPed.Exists() Then
                        followCarPed.WarpIntoVehicle(followCarVeh, -1)
                        followCarPed.BlockPermanentEvents = True
                        followCarPed.IsPersistent = True
                        followCarPed.KeepTasks = True
                        copPeds.Add(followCarPed)
                    End If
                End If
            Catch ex As Exception
                ' If a car or driver fails, the other spawns that succeeded remain. The drive
                ' fibers below check that each pair exists before starting.
                Game.LogTrivial("[Demo] Fahrzeug-Spawn: " & ex.Message)
            End Try

            ' ── Verkehrsberuhigung im Bereich der Route ─────────────────────────
            ClearRouteTraffic(pts)

            ' Demonstranten-Routing
            For i As Integer = 0 To peds.Count - 1
                ' Copies of the loop values, so each lambda captures its own walker and index
                ' rather than shared loop variables.
                Dim walker = peds(i)
                Dim idx = i
                ' Peds deleted since spawning get no fiber.
                If Not walker.Exists() Then Continue For
                GameFiber.StartNew(Sub()
                                       Try
                                           ' Clears any leftover task so that the chant and walk
                                           ' start from idle.
                                           walker.Tasks.ClearImmediately()

                                           ' Versetzter Start damit nicht alle synchron losziehen
                                           GameFiber.Sleep(idx * 100)

                                           ' Each walker waits idx × 100 ms, chants, and then
                                           ' waits another 1 to 3 s. Walker 40, for example,
                                           ' starts chanting after 4 s.
                                           PlayChant(walker)
                                           GameFiber.Sleep(rnd.Next(1000, 3000))

                                           Dim stoppedEarly As Boolean = False
                                           ' Walks the waypoints in order. It bails out, marking
                                           ' the stop as early, if the ped disappears or the
                                           ' callout ends.
                                           For Each routePt In pts
                                               If Not walker.Exists() OrElse Not calloutActive Then
                                                   stoppedEarly = True : Exit For
                                               End If

                                               ' Each walker aims for a point within ±1.75 m of the
                                               ' street-snapped waypoint, so the crowd does not
                                               ' pile onto one spot.
                                               Dim walkPt = World.GetNextPositionOnStreet(routePt) +
                                                            New Vector3(CSng((rnd.NextDouble() - 0.5) * 3.5),
                                                                        CSng((rnd.NextDouble() - 0.5) * 3.5), 0.0F)

                                               ' Hands the target to the game's nav-mesh pathing at
                                               ' WalkSpeed.
                                               NativeFunction.CallByName(Of Boolean)("TASK_FOLLOW_NAV_MESH_TO_COORD",
                                                   walker.Handle.Value, walkPt.X, walkPt.Y, walkPt.Z,
                                                   WalkSpeed, -1, 0.5F, False, 0.0F)

                                               ' Waits at most 90 s of game time per waypoint. A
                                               ' walker that gets stuck then moves on to the next
                                               ' point instead of blocking the rest of the route.
                                               Dim waitUntil As Integer = CInt(Game.GameTime + 90000L)
                                               While walker.Exists() AndAlso calloutActive AndAlso
                                                     walker.Position.DistanceTo(walkPt) > 2.5F AndAlso
                                                     Game.GameTime < waitUntil
                                                   ' While there is no escalation, a walker that has
                                                   ' stopped both walking and running is sent again.
                                                   ' After escalation this is skipped, so walkers are
                                                   ' not pulled back into line.
                                                   If Not demoEscalated Then
                                                       If Not NativeFunction.CallByName(Of Boolean)("IS_PED_WALKING", walker.Handle.Value) AndAlso
                                                          Not NativeFunction.CallByName(Of Boolean)("IS_PED_RUNNING", walker.Handle.Value) Then
                                                           NativeFunction.CallByName(Of Boolean)("TASK_FOLLOW_NAV_MESH_TO_COORD",
                                                               walker.Handle.Value, walkPt.X, walkPt.Y, walkPt.Z,
                                                               WalkSpeed, -1, 0.5F, False, 0.0F)
                                                       End If
                                                   End If
                                                   GameFiber.Sleep(500)
                                               End While
                                           Next

                                           ' Only walkers that finished every waypoint without
                                           ' escalation chant again and linger 4 to 7 s.
                                           If Not stoppedEarly AndAlso walker.Exists() AndAlso Not demoEscalated Then
                                               PlayChant(walker)
                                               GameFiber.Sleep(4000 + rnd.Next(3000))
                                           End If

                                           Try
                                               ' Dismissing hands the ped back to the game, which
                                               ' may then remove it. The completion monitor counts
                                               ' removed peds as finished.
                                               If walker.Exists() Then walker.Dismiss()
                                           Catch
                                           End Try
                                       Catch ex As Exception
                                           ' A walker's exception is logged under its index and
                                           ' ends only that walker's fiber.
                                           Game.LogTrivial("[Demo] PedRoute_" & idx.ToString() & ": " & ex.Message)
                                       End Try
                                   End Sub, "DemoPedRoute_" & i.ToString())
            Next

            ' ── Polizei hinter / neben den Demonstranten hergehen spawnen ─────
            For i As Integer = 0 To cops.Count - 1
                ' Copied into a local so the lambda captures this cop and not the loop variable.
                Dim cop = cops(i)
                ' Alternating ±5 m offsets put cops on both sides of the walkers.
                Dim sideOffset = If(i Mod 2 = 0, -5.0F, 5.0F)
                If Not cop.Exists() Then Continue For
                GameFiber.StartNew(Sub()
                                       Try
                                           ' Clears the idle task from spawning before the walk
                                           ' starts.
                                           cop.Tasks.ClearImmediately()
                                           For Each routePt In pts
                                               If Not cop.Exists() OrElse Not calloutActive Then Exit Sub
                                               ' The side offset is added before street snapping,
                                               ' so the final position depends on where the nearest
                                               ' street lies.
                                               Dim pos = World.GetNextPositionOnStreet(routePt + New Vector3(sideOffset, 0.0F, 0.0F))
                                               NativeFunction.CallByName(Of Boolean)("TASK_FOLLOW_NAV_MESH_TO_COORD",
                                                   cop.Handle.Value, pos.X, pos.Y, pos.Z,
                                                   WalkSpeed, -1, 0.5F, False, 0.0F)
                                               ' Uses the same 90 s per-waypoint timeout and 2.5 m
                                               ' arrival radius as the walkers. Foot cops are never
                                               ' re-tasked if they stall.
                                               Dim waitUntil As Integer = CInt(Game.GameTime + 90000L)
                                               While cop.Exists() AndAlso calloutActive AndAlso
                                                     cop.Position.DistanceTo(pos) > 2.5F AndAlso
                                                     Game.GameTime < waitUntil
                                                   GameFiber.Sleep(500)
                                               End While
                                           Next
                                       Catch ex As Exception
                                           Game.LogTrivial("[Demo] CopEscort: " & ex.Message)
                                       End Try
                                   End Sub, "CopEscort_" & i.ToString())
            Next

            ' Eskorten-Fahrzeuge durch die Route fahren
            If leadCarPed IsNot Nothing AndAlso leadCarPed.Exists() AndAlso
               leadCarVeh IsNot Nothing AndAlso leadCarVeh.Exists() Then
                ' The lead car drives the waypoints in order. It counts a waypoint as reached
                ' within 5 m and gives up on it after 90 s.
                GameFiber.StartNew(Sub()
                                       Try
                                           For Each pt In pts
                                               If Not leadCarVeh.Exists() OrElse Not calloutActive Then Exit For
                                               ' Drive task at speed 5.0 toward the waypoint; the
                                               ' remaining arguments are passed through unchanged.
                                               NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_DRIVE_TO_COORD",
                                                   leadCarPed.Handle.Value, leadCarVeh.Handle.Value,
                                                   pt.X, pt.Y, pt.Z, 5.0F, 1,
                                                   leadCarVeh.Model.Hash, 786603, 5.0F, False)
                                               Dim waitUntil As Integer = CInt(Game.GameTime + 90000L)
                                               While leadCarVeh.Exists() AndAlso calloutActive AndAlso
                                                     leadCarVeh.Position.DistanceTo(pt) > 5.0F AndAlso
                                                     Game.GameTime < waitUntil
                                                   ' A car nearly at a standstill, below 0.3, gets its
                                                   ' drive task again, so it does not sit still after a
                                                   ' blocked path.
                                                   If leadCarVeh.Speed < 0.3F Then
                                                       NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_DRIVE_TO_COORD",
                                                           leadCarPed.Handle.Value, leadCarVeh.Handle.Value,
                                                           pt.X, pt.Y, pt.Z, 5.0F, 1,
                                                           leadCarVeh.Model.Hash, 786603, 5.0F, False)
                                                   End If
                                                   GameFiber.Sleep(500)
                                               End While
                                           Next
                                       Catch ex As Exception
                                           Game.LogTrivial("[Demo] LeadCar: " & ex.Message)
                                       End Try
                                   End Sub, "LeadCarRoute")
            End If

            If followCarPed IsNot Nothing AndAlso followCarPed.Exists() AndAlso
               followCarVeh IsNot Nothing AndAlso followCarVeh.Exists() Then
                GameFiber.StartNew(Sub()
                                       Try
                                           ' Starting 3 s after the lead car spaces the two escort
                                           ' vehicles apart along the route.
                                           GameFiber.Sleep(3000) ' kurzer Versatz
                                           For Each pt In pts
                                               If Not followCarVeh.Exists() OrElse Not calloutActive Then Exit For
                                               ' Apart from the start delay, the follow car uses
                                               ' the same drive, re-issue and timeout logic as the
                                               ' lead car.
                                               NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_DRIVE_TO_COORD",
                                                   followCarPed.Handle.Value, followCarVeh.Handle.Value,
                                                   pt.X, pt.Y, pt.Z, 5.0F, 1,
                                                   followCarVeh.Model.Hash, 786603, 5.0F, False)
                                               Dim waitUntil As Integer = CInt(Game.GameTime + 90000L)
                                               While followCarVeh.Exists() AndAlso calloutActive AndAlso
                                                     followCarVeh.Position.DistanceTo(pt) > 5.0F AndAlso
                                                     Game.GameTime < waitUntil
                                                   If followCarVeh.Speed < 0.3F Then
                                                       NativeFunction.CallByName(Of Boolean)("TASK_VEHICLE_DRIVE_TO_COORD",
                                                           followCarPed.Handle.Value, followCarVeh.Handle.Value,
                                                           pt.X, pt.Y, pt.Z, 5.0F, 1,
                                                           followCarVeh.Model.Hash, 786603, 5.0F, False)
                                                   End If
                                                   GameFiber.Sleep(500)
                                               End While
                                           Next
                                       Catch ex As Exception
                                           Game.LogTrivial("[Demo] FollowCar: " & ex.Message)
                                       End Try
                                   End Sub, "FollowCarRoute")
            End If

            ' ── Monitor: erkennt Eskalation und Durchlauf der Route ────────────
            GameFiber.StartNew(Sub()
                                   ' The monitor checks every 5 s and exits as soon as
                                   ' calloutActive is False, including right after its own sleep.
                                   Try
                                       Dim escalated As Boolean = False
                                       Dim goalPt = pts(pts.Count - 1)

                                       While calloutActive
                                           GameFiber.Sleep(5000)
                                           If Not calloutActive Then Exit While

                                           ' Eskalation: sobald jemand den Start verlassen hat
                                           If Not escalated AndAlso peds.Count > 0 Then
                                               ' Escalation needs at least one existing
                                               ' demonstrator more than 15 m from the first
                                               ' waypoint. Until then, no chance is rolled.
                                               Dim leader = False
                                               For Each p In peds
                                                   If p.Exists() AndAlso p.Position.DistanceTo(pts(0)) > 15.0F Then
                                                       leader = True : Exit For
                                                   End If
                                               Next
                                               ' A fresh roll is made every tick while escalation
                                               ' is possible. At a chance of 0.25, for example, the
                                               ' odds of escalating within four qualifying ticks
                                               ' are 1 − 0.75⁴ ≈ 68 %.
                                               If leader AndAlso CSng(rnd.NextDouble()) < EscalationChance Then
                                                   escalated = True
                                                   demoEscalated = True
                                                   Game.DisplayNotification(i18n.GetText("demo_escalation"))
                                                   Game.LogTrivial("[Demo] Eskalation!")
                                                   ' Sets both flags before turning peds hostile. The
                                                   ' local flag stops further rolls, and the shared one
                                                   ' changes walker behaviour.
                                                   EscalateSubset(peds, cops)
                                               End If
                                           End If

                                           ' Abschluss: 70 % am Ziel oder verschwunden
                                           If Not demoEscalated AndAlso peds.Count > 0 Then
                                               ' Counts demonstrators within 12 m of the last
                                               ' waypoint and those that no longer exist. Both
                                               ' count toward completion.
                                               Dim atGoal = 0
                                               Dim gone = 0
                                               For Each p In peds
                                                   If Not p.Exists() Then
                                                       gone += 1
                                                   ElseIf p.Position.DistanceTo(goalPt) < 12.0F Then
                                                       atGoal += 1
                                                   End If
                                               Next
                                               Game.LogTrivial("[Demo] Monitor: atGoal=" & atGoal.ToString() &
                                                   " gone=" & gone.ToString() & " total=" & peds.Count.ToString())
                                               ' The threshold is 70 % of the snapshot count,
                                               ' rounded by CInt. For 15 peds, CInt(10.5) = 10; for
                                               ' 25 peds, CInt(17.5) = 18.
                                               If atGoal + gone >= CInt(peds.Count * 0.7) Then
                                                   Game.DisplayNotification(i18n.GetText("demo_completed"))
                                                   ' The flag is cleared before End, so all other
                                                   ' fibers start winding down. After escalation this
                                                   ' branch no longer runs, and the callout then ends
                                                   ' only through an outside End.
                                                   calloutActive = False
                                                   [End]()
                                                   Exit While
                                               End If
                                           End If
                                       End While
                                   Catch ex As Exception
                                       Game.LogTrivial("[Demo] Monitor: " & ex.Message)
                                   End Try
                               End Sub, "DemoMonitor")
        End Sub

        ' ════════════════════════════════════════════════════════════════════════
        ' ESKALATION
        ' ════════════════════════════════════════════════════════════════════════

        Private Sub EscalateSubset(peds As List(Of Ped), cops As List(Of Ped))
            ' For example, 60 peds at 0.3 gives 18 aggressors. At difficulties 1 and 2 the result
            ' is 0, and the loop exits right away.
            Dim numAggr = CInt(peds.Count * AggressorPercent)
            Dim done = 0
            For Each p In peds
                ' The first numAggr existing peds in list order are chosen. done is only increased
                ' for peds that exist.
                If done >= numAggr Then Exit For
                Dim aggressor = p
                ' Missing peds are skipped without using up an aggressor slot.
                If Not aggressor.Exists() Then Continue For
                GameFiber.StartNew(Sub()
                                       Try
                                           aggressor.Tasks.ClearImmediately()
                                           Dim target As Ped = Nothing
                                           ' Every aggressor picks the first existing foot cop in
                                           ' the snapshot, so they all go after the same cop.
                                           For Each c In cops
                                               If c.Exists() Then target = c : Exit For
                                           Next
                                           ' When no foot cop exists, the player is the fallback
                                           ' target.
                                           If target Is Nothing Then target = Game.LocalPlayer.Character
                                           If target Is Nothing OrElse Not target.Exists() Then Exit Sub
                                           ' Starts combat against the target; the last two
                                           ' arguments are passed through unchanged.
                                           NativeFunction.CallByName(Of Boolean)("TASK_COMBAT_PED",
                                               aggressor.Handle.Value, target.Handle.Value, 0, 16)
                                       Catch ex As Exception
                                           Game.LogTrivial("[Demo] EscalateSubset: " & ex.Message)
                                       End Try
                                   End Sub)
                ' This counts fibers started, not attacks that succeeded. A fiber that exits early
                ' still uses up a slot.
                done += 1
            Next
        End Sub

        ' ── Verkehrsberuhigung: Fahrzeuge im Route-Bereich ──────────────────
        Private Sub ClearRouteTraffic(pts As List(Of Vector3))
            ' Density Control
            GameFiber.StartNew(Sub()
                                   ' While the callout is active, ambient, random and parked
                                   ' vehicle density are set to zero every 100 ms.
                                   Try
                                       While calloutActive
                                           NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DENSITY_MULTIPLIER_THIS_FRAME", 0.0F)
                                           NativeFunction.CallByName(Of Boolean)("SET_RANDOM_VEHICLE_DENSITY_MULTIPLIER_THIS_FRAME", 0.0F)
                                           NativeFunction.CallByName(Of Boolean)("SET_PARKED_VEHICLE_DENSITY_MULTIPLIER_THIS_FRAME", 0.0F)
                                           GameFiber.Sleep(100)
                                       End While
                                   Catch ex As Exception
                                       Game.LogTrivial("[Demo] DensityFiber: " & ex.Message)
                                   End Try
                               End Sub, "DemoDensityControl")

            ' Periodischer Cleanup der Fahrzeuge
            GameFiber.StartNew(Sub()
                                   Try
                                       ' The first pass runs right away, and later passes come
                                       ' every 8 s.
                                       Dim first = True
                                       While calloutActive
                                           If Not first Then GameFiber.Sleep(8000)
                                           first = False

                                           ' The player's own vehicle is excluded. The handle
                                           ' comparison only runs when the player is in a vehicle.
                                           Dim playerVeh = Game.LocalPlayer.Character.CurrentVehicle
                                           Dim allVehs = World.GetAllVehicles()

                                           For Each v In allVehs
                                               If Not v.Exists() Then Continue For
                                               ' Compares by handle, so the player's car is never
                                               ' dismissed.
                                               If playerVeh IsNot Nothing AndAlso v.Handle.Value = playerVeh.Handle.Value Then Continue For

                                               ' Vehicles this callout spawned, the escort cars,
                                               ' are left alone.
                                               Dim isOurs = False
                                               For Each sv In spawnedVehicles
                                                   If sv.Exists() AndAlso sv.Handle.Value = v.Handle.Value Then
                                                       isOurs = True : Exit For
                                                   End If
                                               Next
                                               If isOurs Then Continue For

                                               ' Any other vehicle within 30 m of any route point
                                               ' is dismissed once, and the search then moves on to
                                               ' the next vehicle.
                                               For Each pp In pts
                                                   If v.Position.DistanceTo(pp) < 30.0F Then
                                                       v.Dismiss()
                                                       Exit For
                                                   End If
                                               Next
                                           Next
                                       End While
                                   Catch ex As Exception
                                       Game.LogTrivial("[Demo] VehicleClear: " & ex.Message)
                                   End Try
                               End Sub, "DemoVehicleClear")
        End Sub

        ' ── Aufräumen ────────────────────────────────────────────────────────────

        Private Sub EndCalloutSafe()
            ' Clearing the flag first makes every polling fiber exit on its next check, before the
            ' entities they use are dismissed.
            calloutActive = False
            ClearDebugMarkers()
            Try
                ' The checkpoint blip may already be gone, since MonitorArrival deletes it on
                ' arrival.
                If checkpointBlip IsNot Nothing AndAlso checkpointBlip.Exists() Then checkpointBlip.Delete()
            Catch
            End Try
            ' Peds and vehicles are dismissed rather than deleted, so the game removes them when
            ' it sees fit. Each dismissal is guarded on its own.
            For Each p In demoPeds
                Try
                    If p.Exists() Then p.Dismiss()
                Catch
                End Try
            Next
            For Each p In copPeds
                Try
                    If p.Exists() Then p.Dismiss()
                Catch
                End Try
            Next
            For Each v In spawnedVehicles
                Try
                    If v.Exists() Then v.Dismiss()
                Catch
                End Try
            Next
            ' Emptying the lists makes a repeated call, for example from both End and
            ' OnCalloutNotAccepted, a no-op for these entities.
            demoPeds.Clear()
            copPeds.Clear()
            spawnedVehicles.Clear()
        End Sub

    End Class
End Namespace
