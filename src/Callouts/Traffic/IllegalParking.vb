' Runs an illegal-parking callout that randomly picks one of two scenarios: a single parked
' vehicle on a street near the player, or a fixed spot with several parking slots, each filled
' with a probability of one half. OnBeforeCalloutDisplayed chooses the scenario and location.
' OnCalloutAccepted spawns persistent vehicles with their engines off and adds a routed blip.
' Process then moves a stage machine from Arrived to WaitForTow, until the vehicles are deleted or
' are more than 50 units from the spawn point. End releases the player for new calls and deletes
' the blip and every spawned vehicle, whichever scenario ran.
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage
Imports Rage.Native
Imports System.Windows.Forms

Namespace Callouts.Traffic
    <CalloutInfo("IllegalParking", CalloutProbability.Medium)>
    Public Class IllegalParking
        Inherits Callout

        ' Hilfsklasse für Mass Parking
        Private Class MassParkingSpot
            ''' <summary>
            ''' Where the route blip for a mass spot goes; it also becomes SpawnPoint and
            ''' CalloutCenter, so every distance check in Process is measured from it.
            ''' </summary>
            Public Property BlipCenter As Vector3

            ''' <summary>
            ''' Each entry is a position plus heading; OnCalloutAccepted fills an entry only on a
            ''' coin flip, so anywhere from zero to all entries end up with a vehicle.
            ''' </summary>
            Public Property VehiclePositions As List(Of Tuple(Of Vector3, Single))
        End Class

        Private Enum ParkingScenario
            OneVehicle
            Mass
        End Enum

        ''' <summary>
        ''' Stages only move forward: NotStarted until acceptance, Arrived after OnCalloutAccepted,
        ''' WaitForTow once the player reaches the vehicle (at once for a mass spot), and Finished
        ''' in End.
        ''' </summary>
        Private Enum ParkingStage
            NotStarted
            Arrived
            WaitForTow
            Finished
        End Enum

        Private currentStage As ParkingStage = ParkingStage.NotStarted
        Private scenarioType As ParkingScenario = ParkingScenario.OneVehicle
        Private SpawnPoint As Vector3
        Private CalloutVehicle As Vehicle
        ''' <summary>
        ''' Filled only in the mass scenario; End deletes whatever it still holds.
        ''' </summary>
        Private CalloutVehicles As New List(Of Vehicle)
        Private CalloutBlip As Blip
        ''' <summary>
        ''' Equals SpawnPoint in both scenarios, as set in OnBeforeCalloutDisplayed.
        ''' </summary>
        Private CalloutCenter As Vector3  ' um Verlassen-Bedingung anzupassen
        ''' <summary>
        ''' Latches to true the first time the player is within 100 units of SpawnPoint and is never
        ''' reset.
        ''' </summary>
        Private playerWasNear As Boolean

        Private i18n As i18nManager
        Private Difficulty As Integer
        Private selectedMassScenario As MassParkingSpot
        ''' <summary>
        ''' Shared by all instances, so successive callouts draw from one sequence instead of
        ''' reseeding.
        ''' </summary>
        Private Shared rnd As New Random()

        ' Ein Massen-Spot
        Private Shared ReadOnly MassParkingScenarios As New List(Of MassParkingSpot) From {
            New MassParkingSpot With {
                .BlipCenter = New Vector3(910.0389F, 3.005773F, 78.76408F),
                .VehiclePositions = New List(Of Tuple(Of Vector3, Single)) From {
                    Tuple.Create(New Vector3(-905.0128F, -3.307877F, 78.44285F), 236.6772!),
                    Tuple.Create(New Vector3(905.0128F, -3.307877F, 78.44285F), 236.6772!),
                    Tuple.Create(New Vector3(939.842F, -24.61591F, 78.44318F), 239.1822!),
                    Tuple.Create(New Vector3(933.2657F, -3.377127F, 78.37691F), 150.8771!)
                }
            }
        }

        ''' <summary>
        ''' Drawn uniformly by GetRandomValidVehicleModel; STRATUM and WASHINGTON each appear twice,
        ''' so each of them is twice as likely as a single entry.
        ''' </summary>
        Private Shared VehicleModels() As String = {
            "ASEA", "BALLER", "BJXL", "BLISTA", "BUFFALO", "DILETTANTE", "FUGITIVE", "GRANGER", "INTRUDER",
            "ORACLE", "PRIMO", "RADI", "REGINA", "STANIER", "STRATUM", "SULTAN", "TAILGATER", "WASHINGTON",
            "ADDER", "ALPHA", "ASTEROPE", "BANSHEE", "BISON", "BOBCATXL", "BOATTRAILER", "BRAVADO", "CADDY",
            "CASCO", "CHINO", "CLIQUE", "COG55", "COGNOSCENTI", "COMET", "COQUETTE", "DRAFT", "DUKES",
            "EMPEROR", "EMPEROR2", "FELON", "FELON2", "FELTZER2", "FQ2", "FUTO", "GAUNTLET", "GAUNTLET2",
            "GLENDALE", "HABANERO", "ISSI2", "JACKAL", "JB700", "KARIN", "KURUMA", "LANDSTALKER", "LE7B",
            "MANANA", "MASSACRO", "MONROE", "NINEF", "NINEF2", "OMEGA", "PENUMBRA", "PEYOTE", "PHANTOM",
            "PHOENIX", "PICADOR", "PREMIER", "RANCHERXL", "RAPIDGT", "RATLOADER", "RUMPO", "SABREGT", "SABREGT2",
            "SANDKING", "SERRANO", "SLAMVAN", "SOVEREIGN", "STINGER", "STRATUM", "SURANO", "SURGE", "TORNADO",
            "TORNADO2", "TORNADO3", "TORNADO4", "VACCAC", "VIGERO", "VIRGO", "VOODOO", "WARRENER", "WASHINGTON",
            "WEEVIL", "WINDSOR", "WINDSOR2", "YOUGA", "ZION", "ZION2", "ZTYPE", "TAMPA", "TURISMO2", "CHEETAH", "F620", "RUINER", "SCHAFTER2", "SCHWARZER", "SUPERD", "VERLIERER2", "DOMINATOR"
        }

        ' -------------------------------------------------------------------------------
        ' OnBeforeCalloutDisplayed
        ' -------------------------------------------------------------------------------
        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Try
                Dim lang = Main.LoadSetting("language", "en")
                i18n = New i18nManager(lang)
                ' Only the text before the first space is parsed, so a setting of "3 anything"
                ' gives 3; a non-numeric value makes CInt throw, and the Catch below then cancels
                ' the callout.
                Difficulty = CInt(Main.LoadSetting("difficulty", "2").Split(" "c)(0))

                ' Wähle zufällig 1-Auto oder Massen
                scenarioType = If(rnd.NextDouble() > 0.5, ParkingScenario.Mass, ParkingScenario.OneVehicle)

                If scenarioType = ParkingScenario.OneVehicle Then
                    ' Ein Auto: finde einen freien Strassenpunkt
                    SpawnPoint = FindSpawnPointAroundPlayer()
                    CalloutCenter = SpawnPoint
                Else
                    ' Wähle zufällig ein Massen-Spot
                    selectedMassScenario = MassParkingScenarios(rnd.Next(MassParkingScenarios.Count))
                    SpawnPoint = selectedMassScenario.BlipCenter
                    CalloutCenter = selectedMassScenario.BlipCenter
                End If

                ' Zero means FindSpawnPointAroundPlayer found no street point in five tries;
                ' returning False cancels the callout before it is offered.
                If SpawnPoint = Vector3.Zero Then Return False

                ' Ausgabe/Blip
                Me.CalloutPosition = SpawnPoint
                Me.ShowCalloutAreaBlipBeforeAccepting(SpawnPoint, 50)
                Me.CalloutMessage = i18n.GetText("illegal_parking")
                ' Difficulty appears only in this advisory text; nothing else in this callout
                ' depends on it.
                Me.CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & Difficulty

                Return MyBase.OnBeforeCalloutDisplayed()
            Catch ex As Exception
                ' Any exception here is logged and the callout is declined.
                Game.LogTrivial("[GarmeMexs - illegalParking] OnBeforeCalloutDisplayed: " & ex.Message)
                Return False
            End Try
        End Function

        ' -------------------------------------------------------------------------------
        ' OnCalloutAccepted
        ' -------------------------------------------------------------------------------
        Public Overrides Function OnCalloutAccepted() As Boolean
            Try
                ' The player is registered as a cop before the busy check; if the player is
                ' already busy, acceptance fails before anything is spawned.
                If Not Functions.IsPedACop(Game.LocalPlayer.Character) Then
                    Functions.SetPedAsCop(Game.LocalPlayer.Character)
                End If
                If Functions.IsCopBusy(Game.LocalPlayer.Character, False) Then Return False

                ' Marked busy and unavailable here; End and the Catch block below both undo these
                ' two calls.
                Functions.SetCopAsBusy(Game.LocalPlayer.Character, True)
                Functions.SetPlayerAvailableForCalls(False)

                If scenarioType = ParkingScenario.OneVehicle Then
                    ' One-Vehicle-Szenario
                    Dim vehicleModel = GetRandomValidVehicleModel()
                    If Not vehicleModel.IsValid Then Return False

                    ' The upper bound is exclusive, so the heading is a whole degree from 0 to
                    ' 359.
                    Dim heading As Single = rnd.Next(0, 360)
                    CalloutVehicle = New Vehicle(vehicleModel, SpawnPoint, heading)
                    ' Persistent so the game does not despawn it on its own; End deletes it
                    ' explicitly.
                    CalloutVehicle.IsPersistent = True
                    CalloutVehicle.IsEngineOn = False

                    ' Blips
                    CalloutBlip = CalloutVehicle.AttachBlip()
                    CalloutBlip.Color = Drawing.Color.Red
                    CalloutBlip.EnableRoute(Drawing.Color.Blue)
                Else
                    ' Mass-Szenario
                    For Each item In selectedMassScenario.VehiclePositions
                        ' Next(0, 2) returns 0 or 1, so each slot is filled with a chance of one
                        ' half; with four slots, all stay empty 1 time in 16.
                        If rnd.Next(0, 2) = 1 Then
                            Dim vehicleModel = GetRandomValidVehicleModel()
                            ' An invalid model skips only this slot; it does not abort the
                            ' callout.
                            If vehicleModel.IsValid Then
                                Dim v As New Vehicle(vehicleModel, item.Item1, item.Item2)
                                v.IsPersistent = True
                                v.IsEngineOn = False
                                CalloutVehicles.Add(v)
                            End If
                        End If
                    Next

                    ' Placed at the fixed centre rather than on a vehicle, because a mass spot can
                    ' hold several vehicles or none.
                    CalloutBlip = New Blip(selectedMassScenario.BlipCenter)
                    CalloutBlip.Color = Drawing.Color.Red
                    CalloutBlip.EnableRoute(Drawing.Color.Blue)
                End If

                Game.DisplayNotification(i18n.GetText("illegal_parking_notify"))
                Game.DisplaySubtitle(i18n.GetText("illegal_parking_arrive"), 6000)

                ' Process handles only Arrived and WaitForTow, so this assignment is what starts
                ' the stage machine.
                currentStage = ParkingStage.Arrived
                Return MyBase.OnCalloutAccepted()
            Catch ex As Exception
                Game.LogTrivial("[GarmeMexs - illegalParking] OnCalloutAccepted: " & ex.Message)
                Functions.SetCopAsBusy(Game.LocalPlayer.Character, False)
                Functions.SetPlayerAvailableForCalls(True)
                Return False
            End Try
        End Function

        ' -------------------------------------------------------------------------------
        ' Process
        ' -------------------------------------------------------------------------------
        Public Overrides Sub Process()
            MyBase.Process()

            ' Spieler / Callout zu weit? Only a player who has been within 100 units can leave.
            If Game.LocalPlayer.Character.Position.DistanceTo(SpawnPoint) < 100.0F Then playerWasNear = True
            ' Example: after coming within 100 units, moving 1001 units from the centre ends the
            ' callout; a player who has not yet come that close is never ended for distance.
            If playerWasNear AndAlso Game.LocalPlayer.Character.DistanceTo(CalloutCenter) > 1000.0F Then
                EndCallout(i18n.GetText("illegal_parking_left_area"))
                Return
            End If

            ' State Machine
            Select Case currentStage
                Case ParkingStage.Arrived
                    If scenarioType = ParkingScenario.OneVehicle Then
                        ' If the vehicle is deleted before the player reaches it, the callout ends
                        ' with the removed message.
                        If Not CalloutVehicle.Exists Then
                            EndCallout(i18n.GetText("illegal_parking_removed"))
                            Return
                        End If
                        ' Within 10 units the stage advances once; until then the go-to-vehicle
                        ' subtitle is shown again on every tick.
                        If Game.LocalPlayer.Character.DistanceTo(CalloutVehicle.Position) < 10.0F Then
                            Game.DisplaySubtitle(i18n.GetText("illegal_parking_tow"), 8000)
                            currentStage = ParkingStage.WaitForTow
                        Else
                            Game.DisplaySubtitle(i18n.GetText("illegal_parking_go_to_vehicle"), 6000)
                        End If
                    Else
                        ' Massenspot: vereinfachte Logik: sobald Arrived
                        Game.DisplaySubtitle(i18n.GetText("illegal_parking_mass_info"), 8000)
                        ' The mass spot has no proximity check, so it advances on the first tick
                        ' after acceptance.
                        currentStage = ParkingStage.WaitForTow
                    End If

                Case ParkingStage.WaitForTow
                    ' Prüfe, ob Autos verschwunden sind => vermutlich abgeschleppt
                    If scenarioType = ParkingScenario.OneVehicle Then
                        ' Deletion and moving away are told apart, so the player sees either the
                        ' removed or the towed message.
                        If Not CalloutVehicle.Exists Then
                            EndCallout(i18n.GetText("illegal_parking_removed"))
                            Return
                        End If
                        ' Freigabe nach 50 m Entfernung
                        If CalloutVehicle.DistanceTo(SpawnPoint) > 50.0F Then
                            EndCallout(i18n.GetText("illegal_parking_towed"))
                            Return
                        End If
                        Game.DisplaySubtitle(i18n.GetText("illegal_parking_call_tow"), 6000)
                    Else
                        ' A vehicle qualifies once it is deleted or beyond 50 units; with an empty
                        ' list, All is true, so the callout ends on the first WaitForTow tick.
                        If CalloutVehicles.All(Function(v) Not v.Exists OrElse v.DistanceTo(SpawnPoint) > 50.0F) Then
                            EndCallout(i18n.GetText("illegal_parking_mass_towed"))
                            Return
                        Else
                            Game.DisplaySubtitle(i18n.GetText("illegal_parking_mass_call_tow"), 6000)
                        End If
                    End If
            End Select
        End Sub

        ''' <summary>
        ''' Each caller in Process returns right after this call, so nothing touches the deleted
        ''' entities afterwards.
        ''' </summary>
        Private Sub EndCallout(message As String)
            Game.DisplaySubtitle(message, 5000)
            [End]()
        End Sub

        Public Overrides Sub [End]()
            Functions.SetCopAsBusy(Game.LocalPlayer.Character, False)
            Functions.SetPlayerAvailableForCalls(True)

            If CalloutBlip IsNot Nothing AndAlso CalloutBlip.Exists Then CalloutBlip.Delete()
            ' In the mass scenario this field is Nothing, which the IsNot Nothing check covers.
            If CalloutVehicle IsNot Nothing AndAlso CalloutVehicle.Exists Then CalloutVehicle.Delete()
            For Each v In CalloutVehicles
                If v.Exists Then v.Delete()
            Next

            ' No Case in Process matches Finished, so later ticks do nothing in the stage machine.
            currentStage = ParkingStage.Finished
            MyBase.End()
        End Sub

        ''' <summary>
        ''' Picks a name uniformly and loads the model only if it is valid; otherwise it returns a
        ''' sultan model, which callers still check with IsValid.
        ''' </summary>
        Private Function GetRandomValidVehicleModel() As Model
            Dim modelName As String = VehicleModels(rnd.Next(VehicleModels.Length))
            Dim vehicleModel = New Model(modelName)
            If vehicleModel.IsValid Then
                vehicleModel.Load()
                Return vehicleModel
            End If
            ' Fallback
            Return New Model("sultan")
        End Function

        ''' <summary>
        ''' Makes up to five tries, each taking a random point within 500 units of the player and
        ''' snapping it to a street position; Yield lets the game run a tick between tries, and Zero
        ''' after five misses signals failure.
        ''' </summary>
        Private Function FindSpawnPointAroundPlayer() As Vector3
            Dim attempt As Integer = 1
            Do
                Dim candidate = World.GetNextPositionOnStreet(Game.LocalPlayer.Character.Position.Around(500.0F))
                If candidate <> Vector3.Zero Then
                    Return candidate
                End If
                GameFiber.Yield()
                attempt += 1
            Loop While attempt <= 5
            Return Vector3.Zero
        End Function

    End Class
End Namespace
