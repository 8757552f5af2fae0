' Runs a brawl callout that places a fight spot 500 to 2000 units from the player, away from the
' player's facing direction, and routes the player there once accepted. A fiber polls the player's
' distance and, within 150 units, spawns two to four fighters by difficulty, sets them fighting,
' may make some flee, then starts a second fiber that ends the callout once every fighter is gone,
' dead or cuffed. The calloutActive flag is shared by both fibers, End and OnCalloutNotAccepted,
' and stops every loop once it is cleared.
Imports System.Drawing
Imports LSPD_First_Response.Mod.API
Imports LSPD_First_Response.Mod.Callouts
Imports Rage
Imports Rage.Native

Namespace Callouts.Disturbance

    <CalloutInfo("Brawl", CalloutProbability.Medium)>
    Public Class Brawl
        Inherits Callout

        Private playerPosition As Vector3
        Private brawlPosition As Vector3
        ''' <summary>
        ''' Kept index-aligned with npcBlips: MonitorPedStatus reads the blip at the same index as
        ''' each ped.
        ''' </summary>
        Private peds As New List(Of Ped)
        Private npcBlips As New List(Of Blip)
        Private i18n As i18nManager
        Private Difficulty As Integer
        ''' <summary>
        ''' Cleared by End and OnCalloutNotAccepted; the fibers check it to stop polling and
        ''' spawning.
        ''' </summary>
        Private calloutActive As Boolean = True
        Private routeBlip As Blip
        Private rnd As New Random()

        Public Overrides Function OnBeforeCalloutDisplayed() As Boolean
            Dim language As String = Main.LoadSetting("language", "en")
            i18n = New i18nManager(language)

            ' Keeps only the text before the first space, so a setting like "5 hard" gives 5; a
            ' non-numeric first word makes CInt throw.
            Dim difficultyString As String = Main.LoadSetting("difficulty", "2").Split(New Char() {" "c})(0)
            Difficulty = CInt(difficultyString)

            Dim player As Ped = Game.LocalPlayer.Character
            playerPosition = player.Position

            brawlPosition = GetRandomPositionBetween(playerPosition, 500.0F, 2000.0F, player.Heading)
            ' Snaps the random point onto a street, keeping the raw point if no street position is
            ' found.
            brawlPosition = GetSafePosition(brawlPosition)
            CalloutPosition = brawlPosition

            ShowCalloutAreaBlipBeforeAccepting(brawlPosition, 50.0F)
            CalloutMessage = i18n.GetText("brawl")
            CalloutAdvisory = i18n.GetText("menu_difficulty") & " " & Difficulty.ToString()

            Return MyBase.OnBeforeCalloutDisplayed()
        End Function

        Public Overrides Function OnCalloutAccepted() As Boolean
            Game.DisplayNotification(i18n.GetText("brawl_notify", Difficulty))
            routeBlip = New Blip(CalloutPosition)
            routeBlip.Color = Color.Yellow
            routeBlip.Scale = 1.0F
            routeBlip.EnableRoute(Color.Yellow)
            ' Runs on its own fiber so the one-second polling loop does not block the callout's
            ' accept handling.
            GameFiber.StartNew(AddressOf MonitorApproachAndSpawn)
            Return MyBase.OnCalloutAccepted()
        End Function

        Private Sub MonitorApproachAndSpawn()
            Dim approached As Boolean = False

            ' Polls once per second until the player comes close or the callout is ended or
            ' declined.
            While Not approached AndAlso calloutActive
                GameFiber.Sleep(1000)
                If Game.LocalPlayer.Character.Position.DistanceTo(CalloutPosition) <= 150.0F Then
                    If Not routeBlip Is Nothing AndAlso routeBlip.Exists() Then
                        routeBlip.Delete()
                    End If
                    Dim count As Integer
                    ' Difficulty 1 to 3 gives 2 fighters, 4 and 5 give 3, and 6 or more gives 4.
                    If Difficulty < 4 Then
                        count = 2
                    ElseIf Difficulty < 6 Then
                        count = 3
                    Else
                        count = 4
                    End If
                    ' Order matters: fighters must exist before tasks, flee is issued after the
                    ' fight tasks, and status monitoring starts only once the list is filled.
                    SpawnBrawlParticipants(count)
                    AssignBrawlTasks()
                    ApplyFleeBehavior()
                    GameFiber.StartNew(AddressOf MonitorPedStatus)

                    approached = True
                End If
            End While
        End Sub

        Private Sub SpawnBrawlParticipants(count As Integer)
            For i = 0 To count - 1
                ' End has already dismissed the fighters and deleted their blips once the callout
                ' ended, so nothing more is spawned or marked.
                If Not calloutActive Then Exit Sub
                Dim modelName As String
                If rnd.Next(0, 2) = 0 Then
                    modelName = "a_m_m_skater_01"
                Else
                    modelName = "a_m_m_beach_01"
                End If
                Dim modelHandle As New Model(modelName)
                ' A model that fails to load within about a second is skipped, so fewer peds than
                ' count can spawn, and task assignment then follows the actual count.
                If RequestModel(modelHandle) Then
                    ' Spreads fighters diagonally, 1.5 units per index; the third fighter (i = 2)
                    ' is offset by (3, 3, 0) before being moved onto a street.
                    Dim offset As New Vector3(i * 1.5F, i * 1.5F, 0)
                    Dim spawnPos As Vector3 = World.GetNextPositionOnStreet(CalloutPosition + offset)
                    Dim participant As New Ped(modelHandle, spawnPos, 0.0F)
                    participant.IsPersistent = True
                    peds.Add(participant)
                    GameFiber.Sleep(500)
                    ' Rechecked after the half-second pause because the callout may have ended
                    ' during the sleep.
                    If Not calloutActive Then Exit Sub
                    Dim pedBlip As Blip = participant.AttachBlip()
                    pedBlip.Color = Color.Orange
                    pedBlip.Scale = 0.8F
                    npcBlips.Add(pedBlip)
                End If
            Next
        End Sub

        Private Sub AssignBrawlTasks()
            Dim count As Integer = peds.Count
            ' With two fighters they attack each other; counts other than 2, 3 or 4 issue no
            ' tasks.
            If count = 2 Then
                peds(0).Tasks.FightAgainst(peds(1))
                peds(1).Tasks.FightAgainst(peds(0))
            ElseIf count = 3 Then
                For i = 0 To count - 1
                    ' Forms a ring for three fighters: 0 attacks 1, 1 attacks 2, and 2 wraps back
                    ' to attack 0.
                    Dim idx As Integer = (i + 1) Mod count
                    peds(i).Tasks.FightAgainst(peds(idx))
                Next
            ElseIf count = 4 Then
                ' Splits four fighters into pairs 0 and 1 against 2 and 3, each getting a fight
                ' task for both opponents in turn.
                For Each participant As Ped In New List(Of Ped) From {peds(0), peds(1)}
                    participant.Tasks.FightAgainst(peds(2))
                    participant.Tasks.FightAgainst(peds(3))
                Next
                For Each participant As Ped In New List(Of Ped) From {peds(2), peds(3)}
                    participant.Tasks.FightAgainst(peds(0))
                    participant.Tasks.FightAgainst(peds(1))
                Next
            End If
        End Sub

        Private Sub ApplyFleeBehavior()
            ' Only at difficulty 6 or more does each fighter get an independent 30 percent chance
            ' to be told to flee from the player.
            If Difficulty >= 6 Then
                For Each participant As Ped In peds
                    If rnd.NextDouble() < 0.3 Then
                        NativeFunction.CallByName(Of Boolean)("TASK_SMART_FLEE_PED", participant.Handle.Value, Game.LocalPlayer.Character.Handle.Value, 1000, -1, False, False)
                    End If
                Next
            End If
        End Sub

        Private Sub MonitorPedStatus()
            While calloutActive
                GameFiber.Sleep(1000)
                Dim activeCount As Integer = 0
                ' A fighter counts as still active only if it exists, is alive and is not cuffed;
                ' despawned or neutralized fighters lose their blip.
                For i = 0 To peds.Count - 1
                    Dim participant As Ped = peds(i)
                    Dim pedBlip As Blip = npcBlips(i)
                    If Not participant.Exists() Then
                        If Not pedBlip Is Nothing AndAlso pedBlip.Exists() Then
                            pedBlip.Delete()
                        End If
                    Else
                        If IsNeutralized(participant) Then
                            If Not pedBlip Is Nothing AndAlso pedBlip.Exists() Then
                                pedBlip.Delete()
                            End If
                        Else
                            activeCount += 1
                        End If
                    End If
                Next
                ' Once no fighter is active the callout closes itself; End clears calloutActive,
                ' so this loop does not run again.
                If activeCount = 0 Then
                    Game.DisplayNotification(i18n.GetText("brawl_end"))
                    [End]()
                    Exit While
                End If
            End While
        End Sub

        Private Function IsNeutralized(suspect As Ped) As Boolean
            ' Dead or cuffed suspects both count as handled; fleeing or fighting ones do not.
            If Not suspect.IsAlive Then Return True
            If suspect.IsCuffed Then Return True
            Return False
        End Function

        ''' <summary>
        ''' Requests the model and polls every 10 ms for about one second, then returns whether it
        ''' loaded, so the caller can skip a model that never arrived.
        ''' </summary>
        Private Function RequestModel(pedModel As Model) As Boolean
            NativeFunction.CallByName(Of Integer)("REQUEST_MODEL", pedModel.Hash)
            Dim start As DateTime = DateTime.Now
            While Not NativeFunction.CallByName(Of Boolean)("HAS_MODEL_LOADED", pedModel.Hash)
                GameFiber.Sleep(10)
                If (DateTime.Now - start).TotalMilliseconds > 1000 Then Exit While
            End While
            Return NativeFunction.CallByName(Of Boolean)("HAS_MODEL_LOADED", pedModel.Hash)
        End Function

        Private Function GetRandomPositionBetween(basePosition As Vector3, minDistance As Single, maxDistance As Single, playerHeading As Single) As Vector3
            ' Uses its own Random instance instead of the shared rnd field.
            Dim rnd As New Random()
            Dim minAngleOffset As Single = 45.0F
            Dim relativeAngle As Double
            Dim angle As Double
            Dim distance As Double
            Do
                angle = rnd.NextDouble() * Math.PI * 2
                ' Rejects directions within 45 degrees of the heading, wrapping past 360. The angle
                ' counts from east and the heading from north, so the heading is turned by 90
                ' first. Example: angle 80, heading 350 gives 80 - 80 = 0, so it is rejected.
                relativeAngle = Math.Abs((angle * 180 / Math.PI) - (playerHeading + 90) Mod 360)
                ' Folds the difference into 0 to 180 so directions on either side of the heading
                ' compare alike, e.g. 350 becomes 10.
                If relativeAngle > 180 Then relativeAngle = 360 - relativeAngle
                ' Distance is uniform between the bounds; with 500 and 2000 a draw of 0.5 gives
                ' 1250.
                distance = minDistance + rnd.NextDouble() * (maxDistance - minDistance)
            Loop While relativeAngle < minAngleOffset
            ' Converts the accepted polar angle and distance into an X/Y offset; height stays at
            ' the player's Z and is corrected later by the street lookup.
            Dim offsetX As Single = CSng(Math.Cos(angle) * distance)
            Dim offsetY As Single = CSng(Math.Sin(angle) * distance)
            Return New Vector3(basePosition.X + offsetX, basePosition.Y + offsetY, basePosition.Z)
        End Function

        Private Function GetSafePosition(candidate As Vector3) As Vector3
            Dim safePos As Vector3 = World.GetNextPositionOnStreet(candidate)
            If safePos = Vector3.Zero Then Return candidate
            Return safePos
        End Function

        Public Overrides Sub OnCalloutNotAccepted()
            ' Cleared first so a spawn or monitor fiber still running stops at its next check.
            calloutActive = False
            For Each participant As Ped In peds
                If Not participant Is Nothing AndAlso participant.Exists() Then participant.Dismiss()
            Next

            MyBase.OnCalloutNotAccepted()
        End Sub

        Public Overrides Sub [End]()
            ' Cleared before cleanup so the fibers stop creating fighters or blips while these
            ' lists are being cleared away.
            calloutActive = False
            For Each participant As Ped In peds
                ' Dismissed rather than deleted, so the game takes over fighters that still exist.
                If Not participant Is Nothing AndAlso participant.Exists() Then participant.Dismiss()
            Next
            If Not routeBlip Is Nothing AndAlso routeBlip.Exists() Then routeBlip.Delete()
            For Each pedBlip As Blip In npcBlips
                If Not pedBlip Is Nothing AndAlso pedBlip.Exists() Then pedBlip.Delete()
            Next

            MyBase.End()
        End Sub

    End Class

End Namespace
