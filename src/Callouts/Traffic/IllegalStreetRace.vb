' Runs a street-race callout. On acceptance it spawns 2 to 6 persistent racer vehicles with
' drivers near a street point and sets them cruising at speed 999, then two GameFibers loop while
' RaceActive is true. MonitorRaceTarget re-tasks every living driver whenever one of them comes
' within 15 units of the shared RaceTarget. MonitorRace adds orange racer blips until the player
' is within 100 units of a racer; it then creates a single pursuit with all drivers and removes
' the blips. The race ends with a notification and End once every driver is gone, dead or cuffed,
' and Difficulty sets the racer count, an extra driving flag and the backup requests.
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage
Imports Rage.Native
Imports System.Windows.Forms

Namespace Callouts.Traffic
    <CalloutInfo("IllegalStreetRace", CalloutProbability.Low)>
    Public Class IllegalStreetRace
        Inherits Callout

        ' Konfigurierbare Modelle
        Private ReadOnly VehicleModels() As String = {"SULTAN", "SULTANRS", "INFERNUS", "INFERNUS2", "CHEETAH", "CHEETAH2", "TURISMOR", "COMET2", "COMET3", "COMET4", "COMET5", "COMET6", "BANSHEE", "BANSHEE2", "BUFFALO", "BUFFALO2", "BUFFALO3", "DOMINATOR", "DOMINATOR2", "DOMINATOR3", "DOMINATOR7", "DOMINATOR8", "FUROREGT", "RAPIDGT", "RAPIDGT2", "T20", "REAPER", "OSIRIS", "ITALIGTB", "ITALIGTB2", "ZENTORNO", "VIRGO2", "SABREGT2", "GAUNTLET", "GAUNTLET2", "GAUNTLET3", "GAUNTLET4", "GAUNTLET5", "BULLET", "VIGERO", "JESTER", "JESTER2", "JESTER3", "JESTER4", "COQUETTE", "COQUETTE2", "COQUETTE3", "NERO", "NERO2", "ADDER", "ENTITYXF", "ENTITY2", "FMJ", "VAGNER", "TEZERACT", "THRAX", "KRIEGER", "FELTZER2", "FELTZER3", "SEVEN70", "SCHAFTER3", "SCHAFTER4", "SCHAFTER5", "SCHAFTER6", "TAMPA", "TAMPA2", "TAMPA3", "BTYPE2", "HOTKNIFE", "LYNX", "REVOLTER"}
        Private ReadOnly PedModels() As String = {"a_m_y_business_01", "a_m_y_business_02", "a_m_y_business_03", "a_m_y_genstreet_01", "a_m_y_genstreet_02", "a_m_y_hipster_01"}

        ''' <summary>
        ''' RaceVehicles and RaceDrivers are parallel lists: the driver at index i sits in the
        ''' vehicle at index i, and both monitor loops rely on this pairing, so entries must be
        ''' added to both lists together.
        ''' </summary>
        Private RaceVehicles As New List(Of Vehicle)
        Private RaceDrivers As New List(Of Ped)
        Private RaceBlips As New List(Of Blip)
        Private Difficulty As Integer
        ''' <summary>
        ''' Loop condition for both fibers; only EndRace sets it to False.
        ''' </summary>
        Private RaceActive As Boolean = True
        Private Player As Ped
        Private Pursuit As LHandle
        ''' <summary>
        ''' Set by StartPursuit; MonitorRace checks it, so the pursuit is created at most once.
        ''' </summary>
        Private PursuitCreated As Boolean = False
        Private i18n As i18nManager
        ''' <summary>
        ''' Keyed by vehicle, so each racer has at most one blip.
        ''' </summary>
        Private VehicleBlips As New Dictionary(Of Vehicle, Blip)()
        ''' <summary>
        ''' Shared target, written during acceptance, by SpawnRaceVehicles and by MonitorRaceTarget,
        ''' and read by MonitorRaceTarget.
        ''' </summary>
        Private RaceTarget As Vector3

        Private Shared ReadOnly rnd As New Random()

        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Dim lang As String = Main.LoadSetting("language", "en")
            i18n = New i18nManager(lang)

            ' Only the first space-separated token is parsed, so "4 anything" gives 4.
            Dim DifficultySetting As String = Main.LoadSetting("difficulty", "2").Split(" "c)(0)
            Difficulty = CInt(DifficultySetting)

            Player = Game.LocalPlayer.Character
            CalloutPosition = World.GetNextPositionOnStreet(Player.Position.Around(500))
            ShowCalloutAreaBlipBeforeAccepting(CalloutPosition, 50)
            ' Declines the callout when the player is within 30 units of the chosen position.
            AddMinimumDistanceCheck(30, CalloutPosition)

            CalloutMessage = i18n.GetText("illegal_street_race")
            CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & Difficulty
            Return MyBase.OnBeforeCalloutDisplayed()
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Game.DisplayNotification(i18n.GetText("illegal_street_race_notify", Difficulty))
            ' SpawnRaceVehicles sets a first target within 1000 units and starts
            ' MonitorRaceTarget; that fiber sleeps two seconds before its first read, so it works
            ' against the later value set on the next lines.
            SpawnRaceVehicles()
            GameFiber.StartNew(AddressOf MonitorRace)

            RaceTarget = World.GetNextPositionOnStreet(CalloutPosition.Around(10000)) ' 10 km Distanz für Startziel
            Game.DisplaySubtitle("🎯 Race Target gesetzt: " & RaceTarget.ToString())

            Return MyBase.OnCalloutAccepted()
        End Function

        ''' <summary>
        ''' Example: difficulty 1 gives 2 racers, 3 gives 3, 6 gives 5, and 0 or 9 falls to Case
        ''' Else and gives 6.
        ''' </summary>
        Private Sub SpawnRaceVehicles()
            Dim count As Integer
            Select Case Difficulty
                Case 1
                    count = 2
                Case 2 To 4
                    count = 3
                Case 5
                    count = 4
                Case 6
                    count = 5
                Case Else
                    count = 6
            End Select

            RaceTarget = World.GetNextPositionOnStreet(CalloutPosition.Around(1000))
            Game.DisplaySubtitle("🎯 Erstes Ziel: " & RaceTarget.ToString())
            For i As Integer = 0 To count - 1
                Dim model As String = VehicleModels(rnd.Next(VehicleModels.Length))
                Dim pedmodel As String = PedModels(rnd.Next(PedModels.Length))
                ' Vehicles added earlier in this loop are passed in, so each new racer is kept at
                ' least 10 units from the ones already placed when a spot is found.
                Dim pos As Vector3 = GetSafeStreetPosition(CalloutPosition, RaceVehicles)

                Dim Vehicle As New Vehicle(model, pos, rnd.Next(0, 360))
                Vehicle.IsPersistent = True

                Dim Driver As New Ped(pedmodel, Vehicle.Position, Vehicle.Heading)
                ' Seat -1 is the driver seat.
                Driver.WarpIntoVehicle(Vehicle, -1)
                Driver.IsPersistent = True

                SetDriverRaceTask(Driver, Vehicle)

                RaceVehicles.Add(Vehicle)
                RaceDrivers.Add(Driver)
            Next
            ' Started only after every racer is in both lists.
            GameFiber.StartNew(AddressOf MonitorRaceTarget)
        End Sub
        ''' <summary>
        ''' Every two seconds, scans drivers in index order; the first active driver within 15 units
        ''' of the target causes a new target within 1000 units of the old one. All living drivers,
        ''' including cuffed ones, are then re-tasked, and the scan stops for that round.
        ''' </summary>
        Private Sub MonitorRaceTarget()
            While RaceActive
                GameFiber.Sleep(2000)
                For i As Integer = 0 To RaceDrivers.Count - 1
                    If RaceDrivers(i).Exists AndAlso RaceDrivers(i).IsAlive AndAlso Not RaceDrivers(i).IsCuffed Then
                        If RaceDrivers(i).Position.DistanceTo(RaceTarget) < 15 Then
                            RaceTarget = World.GetNextPositionOnStreet(RaceTarget.Around(1000))
                            Game.DisplaySubtitle("🎯 Neues Ziel: " & RaceTarget.ToString())
                            For j As Integer = 0 To RaceDrivers.Count - 1
                                If RaceDrivers(j).Exists AndAlso RaceDrivers(j).IsAlive Then
                                    SetDriverRaceTask(RaceDrivers(j), RaceVehicles(j))
                                End If
                            Next
                            Exit For
                        End If
                    End If
                Next
            End While
        End Sub

        Private Sub SetDriverRaceTask(driver As Ped, car As Vehicle)
            If driver.Exists AndAlso car.Exists Then
                ' The base flag value is passed to the game unchanged; at difficulty 6 and above a
                ' second flag bit is added by Or.
                Dim drivingFlags As VehicleDrivingFlags = CType(262710, VehicleDrivingFlags)
                If Difficulty >= 6 Then
                    drivingFlags = drivingFlags Or CType(4194304, VehicleDrivingFlags)
                End If

                ' Blocking permanent events keeps the driver from reacting to ambient events and
                ' dropping the cruise task.
                driver.BlockPermanentEvents = True
                driver.KeepTasks = True
                ' A speed of 999 leaves each vehicle's own top speed as the practical limit.
                driver.Tasks.CruiseWithVehicle(car, 999.0F, drivingFlags)
                Game.LogTrivial($"[StreetRace] Cruise gestartet für Fahrer {driver.Handle}")
            End If
        End Sub


        ''' <summary>
        ''' Polls every 500 ms until the race ends.
        ''' </summary>
        Private Sub MonitorRace()
            While RaceActive
                GameFiber.Sleep(500)

                ' Wenn noch keine Pursuit gestartet wurde
                If Not PursuitCreated Then
                    Dim playerTooClose As Boolean = False

                    ' The first existing vehicle within 100 units of the player starts the
                    ' pursuit, and the scan stops there.
                    For Each Vehicle In RaceVehicles
                        If Vehicle.Exists AndAlso Player.Position.DistanceTo(Vehicle.Position) < 100 Then
                            StartPursuit()
                            playerTooClose = True
                            Exit For
                        End If
                    Next

                    ' Once the pursuit has started, the racer blips are deleted here, and because
                    ' PursuitCreated is now true they are never added again.
                    If playerTooClose Then
                        ' Pursuit gestartet – alle bestehenden Blips löschen
                        For Each entry In VehicleBlips
                            If entry.Value.Exists() Then entry.Value.Delete()
                        Next
                        VehicleBlips.Clear()
                    Else
                        ' Noch keine Pursuit – weiter Blips erzeugen
                        For i As Integer = 0 To RaceVehicles.Count - 1
                            Dim Vehicle = RaceVehicles(i)
                            Dim Driver = RaceDrivers(i)

                            ' A blip is added only for a vehicle whose driver is still active and
                            ' which has no blip yet.
                            If Vehicle.Exists AndAlso Driver.Exists AndAlso Driver.IsAlive AndAlso Not Driver.IsCuffed AndAlso Not VehicleBlips.ContainsKey(Vehicle) Then
                                Dim blip = Vehicle.AttachBlip()
                                blip.Color = System.Drawing.Color.Orange
                                blip.Scale = 0.7F
                                blip.Name = "Racer"
                                VehicleBlips.Add(Vehicle, blip)
                            End If
                        Next
                    End If
                End If

                ' Blips aktualisieren: entfernen, wenn Fahrer außer Gefecht
                For i As Integer = 0 To RaceDrivers.Count - 1
                    Dim driver = RaceDrivers(i)
                    Dim vehicle = RaceVehicles(i)

                    If VehicleBlips.ContainsKey(vehicle) Then
                        If Not driver.Exists() OrElse Not driver.IsAlive OrElse driver.IsCuffed Then
                            If VehicleBlips(vehicle).Exists() Then VehicleBlips(vehicle).Delete()
                            VehicleBlips.Remove(vehicle)
                        End If
                    End If
                Next

                ' Race-Ende prüfen
                If RaceDrivers.All(Function(p) Not p.Exists OrElse Not p.IsAlive OrElse p.IsCuffed) Then
                    EndRace()
                    Exit While
                End If
            End While
        End Sub


        ''' <summary>
        ''' Adds every driver that still exists to one pursuit. Difficulty 4 and 5 request one local
        ''' unit; 6 and above add two air units, so three units in total, all sent to
        ''' CalloutPosition rather than to where the racers are now.
        ''' </summary>
        Private Sub StartPursuit()
            Pursuit = Functions.CreatePursuit()
            For Each Driver In RaceDrivers
                If Driver.Exists Then Functions.AddPedToPursuit(Pursuit, Driver)
            Next
            Functions.SetPursuitIsActiveForPlayer(Pursuit, True)
            PursuitCreated = True

            If Difficulty >= 4 Then
                Functions.RequestBackup(CalloutPosition, EBackupResponseType.Pursuit, EBackupUnitType.LocalUnit)
                If Difficulty >= 6 Then
                    Functions.RequestBackup(CalloutPosition, EBackupResponseType.Pursuit, EBackupUnitType.AirUnit)
                    Functions.RequestBackup(CalloutPosition, EBackupResponseType.Pursuit, EBackupUnitType.AirUnit)
                End If
            End If
        End Sub


        ''' <summary>
        ''' Tries up to maxAttempts random offsets of -80 to 79 units on each axis, snapped to a
        ''' street. A candidate is accepted if it is non-zero and no existing vehicle is within 10
        ''' units; after all misses it returns the street point nearest the origin without the
        ''' spacing check.
        ''' </summary>
        Private Function GetSafeStreetPosition(origin As Vector3, existingVehicles As List(Of Vehicle), Optional maxAttempts As Integer = 25) As Vector3
            For attempt = 1 To maxAttempts
                Dim offset As New Vector3(rnd.Next(-80, 80), rnd.Next(-80, 80), 0)
                Dim sampleAround As Vector3 = origin + offset
                Dim candidate As Vector3 = World.GetNextPositionOnStreet(sampleAround)

                If candidate <> Vector3.Zero AndAlso Not existingVehicles.Any(Function(v) v.Exists AndAlso v.Position.DistanceTo(candidate) < 10) Then
                    Return candidate
                End If
            Next
            Return World.GetNextPositionOnStreet(origin)
        End Function

        ''' <summary>
        ''' Clearing RaceActive first stops both fiber loops before End runs.
        ''' </summary>
        Private Sub EndRace()
            RaceActive = False
            Game.DisplayNotification(i18n.GetText("race_end"))
            Me.End()
        End Sub

    End Class
End Namespace
