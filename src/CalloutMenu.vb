' Provides an in-game menu with a language list, a difficulty list and a tow-truck command, and
' runs the tow job that the command starts. The constructor builds the menus and loads the saved
' settings into the list items, and ProcessMenus must then run on a fiber of its own for the menus
' to draw and react. Each list change is written straight to a key=value settings file, and a
' language change also replaces the shared Language object and re-labels the menus. The tow
' command starts a fiber that picks the nearest vehicle other than the player's last one and
' spawns a truck and driver at the closest fixed yard. A polling state machine then steers the
' driver until the truck is within 20 m, after which the code couples the target, sends the truck
' off along street waypoints, hides the map blip kept in a shared field and releases whichever of
' the three entities still exist.
Imports GarmeMex.Main
Imports System
Imports System.IO
Imports System.Collections.Generic
Imports System.Linq
Imports System.Windows.Forms
Imports Rage
Imports Rage.Native
Imports RAGENativeUI
Imports RAGENativeUI.Elements
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports LSPD_First_Response.Commands
Imports LSPD_First_Response.Engine.Scripting.Entities
Imports LSPD_First_Response

''' <summary>
''' All menu objects are created once in the constructor and kept for the object's lifetime; across
''' tow runs, the tow methods share only the blip field.
''' </summary>
Public Class CalloutMenu

    ''' <summary>
    ''' Every menu added to this pool is drawn and gets input only while ProcessMenus keeps calling
    ''' it.
    ''' </summary>
    Private MenuPool As MenuPool
    Private MainMenu As UIMenu
    Private SettingsMenu As UIMenu
    Private LanguageItem As UIMenuListItem
    Private DifficultyItem As UIMenuListItem
    Private SaveSettingsItem As UIMenuItem
    Private TowTruckMenu As UIMenu
    Private TowNearestVehicleItem As UIMenuItem
    ''' <summary>
    ''' The approach loop ends once the truck's centre is this many metres or less from the target's
    ''' centre, and coupling then starts.
    ''' </summary>
    Private Const ATTACH_DISTANCE_THRESHOLD As Single = 20.0F
    ''' <summary>
    ''' A pass counts as no progress when the truck moved less than this many metres since the
    ''' previous pass; with the normal 500 ms pause that means slower than about 1 m/s.
    ''' </summary>
    Private Const PROGRESS_THRESHOLD As Single = 0.5F
    ''' <summary>
    ''' Number of slow passes the counter must reach before the traffic-jam state escalates to
    ''' Emergency.
    ''' </summary>
    Private Const NO_PROGRESS_LIMIT As Integer = 6
    ''' <summary>
    ''' Inside this distance both indicators are switched on and the Driving state lowers its speed
    ''' from 35 to 15.
    ''' </summary>
    Private Const TARGET_DISTANCE_THRESHOLD As Single = 40.0F

    ''' <summary>
    ''' Minimum number of stopped vehicles ahead for DetectTrafficJam to report a jam.
    ''' </summary>
    Private Const TRAFFICJAM_VEH_COUNT_THRESHOLD As Integer = 4
    ''' <summary>
    ''' Scan radius for DetectTrafficJam; OptimizeTowTruckRoute also reuses it as the distance of
    ''' its first waypoint ahead of the truck.
    ''' </summary>
    Private Const TRAFFICJAM_DISTANCE As Single = 15.0F
    ''' <summary>
    ''' ComputeAvoidanceRoute also reuses this value as the length of its last-resort jump forward.
    ''' </summary>
    Private Const OBSTACLE_CHECK_DISTANCE As Single = 10.0F  ' Abstand, ab dem ein Fahrzeug als Hindernis gilt
    Private Const OBSTACLE_CHECK_ANGLE As Single = 40.0F       ' suche Hindernisse im Winkel
    ''' <summary>
    ''' Driving is the start state and the one every other state returns to; Emergency is entered
    ''' only from InTrafficJam.
    ''' </summary>
    Private Enum TowTruckState
        Driving = 0
        WaitingAtRedLight = 1
        Repositioning = 2
        InTrafficJam = 3
        Emergency = 4
    End Enum

    ''' <summary>
    ''' Order matters here: the list items must exist before InitializeCurrentSettings reads their
    ''' collections, and every label is fetched through Language, so it must already be set.
    ''' </summary>
    Public Sub New()
        MenuPool = New MenuPool()
        ' The title is a fixed string here; OnLanguageChanged later replaces it with the
        ' translated menu_title text.
        MainMenu = New UIMenu("GarmeMexs", Language.GetText("menu_subtitle"))
        MenuPool.Add(MainMenu)

        TowTruckMenu = MenuPool.AddSubMenu(MainMenu, Language.GetText("menu_towtruck"))
        TowNearestVehicleItem = New UIMenuItem(Language.GetText("menu_tow_nearest"))
        ' StartTowProcess returns at once because it starts its own fiber, so activating this item
        ' does not stall menu processing.
        AddHandler TowNearestVehicleItem.Activated, Sub(sender, e) StartTowProcess()
        TowTruckMenu.AddItem(TowNearestVehicleItem)

        ' SettingsMenu als SubMenu
        SettingsMenu = MenuPool.AddSubMenu(MainMenu, Language.GetText("menu_settings"))

        ' Sprache auswählen
        Dim languageOptions = GetAvailableLanguages()
        ' The options are the language file names found on disk; Cast(Of Object) is needed because
        ' the list item takes a list of objects.
        LanguageItem = New UIMenuListItem(Language.GetText("menu_language"), Language.GetText("menu_language_desc"), languageOptions.Cast(Of Object)().ToList())
        ' A new selection is saved at once; there is no separate confirm step.
        AddHandler LanguageItem.OnListChanged, AddressOf OnLanguageChanged
        SettingsMenu.AddItem(LanguageItem)

        ' Schwierigkeitsgrad auswählen
        Dim difficultyOptions = New List(Of String) From {
            Language.GetText("difficulty_1"),
            Language.GetText("difficulty_2"),
            Language.GetText("difficulty_3"),
            Language.GetText("difficulty_4"),
            Language.GetText("difficulty_5"),
            Language.GetText("difficulty_6"),
            Language.GetText("difficulty_7")
        }
        ' Indexes 0 to 6 map to the keys difficulty_1 to difficulty_7; OnLanguageChanged rebuilds
        ' the list in the same key order.
        DifficultyItem = New UIMenuListItem(Language.GetText("menu_difficulty"), Language.GetText("menu_difficulty_desc"), difficultyOptions.Cast(Of Object)().ToList())
        AddHandler DifficultyItem.OnListChanged, AddressOf OnDifficultyChanged
        SettingsMenu.AddItem(DifficultyItem)

        ' Einstellungen speichern
        SaveSettingsItem = New UIMenuItem(Language.GetText("menu_save"))
        ' This item only confirms, because the list handlers have already written each value.
        AddHandler SaveSettingsItem.Activated, AddressOf SaveSettingsHandler
        SettingsMenu.AddItem(SaveSettingsItem)

        InitializeCurrentSettings()
    End Sub

    ''' <summary>
    ''' Runs once, from the constructor. It only moves the list selections to the saved values and
    ''' writes nothing back.
    ''' </summary>
    Private Sub InitializeCurrentSettings()
        ' CurrentSettings laden
        Dim currentLanguage = LoadSetting("language", "en")
        ' Matching is exact and case-sensitive, so a saved language with no matching file name
        ' leaves the list at its starting index.
        Dim indexLang = LanguageItem.Collection.ToList().FindIndex(Function(x) x.ToString() = currentLanguage)
        If indexLang >= 0 Then
            LanguageItem.Index = indexLang
        End If

        ' With no settings file, the default "2" contains no space, so Split returns it whole, and
        ' it is compared with the first word of each label.
        Dim currentDifficulty = LoadSetting("difficulty", "2")
        ' Difficulty is saved as its translated label. It is matched by its leading number, as
        ' the callouts read it, so a label saved in another language still selects its item.
        Dim indexDiff = DifficultyItem.Collection.ToList().FindIndex(Function(x) x.ToString().Split(" "c)(0) = currentDifficulty.Split(" "c)(0))
        ' A saved label whose first word matches no item leaves the difficulty at its starting
        ' index.
        If indexDiff >= 0 Then
            DifficultyItem.Index = indexDiff
        End If
    End Sub

    Public Sub Toggle()
        MainMenu.Visible = Not MainMenu.Visible
    End Sub

    Public Sub Show()
        MainMenu.Visible = True
    End Sub

    ''' <summary>
    ''' Never returns. The fiber that calls it serves the menus once per game tick and yields in
    ''' between, so the game and other fibers keep running.
    ''' </summary>
    Public Sub ProcessMenus()
        While True
            MenuPool.ProcessMenus()
            GameFiber.Yield()
        End While
    End Sub

    ''' <summary>
    ''' The choice is saved before the Language object is replaced, and then each label set below is
    ''' read again from the new object.
    ''' </summary>
    Private Sub OnLanguageChanged(sender As UIMenuListItem, index As Integer)
        Dim selectedLanguage = sender.Collection(index).ToString()
        SaveSetting("language", selectedLanguage)
        ' Every later GetText call through Language now uses the selected language.
        Language = New i18nManager(selectedLanguage)

        ' Update the Text of the Menus and Settings
        MainMenu.TitleText = Language.GetText("menu_title")
        MainMenu.SubtitleText = Language.GetText("menu_subtitle")
        SettingsMenu.TitleText = Language.GetText("menu_settings")

        LanguageItem.Text = Language.GetText("menu_language")
        LanguageItem.Description = Language.GetText("menu_language_desc")

        DifficultyItem.Text = Language.GetText("menu_difficulty")
        DifficultyItem.Description = Language.GetText("menu_difficulty_desc")

        SaveSettingsItem.Text = Language.GetText("menu_save")

        ' Update the Items of the Listitems
        Dim difficultyOptions = New List(Of String) From {
            Language.GetText("difficulty_1"),
            Language.GetText("difficulty_2"),
            Language.GetText("difficulty_3"),
            Language.GetText("difficulty_4"),
            Language.GetText("difficulty_5"),
            Language.GetText("difficulty_6"),
            Language.GetText("difficulty_7")
        }

        ' Clear Difficulty options and add new translated options
        DifficultyItem.Collection.Clear()
        ' The list is refilled in the same key order as in the constructor, so each level keeps
        ' its position in the list.
        For Each [option] In difficultyOptions
            DifficultyItem.Collection.Add([option])
        Next

        ' Display a notification that the language was changed
        Game.DisplayNotification(Language.GetText("notify_language_changed", selectedLanguage))
    End Sub

    ''' <summary>
    ''' Stores the translated label text rather than an index or key, which is why
    ''' InitializeCurrentSettings matches on the label's first word.
    ''' </summary>
    Private Sub OnDifficultyChanged(sender As UIMenuListItem, index As Integer)
        Dim selectedDifficulty = sender.Collection(index).ToString()
        Game.DisplayNotification(Language.GetText("notify_difficulty_changed", selectedDifficulty))
        SaveSetting("difficulty", selectedDifficulty)
    End Sub

    ''' <summary>
    ''' Writes nothing: each list change has already gone to the settings file through SaveSetting.
    ''' </summary>
    Private Sub SaveSettingsHandler(sender As UIMenu, item As UIMenuItem)
        Game.DisplayNotification(Language.GetText("notify_settings_saved"))
    End Sub

    ''' <summary>
    ''' Example: a folder holding en.txt and de.txt yields the options en and de. An existing but
    ''' empty folder yields an empty list, whereas a missing folder yields only en.
    ''' </summary>
    Private Function GetAvailableLanguages() As List(Of String)
        If Not Directory.Exists(LanguageFolder) Then
            Return New List(Of String) From {"en"}
        End If

        ' Only the top level of the folder is searched, and the names are not sorted here.
        Dim languageFiles = Directory.GetFiles(LanguageFolder, "*.txt")
        Return languageFiles.Select(Function(file) Path.GetFileNameWithoutExtension(file)).ToList()
    End Function

    ''' <summary>
    ''' Rewrites the whole file on every call: it reads the existing pairs, sets this key and writes
    ''' all pairs back as key=value lines.
    ''' </summary>
    Private Sub SaveSetting(key As String, value As String)
        Dim settingsFile = Main.SettingsFile
        Dim settingsDict As New Dictionary(Of String, String)

        ' Lade aktuelle Einstellungen, wenn Datei existiert
        If File.Exists(settingsFile) Then
            For Each line In File.ReadAllLines(settingsFile)
                ' With a count of 2, Split cuts only at the first '=', so a value such as a=b=c
                ' keeps b=c whole. Lines without any '=' are dropped and do not survive the
                ' rewrite.
                Dim parts = line.Split(New Char() {"="c}, 2)
                If parts.Length = 2 Then
                    ' Keys and values are trimmed, and a repeated key keeps its last value, so the
                    ' rewritten file holds one line per key.
                    settingsDict(parts(0).Trim()) = parts(1).Trim()
                End If
            Next
        End If

        ' Setze/anpasse den gewünschten key
        settingsDict(key) = value

        ' Schreibe alles zurück in die Datei
        Dim lines = settingsDict.Select(Function(kvp) kvp.Key & "=" & kvp.Value).ToArray()
        File.WriteAllLines(settingsFile, lines)
    End Sub

    ''' <summary>
    ''' Reads the file again on every call and returns the trimmed text after the first line that
    ''' starts with the key directly followed by '='.
    ''' </summary>
    Private Function LoadSetting(key As String, defaultValue As String) As String
        If Not File.Exists(Main.SettingsFile) Then Return defaultValue

        For Each line In File.ReadAllLines(Main.SettingsFile)
            ' Including '=' in the prefix stops a key from matching a longer key that begins with
            ' it. The line is not trimmed first, so a line with spaces before the key or before
            ' the '=' is not found.
            If line.StartsWith(key & "=") Then
                Return line.Substring((key & "=").Length).Trim()
            End If
        Next

        ' Also returned when the file exists but has no line for this key.
        Return defaultValue
    End Function

    ''' <summary>
    ''' Runs on a new fiber so the long waits below do not block the menu fiber. The whole tow,
    ''' including monitoring and coupling, happens on that one fiber.
    ''' </summary>
    Public Sub StartTowProcess()
        Call New GameFiber(Sub()
                               Dim nearestVehicle = GetNearestVehicle()
                               If nearestVehicle Is Nothing OrElse Not nearestVehicle.Exists() Then
                                   Game.DisplayNotification("No vehicle found that can be towed away.")
                                   Return
                               End If

                               ' Spawnfunktion übernimmt SpawnPosition und Heading
                               Dim spawnPos = FindTowTruckSpawn(nearestVehicle.Position)
                               ' The spawn point is the yard nearest to the target, snapped to a
                               ' street by FindTowTruckSpawn. The heading points from that spot
                               ' toward the target, so the truck starts facing the vehicle it is
                               ' sent to.
                               Dim spawnHeading = (nearestVehicle.Position - spawnPos).ToHeading()

                               Dim towTruck As New Vehicle("towtruck", spawnPos, spawnHeading)
                               If Not towTruck.Exists() Then
                                   Game.DisplayNotification("Tow truck could not be spawned.")
                                   Return
                               End If
                               ' Both vehicles become persistent only after the truck exists, so
                               ' an early truck failure leaves nothing to undo. MonitorTowTruckAI
                               ' releases them again at its end.
                               towTruck.IsPersistent = True
                               nearestVehicle.IsPersistent = True

                               Dim towDriver As New Ped("s_m_y_dockwork_01", spawnPos, spawnHeading)
                               If Not towDriver.Exists() Then
                                   ' The truck is deleted and the target released when the driver
                                   ' fails, so nothing is left persistent.
                                   towTruck.Delete()
                                   nearestVehicle.Dismiss()
                                   Game.DisplayNotification("Tow driver could not be spawned.")
                                   Return
                               End If
                               towDriver.IsPersistent = True

                               ' Fahrer in den Abschleppwagen setzen
                               towDriver.WarpIntoVehicle(towTruck, -1)
                               ' These natives keep the driver from fleeing or being pulled from
                               ' the truck and make it keep its task. Each takes the raw ped
                               ' handle value.
                               NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", towDriver.Handle.Value, 0, False)
                               NativeFunction.CallByName(Of Boolean)("SET_PED_CAN_BE_DRAGGED_OUT", towDriver.Handle.Value, False)
                               NativeFunction.CallByName(Of Boolean)("SET_PED_CONFIG_FLAG", towDriver.Handle.Value, 416, True)
                               NativeFunction.CallByName(Of Boolean)("SET_PED_KEEP_TASK", towDriver.Handle.Value, True)

                               ' Blip setzen
                               AddTowTruckBlip(towTruck)

                               ' Sei sicher, dass alle Tasks geleert sind
                               towDriver.Tasks.Clear()

                               ' Fahrt überwachen
                               MonitorTowTruckAI(towTruck, towDriver, nearestVehicle)
                           End Sub).Start()
    End Sub


    ''' <summary>
    ''' Polls every 500 ms, plus any pause a state adds, and chooses the driver's task through a
    ''' state machine. It stops when the truck is within ATTACH_DISTANCE_THRESHOLD of the target or
    ''' one of the three entities is gone, then couples and releases them. Only the state, the
    ''' no-progress counter and the last position carry over between passes.
    ''' </summary>
    Private Sub MonitorTowTruckAI(
        towTruck As Vehicle,
        towDriver As Ped,
        targetVehicle As Vehicle
    )
        Dim state As TowTruckState = TowTruckState.Driving
        Dim noProgressCounter As Integer = 0
        ' Seeded with the start position, so the first pass measures movement from the spawn
        ' point.
        Dim lastTowTruckPos As Vector3 = towTruck.Position

        ' If the truck, driver or target stops existing, the loop ends the same way as on arrival,
        ' and the coupling attempt below then fails its existence checks.
        While towTruck.Exists() AndAlso towDriver.Exists() AndAlso targetVehicle.Exists()
            Dim truckPos = towTruck.Position
            Dim distanceToTarget As Single = truckPos.DistanceTo(targetVehicle.Position)
            ' Movement since the previous pass. After a Continue While the previous position is
            ' not updated, so this value then spans two passes.
            Dim distanceMoved As Single = truckPos.DistanceTo(lastTowTruckPos)

            ' Distance or if the tow truck reached the target vehicle
            If distanceToTarget <= ATTACH_DISTANCE_THRESHOLD Then
                Exit While
            End If

            'Blinklichter setzen
            If distanceToTarget < TARGET_DISTANCE_THRESHOLD Then
                ' Inside 40 m both indicator lights are switched on, outside they are switched
                ' off; the siren call is the same in both branches.
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_SIREN", CUInt(towTruck.Handle), True)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 0, True)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 1, True)
            Else
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_SIREN", CUInt(towTruck.Handle), True)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 0, False)
                NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 1, False)
            End If

            ' 1) Check, ob eine Ampel/Verkehrslicht aktiv ist
            Dim redLightAhead As Boolean = IsRedLightActive(towTruck)
            ' 2) Check if there is an obstacle ahead
            Dim obstacleAhead As Boolean = HasObstacleAhead(towTruck, OBSTACLE_CHECK_DISTANCE, OBSTACLE_CHECK_ANGLE)
            ' 3) Check, ob ein Stau ist
            Dim trafficJam As Boolean = DetectTrafficJam(towTruck)

            ' Track progress
            If distanceMoved < PROGRESS_THRESHOLD Then
                ' The counter grows in every state, including states that deliberately stand
                ' still, so waiting at a red light or in a jam also adds to it.
                noProgressCounter += 1
            Else
                noProgressCounter = 0 ' reset if we actually moved
            End If

            ' Debug-Ausgabe
            Game.LogTrivial(
                $"[TowAI] Dist: {distanceToTarget:F1}m | RedLight: {redLightAhead} | " &
                $"Obstacle: {obstacleAhead} | TrafficJam: {trafficJam} | " &
                $"Prog: {distanceMoved:F2} | noProg: {noProgressCounter} | State: {state.ToString()}"
            )

            ' **State Machine**
            Select Case state
                ' The checks are tried in a fixed priority: obstacle, then jam, then red light. A
                ' drive task is issued only when none of them applies.
                Case TowTruckState.Driving
                    If obstacleAhead Then
                        state = TowTruckState.Repositioning
                        ' Continue While skips the position update and the 500 ms pause, so the
                        ' new state acts on the very next pass with freshly sampled checks.
                        Continue While
                    ElseIf trafficJam Then
                        state = TowTruckState.InTrafficJam
                        Continue While
                    ElseIf redLightAhead Then
                        state = TowTruckState.WaitingAtRedLight
                        Continue While
                    Else
                        ' Normaler, zielorientierter Drive
                        Dim speed As Single = 35.0F
                        If distanceToTarget < TARGET_DISTANCE_THRESHOLD Then
                            ' Inside 40 m the truck slows to 15.
                            speed = 15.0F
                            NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_SIREN", CUInt(towTruck.Handle), True)
                        Else
                            speed = 35.0F
                            NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_SIREN", CUInt(towTruck.Handle), False)
                        End If
                        ' Issued again on every Driving pass with the target's current position,
                        ' so a target that moves is followed.
                        towDriver.Tasks.DriveToPosition(targetVehicle.Position, speed, CType(5, VehicleDrivingFlags))
                    End If

                ' Leaves only when IsRedLightActive turns false. While it stays true, each pass
                ' the truck either creeps forward or holds still.
                Case TowTruckState.WaitingAtRedLight
                    If Not redLightAhead Then
                        ' Ampel grün
                        state = TowTruckState.Driving
                    ElseIf Not HasObstacleAhead(towTruck, 5.0F, 25.0F) Then
                        ' Kein Hindernis direkt vor uns: ein kleines Stück vorrücken
                        Dim smallMoveDistance = 3.0F ' Meter vorwärts
                        ' The narrower check (5 m, 25°) looks only at what is directly in front.
                        ' The target point is 3 m along the truck's nose and is driven to at 2
                        ' m/s, and the 1.5 s pause lets the truck roll before the next check.
                        Dim newTargetPosition = towTruck.Position + towTruck.ForwardVector * smallMoveDistance
                        ' Langsam vorrollen
                        towDriver.Tasks.DriveToPosition(newTargetPosition, 2.0F, CType(1, VehicleDrivingFlags))
                        GameFiber.Sleep(1500) ' kleine Pause
                    Else
                        ' Hindernis vor uns: stehen bleiben und warten
                        towDriver.Tasks.Clear()
                        GameFiber.Sleep(1000)
                    End If

                ' Lasts one pass: one avoidance attempt, then back to Driving with the counter
                ' cleared.
                Case TowTruckState.Repositioning
                    ' Hindernis ausweichen
                    towDriver.Tasks.Clear()
                    Dim avoidDestination = ComputeAvoidanceRoute(towTruck)
                    ' Vector3.Zero means no street point was found. The truck then has no task
                    ' until Driving issues one on the next pass.
                    If avoidDestination <> Vector3.Zero Then
                        towDriver.Tasks.DriveToPosition(avoidDestination, 15.0F, CType(4, VehicleDrivingFlags))
                        GameFiber.Sleep(3000)
                    End If
                    ' Zurück zum normalen Fahren
                    state = TowTruckState.Driving
                    noProgressCounter = 0

                ' The truck is first held for 2 s, so each pass in this state tends to add a slow
                ' pass to the counter.
                Case TowTruckState.InTrafficJam
                    towDriver.Tasks.Clear()
                    GameFiber.Sleep(2000)
                    ' Each jam pass that tries a lane change returns to Driving, which does not
                    ' reset the counter, so repeated Driving and jam passes keep adding to it.
                    ' After six slow passes in a row the state escalates instead of trying another
                    ' lane change.
                    If noProgressCounter >= NO_PROGRESS_LIMIT Then
                        state = TowTruckState.Emergency
                    Else
                        ' Versuche einen kleinen Spurwechsel
                        Dim alternativeRoute = ComputeSmallLaneChange(towTruck)
                        If alternativeRoute <> Vector3.Zero Then
                            ' The 3 s pause gives the lane change time to happen before Driving
                            ' issues a new task.
                            towDriver.Tasks.DriveToPosition(alternativeRoute, 10.0F, CType(516, VehicleDrivingFlags))
                            GameFiber.Sleep(3000)
                        End If
                        state = TowTruckState.Driving
                    End If

                ' Stays here until a pass measures at least PROGRESS_THRESHOLD of movement.
                ' distanceMoved is read at the top of the pass, so it reflects the driving done
                ' during the previous pass.
                Case TowTruckState.Emergency
                    ' Notfall: direkt zum Ziel fahren
                    towDriver.Tasks.Clear()
                    ' The task is issued again on every pass while in this state.
                    towDriver.Tasks.DriveToPosition(targetVehicle.Position, 40.0F, CType(17039926, VehicleDrivingFlags))
                    ' Bei genug Fortschritt zurück zum normalen Fahren
                    If distanceMoved >= PROGRESS_THRESHOLD Then
                        noProgressCounter = 0
                        state = TowTruckState.Driving
                    End If

            End Select

            ' lastTowTruckPos aktualisieren
            lastTowTruckPos = truckPos
            ' Base pacing of the loop; any sleep inside a state is added to it.
            GameFiber.Sleep(500)
        End While

        ' Kurz warten, dann ankoppeln
        GameFiber.Sleep(2500)
        ' Reached after arrival or after an entity has vanished. On success,
        ' AttachVehicleToTowTruck has already sent the truck off, and OptimizeTowTruckRoute then
        ' clears those tasks and issues its own legs; its last task is the one left on the driver.
        If Me.AttachVehicleToTowTruck(towTruck, targetVehicle) Then
            Game.DisplayNotification("Vehicle coupled.")
            Me.OptimizeTowTruckRoute(towTruck, targetVehicle)
        Else
            Game.DisplayNotification("Coupling failed.")
            ' On failure the blip is hidden here; on success AttachVehicleToTowTruck hides it.
            HideTowTruckBlip(towTruck)
        End If

        ' Blinker aus
        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 0, False)
        NativeFunction.CallByName(Of Boolean)("SET_VEHICLE_INDICATOR_LIGHTS", CUInt(towTruck.Handle), 1, False)

        ' The run is over: the game may remove the truck, its driver and the target once they are
        ' out of sight.
        If towDriver.Exists() Then towDriver.Dismiss()
        If towTruck.Exists() Then towTruck.Dismiss()
        If targetVehicle.Exists() Then targetVehicle.Dismiss()

    End Sub


    ''' <summary>
    ''' Judges a red light only from nearby traffic. It returns True when the truck moves at most 1
    ''' m/s, stands on a road point, and any other vehicle within 8 m, in any direction, moves
    ''' slower than 0.5 m/s. Example: a truck at 0.8 m/s with a parked car 6 m to its side counts as
    ''' waiting at a red light.
    ''' </summary>
    Private Function IsRedLightActive(towTruck As Vehicle) As Boolean
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return False

        ' Nur wenn der Truck (fast) steht
        If towTruck.Speed > 1.0F Then Return False

        ' Nur auf der Straße
        If Not NativeFunction.CallByName(Of Boolean)("IS_POINT_ON_ROAD", towTruck.Position.X, towTruck.Position.Y, towTruck.Position.Z, 0) Then
            Return False
        End If

        ' Suche nach stehenden Fahrzeugen in der Nähe
        For Each otherVehicle In World.GetAllVehicles()
            ' Vehicles are compared by handle so the truck does not count itself; the target
            ' counts like any other vehicle.
            If otherVehicle IsNot Nothing AndAlso otherVehicle.Exists() AndAlso otherVehicle.Handle <> towTruck.Handle Then
                ' TowTruck < 8m
                If otherVehicle.Position.DistanceTo(towTruck.Position) < 8.0F AndAlso otherVehicle.Speed < 0.5F Then
                    Return True
                End If
            End If
        Next

        Return False
    End Function

    ''' <summary>
    ''' An obstacle is another vehicle within maxDistance, in front of the truck and within
    ''' maxAngleDeg of its nose, less than 2 m to either side of its centre line, and either slower
    ''' than 1 m/s or closer than 3 m.
    ''' </summary>
    Private Function HasObstacleAhead(towTruck As Vehicle, maxDistance As Single, maxAngleDeg As Single) As Boolean
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return False

        Dim allVehicles = World.GetAllVehicles()
        Dim forward = towTruck.ForwardVector
        Dim pos = towTruck.Position
        ' Because of this 2 m side limit, the angle limit only rejects a vehicle the side limit
        ' would accept when it is closer than about 3.1 m for a 40° cone, or about 4.7 m for a 25°
        ' cone.
        Dim sideThreshold As Single = 2.0F

        For Each veh In allVehicles
            ' While MonitorTowTruckAI runs, the target is more than 20 m away, so the target never
            ' falls inside the 5 m or 10 m ranges used there.
            If veh IsNot Nothing AndAlso veh.Exists() AndAlso veh.Handle <> towTruck.Handle Then
                Dim diff = veh.Position - pos
                Dim dist = diff.Length()

                ' Zu weit entfernt, ignorieren
                If dist > maxDistance Then Continue For

                ' Alles hinter uns ignorieren
                diff.Normalize()
                ' diff has just been normalised in place, so this dot product is the cosine of the
                ' angle between the nose and the other vehicle. A negative value means the vehicle
                ' is behind.
                Dim dot = Vector3.Dot(forward, diff)
                If dot < 0F Then Continue For

                ' The clamp keeps rounding error from pushing the cosine just outside -1..1, where
                ' Acos would return NaN.
                Dim angle As Single = CSng(Math.Acos(Math.Max(-1.0F, Math.Min(1.0F, dot))) * (180.0 / Math.PI))
                If angle > maxAngleDeg Then Continue For

                ' Computed from the raw positions because diff is now unit length. The dot with
                ' RightVector is the sideways distance in metres. Example: a car 8 m away and 1.5
                ' m to the right is about 10.8° off the nose, so it counts if it is nearly
                ' stopped.
                Dim lateralOffset = Math.Abs(Vector3.Dot(veh.Position - pos, towTruck.RightVector))
                If lateralOffset < sideThreshold Then
                    ' Nur stehende oder sehr nahe Fahrzeuge als Hindernis melden
                    If veh.Speed < 1.0F OrElse dist < 3.0F Then
                        Return True
                    End If
                End If
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Counts vehicles within 15 m whose direction lies within 60° of the truck's nose (a cosine of
    ''' at least 0.5) and that move slower than 0.2 m/s; four or more of them mean a jam. There is
    ''' no side limit, so stopped cars in neighbouring lanes or at the kerb count too.
    ''' </summary>
    Private Function DetectTrafficJam(towTruck As Vehicle) As Boolean
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return False

        Dim forward As Vector3 = towTruck.ForwardVector
        Dim truckPos As Vector3 = towTruck.Position
        Dim count As Integer = 0

        ' Zähle stehende Fahrzeuge innerhalb TRAFFICJAM_DISTANCE vor uns
        For Each veh As Vehicle In World.GetAllVehicles()
            If veh IsNot Nothing AndAlso veh.Exists() AndAlso veh.Handle <> towTruck.Handle Then
                Dim diff As Vector3 = veh.Position - truckPos
                Dim dist As Single = diff.Length()
                If dist <= TRAFFICJAM_DISTANCE Then
                    diff.Normalize()
                    ' Example: a stopped car 10 m away and 6 m to the side is 8 m ahead, giving a
                    ' cosine of 0.8, so it counts.
                    If Vector3.Dot(forward, diff) >= 0.5F AndAlso veh.Speed < 0.2F Then
                        count += 1
                    End If
                End If
            End If
        Next

        ' Ab TRAFFICJAM_VEH_COUNT_THRESHOLD Fahrzeugen gilt es als Stau
        Return count >= TRAFFICJAM_VEH_COUNT_THRESHOLD
    End Function

    ''' <summary>
    ''' Tries three candidates in order, each snapped to the nearest street point: 5 m to the right,
    ''' then 12 m ahead and 5 m right, then 10 m ahead. Only the last candidate also teleports the
    ''' truck, so the drive task that follows starts at its own destination.
    ''' </summary>
    Private Function ComputeAvoidanceRoute(towTruck As Vehicle) As Vector3
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return Vector3.Zero

        ' Zuerst seitlich ausweichen
        Dim lateralOffset As Single = 5.0F
        Dim candidate As Vector3 = World.GetNextPositionOnStreet(towTruck.Position + towTruck.RightVector * lateralOffset)
        ' Vector3.Zero is the result for "no street found", and it is also what the callers test
        ' for.
        If candidate <> Vector3.Zero Then Return candidate

        ' Dann diagonal nach vorne ausweichen
        Dim forwardOffset As Single = 12.0F
        candidate = World.GetNextPositionOnStreet(towTruck.Position + towTruck.ForwardVector * forwardOffset + towTruck.RightVector * lateralOffset)
        If candidate <> Vector3.Zero Then Return candidate

        ' Sonst den Truck nach vorne auf die Straße versetzen
        Dim testPos As Vector3 = towTruck.Position + towTruck.ForwardVector * OBSTACLE_CHECK_DISTANCE
        Dim nextStreet As Vector3 = World.GetNextPositionOnStreet(testPos)
        If nextStreet <> Vector3.Zero Then
            ' Moves the truck directly, so the returned point is the truck's new position.
            towTruck.Position = nextStreet
            Return nextStreet
        End If

        ' Keine Ausweichposition gefunden
        Return Vector3.Zero
    End Function

    ''' <summary>
    ''' Snaps a point 4 m to the right onto a street. It returns Vector3.Zero when no street point
    ''' is found, which the jam state treats as no lane change.
    ''' </summary>
    Private Function ComputeSmallLaneChange(towTruck As Vehicle) As Vector3
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return Vector3.Zero

        ' Kleiner seitlicher Versatz
        Dim lateralOffset As Single = 4.0F
        Dim candidate As Vector3 = World.GetNextPositionOnStreet(towTruck.Position + towTruck.RightVector * lateralOffset)

        If candidate <> Vector3.Zero Then
            Return candidate
        Else
            Return Vector3.Zero
        End If
    End Function

    ''' <summary>
    ''' Runs only after a successful coupling. It clears the driver's tasks and drives three legs:
    ''' 15 m ahead, then a random street point 500 to 600 m from the target, then 50 m further along
    ''' the target's facing. The first two legs each get 3 s before the next task replaces them, so
    ''' the driver keeps the last task.
    ''' </summary>
    Private Sub OptimizeTowTruckRoute(towTruck As Vehicle, targetVehicle As Vehicle)
        ' Ungültige Fahrzeuge: nichts tun
        If towTruck Is Nothing OrElse Not towTruck.Exists() OrElse
       targetVehicle Is Nothing OrElse Not targetVehicle.Exists() Then
            Return
        End If

        Game.LogTrivial("[GarmeMexs - Tow Truck] Optimization of the route to the towing yard started ...")

        ' Zwischenziel auf der Straße vor uns
        Dim intermediatePos As Vector3 = towTruck.Position + towTruck.ForwardVector * TRAFFICJAM_DISTANCE
        ' GetNextPositionOnStreet may return Vector3.Zero; each leg below is skipped when its
        ' point is Zero.
        intermediatePos = World.GetNextPositionOnStreet(intermediatePos)

        ' Zufälliges Ziel 500-600 m vom Zielfahrzeug entfernt
        Dim searchCenter As Vector3 = targetVehicle.Position
        ' Around picks a random point 500 to 600 m from the target, so each run heads somewhere
        ' different.
        Dim towingDestination As Vector3 = searchCenter.Around(500, 600)

        ' Nächste Straße am Ziel
        towingDestination = World.GetNextPositionOnStreet(towingDestination)

        ' Noch ein Stück weiter in Fahrtrichtung des Zielfahrzeugs
        Dim forwardBuffer As Vector3 = towingDestination + targetVehicle.ForwardVector * 50.0F
        ' The target now hangs behind the truck with the truck's heading, so its ForwardVector
        ' points roughly the way the truck faces.
        forwardBuffer = World.GetNextPositionOnStreet(forwardBuffer)


        ' Driver is the ped in the truck's driver seat at this moment.
        If towTruck.Driver.Exists() Then
            towTruck.Driver.Tasks.Clear()
            ' 1) Zum Zwischenziel
            If intermediatePos <> Vector3.Zero Then
                towTruck.Driver.Tasks.DriveToPosition(intermediatePos, 10.0F, CType(5, VehicleDrivingFlags))
                GameFiber.Sleep(3000)
            End If
            ' 2) Zum gewählten Ziel
            If towingDestination <> Vector3.Zero Then
                towTruck.Driver.Tasks.DriveToPosition(towingDestination, 25.0F, CType(5, VehicleDrivingFlags))
                GameFiber.Sleep(3000)
            End If
            ' 3) Weiter geradeaus
            If forwardBuffer <> Vector3.Zero Then
                towTruck.Driver.Tasks.DriveToPosition(forwardBuffer, 30.0F, CType(1, VehicleDrivingFlags))
            End If

            Game.LogTrivial("[GarmeMexs - Tow Truck] Tow truck heads for the tow yard on an optimized route.")
        End If

    End Sub



    ''' <summary>
    ''' Polls every 100 ms. It returns once the truck has stayed below 0.1 m/s for the given seconds
    ''' without a break, or when the truck no longer exists, and it has no time limit. Example: with
    ''' seconds = 2, if the truck stops at t = 0 and rolls again at 1.5 s, the count restarts, and
    ''' the method returns 2 s after the next stop.
    ''' </summary>
    Private Sub WaitUntilTowTruckIsStoppedForXSeconds(towTruck As Vehicle, seconds As Double)
        ' TowTruck not exist
        If towTruck Is Nothing OrElse Not towTruck.Exists() Then Return

        ' unter dieser Geschwindigkeit (in m/s) gilt der Truck als gestoppt
        Dim stopSpeedThreshold As Single = 0.1F

        ' Zeitpunkt des Stillstands (MinValue = noch nicht gestoppt)
        Dim stopStartTime As DateTime = DateTime.MinValue

        ' Warten, bis der Truck X Sekunden steht
        While towTruck.Exists()
            Dim speed = towTruck.Speed
            If speed < stopSpeedThreshold Then
                If stopStartTime = DateTime.MinValue Then
                    ' Merke dir die Zeit, wo der Truck gestoppt hat
                    stopStartTime = DateTime.Now
                End If
                If (DateTime.Now - stopStartTime).TotalSeconds >= seconds Then
                    ' Lange genug gestanden
                    Exit Sub
                End If
            Else
                ' Truck fährt noch, neu zählen
                stopStartTime = DateTime.MinValue
            End If
            ' Jetzt kurz warten und immer wieder prüfen
            GameFiber.Sleep(100)
        End While
    End Sub

    ''' <summary>
    ''' Checks both vehicles, waits for the truck to stand still for 2 s, places the target behind
    ''' the truck and tries the coupling native up to five times, checking the attachment 2 s after
    ''' each try. On success it also hides the blip and sends the truck off. The tries alone can
    ''' take about 10 s.
    ''' </summary>
    Private Function AttachVehicleToTowTruck(towTruck As Vehicle, targetVehicle As Vehicle) As Boolean

        ' check if the tow truck is valid
        If towTruck Is Nothing OrElse Not towTruck.Exists() OrElse towTruck.Handle = 0 Then
            Game.LogTrivial("[GarmeMexs - Tow Truck] Error: Invalid TowTruck handle.")
            Return False
        End If

        ' check if the target vehicle is valid
        If targetVehicle Is Nothing OrElse Not targetVehicle.Exists() OrElse targetVehicle.Handle = 0 Then
            Game.LogTrivial("[GarmeMexs - Tow Truck] Error: Invalid TargetVehicle handle.")
            Return False
        End If

        ' We wait until the towtruck has stopped for at least 2 seconds
        WaitUntilTowTruckIsStoppedForXSeconds(towTruck, 2)

        ' Halbe Länge des Abschleppwagens
        Dim towTruckHalfLength As Single = towTruck.Model.Dimensions.Y / 2.0F
        ' Halbe Länge des abzuschleppenden Fahrzeugs
        Dim targetHalfLength As Single = targetVehicle.Model.Dimensions.Y / 2.0F

        ' Neue Position des abzuschleppenden Fahrzeugs hinter dem towTruck berechnen
        Dim attachPos As Vector3 = towTruck.Position - towTruck.ForwardVector * (towTruckHalfLength + targetHalfLength)
        ' Etwas anheben
        attachPos.Z = towTruck.Position.Z + 0.3F

        ' Zielfahrzeug hinter den Abschleppwagen teleportieren
        Try
            ' The target's centre goes behind the truck's centre by the sum of the two half
            ' lengths. Example: an 8 m truck and a 4.6 m car give 4 + 2.3 = 6.3 m, so the two
            ' bodies meet end to end. Z comes from the truck plus 0.3 m, not from the ground under
            ' the target. An exception here ends the attempt with False.
            NativeFunction.CallByName(Of Boolean)("SET_ENTITY_COORDS_NO_OFFSET", CUInt(targetVehicle.Handle), attachPos.X, attachPos.Y, attachPos.Z, False, False, True)
        Catch ex As Exception
            Game.LogTrivial("[GarmeMexs - Tow Truck] Error when teleporting the vehicle: " & ex.Message)
            Return False
        End Try

        ' kurz pausieren
        GameFiber.Sleep(100)

        ' The target takes the truck's heading, and the rotation native then sets pitch and roll
        ' to zero with that heading.
        targetVehicle.Heading = towTruck.Heading
        ' Rotation angleichen
        NativeFunction.CallByName(Of Boolean)("SET_ENTITY_ROTATION", CUInt(targetVehicle.Handle), 0.0F, 0.0F, targetVehicle.Heading, 2, True)

        ' Bis zu 5 Kopplungsversuche
        Dim success As Boolean = False
        For i As Integer = 1 To 5
            Try
                ' The last argument is the truck's half length minus the target's, 1.7 with the
                ' example sizes above. The native's return value is overwritten by the check
                ' below, so only the attachment query decides success.
                success = NativeFunction.CallByName(Of Boolean)("ATTACH_VEHICLE_TO_TOW_TRUCK", CUInt(towTruck.Handle), CUInt(targetVehicle.Handle), True, 0.0F, 0.0F, towTruckHalfLength - targetHalfLength)
            Catch ex As Exception
                Game.LogTrivial($"[GarmeMexs - Tow Truck] Coupling error (attempt {i}): " & ex.Message)
            End Try

            GameFiber.Sleep(2000) ' Warten auf mögliche Verbindung

            ' Prüfen, ob das Fahrzeug angekoppelt ist
            success = NativeFunction.CallByName(Of Boolean)("IS_VEHICLE_ATTACHED_TO_TOW_TRUCK", CUInt(towTruck.Handle), CUInt(targetVehicle.Handle))
            ' Stops at the first confirmed attachment; after five failed checks, success stays
            ' False.
            If success Then Exit For
        Next

        If success Then
            Game.LogTrivial("[GarmeMexs - Tow Truck] Vehicle successfully coupled (FRONT)!")

            ' Blip ausblenden
            HideTowTruckBlip(towTruck)

            Game.DisplayNotification("[GarmeMexs - Tow Truck] Vehicle successfully coupled.")

            ' Kurz warten
            GameFiber.Sleep(1000)

            ' 1. Zwischenziel vor dem Truck
            Dim intermediate As Single = 30.0F
            ' These three legs follow the same pattern as OptimizeTowTruckRoute but start 30 m
            ' ahead; each leg gets 3 s before the next task replaces it.
            Dim intermediatePos As Vector3 = towTruck.Position + towTruck.ForwardVector * intermediate
            ' Nächste Straßenposition ermitteln
            intermediatePos = World.GetNextPositionOnStreet(intermediatePos)

            ' 2. Zufällige Position 500-600 m vom Zielfahrzeug entfernt
            Dim rndArea As Vector3 = targetVehicle.Position.Around(500, 600)
            ' Nächste Straße suchen
            rndArea = World.GetNextPositionOnStreet(rndArea)

            ' 3. Noch 50 m weiter in Fahrtrichtung
            Dim forward As Vector3 = rndArea + targetVehicle.ForwardVector * 50.0F
            forward = World.GetNextPositionOnStreet(forward)

            If towTruck.Driver.Exists() Then
                towTruck.Driver.Tasks.Clear()
                ' Zum Zwischenziel
                towTruck.Driver.Tasks.DriveToPosition(intermediatePos, 10.0F, CType(1, VehicleDrivingFlags))
                GameFiber.Sleep(3000)
                ' Zur zufälligen Position
                towTruck.Driver.Tasks.DriveToPosition(rndArea, 20.0F, CType(1, VehicleDrivingFlags))
                GameFiber.Sleep(3000)
                ' Weiter geradeaus
                towTruck.Driver.Tasks.DriveToPosition(forward, 30.0F, CType(1, VehicleDrivingFlags))

                Game.LogTrivial("[GarmeMexs - Tow Truck] TowTruck now drives to the towing yard via an optimized route!")

            End If
        Else
            Game.LogTrivial("[GarmeMexs - Tow Truck] Vehicle was not coupled.")
        End If

        ' True only when the attachment query confirmed the coupling.
        Return success
    End Function

    ''' <summary>
    ''' Picks the yard in a fixed list nearest to the target, snaps it to a street and moves it
    ''' aside if a vehicle is standing there.
    ''' </summary>
    Private Function FindTowTruckSpawn(calloutPosition As Vector3) As Vector3
        ' Liste bekannter Abschlepp- bzw. Werkstattpositionen
        Dim towYards As Vector3() = {
            New Vector3(-379.35F, -135.32F, 38.68F), ' LS Customs – BURTON
            New Vector3(-211.55F, -1324.55F, 30.9F),
            New Vector3(-1155.15F, -2007.05F, 13.18F),
            New Vector3(1174.95F, 2640.95F, 37.75F),
            New Vector3(-179.76F, -1286.4F, 31.3F),
            New Vector3(118.05F, 6619.65F, 31.84F),
            New Vector3(-329.17F, -1478.76F, 30.54F),
            New Vector3(539.11F, -183.5F, 54.48F),
            New Vector3(621.09F, 268.06F, 103.09F),
            New Vector3(-1145.89F, -1992.73F, 13.16F)
        }

        Dim bestTarget As Vector3 = Vector3.Zero
        Dim minDistance As Single = Single.MaxValue

        Game.LogTrivial("[GarmeMexs - Tow Truck] Check tow truck spawn points...")

        For Each towYard As Vector3 In towYards
            Dim distance = calloutPosition.DistanceTo(towYard)
            ' LS Customs – BURTON innerhalb von 500 m immer priorisieren
            If towYard.Equals(New Vector3(-379.35F, -135.32F, 38.68F)) AndAlso distance < 500 Then
                ' This entry is first in the array, so when it is within 500 m the loop stops
                ' before comparing any other yard. Example: a target 400 m from it and 100 m from
                ' another yard still gets this one. Exact Equals works because both vectors are
                ' built from the same literals.
                Game.LogTrivial("[GarmeMexs - Tow Truck] LS Customs – BURTON priorisiert!")
                bestTarget = towYard
                Exit For
            End If
            If distance < minDistance Then
                minDistance = distance
                bestTarget = towYard
            End If
        Next

        ' sofort prüfen, ob eine Straße gefunden wird
        Dim spawnStreetPos = World.GetNextPositionOnStreet(bestTarget)
        ' If no street is found, the raw yard position is used as it is.
        If spawnStreetPos <> Vector3.Zero Then
            Game.LogTrivial("[GarmeMexs - Tow Truck] Spawn point found on the road: " & spawnStreetPos.ToString())
            bestTarget = spawnStreetPos
        Else
            Game.LogTrivial("[GarmeMexs - Tow Truck] No road in the vicinity of " & bestTarget.ToString() & " found.")
        End If

        ' Falls ein Fahrzeug am Spawnpunkt steht, 5 bis 10 Meter versetzen
        For Each veh In World.GetAllVehicles()
            ' Only the first vehicle found within 5 m triggers a move. The shifted point, 5 to 10
            ' m away in a random direction, is used as it is, without another street snap or
            ' vehicle check.
            If veh.Position.DistanceTo(bestTarget) < 5.0F Then
                bestTarget = bestTarget.Around(5.0F, 10.0F)
                Exit For
            End If
        Next

        Return bestTarget
    End Function

    ''' <summary>
    ''' This scans every vehicle with no distance cap, except the player's own (the last one they
    ''' sat in). It returns Nothing when there is no other vehicle.
    ''' </summary>
    Private Function GetNearestVehicle() As Vehicle
        Dim player = Game.LocalPlayer.Character
        Dim vehicles As Vehicle() = World.GetAllVehicles()
        Dim nearestVehicle As Vehicle = Nothing
        Dim nearestDistance As Single = Single.MaxValue

        For Each veh In vehicles
            If veh Is player.LastVehicle Then Continue For
            Dim distance = veh.Position.DistanceTo(player.Position)
            ' Strict less-than keeps the earlier vehicle in the array on an exact tie.
            If distance < nearestDistance Then
                nearestDistance = distance
                nearestVehicle = veh
            End If
        Next

        Return nearestVehicle
    End Function

    ''' <summary>
    ''' One blip handle shared by all tow runs of this object, where 0 means no blip. A second tow
    ''' started before the first ends overwrites it, so hiding then acts on the newer run's blip.
    ''' The field is not reset after hiding.
    ''' </summary>
    Private towTruckBlip As Integer = 0

    Private Sub AddTowTruckBlip(towTruck As Vehicle)
        ' Blip für den Abschleppwagen erstellen
        If towTruck IsNot Nothing AndAlso towTruck.Exists() Then
            ' The native returns a blip handle. 0 means creation failed, and all the styling below
            ' is then skipped.
            towTruckBlip = NativeFunction.CallByName(Of Integer)("ADD_BLIP_FOR_ENTITY", CUInt(towTruck.Handle))
            If towTruckBlip <> 0 Then
                NativeFunction.CallByName(Of Boolean)("SET_BLIP_SPRITE", towTruckBlip, 68)
                NativeFunction.CallByName(Of Boolean)("SET_BLIP_COLOUR", towTruckBlip, 5)
                NativeFunction.CallByName(Of Boolean)("SET_BLIP_SCALE", towTruckBlip, 1.0F)
                ' The three name calls must run in this order: begin the text command, add the
                ' string, then end it on the blip.
                NativeFunction.CallByName(Of Boolean)("BEGIN_TEXT_COMMAND_SET_BLIP_NAME", "STRING")
                NativeFunction.CallByName(Of Boolean)("ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME", "Tow Truck")
                NativeFunction.CallByName(Of Boolean)("END_TEXT_COMMAND_SET_BLIP_NAME", towTruckBlip)

                Game.LogTrivial("[GarmeMexs - Tow Truck] TowTruck-Blip successfully created.")
            End If
        End If
    End Sub

    Private Sub HideTowTruckBlip(towTruck As Vehicle)
        Try
            ' Also reached when AddTowTruckBlip failed or never ran, in which case only a log line
            ' is written. Hiding changes only the blip's display; the blip itself is not removed.
            If towTruckBlip = 0 Then
                Game.LogTrivial("Warnung: Kein gültiger Blip vorhanden.")
                Return
            End If

            ' Blip ausblenden
            NativeFunction.CallByName(Of Boolean)("SET_BLIP_DISPLAY", towTruckBlip, 0)

        Catch ex As Exception
            Game.LogTrivial("[GarmeMexs - Tow Truck]: Error Remove Blip " & ex.Message)
        End Try
    End Sub


End Class
