Imports Rage

' Each callout from its offer to its own end message, as the host runs it.
Public Class CalloutTests
    Inherits HostTest

    ''' <summary>Vehicles other than the patrol car the player starts beside.</summary>
    Private Shared Function Spawned() As Vehicle()
        ' Relies on World.GetAllVehicles listing the starting patrol car first. Skipping one
        ' element leaves only the vehicles the callout created, so tests can count them or take
        ' the single one.
        Return World.GetAllVehicles().Skip(1).ToArray()
    End Function

    ''' <summary>A goto command to the point that far east of the vehicle.</summary>
    Private Shared Function GotoBeside(vehicle As Vehicle, distance As Single) As String
        Dim p = vehicle.Position
        ' InvariantCulture keeps a decimal point in the command on any machine culture. Only X
        ' moves: a car at (10.5, 20, 30) with distance 100 gives "goto 110.5 20 30".
        Return String.Format(Globalization.CultureInfo.InvariantCulture, "goto {0} {1} {2}", p.X + distance, p.Y, p.Z)
    End Function

    ''' <summary>
    ''' Cuffs the peds one after another by handle, in the order the sequence yields them.
    ''' </summary>
    Private Sub Arrest(peds As IEnumerable(Of Ped))
        For Each ped In peds
            Run("cuff " & ped.Handle.ToString())
        Next
    End Sub

    <Fact>
    Public Sub StreetRaceEndsWhenEveryDriverIsOut()
        Start()
        Offer("IllegalStreetRace", "accept")
        Run("wait 1", "list")
        Dim racers = Spawned()
        Assert.Equal(3, racers.Length)
        ' After the list command, every racer car's handle must appear after " on=" in some output
        ' line, so each of the three cars shows up in the listing.
        Assert.All(racers, Sub(v) Assert.Contains(Lines(), Function(l) l.Contains(" on=" & v.Handle.ToString())))
        Run("goto callout")
        Expect("[lspdfr] pursuit created", 2)
        Expect("backup requested: LocalUnit Pursuit")
        ' Each racer is taken through its car's Driver, so all three drivers get cuffed.
        Arrest(racers.Select(Function(v) v.Driver))
        Expect("[notify] The race has concluded. Good job, officer!", 2)
        Expect("[callout] IllegalStreetRace ended")
    End Sub

    <Fact>
    Public Sub ParkedCarDrivenAwayEndsWithTheTowedMessage()
        Start()
        OfferParking(mass:=False)
        Dim car = Spawned().Single()
        Expect("[subtitle] Drive to the illegally parked vehicle.")
        Run("goto callout")
        Expect("[subtitle] Call a tow truck")
        Run("enter " & car.Handle.ToString(), GotoBeside(car, 100))
        Expect("[subtitle] The vehicle has been towed away. Callout completed!")
        Expect("[callout] IllegalParking ended")
        Assert.False(car.Exists())
    End Sub

    <Fact>
    Public Sub ParkedCarCallEndsWhenThePlayerLeavesTheArea()
        Start()
        OfferParking(mass:=False)
        Run("goto callout")
        Expect("[subtitle] Call a tow truck")
        ' From the car's position, 1500 units east is far beyond the 100 units of the tow test.
        ' That move must end the call with the left-the-area message instead of the tow.
        Run(GotoBeside(Spawned().Single(), 1500))
        Expect("[subtitle] You have left the area. Callout ended.")
        Expect("[callout] IllegalParking ended")
    End Sub

    <Fact>
    Public Sub MassParkingEndsWhenTheCarsAreGone()
        Start()
        OfferParking(mass:=True)
        ' Deleting every spawned car, rather than towing it, is enough for the mass variant to
        ' complete.
        For Each car In Spawned()
            Run("delete " & car.Handle.ToString())
        Next
        Expect("[subtitle] All illegally parked vehicles have been removed. Callout completed.")
        Expect("[callout] IllegalParking ended")
    End Sub

    <Fact>
    Public Sub RecklessDriverFleesAndIsArrested()
        Start()
        Offer("RecklessDriving", "accept")
        Dim suspect = Others().Single()
        Assert.Same(Spawned().Single(), suspect.CurrentVehicle)
        Run("goto callout")
        Expect("[notify] The suspect is fleeing at high speed!", 2)
        Expect("backup requested: LocalUnit Pursuit")
        Arrest({suspect})
        Expect("[notify] Reckless driving callout concluded.", 2)
        Expect("[callout] RecklessDriving ended")
    End Sub

    <Fact>
    Public Sub BridgeThrowersReactAndAreArrested()
        Start()
        ' The offer text carries the scene's coordinates, and this test pins them.
        Assert.Contains("at (736.51, -174.02, 72.9)", Offer("BridgeAttack", "accept"))
        Dim throwers = Others()
        Assert.Equal(2, throwers.Length)
        Assert.All(throwers, Sub(p) Assert.Equal("weapon_snowball", p.Inventory.EquippedWeapon.Asset.Name))
        Run("goto callout", "wait 5", "list")
        ' After 5 seconds at the scene, exactly two listed peds must end in "task=hands up", one
        ' for each snowball thrower.
        Assert.Equal(2, Lines().Count(Function(l) l.EndsWith("task=hands up")))
        Arrest(throwers)
        Expect("[notify] Bridge incident concluded. Area secured and suspects dispersed.", 3)
        Expect("[callout] BridgeAttack ended")
    End Sub

    <Fact>
    Public Sub ActiveShooterIsArmedByDifficultyAndEndsWhenDown()
        Start("difficulty=5 – Hard")
        Offer("ActiveShooter", "accept")
        Run("goto callout", "wait 2")
        Dim shooter = Others().Single(Function(p) p.Inventory.EquippedWeapon IsNot Nothing)
        ' Weapon, health and armour are compared as one string array, so a failure shows all three
        ' values together.
        Assert.Equal({"PumpShotgun", "250", "75"}, {shooter.Inventory.EquippedWeapon.Asset.Name, shooter.Health.ToString(), shooter.Armor.ToString()})
        ' Every ped but the shooter counts, and there may be none or up to six.
        Assert.InRange(Others().Length - 1, 0, 6)
        Run("kill " & shooter.Handle.ToString())
        Expect("[notify] Active shooter neutralized. Callout concluded.", 2)
        Expect("[callout] ActiveShooter ended")
    End Sub

    <Fact>
    Public Sub TractorDriverArrestedEndsTheCallout()
        Start()
        Offer("TractorOnHighway", "accept")
        Dim driver = Others().Single()
        Assert.Contains(driver.CurrentVehicle.Model.Name, {"TRACTOR", "TRACTOR2", "BULLDOZER"})
        Run("list")
        Expect(" on=" & driver.Handle.ToString())
        Run("goto callout")
        Arrest({driver})
        Expect("[notify] Callout completed. The situation is under control.", 3)
        Expect("[callout] TractorOnHighway ended")
    End Sub

    <Fact>
    Public Sub ActiveShooterEndedBeforeArrivalSpawnsNobody()
        Start()
        Dim offered = Offer("ActiveShooter", "accept")
        ' The scene's position is cut from the offer text. For an offer ending "at (736.51,
        ' -174.02, 72.9)", the text after the last "(" minus the ")" and commas gives "goto 736.51
        ' -174.02 72.9". The callout is ended first, so arriving there must spawn no one and write
        ' no " route" line.
        Run("end", "goto " & offered.Substring(offered.LastIndexOf("(") + 1).TrimEnd(")"c).Replace(",", ""), "wait 2", "list")
        Expect("[callout] ActiveShooter ended")
        Assert.Empty(Others())
        ExpectNone(" route")
    End Sub

    <Fact>
    Public Sub TractorDrivesToItsFirstWaypointAndEndsWhenRemoved()
        Start()
        Offer("TractorOnHighway", "accept")
        Run("wait 0.5")
        Dim tractor = Spawned().Single()
        ' The callout may start the tractor at any of these three points, and after half a second
        ' it must lie within one unit of one of them.
        Dim firstWaypoints = {New Vector3(-727.2488F, -536.4643F, 25.12255F), New Vector3(-426.0375F, -1333.711F, 21.71773F), New Vector3(506.9913F, -390.474F, 36.48437F)}
        Assert.Contains(firstWaypoints, Function(w) w.DistanceTo(tractor.Position) < 1)
        Run("delete " & tractor.Handle.ToString())
        Expect("[notify] Callout completed. The situation is under control.", 3)
        Expect("[callout] TractorOnHighway ended")
    End Sub

    <Fact>
    Public Sub PeacefulDemoWalksTheRouteToItsEnd()
        Start("difficulty=1 – Easy")
        Offer("Demo", "accept")
        Run("wait 1")
        ' One second after accepting, before the player arrives, no ped other than the player may
        ' exist yet.
        Assert.Empty(Others())
        Run("goto callout")
        Expect("[notify] ~y~25 demonstrators~w~ have assembled.", 5)
        Expect("[log] [Demo] 4 Cops gespawnt.")
        Run("wait 1")
        ' Besides the patrol car, exactly two "police3" vehicles must have been spawned with the
        ' four cops.
        Assert.Equal(2, Spawned().Count(Function(v) v.Model.Name = "police3"))
        ' The peaceful ending gets the longest wait here, since the demonstrators must finish
        ' their route.
        Expect("[notify] ~g~Mission complete.~w~ Demo proceeded peacefully.", 20)
        Expect("[callout] Demo ended")
    End Sub

    <Fact>
    Public Sub DemoEndedBeforeItsParticipantsSpawnLeavesNobody()
        Start("difficulty=1 – Easy")
        Offer("Demo", "accept")
        ' "end" comes 0.8 seconds after arrival, and the three-second wait gives any late spawn
        ' time to appear before the empty check.
        Run("goto callout", "wait 0.8", "end", "wait 3")
        Expect("[callout] Demo ended")
        Assert.Empty(Others())
    End Sub

    <Fact>
    Public Sub HardDemoEscalates()
        Start("difficulty=7 – Extremely Hard")
        Offer("Demo", "accept")
        Run("goto callout")
        ' At the hardest difficulty, the aggressive-turn warning must appear without the player
        ' doing anything.
        Expect("[notify] ~r~Warning!~w~ Part of the demo is turning aggressive – intervene!", 20)
        Run("end")
        Expect("[callout] Demo ended")
    End Sub

    <Fact>
    Public Sub DogDiesWhenLeftAlone()
        Start("difficulty=7 – Extremely Hard")
        Assert.Contains("at (253.14, 162.93, 104.7)", Offer("DogRescue", "accept"))
        Run("goto callout")
        Expect("[notify] ~y~Dog spotted in vehicle!~w~", 3)
        Dim car = Spawned().Single()
        ' The dog's car must stand within 50 units of the player after "goto callout".
        Assert.True(car.Position.DistanceTo(Game.LocalPlayer.Character.Position) < 50)
        Assert.Contains(Others(), Function(p) p.CurrentVehicle Is car)
        ' Others minus one must lie between 2 and 4, and the car's occupant is among the peds
        ' counted.
        Assert.InRange(Others().Length - 1, 2, 4)
        ' Nothing is done at the scene, so the only path left is the dog dying, which gets the
        ' longest wait in this class.
        Expect("[notify] ~r~The dog didn't make it.~w~", 100)
        Expect("[callout] DogRescue ended", 6)
    End Sub

    <Fact>
    Public Sub DeclineLeavesNothingBehind()
        Start()
        ' Every callout name is offered and declined in turn, each followed by a visit to the
        ' callout point and a short wait.
        For Each name In {"IllegalStreetRace", "IllegalParking", "RecklessDriving", "BridgeAttack", "Brawl", "ActiveShooter", "TractorOnHighway", "DogRescue", "Demo"}
            Offer(name, "decline")
            Run("goto callout", "wait 1.2")
        Next
        Run("list")
        ' After nine declines the listing must still hold exactly two "[list]" lines, so no
        ' declined callout left anything behind.
        Assert.Equal(2, Lines().Count(Function(l) l.StartsWith("[list]")))
    End Sub

    <Fact>
    Public Sub DifficultyThatIsNoNumberKeepsCalloutsFromBeingOffered()
        ' "hard" has no leading number, and with it each of these five callouts must report that
        ' it is not offered.
        Start("difficulty=hard")
        Run("duty on")
        For Each name In {"IllegalParking", "RecklessDriving", "BridgeAttack", "TractorOnHighway", "Demo"}
            Run("callout " & name)
            Expect("[callout] " & name & " is not offered")
        Next
    End Sub
End Class
