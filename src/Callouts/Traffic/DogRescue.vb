' Runs a callout in which a dog is locked in a hot parked car and dies unless the officer frees it
' in time. Before display, the code picks the nearest of the fixed scenes. On accept, a fiber
' waits for the player to come within 50 m, then builds the car, dog and bystanders and starts two
' more fibers: one drains dog health on a difficulty-based timer and one polls the H and J keys. H
' leads to typed plate entry, scripted radio traffic and, on a match, an owner who walks over and
' opens the car; J walks the player to the car and smashes a window. All fibers share the flags
' calloutActive, dogRescued and dogDied and leave their loops once any of these ends the scene.
Imports System.Drawing
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage
Imports Rage.Native

Namespace Callouts.Traffic
    ''' <summary>
    ''' Registers the class with LSPD First Response as the callout "DogRescue" at medium
    ''' probability; the base Callout calls the display, accept, decline and end overrides below.
    ''' </summary>
    <CalloutInfo("DogRescue", CalloutProbability.Medium)>
    Public Class DogRescue
        Inherits Callout

        ''' <summary>
        ''' Windows virtual-key codes for H and J, passed to GetAsyncKeyState so the keys are read
        ''' from the keyboard directly rather than through game controls.
        ''' </summary>
        Private Const VK_H As Integer = &H48
        Private Const VK_J As Integer = &H4A

        Private i18n As i18nManager
        ''' <summary>
        ''' Parsed from the "difficulty" setting and forced to at least 1; values 1 to 7 pick drain
        ''' speed and owner phone delay, anything higher takes each Select Case's default branch.
        ''' </summary>
        Private Difficulty As Integer
        Private Player As Ped
        ''' <summary>
        ''' One Random instance serves every random choice here: car and dog models, plate,
        ''' bystander layout, owner spawn point and wrong-plate reply.
        ''' </summary>
        Private rnd As New Random()

        ''' <summary>
        ''' Checked by every fiber loop. RescueDog, the death branch, FinishCalloutClean and Cleanup
        ''' set it False, and each loop exits at its next check.
        ''' </summary>
        Private calloutActive As Boolean = True
        ''' <summary>
        ''' Milliseconds between one-point losses of dogHealth, set only by ApplyDifficulty.
        ''' </summary>
        Private dogHealthInterval As Integer
        Private targetVehicle As Vehicle
        Private dog As Ped
        ''' <summary>
        ''' First holds the route blip at the scene, deleted when the player arrives, then the blip
        ''' attached to the spawned car.
        ''' </summary>
        Private vehicleBlip As Blip
        Private ownerPed As Ped
        ''' <summary>
        ''' Every bystander spawned for the scene; dismissed and cleared on rescue or cleanup.
        ''' </summary>
        Private bystanders As New List(Of Ped)

        ''' <summary>
        ''' Runs from 100 down to 0 in one-point steps; no code path raises it again except
        ''' ResetState.
        ''' </summary>
        Private dogHealth As Integer = 100
        Private dogRescued As Boolean = False
        Private dogDied As Boolean = False
        Private selectedLocation As RescueLocation
        ''' <summary>
        ''' The plate written to the car in its trimmed upper-case form; also the fallback whenever
        ''' the live plate cannot be read.
        ''' </summary>
        Private targetPlate As String = ""

        ''' <summary>
        ''' True from the start of the H fiber until RadioPlateCheck's Finally. On a matching plate
        ''' the owner phase runs inline, so this stays True for the owner's whole walk as well.
        ''' </summary>
        Private ownerSearchRunning As Boolean = False
        ''' <summary>
        ''' Game time in ms before which H is refused: set 3 s ahead after a wrong plate and 40 s
        ''' ahead after a late owner.
        ''' </summary>
        Private ownerSearchCooldownUntil As Integer = 0
        ''' <summary>
        ''' Set once the owner has been reached by phone, so H stays blocked; cleared again if the
        ''' owner fails to spawn, arrives late or an error occurs.
        ''' </summary>
        Private ownerAlreadyContacted As Boolean = False
        ''' <summary>
        ''' Prevents a second window sequence while one is running; BreakWindowFiber sets and clears
        ''' it.
        ''' </summary>
        Private windowBreakRunning As Boolean = False

        ''' <summary>
        ''' Key states from the previous poll, used to turn a held key into a single press.
        ''' </summary>
        Private lastHDown As Boolean = False
        Private lastJDown As Boolean = False
        ''' <summary>
        ''' Game time in ms before which no H or J press is acted on; pushed 700 ms ahead after each
        ''' accepted press.
        ''' </summary>
        Private nextKeyActionAt As Integer = 0

        ''' <summary>
        ''' Remembers whether the player was inside 18 m on the last poll, so the options list is
        ''' shown once per approach rather than every 25 ms.
        ''' </summary>
        Private playerWasNearVehicle As Boolean = False
        ''' <summary>
        ''' Throttle timestamps in game-time ms: 15 s for the options list and 5 s for the
        ''' owner-search hint.
        ''' </summary>
        Private nextOptionsNotificationAt As Integer = 0
        Private nextOwnerSearchHintAt As Integer = 0

        ''' <summary>
        ''' One scene: where and how the car is placed. AreaName appears only in the log line.
        ''' </summary>
        Private Structure RescueLocation
            Public Property Position As Vector3
            Public Property Heading As Single
            Public Property AreaName As String
        End Structure

        ''' <summary>
        ''' Eight fixed scenes; OnBeforeCalloutDisplayed takes whichever is closest to the player
        ''' each time.
        ''' </summary>
        Private Shared ReadOnly RescueLocations As New List(Of RescueLocation) From {
            New RescueLocation With {.Position = New Vector3(-1245.871F, -1404.864F, 4.266297F), .Heading = 123.6457F, .AreaName = "P1"},
            New RescueLocation With {.Position = New Vector3(-1592.899F, -1013.317F, 13.01941F), .Heading = 77.11212F, .AreaName = "P2"},
            New RescueLocation With {.Position = New Vector3(-2293.17F, 413.124F, 174.4666F), .Heading = 331.9318F, .AreaName = "P3"},
            New RescueLocation With {.Position = New Vector3(-3141.402F, 1074.678F, 20.60989F), .Heading = 260.9011F, .AreaName = "P4"},
            New RescueLocation With {.Position = New Vector3(-1052.603F, -2712.226F, 13.6722F), .Heading = 239.3498F, .AreaName = "P5"},
            New RescueLocation With {.Position = New Vector3(812.5822F, -2133.929F, 29.3013F), .Heading = 180.4868F, .AreaName = "P6"},
            New RescueLocation With {.Position = New Vector3(-856.8154F, 177.2563F, 69.1021F), .Heading = 350.8509F, .AreaName = "P7"},
            New RescueLocation With {.Position = New Vector3(253.1441F, 162.9305F, 104.6972F), .Heading = 247.2503F, .AreaName = "P8"}
        }

        ''' <summary>
        ''' Win32 key query; the code tests only the high bit of the result, which is set while the
        ''' key is held down.
        ''' </summary>
        <Runtime.InteropServices.DllImport("user32.dll")>
        Private Shared Function GetAsyncKeyState(ByVal vKey As Integer) As Short
        End Function

        ''' <summary>
        ''' Maps difficulty to drain interval. Example: difficulty 3 gives 2000 ms per point, so 100
        ''' points last about 200 s; difficulty 7 gives 90 s; a value such as 9 falls to 1800 ms,
        ''' the same as 4.
        ''' </summary>
        Private Sub ApplyDifficulty()
            Select Case Difficulty
                Case 1
                    dogHealthInterval = 3000
                Case 2
                    dogHealthInterval = 2500
                Case 3
                    dogHealthInterval = 2000
                Case 4
                    dogHealthInterval = 1800
                Case 5
                    dogHealthInterval = 1500
                Case 6
                    dogHealthInterval = 1200
                Case 7
                    dogHealthInterval = 900
                Case Else
                    dogHealthInterval = 1800
            End Select
        End Sub

        ''' <summary>
        ''' Reads language and difficulty settings, picks the nearest scene and fills in the callout
        ''' text; any exception or a missing player ped returns False so the callout is not shown.
        ''' </summary>
        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Try
                Player = Rage.Game.LocalPlayer.Character
                i18n = New i18nManager(Main.LoadSetting("language", "en"))

                ' Only the first space-separated token is parsed: "5 hard" gives 5. If parsing
                ' fails, TryParse leaves 0 and the next line turns it into 2.
                Dim diffStr = Main.LoadSetting("difficulty", "2")
                If Not String.IsNullOrWhiteSpace(diffStr) Then Integer.TryParse(diffStr.Split(" "c)(0), Difficulty)
                If Difficulty <= 0 Then Difficulty = 2
                ApplyDifficulty()

                ' Both guards refuse the callout rather than let the later code index an empty
                ' list or read a missing player's position.
                If RescueLocations.Count = 0 Then Return False
                If Not PedExistsSafe(Player) Then Return False

                ' Linear scan for the smallest distance; on a tie the earlier entry in the list is
                ' kept.
                Dim nearestIdx As Integer = 0
                Dim nearestDist As Single = Single.MaxValue
                For i As Integer = 0 To RescueLocations.Count - 1
                    Dim dist = RescueLocations(i).Position.DistanceTo(Player.Position)
                    If dist < nearestDist Then
                        nearestDist = dist
                        nearestIdx = i
                    End If
                Next

                selectedLocation = RescueLocations(nearestIdx)
                CalloutPosition = selectedLocation.Position
                ' Shows a 30 m area marker while the player decides; the route blip is created
                ' only after acceptance.
                ShowCalloutAreaBlipBeforeAccepting(selectedLocation.Position, 30.0F)
                CalloutMessage = GetTextSafe("dog_rescue_callout", "Dog Trapped in Hot Vehicle!")
                ' Difficulty is passed as a format argument so a translated text can include it as
                ' {0}; the fallback contains no placeholder, so formatting returns it unchanged.
                CalloutAdvisory = GetTextSafe("dog_rescue_advisory", "Animal Rescue - Difficulty " & Difficulty.ToString(), Difficulty)

                Game.LogTrivial("[DogRescue] Location: " & selectedLocation.AreaName & " | Diff=" & Difficulty.ToString())
                Return MyBase.OnBeforeCalloutDisplayed()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] OnBeforeCalloutDisplayed: " & ex.Message)
                Return False
            End Try
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Try
                ' Puts all flags and timers back to their starting values before any fiber reads
                ' them, so monitors begin at full health with no search pending.
                ResetState()
                Game.DisplayNotification(GetTextSafe("dog_rescue_accepted",
                    "~b~Dispatch:~w~ Respond immediately! A dog is locked in a vehicle in summer heat."))

                ' Route blip to the scene; MonitorApproach deletes it once the player is close.
                vehicleBlip = New Blip(selectedLocation.Position)
                vehicleBlip.Color = Color.Orange
                vehicleBlip.Scale = 1.0F
                vehicleBlip.EnableRoute(Color.Orange)

                ' Approach polling runs in its own fiber so this override returns at once.
                GameFiber.StartNew(AddressOf MonitorApproach)
                Return MyBase.OnCalloutAccepted()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] OnCalloutAccepted: " & ex.Message)
                Return False
            End Try
        End Function

        Public Overrides Sub OnCalloutNotAccepted()
            ' Releases whatever may already exist and sets calloutActive False so no fiber keeps
            ' running.
            Cleanup()
            MyBase.OnCalloutNotAccepted()
        End Sub

        Public Overrides Sub [End]()
            ' Cleanup runs before the base End so blip, peds and car are released first.
            Cleanup()
            MyBase.[End]()
        End Sub

        ''' <summary>
        ''' Resets only flags and timers. Entities, bystanders and selectedLocation are left as they
        ''' are.
        ''' </summary>
        Private Sub ResetState()
            calloutActive = True
            dogHealth = 100
            dogRescued = False
            dogDied = False
            targetPlate = ""
            ownerSearchRunning = False
            ownerSearchCooldownUntil = 0
            ownerAlreadyContacted = False
            windowBreakRunning = False
            lastHDown = False
            lastJDown = False
            nextKeyActionAt = 0
            playerWasNearVehicle = False
            nextOptionsNotificationAt = 0
            nextOwnerSearchHintAt = 0
            ownerPed = Nothing
        End Sub

        ''' <summary>
        ''' Polls every 500 ms. It stops without building the scene if the player ped disappears or
        ''' calloutActive turns False.
        ''' </summary>
        Private Sub MonitorApproach()
            Try
                While calloutActive
                    GameFiber.Sleep(500)
                    If Not PedExistsSafe(Player) Then Exit While
                    ' Inside 50 m the route blip is removed and SetupScene starts on a new fiber;
                    ' the loop exits at once, so the scene is built only once.
                    If Player.Position.DistanceTo(selectedLocation.Position) < 50.0F Then
                        SafeDeleteBlip(vehicleBlip)
                        GameFiber.StartNew(AddressOf SetupScene)
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] MonitorApproach: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds the scene in a fixed order: the car first, because the dog and bystanders are
        ''' placed relative to it and skip their work without it.
        ''' </summary>
        Private Sub SetupScene()
            Try
                SpawnTargetVehicle()

                ' Without a car there is nothing to rescue, so the callout ends instead of
                ' starting monitors that would exit at once.
                If Not VehicleExistsSafe(targetVehicle) Then
                    Game.LogTrivial("[DogRescue] SetupScene abgebrochen: Fahrzeug existiert nicht.")
                    [End]()
                    Return
                End If

                SpawnDog()
                SpawnBystanders()

                Game.DisplayNotification(GetTextSafe("dog_rescue_arrived",
                    "~y~Dog spotted in vehicle!~w~ No owner present. Dog showing signs of heat distress!"))

                ' The 1.5 s pause lets the arrival message show before the options list.
                GameFiber.Sleep(1500)
                ShowOptionsNotification(True)

                ' Both monitors start only after the scene exists, because they read targetVehicle
                ' and the flags from that point on.
                GameFiber.StartNew(AddressOf DogHealthMonitor)
                GameFiber.StartNew(AddressOf InteractionMonitor)

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SetupScene: " & ex.Message)
                [End]()
            End Try
        End Sub

        ''' <summary>
        ''' Spawns a random model from eight, places it at the scene, gives it a fresh plate, locks
        ''' it, rolls up its windows, turns off the engine and attaches an orange blip.
        ''' </summary>
        Private Sub SpawnTargetVehicle()
            Dim vehicleModels As String() = New String() _
                {"sultan", "ingot", "tailgater", "jackal", "oracle2", "felon", "premier", "schafter2"}

            Try
                Dim modelName = vehicleModels(rnd.Next(vehicleModels.Length))
                Dim spawnPos = selectedLocation.Position

                targetVehicle = New Vehicle(modelName, spawnPos, selectedLocation.Heading)

                If Not VehicleExistsSafe(targetVehicle) Then
                    Game.LogTrivial("[DogRescue] Fahrzeug-Spawn fehlgeschlagen.")
                    Return
                End If

                targetVehicle.IsPersistent = True
                targetVehicle.Position = spawnPos
                targetVehicle.Heading = selectedLocation.Heading
                ' The plate is generated and then written; SetVehiclePlateSafe also stores its
                ' cleaned form in targetPlate, which the plate check later compares against.
                targetPlate = GenerateRandomPlate()
                SetVehiclePlateSafe(targetVehicle, targetPlate)

                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_ON_GROUND_PROPERLY", targetVehicle.Handle.Value)
                ' Locked with lock value 2 here; both rescue paths later set value 1 before
                ' opening doors.
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOORS_LOCKED", targetVehicle.Handle.Value, 2)

                ' Window indices 0 through 3 are rolled up.
                For win As Integer = 0 To 3
                    NativeFunction.CallByName(Of Boolean)("ROLL_UP_WINDOW", targetVehicle.Handle.Value, win)
                Next

                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_ENGINE_ON", targetVehicle.Handle.Value, False, True, False)

                ' The attached blip follows the car; the earlier route blip was already deleted in
                ' MonitorApproach.
                vehicleBlip = targetVehicle.AttachBlip()
                If BlipExistsSafe(vehicleBlip) Then
                    vehicleBlip.Color = Color.Orange
                    vehicleBlip.Scale = 0.9F
                End If

                Game.LogTrivial("[DogRescue] Fahrzeug gespawnt: " & modelName)
                Game.LogTrivial("[DogRescue] SpawnPos: " & spawnPos.ToString())
                Game.LogTrivial("[DogRescue] Heading: " & selectedLocation.Heading.ToString())
                Game.LogTrivial("[DogRescue] Kennzeichen: " & targetPlate)

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SpawnTargetVehicle: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Creates a random dog at the car's position and puts it into seat index 1; returns early
        ''' if the car or the dog does not exist.
        ''' </summary>
        Private Sub SpawnDog()
            Dim breeds As String() = New String() _
                {"a_c_husky", "a_c_lab", "a_c_retriever", "a_c_shepherd", "a_c_rottweiler", "a_c_poodle", "a_c_westy"}

            Try
                If Not VehicleExistsSafe(targetVehicle) Then Return

                Dim breedName = breeds(rnd.Next(breeds.Length))
                dog = New Ped(breedName, targetVehicle.Position, 0.0F)

                If Not PedExistsSafe(dog) Then
                    Game.LogTrivial("[DogRescue] Hund-Spawn fehlgeschlagen.")
                    Return
                End If

                ' Persistent so the game keeps the dog; BlockPermanentEvents stops it reacting on
                ' its own until RescueDog releases it.
                dog.IsPersistent = True
                dog.BlockPermanentEvents = True

                NativeFunction.CallByName(Of Boolean)("SET_PED_INTO_VEHICLE", dog.Handle.Value, targetVehicle.Handle.Value, 1)

                Game.LogTrivial("[DogRescue] Hund gespawnt: " & breedName)
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SpawnDog: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Places 2 to 4 onlookers in a rough ring around the car, each standing still and facing
        ''' it.
        ''' </summary>
        Private Sub SpawnBystanders()
            Dim modelNames As String() = New String() _
                {"a_m_m_business_01", "a_f_y_hipster_01", "a_f_m_tourist_01", "a_m_y_business_01", "a_f_y_business_01"}

            Try
                If Not VehicleExistsSafe(targetVehicle) Then Return
                ' rnd.Next(3) yields 0 to 2, so count is 2, 3 or 4.
                Dim count = 2 + rnd.Next(3)

                For i As Integer = 0 To count - 1
                    Try
                        ' Base angles are evenly spaced, plus up to 0.8 rad of jitter. Example:
                        ' with count 3, ped 1 starts at 2π/3 ≈ 2.09 rad and ends between 2.09 and
                        ' 2.89 rad.
                        Dim angle = (2.0 * Math.PI / count) * i + rnd.NextDouble() * 0.8
                        Dim minDist = 8.0F
                        Dim maxDist = 14.0F
                        ' Distance is drawn uniformly between 8 and 14 m.
                        Dim dist = minDist + CSng(rnd.NextDouble() * (maxDist - minDist))
                        Dim offset = New Vector3(CSng(Math.Cos(angle) * dist), CSng(Math.Sin(angle) * dist), 0.0F)
                        Dim targetPos = targetVehicle.Position + offset

                        ' Moves the point to the nearest street position; a Vector3.Zero result is
                        ' treated as no answer, and the unsnapped point is used instead.
                        Dim safePos = World.GetNextPositionOnStreet(targetPos)
                        If safePos = Vector3.Zero Then safePos = targetVehicle.Position + offset

                        Dim ped = New Ped(modelNames(rnd.Next(modelNames.Length)), safePos, 0.0F)

                        If PedExistsSafe(ped) Then
                            ped.IsPersistent = True
                            ped.BlockPermanentEvents = True
                            ' A duration of -1 keeps each ped standing and facing the car until
                            ' its tasks are cleared or it is dismissed.
                            ped.Tasks.StandStill(-1)
                            NativeFunction.CallByName(Of Boolean)("TASK_TURN_PED_TO_FACE_ENTITY", ped.Handle.Value, targetVehicle.Handle.Value, -1)
                            bystanders.Add(ped)
                        End If
                    Catch ie As Exception
                        ' Each ped has its own Try, so one failed spawn is logged and the others
                        ' still appear.
                        Game.LogTrivial("[DogRescue] Bystander-Spawn einzeln: " & ie.Message)
                    End Try
                    ' A 30 ms sleep yields between spawns.
                    GameFiber.Sleep(30)
                Next
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SpawnBystanders: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Lowers dogHealth by one point every dogHealthInterval ms, shows each of three warnings
        ''' once, and on reaching 0 marks the dog dead and ends the callout.
        ''' </summary>
        Private Sub DogHealthMonitor()
            Try
                ' Local flags, so each warning fires once per run of this fiber.
                Dim reportedAt75 As Boolean = False
                Dim reportedAt50 As Boolean = False
                Dim reportedAt25 As Boolean = False

                While calloutActive AndAlso Not dogRescued AndAlso Not dogDied
                    GameFiber.Sleep(dogHealthInterval)
                    ' Re-checked after the sleep because another fiber may have rescued the dog or
                    ' ended the scene during it.
                    If Not calloutActive OrElse dogRescued OrElse dogDied Then Exit While

                    ' Math.Max keeps health at 0 or above.
                    dogHealth = Math.Max(0, dogHealth - 1)

                    ' With one-point steps each threshold is met on its own tick: at exactly 75,
                    ' 50 and 25.
                    If dogHealth <= 75 AndAlso Not reportedAt75 Then
                        reportedAt75 = True
                        Game.DisplayNotification(GetTextSafe("dog_rescue_health_warn_75",
                            "~o~Warning:~w~ The dog is becoming increasingly distressed!"))
                    End If

                    If dogHealth <= 50 AndAlso Not reportedAt50 Then
                        reportedAt50 = True
                        Game.DisplayNotification(GetTextSafe("dog_rescue_health_warn_50",
                            "~r~Urgent:~w~ The dog is in critical condition!"))
                    End If

                    If dogHealth <= 25 AndAlso Not reportedAt25 Then
                        reportedAt25 = True
                        Game.DisplayNotification(GetTextSafe("dog_rescue_health_warn_25",
                            "~r~EMERGENCY:~w~ The dog is about to collapse - act now!"))
                    End If

                    ' dogDied and calloutActive are set before the message and sleep, so the other
                    ' fibers stop at their next check.
                    If dogHealth <= 0 Then
                        dogDied = True
                        calloutActive = False
                        Game.DisplayNotification(GetTextSafe("dog_rescue_failed",
                            "~r~The dog didn't make it.~w~ The heat was too much. Callout ended."))
                        Game.LogTrivial("[DogRescue] Hund gestorben.")
                        ' The 4 s pause keeps the failure message on screen before End runs
                        ' Cleanup.
                        GameFiber.Sleep(4000)
                        [End]()
                        Exit While
                    End If
                End While
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] DogHealthMonitor: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Polls every 25 ms: re-shows options when the player arrives and turns fresh H or J
        ''' presses into owner-search or window-break fibers.
        ''' </summary>
        Private Sub InteractionMonitor()
            Try
                While calloutActive AndAlso Not dogRescued AndAlso Not dogDied
                    GameFiber.Sleep(25)
                    ' If the player or the car is gone, the loop ends and no further input is
                    ' read.
                    If Not PedExistsSafe(Player) OrElse Not VehicleExistsSafe(targetVehicle) Then Exit While

                    ' Uses the same 18 m radius as CanStartOwnerSearch and CanStartWindowBreak.
                    Dim nearVehicle = Player.Position.DistanceTo(targetVehicle.Position) <= 18.0F

                    If nearVehicle AndAlso Not playerWasNearVehicle Then
                        playerWasNearVehicle = True
                        ShowOptionsNotification(True)
                    ElseIf Not nearVehicle Then
                        playerWasNearVehicle = False
                    End If

                    Dim hDown = IsVirtualKeyDown(VK_H)
                    Dim jDown = IsVirtualKeyDown(VK_J)

                    ' A press counts only on the poll where the key goes from up to down; holding
                    ' the key does not repeat it.
                    Dim hPressed = hDown AndAlso Not lastHDown
                    Dim jPressed = jDown AndAlso Not lastJDown

                    ' Previous states are stored before the 700 ms gate check, so a press made
                    ' during the gate is used up and not replayed when the gate opens.
                    lastHDown = hDown
                    lastJDown = jDown

                    If Game.GameTime < nextKeyActionAt Then Continue While

                    ' Keys act only on foot near the car.
                    If nearVehicle AndAlso Player.CurrentVehicle Is Nothing Then
                        If hPressed Then
                            ' The gate is set whether or not the search can start, so a refused
                            ' press still blocks keys for 700 ms.
                            nextKeyActionAt = CInt(Game.GameTime + 700)
                            If CanStartOwnerSearch() Then
                                ' Runs on its own fiber because it waits on the on-screen keyboard
                                ' and on radio sleeps that would stall this loop.
                                GameFiber.StartNew(AddressOf HandlePlateInputAndContactOwner)
                            Else
                                ShowOwnerSearchUnavailableHint()
                            End If
                        End If

                        If jPressed Then
                            nextKeyActionAt = CInt(Game.GameTime + 700)
                            ' A refused J press is ignored without any hint, unlike H.
                            If CanStartWindowBreak() Then
                                GameFiber.StartNew(AddressOf BreakWindowFiber)
                            End If
                        End If
                    End If
                End While
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] InteractionMonitor: " & ex.Message)
            End Try
        End Sub

        Private Function IsVirtualKeyDown(ByVal vKey As Integer) As Boolean
            Try
                ' Tests the high bit of the returned Short; any error counts as not pressed.
                Return (GetAsyncKeyState(vKey) And &H8000S) <> 0S
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Shows the three-line options list. With force True the 15 s throttle is skipped; either
        ''' way, the next unforced display has to wait 15 s.
        ''' </summary>
        Private Sub ShowOptionsNotification(ByVal force As Boolean)
            Try
                Dim nowGameTime As Integer = CInt(Game.GameTime)
                If Not force AndAlso nowGameTime < nextOptionsNotificationAt Then Return

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_options_title", "~b~Dog trapped in hot vehicle~w~") & "~n~" &
                    GetTextSafe("dog_rescue_option_owner_plate", "~g~[H]~w~ Run vehicle plate / contact owner") & "~n~" &
                    GetTextSafe("dog_rescue_option_break_window", "~r~[J]~w~ Break driver window and rescue dog")
                )

                nextOptionsNotificationAt = nowGameTime + 15000
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] ShowOptionsNotification: " & ex.Message)
            End Try
        End Sub

        Private Sub ShowOwnerSearchUnavailableHint()
            Try
                Dim nowGameTime As Integer = CInt(Game.GameTime)
                ' Throttled to once per 5 s; the timer moves forward even when none of the
                ' branches below has a message to show.
                If nowGameTime < nextOwnerSearchHintAt Then Return

                ' Shows the first reason that applies, in this order: search running, owner
                ' already contacted, cooldown.
                If ownerSearchRunning Then
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_option_owner_running", "~y~Searching for the owner...~w~")
                    )
                ElseIf ownerAlreadyContacted Then
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_option_owner_found", "~c~Owner has already been contacted~w~")
                    )
                ElseIf Game.GameTime < ownerSearchCooldownUntil Then
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_option_owner_cooldown", "~c~[H] Owner search not available yet~w~")
                    )
                End If

                nextOwnerSearchHintAt = nowGameTime + 5000
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] ShowOwnerSearchUnavailableHint: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Allows one owner search at a time, none after the owner was reached, none before the
        ''' cooldown ends, on foot, and within 18 m.
        ''' </summary>
        Private Function CanStartOwnerSearch() As Boolean
            If Not calloutActive OrElse dogRescued OrElse dogDied Then Return False
            If ownerSearchRunning Then Return False
            If ownerAlreadyContacted Then Return False
            ' Example: a wrong plate finishing at game time 100000 sets the cooldown to 103000, so
            ' H is refused until then.
            If Game.GameTime < ownerSearchCooldownUntil Then Return False
            If Not VehicleExistsSafe(targetVehicle) Then Return False
            If Not PedExistsSafe(Player) Then Return False
            If Player.CurrentVehicle IsNot Nothing Then Return False
            If Player.Position.DistanceTo(targetVehicle.Position) > 18.0F Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Same scene, distance and on-foot checks as the owner search but without its owner-state
        ''' checks, so J still works while a plate check runs or the owner is walking over.
        ''' </summary>
        Private Function CanStartWindowBreak() As Boolean
            If Not calloutActive OrElse dogRescued OrElse dogDied Then Return False
            If windowBreakRunning Then Return False
            If Not VehicleExistsSafe(targetVehicle) Then Return False
            If Not PedExistsSafe(Player) Then Return False
            If Player.CurrentVehicle IsNot Nothing Then Return False
            If Player.Position.DistanceTo(targetVehicle.Position) > 18.0F Then Return False

            Return True
        End Function

        ''' <summary>
        ''' Walks the player to a point beside the car, faces it, plays a strike, smashes a window,
        ''' unlocks the car and hands over to RescueDog.
        ''' </summary>
        Private Sub BreakWindowFiber()
            ' The flag is checked again inside the fiber in case two fibers were started.
            If windowBreakRunning Then Return
            windowBreakRunning = True

            Try
                If Not PedExistsSafe(Player) OrElse Not VehicleExistsSafe(targetVehicle) Then Return

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_break_window_start", "~y~Moving to the driver door...")
                )

                ' A point at local offset (-1.15, -0.35, 0) from the car, in world coordinates.
                Dim doorPos = GetDriverDoorPositionSafe()
                NativeFunction.CallByName(Of Boolean)(
                    "TASK_FOLLOW_NAV_MESH_TO_COORD",
                    Player.Handle.Value,
                    doorPos.X,
                    doorPos.Y,
                    doorPos.Z,
                    1.4F,
                    6000,
                    0.7F,
                    False,
                    0.0F
                )

                ' Waits up to 7 s for the player to come within 1.4 m; if that time runs out, the
                ' sequence goes on from wherever the player stands.
                Dim waitUntil = CInt(Game.GameTime + 7000)
                While calloutActive AndAlso
                      Not dogRescued AndAlso
                      Not dogDied AndAlso
                      PedExistsSafe(Player) AndAlso
                      VehicleExistsSafe(targetVehicle) AndAlso
                      Player.Position.DistanceTo(doorPos) > 1.4F AndAlso
                      Game.GameTime < waitUntil
                    GameFiber.Sleep(150)
                End While

                ' Re-checked because the owner path or the death branch may have ended the scene
                ' during the walk.
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return
                If Not PedExistsSafe(Player) OrElse Not VehicleExistsSafe(targetVehicle) Then Return

                ' Faces the car for 1 s; the 900 ms sleep lets the turn finish before the
                ' animation starts.
                NativeFunction.CallByName(Of Boolean)("TASK_TURN_PED_TO_FACE_ENTITY", Player.Handle.Value, targetVehicle.Handle.Value, 1000)
                GameFiber.Sleep(900)

                PlayWindowBreakAnimation()
                ' The 650 ms wait places the smash after the swing.
                GameFiber.Sleep(650)

                ' Smashes window index 0, then sets lock value 1 and opens door index 2.
                NativeFunction.CallByName(Of Boolean)("SMASH_VEHICLE_WINDOW", targetVehicle.Handle.Value, 0)
                GameFiber.Sleep(250)

                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOORS_LOCKED", targetVehicle.Handle.Value, 1)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOOR_OPEN", targetVehicle.Handle.Value, 2, False, False)

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_window_smashed", "~g~Window smashed.~w~ The dog can be rescued.")
                )

                ' RescueDog sleeps for several seconds and finishes the callout before it returns,
                ' so the Finally below runs only after that.
                RescueDog(True)
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] BreakWindowFiber: " & ex.Message)
            Finally
                ' Runs on every exit, including the early Returns inside the Try.
                windowBreakRunning = False
            End Try
        End Sub

        ''' <summary>
        ''' Returns the door point; if the native call throws, it falls back to the car's position,
        ''' and then to the player's.
        ''' </summary>
        Private Function GetDriverDoorPositionSafe() As Vector3
            Try
                If Not VehicleExistsSafe(targetVehicle) Then Return Player.Position

                Return NativeFunction.CallByName(Of Vector3)(
                    "GET_OFFSET_FROM_ENTITY_IN_WORLD_COORDS",
                    targetVehicle.Handle.Value,
                    -1.15F,
                    -0.35F,
                    0.0F
                )
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] GetDriverDoorPositionSafe: " & ex.Message)
                Try
                    Return targetVehicle.Position
                Catch
                    Return Player.Position
                End Try
            End Try
        End Function

        ''' <summary>
        ''' Loads the animation dictionary for up to 2.5 s and plays a 1.2 s strike; if loading
        ''' fails, the player's tasks are cleared.
        ''' </summary>
        Private Sub PlayWindowBreakAnimation()
            Try
                If Not PedExistsSafe(Player) Then Return

                Dim dict As String = "melee@unarmed@streamed_variations"
                Dim animName As String = "plyr_takedown_front_slap"

                NativeFunction.CallByName(Of Boolean)("REQUEST_ANIM_DICT", dict)
                Dim waitUntil As Integer = CInt(Game.GameTime + 2500)
                While Not NativeFunction.CallByName(Of Boolean)("HAS_ANIM_DICT_LOADED", dict) AndAlso Game.GameTime < waitUntil
                    GameFiber.Sleep(50)
                End While

                If NativeFunction.CallByName(Of Boolean)("HAS_ANIM_DICT_LOADED", dict) Then
                    NativeFunction.CallByName(Of Boolean)(
                        "TASK_PLAY_ANIM",
                        Player.Handle.Value,
                        dict,
                        animName,
                        8.0F,
                        -8.0F,
                        1200,
                        0,
                        0.0F,
                        False,
                        False,
                        False
                    )
                Else
                    ' Clearing tasks ends the navigation task even when no animation could be
                    ' played.
                    Player.Tasks.Clear()
                End If
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] PlayWindowBreakAnimation: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Entry for H: asks for the plate, compares it with the car's plate after normalising
        ''' both, and hands the result to RadioPlateCheck.
        ''' </summary>
        Private Sub HandlePlateInputAndContactOwner()
            Try
                If ownerSearchRunning Then Return
                If Not VehicleExistsSafe(targetVehicle) Then Return
                If Not PedExistsSafe(Player) Then Return

                ' From here the flag is cleared by an empty input, by an exception, or by
                ' RadioPlateCheck's Finally.
                ownerSearchRunning = True

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_plate_input_hint", "~b~Plate check:~w~ Enter the vehicle plate in the input box.")
                )

                ' A short pause so the hint shows before the keyboard opens.
                GameFiber.Sleep(250)

                Dim enteredPlate As String = AskForPlateInput()
                If String.IsNullOrWhiteSpace(enteredPlate) Then
                    ownerSearchRunning = False
                    Return
                End If

                ' The live plate is preferred; targetPlate is used if it reads back blank.
                Dim realPlate As String = GetVehiclePlateSafe(targetVehicle)
                If String.IsNullOrWhiteSpace(realPlate) Then
                    realPlate = targetPlate
                End If

                ' Both sides pass through NormalizePlate, so spacing, case and separators do not
                ' affect the match.
                Dim enteredClean As String = NormalizePlate(enteredPlate)
                Dim realClean As String = NormalizePlate(realPlate)

                Dim plateCorrect As Boolean = (enteredClean = realClean)

                Game.LogTrivial("[DogRescue] Plate entered: " & enteredPlate & " | Real: " & realPlate & " | EnteredClean=" & enteredClean & " | RealClean=" & realClean & " | Correct=" & plateCorrect.ToString())

                RadioPlateCheck(enteredPlate, realPlate, plateCorrect)
            Catch ex As Exception
                ownerSearchRunning = False
                Game.LogTrivial("[DogRescue] HandlePlateInputAndContactOwner: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Opens the on-screen keyboard and waits for it to close; returns the trimmed text, or an
        ''' empty string on cancel, timeout, scene end or error.
        ''' </summary>
        Private Function AskForPlateInput() As String
            Try
                ' The keyboard accepts at most 12 characters.
                Dim maxLength As Integer = 12

                NativeFunction.CallByName(Of Boolean)(
                    "DISPLAY_ONSCREEN_KEYBOARD",
                    0,
                    "FMMC_KEY_TIP8",
                    "",
                    "",
                    "",
                    "",
                    "",
                    maxLength
                )

                ' Waits 500 ms before the first state poll.
                GameFiber.Sleep(500)

                Dim keyboardState As Integer = 0
                Dim timeoutAt As Integer = CInt(Game.GameTime + 30000)

                ' Yields once per frame while the state is 0, which this loop treats as still
                ' open.
                Do
                    GameFiber.Yield()
                    keyboardState = NativeFunction.CallByName(Of Integer)("UPDATE_ONSCREEN_KEYBOARD")

                    ' Stops waiting if the dog was rescued or died while the keyboard was open.
                    If Not calloutActive OrElse dogRescued OrElse dogDied Then
                        Game.LogTrivial("[DogRescue] Keyboard aborted because callout ended.")
                        Return ""
                    End If

                    ' Gives up after 30 s without a result.
                    If Game.GameTime > timeoutAt Then
                        Game.LogTrivial("[DogRescue] Keyboard timeout.")
                        Return ""
                    End If
                Loop While keyboardState = 0

                Game.LogTrivial("[DogRescue] Keyboard state after close: " & keyboardState.ToString())

                ' Only state 1 is taken as a confirmed entry; any other closing state yields an
                ' empty string.
                If keyboardState <> 1 Then
                    Return ""
                End If

                Dim result As String = ""

                Try
                    ' The native returns a pointer, which is read as an ANSI string; a zero
                    ' pointer leaves the result empty.
                    Dim resultPtr As IntPtr = NativeFunction.CallByName(Of IntPtr)("GET_ONSCREEN_KEYBOARD_RESULT")
                    If resultPtr <> IntPtr.Zero Then
                        result = Runtime.InteropServices.Marshal.PtrToStringAnsi(resultPtr)
                    End If
                Catch ex As Exception
                    Game.LogTrivial("[DogRescue] GET_ONSCREEN_KEYBOARD_RESULT IntPtr failed: " & ex.Message)
                    result = ""
                End Try

                ' Guards against a Nothing result before Trim.
                If result Is Nothing Then result = ""
                result = result.Trim()

                Game.LogTrivial("[DogRescue] Keyboard result after Enter: '" & result & "'")

                Return result
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] AskForPlateInput: " & ex.Message)
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' Plays the radio exchange. Both outcomes take the same 6 s of radio traffic before the
        ''' result. A match goes on to the owner phase; a mismatch gives a random dispatch reply and
        ''' a 3 s cooldown.
        ''' </summary>
        Private Sub RadioPlateCheck(ByVal enteredPlate As String, ByVal realPlate As String, ByVal plateCorrect As Boolean)
            Try
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return

                PlayRadioAnimation()

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_radio_plate_request", "~b~Officer:~w~ Dispatch, run this plate and check registered owner information.")
                )

                GameFiber.Sleep(2500)

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_radio_dispatch_checking", "~b~Dispatch:~w~ Copy that. Stand by while we check the database...")
                )

                GameFiber.Sleep(3500)

                ' Re-checked after the 6 s of radio traffic, since the window path or the death
                ' branch may have ended the scene.
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return

                If plateCorrect Then
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_radio_plate_match", "~b~Dispatch:~w~ Plate confirmed. Registered owner identified and being contacted.")
                    )
                    GameFiber.Sleep(2500)
                    ' Runs inline, so this fiber, and ownerSearchRunning, stay busy through the
                    ' phone wait and the owner's walk.
                    ContactCorrectOwnerAfterRadio()
                Else
                    Game.DisplayNotification(GetWrongPlateDispatchResponse())
                    GameFiber.Sleep(2500)
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_wrong_plate_hint", "~y~Check the plate again or rescue the dog by breaking the window.")
                    )
                    ' Cooldown of 3 s from now before H can start again.
                    ownerSearchCooldownUntil = CInt(Game.GameTime + 3000)
                End If

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] RadioPlateCheck: " & ex.Message)
            Finally
                ' Always clears the flag and the player's tasks, ending the radio animation; on a
                ' match this happens only after the owner phase returns.
                ownerSearchRunning = False
                ClearPlayerTasksSafe()
            End Try
        End Sub

        Private Function GetWrongPlateDispatchResponse() As String
            Try
                Dim responses As String() = New String() _
                {
                    GetTextSafe("dog_rescue_radio_wrong_no_pet", "~b~Dispatch:~w~ Negative. No dog or pet is registered to this vehicle owner."),
                    GetTextSafe("dog_rescue_radio_wrong_vehicle_type", "~b~Dispatch:~w~ Negative. That plate belongs to a different vehicle type."),
                    GetTextSafe("dog_rescue_radio_wrong_no_match", "~b~Dispatch:~w~ No match for the vehicle at your location. Recheck the plate."),
                    GetTextSafe("dog_rescue_radio_wrong_owner_denies", "~b~Dispatch:~w~ Registered owner contacted. They report no dog inside their vehicle."),
                    GetTextSafe("dog_rescue_radio_wrong_not_local", "~b~Dispatch:~w~ Plate returned, but the registered owner is not reported near your location.")
                }

                ' Picks one of five wrong-plate replies; if building them throws, a fixed message
                ' is returned.
                Return responses(rnd.Next(responses.Length))
            Catch
                Return "~b~Dispatch:~w~ No matching owner information found. Recheck the plate."
            End Try
        End Function

        ''' <summary>
        ''' Simulates a phone call whose length grows with difficulty, then marks the owner as
        ''' contacted and spawns the owner.
        ''' </summary>
        Private Sub ContactCorrectOwnerAfterRadio()
            Try
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return
                If Not VehicleExistsSafe(targetVehicle) Then Return

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_radio_owner_contact", "~b~Dispatch:~w~ We are attempting to contact the registered owner by phone...")
                )

                ' Example: difficulty 3 gives 4.5 s; with the 2.5 + 3.5 + 2.5 s of radio before
                ' it, the owner spawns about 13 s after the plate is sent.
                Dim phoneWait As Integer
                Select Case Difficulty
                    Case 1 : phoneWait = 2500
                    Case 2 : phoneWait = 3500
                    Case 3 : phoneWait = 4500
                    Case 4 : phoneWait = 5500
                    Case 5 : phoneWait = 6500
                    Case 6 : phoneWait = 7500
                    Case Else : phoneWait = 8500
                End Select

                GameFiber.Sleep(phoneWait)

                ' Re-checked after the phone wait, since the scene may have ended while it ran.
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return

                ' This is set before the owner spawns, so H stays blocked while the owner walks
                ' over. It is reset if the owner fails to spawn or to arrive.
                ownerAlreadyContacted = True

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_owner_found_notify", "~g~Owner reached.~w~ They are on the way to the vehicle.")
                )

                ' The owner's whole walk runs on this same fiber, under the caller's
                ' ownerSearchRunning.
                SpawnOwnerAndSendToVehicle()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] ContactCorrectOwnerAfterRadio: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Plays the radio animation for 6.5 s, or a standing scenario if its dictionary does not
        ''' load within 3 s.
        ''' </summary>
        Private Sub PlayRadioAnimation()
            Try
                If Not PedExistsSafe(Player) Then Return

                Dim dict As String = "random@arrests"
                Dim animName As String = "generic_radio_chatter"

                NativeFunction.CallByName(Of Boolean)("REQUEST_ANIM_DICT", dict)
                Dim waitUntil As Integer = CInt(Game.GameTime + 3000)
                While Not NativeFunction.CallByName(Of Boolean)("HAS_ANIM_DICT_LOADED", dict) AndAlso Game.GameTime < waitUntil
                    GameFiber.Sleep(50)
                End While

                ' The animation flag value 49 is passed to the native as it stands.
                If NativeFunction.CallByName(Of Boolean)("HAS_ANIM_DICT_LOADED", dict) Then
                    NativeFunction.CallByName(Of Boolean)(
                        "TASK_PLAY_ANIM",
                        Player.Handle.Value,
                        dict,
                        animName,
                        8.0F,
                        -8.0F,
                        6500,
                        49,
                        0.0F,
                        False,
                        False,
                        False
                    )
                Else
                    NativeFunction.CallByName(Of Boolean)(
                        "TASK_START_SCENARIO_IN_PLACE",
                        Player.Handle.Value,
                        "WORLD_HUMAN_COP_IDLES",
                        0,
                        True
                    )
                End If

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] PlayRadioAnimation: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Spawns the owner 25 to 43 m from the car and walks them to it. Arrival within 75 s
        ''' unlocks the car and rescues the dog; otherwise H reopens after a 40 s cooldown.
        ''' </summary>
        Private Sub SpawnOwnerAndSendToVehicle()
            Try
                If Not VehicleExistsSafe(targetVehicle) Then Return

                ' Random direction; rnd.NextDouble() * 18 adds 0 to 18 m to the 25 m base.
                Dim angle = rnd.NextDouble() * Math.PI * 2.0
                Dim dist = 25.0F + CSng(rnd.NextDouble() * 18.0F)
                Dim offset = New Vector3(CSng(Math.Cos(angle) * dist), CSng(Math.Sin(angle) * dist), 0.0F)

                Dim spawnPos = targetVehicle.Position + offset
                Dim safePos = World.GetNextPositionOnStreet(spawnPos)
                ' As with bystanders, Vector3.Zero from the street lookup means no result, so the
                ' raw point is used.
                If safePos = Vector3.Zero Then safePos = spawnPos

                Dim ownerModels As String() = New String() _
                {"a_m_m_business_01", "a_f_m_business_02", "a_m_y_business_01", "a_f_y_business_01", "a_m_m_bevhills_01", "a_f_y_bevhills_01", "a_m_y_hipster_01", "a_f_y_hipster_02"}

                ' An owner who came too late earlier is released before the new one replaces him.
                SafeDismissPed(ownerPed)
                ownerPed = New Ped(ownerModels(rnd.Next(ownerModels.Length)), safePos, 0.0F)

                ' If the owner cannot be created, the contacted flag is cleared so H can be used
                ' again.
                If Not PedExistsSafe(ownerPed) Then
                    Game.DisplayNotification(
                        GetTextSafe("dog_rescue_owner_spawn_failed", "~r~The owner could not arrive.")
                    )
                    ownerAlreadyContacted = False
                    Return
                End If

                ownerPed.IsPersistent = True
                ownerPed.BlockPermanentEvents = True

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_owner_approaching", "~y~The owner is approaching the vehicle.")
                )

                ' The native's own timeout is -1; the 75 s limit is enforced by the loop below.
                NativeFunction.CallByName(Of Boolean)(
                    "TASK_FOLLOW_NAV_MESH_TO_COORD",
                    ownerPed.Handle.Value,
                    targetVehicle.Position.X,
                    targetVehicle.Position.Y,
                    targetVehicle.Position.Z,
                    1.7F,
                    -1,
                    1.2F,
                    False,
                    0.0F
                )

                Dim timeout As Integer = CInt(Game.GameTime + 75000)
                While calloutActive AndAlso
                      Not dogRescued AndAlso
                      Not dogDied AndAlso
                      PedExistsSafe(ownerPed) AndAlso
                      VehicleExistsSafe(targetVehicle) AndAlso
                      ownerPed.Position.DistanceTo(targetVehicle.Position) > 4.0F AndAlso
                      Game.GameTime < timeout
                    GameFiber.Sleep(500)
                End While

                ' If the scene already ended, the owner is left for FinishCalloutClean or Cleanup
                ' to release.
                If Not calloutActive OrElse dogRescued OrElse dogDied Then Return

                If PedExistsSafe(ownerPed) AndAlso VehicleExistsSafe(targetVehicle) Then
                    ' The loop exits at 4 m, but 6 m is accepted here, so an owner who stopped at
                    ' 5 m when time ran out still counts as arrived.
                    If ownerPed.Position.DistanceTo(targetVehicle.Position) <= 6.0F Then
                        NativeFunction.CallByName(Of Boolean)("TASK_TURN_PED_TO_FACE_ENTITY", ownerPed.Handle.Value, targetVehicle.Handle.Value, 1500)
                        GameFiber.Sleep(1500)
                        Game.DisplayNotification(GetTextSafe("dog_rescue_owner_opened", "~g~The owner opened the vehicle."))
                        ' The car is opened here, and RescueDog(False) runs the same unlock again.
                        UnlockVehicleForRescue()
                        GameFiber.Sleep(1000)
                        RescueDog(False)
                        Return
                    End If
                End If

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_owner_late", "~r~The owner did not arrive in time.")
                )

                ' The late owner ped stays in the world until the next spawn dismisses it or
                ' cleanup runs.
                ownerSearchCooldownUntil = CInt(Game.GameTime + 40000)
                ownerAlreadyContacted = False

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SpawnOwnerAndSendToVehicle: " & ex.Message)
                ownerAlreadyContacted = False
            End Try
        End Sub

        ''' <summary>
        ''' Sets lock value 1 and opens door indices 2 and 3.
        ''' </summary>
        Private Sub UnlockVehicleForRescue()
            Try
                If Not VehicleExistsSafe(targetVehicle) Then Return
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOORS_LOCKED", targetVehicle.Handle.Value, 1)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOOR_OPEN", targetVehicle.Handle.Value, 2, False, False)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOOR_OPEN", targetVehicle.Handle.Value, 3, False, False)
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] UnlockVehicleForRescue: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Builds two letters, three digits and one letter, e.g. "QK417Z"; rnd.Next(100, 999)
        ''' yields 100 to 998.
        ''' </summary>
        Private Function GenerateRandomPlate() As String
            Try
                Dim chars As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZ"
                Return ("" & chars(rnd.Next(chars.Length)) &
                        chars(rnd.Next(chars.Length)) &
                        rnd.Next(100, 999).ToString() &
                        chars(rnd.Next(chars.Length))).ToUpper()
            Catch
                ' Fixed plate used only if generation throws.
                Return "K9DOG1"
            End Try
        End Function

        ''' <summary>
        ''' Returns the car's plate trimmed and upper-cased; targetPlate stands in when the car is
        ''' missing, the read fails or the plate is blank.
        ''' </summary>
        Private Function GetVehiclePlateSafe(ByVal v As Vehicle) As String
            Try
                If Not VehicleExistsSafe(v) Then Return targetPlate

                Dim plate As String = ""

                Try
                    plate = v.LicensePlate
                Catch ex As Exception
                    Game.LogTrivial("[DogRescue] v.LicensePlate konnte nicht gelesen werden: " & ex.Message)
                End Try

                If String.IsNullOrWhiteSpace(plate) Then
                    plate = targetPlate
                End If

                Return plate.Trim().ToUpperInvariant()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] GetVehiclePlateSafe: " & ex.Message)
                Return targetPlate
            End Try
        End Function

        ''' <summary>
        ''' Writes the plate through the LicensePlate property, falls back to the native call if
        ''' that throws, and records the cleaned text in targetPlate.
        ''' </summary>
        Private Sub SetVehiclePlateSafe(ByVal v As Vehicle, ByVal plate As String)
            Try
                If Not VehicleExistsSafe(v) Then Return
                If String.IsNullOrWhiteSpace(plate) Then Return

                Dim cleanPlate As String = plate.Trim().ToUpperInvariant()

                Try
                    v.LicensePlate = cleanPlate
                Catch ex As Exception
                    Game.LogTrivial("[DogRescue] v.LicensePlate konnte nicht gesetzt werden: " & ex.Message)

                    Try
                        NativeFunction.CallByName(Of Boolean)(
                            "SET_VEHICLE_NUMBER_PLATE_TEXT",
                            v.Handle.Value,
                            cleanPlate
                        )
                    Catch ex2 As Exception
                        Game.LogTrivial("[DogRescue] SET_VEHICLE_NUMBER_PLATE_TEXT fehlgeschlagen: " & ex2.Message)
                    End Try
                End Try

                ' targetPlate is updated even if both writes failed, so later comparisons use the
                ' intended text.
                targetPlate = cleanPlate
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SetVehiclePlateSafe: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Upper-cases the text and removes spaces, hyphens, underscores, dots and colons: "qk-417
        ''' z" becomes "QK417Z". Nothing gives an empty string.
        ''' </summary>
        Private Function NormalizePlate(ByVal plate As String) As String
            Try
                If plate Is Nothing Then Return ""

                Return plate.ToUpperInvariant().
                    Replace(" ", "").
                    Replace("-", "").
                    Replace("_", "").
                    Replace(".", "").
                    Replace(":", "").
                    Trim()
            Catch
                Return ""
            End Try
        End Function

        ''' <summary>
        ''' The one success ending, reached from either the window path or the owner path: opens the
        ''' car, lets the dog out and wander, releases the bystanders, then finishes the callout.
        ''' </summary>
        Private Sub RescueDog(ByVal windowWasSmashed As Boolean)
            ' The first caller wins; a later call from the other path, or after death, returns
            ' without doing anything.
            If dogRescued OrElse dogDied Then Return
            dogRescued = True
            ' Clearing calloutActive stops the health and input monitors before the slow steps
            ' below.
            calloutActive = False

            Try
                SafeDeleteBlip(vehicleBlip)

                If VehicleExistsSafe(targetVehicle) Then
                    If Not windowWasSmashed Then
                        UnlockVehicleForRescue()
                    Else
                        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOORS_LOCKED", targetVehicle.Handle.Value, 1)
                        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOOR_OPEN", targetVehicle.Handle.Value, 2, False, False)
                    End If
                End If

                ' A 0.5 s pause after opening, then the dog is told to leave the car.
                GameFiber.Sleep(500)

                If PedExistsSafe(dog) Then
                    dog.BlockPermanentEvents = False
                    If VehicleExistsSafe(targetVehicle) Then
                        NativeFunction.CallByName(Of Boolean)("TASK_LEAVE_VEHICLE", dog.Handle.Value, targetVehicle.Handle.Value, 0)
                    End If
                    ' After 2.5 s outside, the dog is set to wander within 10 m.
                    GameFiber.Sleep(2500)
                    If PedExistsSafe(dog) Then
                        NativeFunction.CallByName(Of Boolean)("TASK_WANDER_STANDARD", dog.Handle.Value, 10.0F, 10)
                    End If
                End If

                ' Each bystander gets its own Try so one failure does not stop the rest.
                For Each ped In bystanders
                    Try
                        If PedExistsSafe(ped) Then
                            ped.BlockPermanentEvents = False
                            ped.Tasks.Clear()
                            ped.Dismiss()
                        End If
                    Catch ex As Exception
                        Game.LogTrivial("[DogRescue] Bystander dismiss: " & ex.Message)
                    End Try
                Next
                bystanders.Clear()

                Game.DisplayNotification(
                    GetTextSafe("dog_rescue_success", "~g~Dog rescued!~w~ You freed the dog just in time. Great work, officer!")
                )
                Game.LogTrivial("[DogRescue] Hund erfolgreich gerettet. Callout wird beendet.")

                ' Keeps the success message on screen for 5 s before cleanup.
                GameFiber.Sleep(5000)
                FinishCalloutClean()

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] RescueDog: " & ex.Message)
                ' Even after an error, the callout is still finished.
                FinishCalloutClean()
            End Try
        End Sub

        ''' <summary>
        ''' Final teardown after a rescue: removes the blip, dismisses bystanders, owner, dog and
        ''' car after clearing their tasks, nulls the references and ends the callout.
        ''' </summary>
        Private Sub FinishCalloutClean()
            Try
                Game.LogTrivial("[DogRescue] FinishCalloutClean gestartet.")

                ' Set again here in case this was reached without RescueDog.
                calloutActive = False

                SafeDeleteBlip(vehicleBlip)

                For Each ped In bystanders
                    SafeDismissPed(ped)
                Next
                bystanders.Clear()

                If PedExistsSafe(ownerPed) Then
                    Try
                        ownerPed.BlockPermanentEvents = False
                        ownerPed.Tasks.Clear()
                    Catch
                    End Try
                    SafeDismissPed(ownerPed)
                End If

                If PedExistsSafe(dog) Then
                    Try
                        dog.BlockPermanentEvents = False
                        dog.Tasks.Clear()
                    Catch
                    End Try
                    SafeDismissPed(dog)
                End If

                If VehicleExistsSafe(targetVehicle) Then
                    Try
                        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_DOORS_LOCKED", targetVehicle.Handle.Value, 1)
                        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_ENGINE_ON", targetVehicle.Handle.Value, False, True, False)
                    Catch
                    End Try
                    SafeDismissVehicle(targetVehicle)
                End If

                ownerPed = Nothing
                dog = Nothing
                targetVehicle = Nothing
                vehicleBlip = Nothing

                Game.LogTrivial("[DogRescue] Cleanup fertig. Callout endet.")
                ' Calls the base End directly, so the overriding End and its Cleanup do not run
                ' again.
                MyBase.End()

            Catch ex As Exception
                Game.LogTrivial("[DogRescue] FinishCalloutClean: " & ex.Message)
                ' The base End is attempted even if teardown failed.
                Try
                    MyBase.End()
                Catch
                End Try
            End Try
        End Sub

        ''' <summary>
        ''' Releases the scene's entities with Dismiss rather than deleting them, and clears the
        ''' references. End and a declined callout both use it.
        ''' </summary>
        Private Sub Cleanup()
            Try
                calloutActive = False

                SafeDeleteBlip(vehicleBlip)

                For Each ped In bystanders
                    SafeDismissPed(ped)
                Next
                bystanders.Clear()

                SafeDismissPed(dog)
                SafeDismissPed(ownerPed)
                SafeDismissVehicle(targetVehicle)

                dog = Nothing
                ownerPed = Nothing
                targetVehicle = Nothing
                vehicleBlip = Nothing

                Game.LogTrivial("[DogRescue] Cleanup ausgeführt.")
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] Cleanup: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Looks up a translated text; a missing translator, a blank result, a "[key]" or "[Missing
        ''' Translation: key]" marker, or an exception all return the formatted fallback.
        ''' </summary>
        Private Function GetTextSafe(ByVal key As String,
                                     ByVal fallback As String,
                                     ByVal ParamArray args() As Object) As String
            Try
                If i18n Is Nothing Then Return FormatFallback(fallback, args)

                Dim text As String
                If args IsNot Nothing AndAlso args.Length > 0 Then
                    ' The overload taking args is used only when there is at least one argument.
                    text = i18n.GetText(key, args)
                Else
                    text = i18n.GetText(key)
                End If

                If String.IsNullOrWhiteSpace(text) Then Return FormatFallback(fallback, args)
                If text = "[" & key & "]" Then Return FormatFallback(fallback, args)
                If text = "[Missing Translation: " & key & "]" Then Return FormatFallback(fallback, args)

                Return text
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] GetTextSafe '" & key & "': " & ex.Message)
                Return FormatFallback(fallback, args)
            End Try
        End Function

        ''' <summary>
        ''' Applies String.Format only when arguments exist; a malformed pattern returns the
        ''' fallback unformatted.
        ''' </summary>
        Private Function FormatFallback(ByVal fallback As String,
                                        ByVal ParamArray args() As Object) As String
            Try
                If args Is Nothing OrElse args.Length = 0 Then Return fallback
                Return String.Format(fallback, args)
            Catch
                Return fallback
            End Try
        End Function

        ''' <summary>
        ''' Nothing counts as not existing, and so does any exception from the Exists check.
        ''' </summary>
        Private Function PedExistsSafe(ByVal p As Ped) As Boolean
            Try
                Return p IsNot Nothing AndAlso p.Exists()
            Catch
                Return False
            End Try
        End Function

        Private Function VehicleExistsSafe(ByVal v As Vehicle) As Boolean
            Try
                Return v IsNot Nothing AndAlso v.Exists()
            Catch
                Return False
            End Try
        End Function

        Private Function BlipExistsSafe(ByVal b As Blip) As Boolean
            Try
                Return b IsNot Nothing AndAlso b.Exists()
            Catch
                Return False
            End Try
        End Function

        ''' <summary>
        ''' Deletes the blip only if it exists; errors are logged.
        ''' </summary>
        Private Sub SafeDeleteBlip(ByVal b As Blip)
            Try
                If BlipExistsSafe(b) Then b.Delete()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SafeDeleteBlip: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Dismisses the ped back to the game if it exists; errors are logged.
        ''' </summary>
        Private Sub SafeDismissPed(ByVal p As Ped)
            Try
                If PedExistsSafe(p) Then p.Dismiss()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SafeDismissPed: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Same as SafeDismissPed, for a vehicle.
        ''' </summary>
        Private Sub SafeDismissVehicle(ByVal v As Vehicle)
            Try
                If VehicleExistsSafe(v) Then v.Dismiss()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] SafeDismissVehicle: " & ex.Message)
            End Try
        End Sub

        ''' <summary>
        ''' Clears the player's tasks, which ends any running animation or scenario.
        ''' </summary>
        Private Sub ClearPlayerTasksSafe()
            Try
                If PedExistsSafe(Player) Then Player.Tasks.Clear()
            Catch ex As Exception
                Game.LogTrivial("[DogRescue] ClearPlayerTasksSafe: " & ex.Message)
            End Try
        End Sub

    End Class

End Namespace
