' Runs one police callout in which a single hostile armed ped is spawned near one of a fixed set
' of street points, with some civilian victims around it. OnBeforeCalloutDisplayed reads the
' language and difficulty settings and fixes CalloutPosition. OnCalloutAccepted draws a route and
' starts a fiber that waits until the player is within 150 units before spawning anything. After
' the spawn, two fibers run side by side: one keeps retargeting the shooter at the nearest living
' ped, and the other ends the callout once the shooter is gone, dead or cuffed. Every loop polls
' the calloutActive flag, which only End clears, and reads amokPed, which only SpawnAmokPed
' assigns.
Imports Rage
Imports Rage.Native
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Linq
Imports System
Imports System.Threading

Namespace Callouts.Terror
    <CalloutInfo("ActiveShooter", CalloutProbability.High)>
    Public Class ActiveShooter
        Inherits Callout

        ''' <summary>
        ''' Stays Nothing when the model fails to load; MonitorApproachAndSpawn checks this before
        ''' any code that dereferences it runs.
        ''' </summary>
        Private amokPed As Rage.Ped
        Private pedBlip As Rage.Blip
        Private i18n As i18nManager
        Private Difficulty As Integer
        ''' <summary>
        ''' Starts True and is cleared only in End; each fiber's loop condition reads it, so End
        ''' stops them all on their next check.
        ''' </summary>
        Private calloutActive As Boolean = True
        Private routeBlip As Rage.Blip
        Private rnd As New Random()
        Private magazineCapacity As Integer = 30
        Private currentAmmo As Integer = 30

        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Dim langSetting As String = Main.LoadSetting("language", "en")
            i18n = New i18nManager(langSetting)

            ' Only the text before the first space is parsed, so a setting of "3 hard" gives 3. A
            ' non-numeric prefix makes CInt throw. Values outside 1 to 7 match no case in
            ' AssignAmokTask, so the defaults there apply.
            Dim diffSetting As String = Main.LoadSetting("difficulty", "2").Split(" "c)(0)
            Difficulty = CInt(diffSetting)

            ' The spawn point is chosen once, here, and every later spawn is placed relative to
            ' CalloutPosition.
            Dim busySpawn As Vector3 = GetBusyAreaPosition()
            CalloutPosition = busySpawn
            ShowCalloutAreaBlipBeforeAccepting(busySpawn, 50.0F)
            CalloutMessage = i18n.GetText("amok")
            CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & Difficulty.ToString()

            Return MyBase.OnBeforeCalloutDisplayed()
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Game.DisplayNotification(i18n.GetText("amok_notify", Difficulty))
            ' This route blip is deleted either when the player comes within 150 units or in End,
            ' whichever happens first.
            routeBlip = New Blip(CalloutPosition)
            routeBlip.Color = Color.Red
            routeBlip.Scale = 1.0F
            routeBlip.EnableRoute(Color.Red)

            ' The approach check sleeps in a loop, so it runs on its own fiber and acceptance can
            ' return at once.
            GameFiber.StartNew(AddressOf MonitorApproachAndSpawn)

            Return MyBase.OnCalloutAccepted()
        End Function

        Public Overrides Sub [End]()
            ' Clearing the flag stops every loop, so nothing spawns after the callout has ended.
            calloutActive = False
            If routeBlip IsNot Nothing AndAlso routeBlip.Exists Then routeBlip.Delete()
            MyBase.End()
        End Sub

        Private Sub MonitorApproachAndSpawn()
            While calloutActive
                GameFiber.Sleep(1000)
                ' calloutActive is checked again after the sleep because End may have run during
                ' that second.
                If calloutActive AndAlso Game.LocalPlayer.Character.Position.DistanceTo(CalloutPosition) <= 150 Then
                    If routeBlip IsNot Nothing AndAlso routeBlip.Exists Then
                        routeBlip.Delete()
                    End If
                    ' The shooter is spawned before the victims so that fleeing victims can use it
                    ' as their flee target.
                    SpawnAmokPed()
                    SpawnVictims()
                    ' Without a shooter there is nothing left to respond to.
                    If amokPed Is Nothing Then
                        [End]()
                        Exit While
                    End If
                    ' AssignAmokTask dereferences amokPed, so it may only run after the Nothing
                    ' check above.
                    AssignAmokTask()
                    ' The result is only logged; AmokChaosLoop chooses its own targets.
                    Dim initialTarget As Ped = GetInitialTarget()
                    If initialTarget IsNot Nothing Then
                        Game.LogTrivial($"[DEBUG] Initiales Ziel gefunden: {initialTarget.Handle.Value}")
                    End If
                    GameFiber.StartNew(AddressOf AmokChaosLoop)
                    GameFiber.StartNew(AddressOf MonitorPedStatus)
                    Exit While
                End If
            End While
        End Sub

        ''' <summary>
        ''' Measures a ped in a vehicle by the vehicle's position, so seated occupants are compared
        ''' at the car's location.
        ''' </summary>
        Private Function GetEffectivePosition(ByVal ped As Ped) As Vector3
            If ped.CurrentVehicle IsNot Nothing AndAlso ped.CurrentVehicle.Exists Then
                Return ped.CurrentVehicle.Position
            Else
                Return ped.Position
            End If
        End Function

        ''' <summary>
        ''' Collects living, uncuffed peds other than the shooter within 100 units (the player can
        ''' be one of them), then returns the closest. For example, candidates at 40, 25 and 60
        ''' units give the one at 25. Returns Nothing when no ped qualifies.
        ''' </summary>
        Private Function GetInitialTarget() As Ped
            Dim candidates As New List(Of Ped)()
            For Each p As Ped In World.GetAllPeds()
                If p.Exists() AndAlso Not p.IsDead AndAlso Not p.IsCuffed Then
                    If p.Handle.Value <> amokPed.Handle.Value Then
                        If amokPed.Position.DistanceTo(GetEffectivePosition(p)) <= 100.0F Then
                            candidates.Add(p)
                        End If
                    End If
                End If
            Next
            If candidates.Count = 0 Then Return Nothing
            Dim nearest As Ped = candidates(0)
            Dim minDistance As Single = amokPed.Position.DistanceTo(GetEffectivePosition(nearest))
            For Each candidate In candidates
                Dim d As Single = amokPed.Position.DistanceTo(GetEffectivePosition(candidate))
                If d < minDistance Then
                    nearest = candidate
                    minDistance = d
                End If
            Next
            Return nearest
        End Function

        ''' <summary>
        ''' Picks one of eleven fixed points and shifts it by a whole number from -20 to 20 on X and
        ''' Y, because the upper bound of Next is exclusive. For example, the first point with
        ''' offsets 5 and -12 becomes (136.8407, 208.5819, 107.3036) before it is snapped to a
        ''' street.
        ''' </summary>
        Private Function GetBusyAreaPosition() As Vector3
            Dim busyAreas As New List(Of Vector3) From {
                New Vector3(131.8407F, 220.5819F, 107.3036F),
                New Vector3(-1393.781F, -65.32886F, 52.68999F),
                New Vector3(-790.4973F, -70.23824F, 37.77613F),
                New Vector3(-255.2686F, -656.2526F, 33.18022F),
                New Vector3(-249.7059F, -340.1956F, 29.96451F),
                New Vector3(-276.9276F, -307.6474F, 18.29006F),
                New Vector3(-1166.854F, -662.0061F, 22.94757F),
                New Vector3(82.21323F, -1353.158F, 29.17961F),
                New Vector3(-1019.772F, -2712.939F, 13.803F),
                New Vector3(752.8276F, -2457.278F, 20.23012F),
                New Vector3(782.3815F, -988.3442F, 26.09533F)
            }
            Dim selected As Vector3 = busyAreas(rnd.Next(busyAreas.Count))
            Dim offsetX As Single = rnd.Next(-20, 21)
            Dim offsetY As Single = rnd.Next(-20, 21)
            Dim offset As Vector3 = New Vector3(offsetX, offsetY, 0)
            Return GetSafePosition(selected + offset)
        End Function

        Private Sub SpawnVictims()
            ' Gives 0 to 6 victims, since the upper bound is exclusive.
            Dim victimCount As Integer = rnd.Next(0, 7)
            If victimCount = 0 Then Exit Sub
            For i As Integer = 1 To victimCount
                Dim offsetX As Single = rnd.Next(-20, 21)
                Dim offsetY As Single = rnd.Next(-20, 21)
                Dim victimPos As Vector3 = New Vector3(CalloutPosition.X + offsetX, CalloutPosition.Y + offsetY, CalloutPosition.Z)
                victimPos = GetSafePosition(victimPos)
                ' If the model does not load within RequestModel's one-second wait, that victim is
                ' skipped without notice.
                Dim modelRef As New Model("a_m_m_business_01")
                If RequestModel(modelRef) Then
                    Dim victim As New Ped(modelRef, victimPos, 0)
                    ' Set before any task is given, so the victim does not react to events on its
                    ' own.
                    victim.BlockPermanentEvents = True
                    victim.MaxHealth = 50
                    victim.Health = 50

                    ' About one third are killed outright. The rest are split evenly between
                    ' cowering for 5000 ms and fleeing, so each of those comes to roughly a third
                    ' overall.
                    If rnd.NextDouble() < 0.33 Then
                        victim.Kill()
                    ElseIf rnd.Next(0, 2) = 0 Then
                        victim.Tasks.Cower(5000)
                    Else
                        ' Falls back to the player when no shooter exists, so the flee call always
                        ' gets a valid handle.
                        Dim fleeTarget As Ped = If(amokPed IsNot Nothing, amokPed, Game.LocalPlayer.Character)
                        NativeFunction.CallByName(Of Boolean)("TASK_SMART_FLEE_PED", victim.Handle.Value, fleeTarget.Handle.Value, 100.0F, -1, True, True)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' Picks one of twenty model names at random. If that model fails to load, amokPed and
        ''' pedBlip remain unset and the caller ends the callout.
        ''' </summary>
        Private Sub SpawnAmokPed()
            ' Pool an Pedmodellen
            Dim chaosSkins() As String = {
                "a_m_m_afriamer_01", "a_m_m_beach_01", "a_m_m_farmer_01",
                "a_m_m_genfat_01", "a_m_m_og_boss_01", "a_m_m_prolhost_01",
                "a_m_m_rurmeth_01", "a_m_m_salton_01", "a_m_m_skater_01",
                "a_m_m_socenlat_01", "a_m_m_acult_01", "a_m_m_eastsa_01",
                "a_m_m_eastsa_02", "a_f_m_soucentmc_01", "a_m_m_business_01",
                "a_m_m_malibu_01", "a_m_m_hasjew_01", "a_f_m_tourist_01",
                "a_m_m_tourist_01", "a_m_m_tramp_01"
            }
            Dim chosenPed As String = chaosSkins(rnd.Next(chaosSkins.Length))
            Dim safePos As Vector3 = GetSafePosition(CalloutPosition)
            Dim modelRef As New Model(chosenPed)
            If RequestModel(modelRef) Then
                amokPed = New Ped(modelRef, safePos, 0)
                ' Persistent, so the game does not remove the ped while the callout still refers
                ' to it.
                amokPed.IsPersistent = True
                pedBlip = amokPed.AttachBlip()
                pedBlip.Color = Color.Orange
                pedBlip.Scale = 0.8F
            End If
        End Sub

        ''' <summary>
        ''' Sets relationship level 5 from the AMOK group toward each listed group. Only that one
        ''' direction is set; the listed groups' own relationship toward AMOK is left unchanged.
        ''' </summary>
        Private Sub SetAmokPedHatesAllGroups()
            ' Alle bekannten Relationship-Gruppen: Der Amok-Ped soll diese hassen.
            Dim groups() As String = {
                "PLAYER", "CIVMALE", "CIVFEMALE", "COP", "SECURITY_GUARD", "PRIVATE_SECURITY",
                "ARMY", "MEDIC", "FIREMAN", "GANG_1", "GANG_2", "AMBIENT_GANG_LOST",
                "AMBIENT_GANG_BALLAS", "AMBIENT_GANG_FAMILY", "AMBIENT_GANG_MEXICAN",
                "AMBIENT_GANG_CHINESE", "AMBIENT_GANG_SALVA", "AGGRESSIVE_INVESTIGATE",
                "HATES_PLAYER", "PRISONER"
            }
            For Each grp As String In groups
                NativeFunction.CallByName(Of Boolean)("SET_RELATIONSHIP_BETWEEN_GROUPS", 5, Game.GetHashKey("AMOK"), Game.GetHashKey(grp))
            Next
        End Sub

        ''' <summary>
        ''' Maps difficulty to weapon, accuracy, health and armor. For example, difficulty 4 gives
        ''' an assault rifle, accuracy 60, health 150 and armor 0. Levels 5 to 7 add extra native
        ''' flags and raise health to 250, 350 or 500. The base values are health 100 and armor 0.
        ''' </summary>
        Private Sub AssignAmokTask()
            Dim selectedWeapon As WeaponHash
            Dim damageResistance As Integer = 0
            Dim baseHealth As Integer = 100
            Dim accuracy As Integer = 10  ' Standard-Accuracy

            ' Die Accuracy steigt pro Schwierigkeitsgrad.
            Select Case Difficulty
                Case 1
                    selectedWeapon = WeaponHash.StunGun       ' Stun Gun mit 10 Accuracy
                    accuracy = 10
                Case 2
                    selectedWeapon = WeaponHash.Pistol        ' Pistol mit 20 Accuracy
                    accuracy = 20
                Case 3
                    selectedWeapon = WeaponHash.MicroSMG      ' Micro SMG mit 40 Accuracy
                    accuracy = 40
                Case 4
                    selectedWeapon = WeaponHash.AssaultRifle  ' Assault Rifle mit 60 Accuracy
                    accuracy = 60
                    baseHealth = 150
                Case 5
                    selectedWeapon = WeaponHash.PumpShotgun   ' Pump Shotgun mit 75 Accuracy
                    accuracy = 75
                    baseHealth = 250
                    damageResistance = 75
                    'Critical Hits deaktivieren
                    NativeFunction.CallByName(Of Boolean)("SET_PED_SUFFERS_CRITICAL_HITS", amokPed.Handle.Value, False)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_CONFIG_FLAG", amokPed.Handle.Value, 104, True)
                Case 6
                    selectedWeapon = WeaponHash.AssaultShotgun ' Assault Shotgun mit 90 Accuracy
                    accuracy = 90
                    baseHealth = 350
                    damageResistance = 150
                    NativeFunction.CallByName(Of Boolean)("SET_PED_SUFFERS_CRITICAL_HITS", amokPed.Handle.Value, False)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_CONFIG_FLAG", amokPed.Handle.Value, 104, True)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 5, True)
                Case 7
                    selectedWeapon = WeaponHash.Minigun       ' Minigun mit 100 Accuracy
                    accuracy = 100
                    baseHealth = 500
                    damageResistance = 250
                    NativeFunction.CallByName(Of Boolean)("SET_PED_SUFFERS_CRITICAL_HITS", amokPed.Handle.Value, False)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_CONFIG_FLAG", amokPed.Handle.Value, 104, True)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 5, True)
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_MOVEMENT", amokPed.Handle.Value, 3) 'Kampfbewegung agressiv
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ABILITY", amokPed.Handle.Value, 2) 'Hoch: Profi
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_RANGE", amokPed.Handle.Value, 2) 'Sehr hohe Entfernung
                    NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 0, True)
            End Select

            ' Gives 9999 rounds and equips the weapon immediately.
            amokPed.Inventory.GiveNewWeapon(selectedWeapon, 9999, True)
            amokPed.Accuracy = accuracy
            ' MaxHealth is set before Health, so the health value is set against the new maximum.
            amokPed.MaxHealth = baseHealth
            amokPed.Health = baseHealth
            amokPed.Armor = damageResistance

            magazineCapacity = 30
            currentAmmo = magazineCapacity

            ' The group must be assigned before the relationship calls that refer to AMOK by its
            ' hash.
            amokPed.RelationshipGroup = "AMOK"
            SetAmokPedHatesAllGroups()
            NativeFunction.CallByName(Of Boolean)("SET_RELATIONSHIP_BETWEEN_GROUPS", 5, Game.GetHashKey("AMOK"), Game.GetHashKey("PLAYER"))
            NativeFunction.CallByName(Of Boolean)("SET_RELATIONSHIP_BETWEEN_GROUPS", 5, Game.GetHashKey("AMOK"), Game.GetHashKey("COP"))
            NativeFunction.CallByName(Of Boolean)("SET_RELATIONSHIP_BETWEEN_GROUPS", 5, Game.GetHashKey("AMOK"), Game.GetHashKey("CIVMALE"))
            NativeFunction.CallByName(Of Boolean)("SET_RELATIONSHIP_BETWEEN_GROUPS", 5, Game.GetHashKey("AMOK"), Game.GetHashKey("CIVFEMALE"))
            ' The 200-unit seeing and hearing range matches the shootingRange that AmokChaosLoop
            ' uses.
            NativeFunction.CallByName(Of Boolean)("SET_PED_SEEING_RANGE", amokPed.Handle.Value, 200.0F)
            NativeFunction.CallByName(Of Boolean)("SET_PED_HEARING_RANGE", amokPed.Handle.Value, 200.0F)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_MOVEMENT", amokPed.Handle.Value, 3)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_RANGE", amokPed.Handle.Value, 2)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ABILITY", amokPed.Handle.Value, 2)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 46, True)
            NativeFunction.CallByName(Of Boolean)("SET_PED_FLEE_ATTRIBUTES", amokPed.Handle.Value, 0, False)

            ' Cleared so that the ped reacts to world events and fights, unlike the victims, which
            ' have this flag set.
            amokPed.BlockPermanentEvents = False
        End Sub

        ''' <summary>
        ''' These native calls run after AssignAmokTask, so where both set the same thing, the
        ''' values set here stay in place; for example, combat range ends at 0 rather than 2. The
        ''' loop then retargets every 50 ms for as long as the shooter is alive.
        ''' </summary>
        Private Sub AmokChaosLoop()

            Dim shootingRange As Single = 200.0F
            Dim desiredCombatRange As Single = 3.0F
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 1, False)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 5, True)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ATTRIBUTES", amokPed.Handle.Value, 46, True)
            NativeFunction.CallByName(Of Boolean)("SET_PED_FIRING_PATTERN", amokPed.Handle.Value, &HC6EE6B4C)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_ABILITY", amokPed.Handle.Value, 2)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_MOVEMENT", amokPed.Handle.Value, 3)
            NativeFunction.CallByName(Of Boolean)("SET_PED_COMBAT_RANGE", amokPed.Handle.Value, 0)
            NativeFunction.CallByName(Of Boolean)("SET_PED_TARGET_LOSS_RESPONSE", amokPed.Handle.Value, 1)
            NativeFunction.CallByName(Of Boolean)("SET_PED_SHOOT_RATE", amokPed.Handle.Value, 1000)
            NativeFunction.CallByName(Of Boolean)("SET_PED_ACCURACY", amokPed.Handle.Value, 100)
            NativeFunction.CallByName(Of Boolean)("SET_COMBAT_FLOAT", amokPed.Handle.Value, 10, 5.0F)

            ' IsValidPed ends the loop on its own once the shooter dies, even while the callout is
            ' still active.
            While calloutActive AndAlso IsValidPed(amokPed)
                Dim target As Ped = GetNearestValidTarget()
                If target Is Nothing Then
                    GameFiber.Sleep(50)
                    Continue While
                End If
                ' A target beyond 200 units is approached on foot by navmesh, with a stop distance
                ' of 3 units.
                If amokPed.Position.DistanceTo(target.Position) > shootingRange Then
                    NativeFunction.CallByName(Of Boolean)("TASK_FOLLOW_NAV_MESH_TO_COORD", amokPed.Handle.Value,
                                                          target.Position.X, target.Position.Y, target.Position.Z,
                                                          desiredCombatRange, -1, 0.0F, True, 0.0F)
                Else
                    Try
                        ' Each pass that finds a target in range starts a new fiber that waits 100
                        ' to 299 ms before giving the combat task. With the 50 ms loop, several of
                        ' these fibers can be waiting at the same time, and the last one to wake
                        ' sets the task.
                        GameFiber.StartNew(
                            Sub()
                                GameFiber.Sleep(rnd.Next(100, 300))
                                ' The existence checks are repeated because the shooter or the
                                ' target may have disappeared during the delay.
                                If amokPed.Exists() AndAlso target.Exists() Then
                                    NativeFunction.CallByName(Of Boolean)("TASK_COMBAT_PED", amokPed.Handle.Value, target.Handle.Value, 0, 16)
                                End If
                            End Sub)
                    Catch ex As Exception
                        Game.LogTrivial($"[DEBUG] Fehler bei TASK_COMBAT_PED: {ex.Message}")
                    End Try
                End If

                GameFiber.Sleep(50)
            End While
            ' The blip is removed when the loop exits because of the shooter's death, not only
            ' when the callout ends.
            If pedBlip IsNot Nothing AndAlso pedBlip.Exists Then
                pedBlip.Delete()
            End If
        End Sub

        ''' <summary>
        ''' Unlike GetInitialTarget, this applies no distance limit, includes cuffed peds and uses
        ''' the ped's own position even when it is in a vehicle. It returns Nothing only when no
        ''' other living ped exists, and the player can be returned.
        ''' </summary>
        Private Function GetNearestValidTarget() As Ped
            Dim peds() As Ped = World.GetAllPeds()
            Dim nearest As Ped = Nothing
            Dim minDistance As Single = Single.MaxValue
            For Each p As Ped In peds
                If p.Exists() AndAlso Not p.IsDead Then
                    If p.Handle.Value <> amokPed.Handle.Value Then
                        Dim d As Single = amokPed.Position.DistanceTo(p.Position)
                        If d < minDistance Then
                            minDistance = d
                            nearest = p
                        End If
                    End If
                End If
            Next
            Return nearest
        End Function

        ''' <summary>
        ''' When no street point is found, the candidate is shifted again by -5 to 5 on X and Y, up
        ''' to ten times, and the shifts add up. If every attempt fails, the last shifted candidate
        ''' is returned instead of a street point.
        ''' </summary>
        Private Function GetSafePosition(ByVal candidate As Vector3) As Vector3
            Dim safePos As Vector3 = World.GetNextPositionOnStreet(candidate)
            Dim attempts As Integer = 0
            While safePos = Vector3.Zero AndAlso attempts < 10
                candidate = New Vector3(candidate.X + rnd.Next(-5, 6), candidate.Y + rnd.Next(-5, 6), candidate.Z)
                safePos = World.GetNextPositionOnStreet(candidate)
                attempts += 1
            End While
            If safePos = Vector3.Zero Then
                Return candidate
            Else
                Return safePos
            End If
        End Function

        Private Function IsValidPed(ByVal ped As Ped) As Boolean
            Return ped IsNot Nothing AndAlso ped.Exists AndAlso Not ped.IsDead
        End Function

        ''' <summary>
        ''' amokPed is known to be non-null here, because this fiber is started only after the
        ''' Nothing check. The cuffed check is needed because an arrest does not kill the ped, and
        ''' AmokChaosLoop stops only when the ped dies or disappears.
        ''' </summary>
        Private Sub MonitorPedStatus()
            While calloutActive
                GameFiber.Sleep(1000)
                If Not amokPed.Exists OrElse amokPed.IsDead OrElse amokPed.IsCuffed Then
                    If pedBlip IsNot Nothing AndAlso pedBlip.Exists Then
                        pedBlip.Delete()
                    End If
                    ' End clears calloutActive, which also stops AmokChaosLoop on its next pass.
                    Game.DisplayNotification(i18n.GetText("amok_end"))
                    [End]()
                    Exit While
                End If
            End While
        End Sub

        ''' <summary>
        ''' Polls every 10 ms for about one second. The return value comes from a final check, so a
        ''' model that loads just after the timeout still counts as loaded.
        ''' </summary>
        Private Function RequestModel(ByVal model As Model) As Boolean
            NativeFunction.CallByName(Of Integer)("REQUEST_MODEL", model.Hash)
            Dim startTime As DateTime = DateTime.Now
            While Not NativeFunction.CallByName(Of Boolean)("HAS_MODEL_LOADED", model.Hash)
                GameFiber.Sleep(10)
                If (DateTime.Now - startTime).TotalMilliseconds > 1000 Then Exit While
            End While
            Return NativeFunction.CallByName(Of Boolean)("HAS_MODEL_LOADED", model.Hash)
        End Function
    End Class
End Namespace
