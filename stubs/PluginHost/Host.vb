' The console host: plays the game's and LSPDFR's part. It loads the plug-in, calls Initialize,
' and reads one command a line from standard input (see README.md); `quit` calls Finally.
Imports System.Reflection
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms
Imports LSPD_First_Response.[Mod].API
Imports LSPD_First_Response.[Mod].Callouts
Imports Rage
Imports Rage.Native

''' <summary>
''' Callouts are offered here only when the callout command names one, and CalloutProbability and
''' Functions.PlayerAvailable are never read, whereas LSPDFR picks callouts on its own, at random
''' and weighted by probability, while the player is available for calls.
''' </summary>
Public Module Host
    Private plugin As Plugin
    Private callout As Callout
    Private offered As Boolean

    ''' <summary>The user32 stand-in (user32.c) sees the same key presses as Game.IsKeyDown.</summary>
    <DllImport("user32.dll")>
    Private Sub StandInSetKeyState(virtualKey As Integer, down As Integer)
    End Sub

    Public Sub Main(args As String())
        Load(Assembly.LoadFrom(args(0)))
        Do
        Loop While Execute(If(Console.ReadLine(), "quit"))
    End Sub

    ''' <summary>Lays out a new world and starts the plug-in in the assembly.</summary>
    Public Sub Load(pluginAssembly As Assembly)
        World.Reset()
        Dim pluginType = pluginAssembly.GetTypes().First(Function(t) GetType(Plugin).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
        Game.Print("host", "loading " & pluginType.FullName)
        plugin = DirectCast(Activator.CreateInstance(pluginType), Plugin)
        Locked(AddressOf plugin.Initialize)
    End Sub

    ''' <summary>Calls Finally, then stops every fiber and forgets the plug-in, as on unload.</summary>
    Public Sub Unload()
        Locked(AddressOf plugin.Finally)
        Dim fibers As Thread()
        SyncLock GameFiber.Threads
            fibers = GameFiber.Threads.ToArray()
        End SyncLock
        For Each fiber In fibers
            fiber.Abort()
        Next
        For Each fiber In fibers
            fiber.Join(2000)
        Next
        Functions.Reset()
        callout = Nothing
        offered = False
    End Sub

    Private Sub Locked(action As Action)
        Monitor.Enter(GameFiber.Sync)
        Try
            action()
        Catch ex As Exception
            Game.Print("error", ex.ToString())
        Finally
            GameFiber.ReleaseAll()
        End Try
    End Sub

    ''' <summary>Runs one command; False after quit.</summary>
    Public Function Execute(line As String) As Boolean
        Dim words = line.Trim().Split({" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
        If words.Length = 0 Then Return True
        Dim command = words(0).ToLowerInvariant()
        Dim argument = If(words.Length > 1, words(1).Trim(), "")
        Select Case command
            Case "quit"
                Unload()
                Game.Print("host", "bye")
                Return False
            Case "key"
                PressKeys(argument)
            Case "wait"
                Thread.Sleep(CInt(Double.Parse(argument, Globalization.CultureInfo.InvariantCulture) * 1000))
            Case Else
                Locked(Sub() WorldCommand(command, argument))
        End Select
        Return True
    End Function

    Private Sub PressKeys(argument As String)
        Dim keysDown = argument.Split("+"c).Select(Function(k) CType([Enum].Parse(GetType(Keys), k.Trim(), True), Keys)).ToList()
        SetKeys(keysDown, True)
        Thread.Sleep(200)
        SetKeys(keysDown, False)
        Thread.Sleep(50)
    End Sub

    Private Sub SetKeys(keysDown As List(Of Keys), down As Boolean)
        SyncLock Game.HeldKeys
            For Each key In keysDown
                If down Then Game.HeldKeys.Add(key) Else Game.HeldKeys.Remove(key)
                If (key And Keys.KeyCode) = key Then StandInSetKeyState(key, If(down, 1, 0))
            Next
        End SyncLock
    End Sub

    Private Function Find(Of T As Class)(argument As String) As T
        Dim found = TryCast(World.FromHandle(UInteger.Parse(argument)), T)
        If found Is Nothing Then Game.Print("host", "no such " & GetType(T).Name.ToLowerInvariant() & ": " & argument)
        Return found
    End Function

    Private Sub WorldCommand(command As String, argument As String)
        Dim player = Game.LocalPlayer.Character
        Select Case command
            Case "duty"
                Functions.SetDuty(argument = "on")
            Case "callout"
                StartCallout(argument)
            Case "accept", "decline"
                If callout Is Nothing OrElse Not offered Then
                    Game.Print("host", "no callout is offered")
                    Return
                End If
                offered = False
                If command = "decline" Then
                    callout.OnCalloutNotAccepted()
                    Game.Print("callout", "declined")
                    callout = Nothing
                ElseIf callout.OnCalloutAccepted() Then
                    Game.Print("callout", "accepted")
                    callout.Running = True
                    Dim running = callout
                    GameFiber.StartNew(Sub() ProcessCallout(running), "callout")
                Else
                    Game.Print("callout", "the callout did not accept")
                    callout = Nothing
                End If
            Case "end"
                If callout IsNot Nothing AndAlso callout.Running Then callout.End()
            Case "goto"
                Dim target = If(argument = "callout" AndAlso callout IsNot Nothing, callout.CalloutPosition, ParsePoint(argument))
                If player.CurrentVehicle IsNot Nothing Then player.CurrentVehicle.Position = target Else player.Position = target
                Game.Print("host", "player at " & player.Position.ToString())
            Case "enter"
                Dim vehicle = Find(Of Vehicle)(argument)
                If vehicle IsNot Nothing Then player.WarpIntoVehicle(vehicle, -1)
            Case "leave"
                player.LeaveVehicle()
            Case "keyboard"
                If Not NativeFunction.AnswerKeyboard(If(argument = "", Nothing, argument)) Then Game.Print("host", "no keyboard is open")
            Case "cuff", "kill"
                Dim ped = Find(Of Ped)(argument)
                If ped Is Nothing Then Return
                If command = "cuff" Then ped.Cuffed = True Else ped.Kill()
            Case "delete"
                Dim found = World.FromHandle(UInteger.Parse(argument))
                If TypeOf found Is Entity Then DirectCast(found, Entity).Delete()
                If TypeOf found Is Blip Then DirectCast(found, Blip).Delete()
            Case "list"
                For Each o In World.All()
                    Describe(o)
                Next
            Case Else
                Game.Print("host", "unknown command: " & command)
        End Select
    End Sub

    Private Function ParsePoint(text As String) As Vector3
        Dim n = text.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(s) Single.Parse(s, Globalization.CultureInfo.InvariantCulture)).ToArray()
        Return New Vector3(n(0), n(1), n(2))
    End Function

    Private Sub StartCallout(name As String)
        If callout IsNot Nothing Then
            Game.Print("host", "a callout is already " & If(offered, "offered", "running"))
            Return
        End If
        If Not Functions.Registered.ContainsKey(name) Then
            Game.Print("host", "unknown callout: " & name)
            Return
        End If
        Dim candidate = DirectCast(Activator.CreateInstance(Functions.Registered(name)), Callout)
        If Not candidate.OnBeforeCalloutDisplayed() Then
            Game.Print("callout", name & " is not offered")
            Return
        End If
        callout = candidate
        offered = True
        Game.Print("callout", "offered: " & candidate.CalloutMessage & " | " & candidate.CalloutAdvisory & " | at " & candidate.CalloutPosition.ToString())
    End Sub

    Private Sub ProcessCallout(running As Callout)
        Try
            While running.Running
                running.Process()
                GameFiber.Yield()
            End While
        Catch ex As Exception When Not TypeOf ex Is ThreadAbortException
            Game.Print("error", "callout dropped: " & ex.ToString())
            running.Running = False
        End Try
        If callout Is running Then callout = Nothing
    End Sub

    Private Sub Describe(o As Object)
        Dim ped = TryCast(o, Ped)
        Dim vehicle = TryCast(o, Vehicle)
        Dim blip = TryCast(o, Blip)
        If ped IsNot Nothing AndAlso ped.Exists() Then
            Dim weapon = ped.Inventory.EquippedWeapon
            Game.Print("list", "ped " & ped.Handle.ToString() & " " & ped.Model.Name & " at " & ped.Position.ToString() &
                If(ped.IsPlayer, " player", "") & If(ped.IsCuffed, " cuffed", "") & If(ped.IsDead, " dead", " alive") &
                " health=" & ped.Health & " armor=" & ped.Armor & If(weapon Is Nothing, "", " weapon=" & weapon.Asset.Name) &
                If(ped.CurrentVehicle Is Nothing, "", " in=" & ped.CurrentVehicle.Handle.ToString()) & " task=" & ped.TaskName)
        ElseIf vehicle IsNot Nothing AndAlso vehicle.Exists() Then
            Dim driver = vehicle.Driver
            Game.Print("list", "vehicle " & vehicle.Handle.ToString() & " " & vehicle.Model.Name & " at " & vehicle.Position.ToString() &
                " plate=" & vehicle.LicensePlate & " driver=" & If(driver Is Nothing, "none", driver.Handle.ToString()) &
                If(vehicle.TowTruck Is Nothing, "", " towed-by=" & vehicle.TowTruck.Handle.ToString()))
        ElseIf blip IsNot Nothing AndAlso blip.Exists() AndAlso Not blip.Hidden Then
            Game.Print("list", "blip " & blip.Handle.ToString() & " at " & blip.Position.ToString() &
                If(blip.Entity Is Nothing, "", " on=" & blip.Entity.Handle.ToString()) & If(blip.IsRouteEnabled, " route", ""))
        End If
    End Sub
End Module
