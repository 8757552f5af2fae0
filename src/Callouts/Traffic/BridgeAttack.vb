' Runs a low-probability callout in which peds on one of four fixed bridges throw snowballs at a
' spot below and react once the player comes near. OnBeforeCalloutDisplayed picks the bridge
' nearest the player and stores its point as CalloutPosition. OnCalloutAccepted finds that bridge
' again, spawns the attackers and starts one throwing fiber for each, plus one Monitor fiber.
' These fibers share the Attackers list and the CalloutActive flag: clearing the flag stops every
' loop at its next check, and Monitor ends the callout once no attacker is left standing free.
Imports Rage
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage.Native


Namespace Callouts.Traffic
<CalloutInfo("BridgeAttack", CalloutProbability.Low)>
Public Class BridgeAttack
    Inherits Callout

    Private Shared ReadOnly rnd As New Random()
    ''' <summary>
    ''' Filled only in OnCalloutAccepted, then read from the throwing fibers, ReactToPlayer, Monitor
    ''' and Cleanup; it holds only peds that existed right after spawning.
    ''' </summary>
    Private Attackers As New List(Of Ped)()
    Private CalloutBlip As Rage.Blip
    Private i18n As i18nManager
    Private Player As Ped
    Private Difficulty As Integer
    ''' <summary>
    ''' Starts True and is only ever set to False, by EndCallout or Cleanup; the throwing loops and
    ''' Monitor test it on each pass.
    ''' </summary>
    Private CalloutActive As Boolean = True

    ''' <summary>
    ''' One spawn site: Location is the callout point and blip target, each PedPositions entry is a
    ''' spawn point with a heading, and TargetPositions is matched to PedPositions by index, so it
    ''' needs at least as many entries.
    ''' </summary>
    Private Structure BridgeSpawn
        Public Property Location As Vector3
        Public Property PedPositions As List(Of Tuple(Of Vector3, Single))
        Public Property TargetPositions As List(Of Vector3)
    End Structure
    Private Shared ReadOnly BridgeSpawns As New List(Of BridgeSpawn) From {
        New BridgeSpawn With {
            .Location = New Vector3(-1591.935, -751.2996, 21.85581),
            .PedPositions = New List(Of Tuple(Of Vector3, Single)) From {
                Tuple.Create(New Vector3(-1596.418, -750.1417, 22.65303), 64.50556F),
                Tuple.Create(New Vector3(-1597.272, -751.7133, 22.75983), 67.59243F)
            },
            .TargetPositions = New List(Of Vector3) From {New Vector3(-1631.967, -735.0797, 16.33454), New Vector3(-1635.543, -738.8923, 15.42383)}
        },
        New BridgeSpawn With {
            .Location = New Vector3(778.3268, -67.43476, 80.43312),
            .PedPositions = New List(Of Tuple(Of Vector3, Single)) From {
                Tuple.Create(New Vector3(778.3234, -68.30056, 80.25272), 120.155F),
                Tuple.Create(New Vector3(781.0699, -70.36205, 80.52205), 121.3703F)
            },
            .TargetPositions = New List(Of Vector3) From {New Vector3(729.9433, -108.8686, 53.79537), New Vector3(733.4876, -92.2567, 55.15916)}
        },
        New BridgeSpawn With {
            .Location = New Vector3(-2603.727, 2998.544, 27.95621),
            .PedPositions = New List(Of Tuple(Of Vector3, Single)) From {
                Tuple.Create(New Vector3(-2608.173, 2999.18, 27.73906), 168.9968F),
                Tuple.Create(New Vector3(-2601.78, 2997.781, 27.72346), 178.9569F)
            },
            .TargetPositions = New List(Of Vector3) From {New Vector3(-2603.44, 2962.905, 16.68417), New Vector3(-2613.723, 2951.092, 16.66983)}
        },
    New BridgeSpawn With {
        .Location = New Vector3(736.5112, -174.016, 72.89564),
        .PedPositions = New List(Of Tuple(Of Vector3, Single)) From {
            Tuple.Create(New Vector3(736.5112, -174.016, 72.89564), 71.59323F),
            Tuple.Create(New Vector3(734.8756, -178.2679, 71.62386), 62.27186F)
        },
        .TargetPositions = New List(Of Vector3) From {New Vector3(700.3171, -167.84, 48.5755), New Vector3(691.5172, -173.3697, 47.79933)}
    }
    }
    Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
        Try
            Dim configLang As String = Main.LoadSetting("language", "en")
            i18n = New i18nManager(configLang)
            ' Only the text before the first space is used, so a setting such as "3 hard" gives 3;
            ' a non-numeric value throws, and the Catch below then returns False so the callout is
            ' not offered.
            Difficulty = CInt(Main.LoadSetting("difficulty", "2").Split(" "c)(0))
            Player = Game.LocalPlayer.Character
            ' The nearest of the four sites to the player at offer time wins; OrderBy keeps list
            ' order for ties.
            Dim chosen = BridgeSpawns.OrderBy(Function(b) b.Location.DistanceTo(Player.Position)).First()
            Me.CalloutPosition = chosen.Location
            ' The 50 m area blip is shown before acceptance; on acceptance it is replaced by the
            ' route blip.
            Me.ShowCalloutAreaBlipBeforeAccepting(Me.CalloutPosition, 50.0F)
            Me.CalloutMessage = i18n.GetText("bridgeattack_callout")
            Me.CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & CStr(Difficulty)
            Return MyBase.OnBeforeCalloutDisplayed()
        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in OnBeforeCalloutDisplayed: " & ex.Message)
            Return False
        End Try
    End Function

    Public Overrides Function OnCalloutAccepted() As Boolean
        Try
            Game.DisplayNotification(i18n.GetText("bridgeattack_start", Difficulty))
            ' The announced bridge is found again by its position, and this choice decides the
            ' peds and the route blip.
            Dim chosen = BridgeSpawns.OrderBy(Function(b) b.Location.DistanceTo(Me.CalloutPosition)).First()
            For i As Integer = 0 To chosen.PedPositions.Count - 1
                Dim attackerPos As Vector3 = chosen.PedPositions(i).Item1
                Dim attackerHeading As Single = chosen.PedPositions(i).Item2
                ' Attacker i throws at TargetPositions(i); with fewer targets than peds this index
                ' would throw and abort acceptance.
                Dim targetPos As Vector3 = chosen.TargetPositions(i)
                Dim models As String() = {"a_m_y_skater_01", "a_m_y_beachvesp_01", "a_m_y_beach_01", "a_f_y_runner_01", "a_f_y_genhot_01", "a_f_y_hipster_01"}
                Dim randomModel As String = models(rnd.Next(models.Length))
                Dim attacker As New Ped(randomModel, attackerPos, attackerHeading)
                If attacker.Exists() Then
                    attacker.IsPersistent = True
                    ' Blocking permanent events keeps the ped on its scripted throwing instead of
                    ' reacting to the world; ReactToPlayer turns this off again.
                    attacker.BlockPermanentEvents = True
                    Dim snowball As New WeaponAsset("weapon_snowball")
                    snowball.LoadAndWait()
                    ' 32767 rounds are given and the weapon is equipped at once, so the loop
                    ' rarely needs to refill.
                    attacker.Inventory.GiveNewWeapon(snowball, 32767, True)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_ACCURACY", attacker.Handle.Value, 30)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", attacker.Handle.Value, 5, True)
                    ' Each attacker gets its own fiber, so throws from different peds are not in
                    ' step; targetPos is captured per iteration.
                    GameFiber.StartNew(Sub() ThrowAndMaybeReactLoop(attacker, targetPos))
                    Attackers.Add(attacker)
                End If
            Next

            ' The route blip always points at the site Location, not at the attackers.
            CalloutBlip = New Blip(chosen.Location)
            CalloutBlip.Color = Drawing.Color.Red
            CalloutBlip.EnableRoute(Drawing.Color.Red)
            ' Monitor starts after the loop, so an empty Attackers list makes it end the callout
            ' on its first check.
            GameFiber.StartNew(Sub() Monitor())
            Return MyBase.OnCalloutAccepted()
        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in OnCalloutAccepted: " & ex.Message)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Repeats throw, refill, chaos and a proximity check until the ped is gone or dead, the
    ''' callout ends, or the player is spotted; in that last case it hands the ped to ReactToPlayer
    ''' once and stops.
    ''' </summary>
    Private Sub ThrowAndMaybeReactLoop(ped As Ped, targetPos As Vector3)
        Try
            Dim snowball As New WeaponAsset("weapon_snowball")

            While ped.Exists() AndAlso Not ped.IsDead AndAlso CalloutActive
                ' The aim point is 5 m above the target, for example a target Z of 16.33 gives
                ' 21.33.
                Dim aimPos = targetPos + New Vector3(0, 0, 5)

                NativeFunction.CallByName(Of Boolean)("TASK_THROW_PROJECTILE", ped.Handle.Value, aimPos.X, aimPos.Y, aimPos.Z)

                ' Wenn keine Snowballs mehr da sind → neue geben
                If ped.Inventory.EquippedWeapon?.Ammo < 2 Then
                    ' If no weapon is equipped the nullable comparison yields Nothing, which If
                    ' treats as False, so no refill happens.
                    ped.Inventory.GiveNewWeapon(snowball, 32767, True)
                End If

                ' Chaos erzeugen
                CreateChaosAtTarget(targetPos)

                ' Checke ob Ped Player sieht oder nahe genug ist → dann reagieren
                If Player?.Exists Then
                    Dim dist = ped.Position.DistanceTo(Player.Position)
                    ' Line of sight is only tested within 15 m, so a player farther away never
                    ' triggers a reaction.
                    If dist < 15.0F Then
                        Dim canSee = NativeFunction.CallByName(Of Boolean)("HAS_ENTITY_CLEAR_LOS_TO_ENTITY", ped.Handle.Value, Player.Handle.Value, 17)

                        If canSee Then
                            GameFiber.Sleep(200) ' kleine Pause bevor Reaktion
                            ReactToPlayer(ped)
                            Exit While
                        End If
                    End If
                End If

                ' Random.Next excludes its upper bound, so the pause is 1000 to 2999 ms.
                GameFiber.Sleep(rnd.Next(1000, 3000))

            End While
        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in ThrowAndMaybeReactLoop: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses one reaction per ped: forced surrender if two or more attackers are near the player,
    ''' otherwise a roll against the Difficulty table picks flee, surrender or one of two attack
    ''' styles.
    ''' </summary>
    Private Sub ReactToPlayer(ped As Ped)
        Try
            GameFiber.Sleep(rnd.Next(100, 500))

            Dim snowball As New WeaponAsset("weapon_snowball")

            ' Basisprüfung: Existiert der Ped?
            If Not ped.Exists() OrElse ped.IsDead Then Exit Sub

            ' Clearing tasks and allowing events first removes the pending throw and lets the next
            ' task take hold.
            ped.Tasks.Clear()
            ped.BlockPermanentEvents = False
            ped.KeepTasks = True

            ' Prüfe ob mindestens 2 Attacker in Reichweite sind, um zu kapitulieren
            Dim nearbyAttackers = Attackers.Where(Function(p)
                                                      If p.Exists() Then
                                                          Return p.Position.DistanceTo(Player.Position) < 10.0F AndAlso Not p.IsDead
                                                      Else
                                                          Return False
                                                      End If
                                                  End Function).Count()

            If nearbyAttackers >= 2 Then
                ped.Tasks.PutHandsUp(120000, Player) ' 2 Minuten HandsUp
                Exit Sub
            End If

            ' Two separate rolls: randomValue picks flee, surrender or attack, and attackChoice
            ' picks the attack style.
            Dim randomValue As Double = rnd.NextDouble()
            Dim attackChoice As Double = rnd.NextDouble()

            Dim chanceFlee As Double = 0.0
            Dim chanceSurrender As Double = 0.0

            ' Wahrscheinlichkeitstabelle je nach Difficulty
            Select Case Difficulty
                Case 1 ' Einfach: viele fliehen, wenige kapitulieren
                    chanceFlee = 0.95
                    chanceSurrender = 0.05
                Case 2
                    chanceFlee = 0.7
                    chanceSurrender = 0.3
                Case 3
                    chanceFlee = 0.5
                    chanceSurrender = 0.2
                Case 4
                    chanceFlee = 0.35
                    chanceSurrender = 0.15
                Case 5
                    chanceFlee = 0.2
                    chanceSurrender = 0.1
                Case 6
                    chanceFlee = 0.1
                    chanceSurrender = 0.05
                Case 7 ' Schwer: keiner kapituliert oder flieht, nur Angriff
                    chanceFlee = 0
                    chanceSurrender = 0
                ' Any value outside 1 to 7 uses the same split as difficulty 3.
                Case Else
                    chanceFlee = 0.5
                    chanceSurrender = 0.2
            End Select

            ' Both chances are 0 at difficulty 7, so no roll passes these tests and every reaction
            ' is an attack.
            If randomValue < chanceFlee Then
                ' Flucht
                GameFiber.StartNew(
                Sub()
                    ' A random delay of 0 to 299 ms keeps several peds from fleeing at once.
                    GameFiber.Sleep(rnd.Next(0, 300))
                    If ped.Exists AndAlso Not ped.IsDead Then
                        ped.Tasks.ReactAndFlee(Player)
                    End If
                End Sub)
            ElseIf randomValue < chanceFlee + chanceSurrender Then
                ' Kapitulation
                GameFiber.StartNew(
                Sub()
                    If ped.Exists AndAlso Not ped.IsDead Then
                        ped.Tasks.PutHandsUp(120000, Player)
                    End If
                End Sub)
            Else
                ' Angriff, nur wenn kein Hands-up
                If attackChoice < 0.5 Then
                    GameFiber.StartNew(
                    Sub()
                        GameFiber.Sleep(rnd.Next(0, 300))
                        If ped.Exists AndAlso Not ped.IsDead Then
                            ' Immer verfügbaren Snowball nutzen
                            NativeFunction.CallByName(Of Boolean)("SET_CURRENT_PED_WEAPON", ped.Handle, Game.GetHashKey("weapon_snowball"), True)

                            ped.Tasks.Clear()
                            ped.Tasks.FightAgainst(Player)
                            ped.KeepTasks = True
                            ped.BlockPermanentEvents = False

                            ' Combat-Options
                            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", ped.Handle, 5, True) ' can fight armed
                            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_RANGE", ped.Handle, 2) ' 2 = weit
                            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_MOVEMENT", ped.Handle, 2) ' 2 = aggressiv
                        End If
                    End Sub)
                Else
                    ' The snowball weapon is removed before the fight, so this ped does not throw
                    ' snowballs at the player.
                    ped.Inventory.Weapons.Remove(snowball)
                    ped.Tasks.FightAgainst(Player)
                    ped.KeepTasks = True
                    ped.BlockPermanentEvents = False
                End If
            End If

        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in ReactToPlayer: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Each vehicle within 10 m of the target gets three independent rolls, so one vehicle may get
    ''' a smashed window and both horns in the same pass.
    ''' </summary>
    Private Sub CreateChaosAtTarget(targetPos As Vector3)
        Try
            ' Autos hupen & Fenster einschlagen
            Dim nearbyVehicles = World.GetAllVehicles().Where(Function(v) v.Exists AndAlso v.Position.DistanceTo(targetPos) < 10.0F)

            For Each vehicle In nearbyVehicles
                If rnd.NextDouble() < 0.8 Then
                    ' Window index 0 is the only one ever smashed here.
                    NativeFunction.CallByName(Of Boolean)("SMASH_VEHICLE_WINDOW", CUInt(vehicle.Handle), 0)
                End If
                If rnd.NextDouble() < 0.6 Then
                    NativeFunction.CallByName(Of Boolean)("START_VEHICLE_HORN", CUInt(vehicle.Handle), 8000, Game.GetHashKey("NORMAL"), False)
                End If
                If rnd.NextDouble() < 0.4 Then
                    NativeFunction.CallByName(Of Boolean)("START_VEHICLE_HORN", CUInt(vehicle.Handle), 3000, Game.GetHashKey("HELDDOWN"), False)
                End If
            Next

            ' Nur Peds in 12 Metern trifft Flucht
            Dim nearbyPeds = World.GetAllPeds().Where(Function(p) p.Exists AndAlso Not p.IsPlayer AndAlso Not p.IsInAnyVehicle(False) AndAlso p.Position.DistanceTo(targetPos) < 12.0F)
            ' Peds within 12 m that are on foot and not a player flee from the local player
            ' character, not from the attacker.
            For Each ped In nearbyPeds
                ped.Tasks.ReactAndFlee(Game.LocalPlayer.Character)
            Next
        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in CreateChaosAtTarget: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Polls every 2 seconds; an attacker counts as handled once it no longer exists, is dead or is
    ''' cuffed, and when all are handled the callout ends.
    ''' </summary>
    Private Sub Monitor()
        Try
            While CalloutActive
                If Attackers.All(Function(p) Not p.Exists() OrElse p.IsDead OrElse p.IsCuffed) Then
                    EndCallout()
                    Exit While
                End If
                GameFiber.Sleep(2000)
            End While
        Catch ex As Exception
            Game.LogTrivial("[BridgeAttack] Error in Monitor: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the flag first so the other fibers stop, shows the end notice, then calls [End],
    ''' which runs Cleanup again; the Exists checks there skip the blip and peds already deleted or
    ''' dismissed.
    ''' </summary>
    Private Sub EndCallout()
        CalloutActive = False
        Game.DisplayNotification(i18n.GetText("bridgeattack_end"))
        If CalloutBlip IsNot Nothing AndAlso CalloutBlip.Exists() Then
            CalloutBlip.Delete()
        End If
        For Each attacker In Attackers
            If attacker IsNot Nothing AndAlso attacker.Exists() Then
                attacker.Dismiss()
            End If
        Next
        ' [End] is the override below, so Cleanup and the base End both run after this.
        [End]()
    End Sub

    ''' <summary>
    ''' Before acceptance Attackers is empty and no route blip exists, so Cleanup here only clears
    ''' the flag.
    ''' </summary>
    Public Overrides Sub OnCalloutNotAccepted()
        MyBase.OnCalloutNotAccepted()
        Cleanup()
    End Sub

    ''' <summary>
    ''' Cleanup runs before the base End so the blip and peds are released while the callout is
    ''' still live.
    ''' </summary>
    Public Overrides Sub [End]()
        Cleanup()
        MyBase.[End]()
    End Sub

    Private Sub Cleanup()
        CalloutActive = False
        If CalloutBlip IsNot Nothing AndAlso CalloutBlip.Exists() Then
            CalloutBlip.Delete()
        End If
        ' Dismiss releases the persistent attackers back to the game instead of deleting them, so
        ' peds may stay in the world for a while.
        For Each attacker In Attackers
            If attacker IsNot Nothing AndAlso attacker.Exists() Then
                attacker.Dismiss()
            End If
        Next
    End Sub
End Class
End Namespace
