Imports Rage

' DogRescue's plate check (H, the on-screen keyboard) and window (J), read through user32.
Public Class DogRescueTests
    Inherits HostTest

    ''' <summary>Accepts the callout, goes there and returns the car with the dog.</summary>
    Private Function Arrive(Optional inPatrolCar As Boolean = False) As Vehicle
        ' Easy difficulty is used here, unlike DogDiesWhenLeftAlone, which runs at Extremely Hard.
        Start("difficulty=1 – Easy")
        Offer("DogRescue", "accept")
        ' The patrol car is the only vehicle before arrival, so Single picks it, and the player
        ' enters it before driving to the scene.
        If inPatrolCar Then Run("enter " & World.GetAllVehicles().Single().Handle.ToString())
        Run("goto callout")
        Expect("[notify] ~y~Dog spotted in vehicle!~w~", 3)
        Run("wait 1.6")
        ' The dog's car is found as the one vehicle whose model is not "police".
        Return World.GetAllVehicles().Single(Function(v) v.Model.Name <> "police")
    End Function

    Private Function KeyboardsOpened() As Integer
        Return Lines().Count(Function(l) l.StartsWith("[keyboard] open"))
    End Function

    <Fact>
    Public Sub RightPlateBringsTheOwnerWhoOpensTheCar()
        Dim car = Arrive()
        Dim plate = car.LicensePlate
        Run("key H")
        Expect("[keyboard] open")
        ' The plate is typed with different casing, a dash and a space. For a plate "AB123CD" this
        ' sends "ab-123 cd", and the test still expects the plate to be confirmed.
        Run("keyboard " & plate.Substring(0, 2).ToLower() & "-" & plate.Substring(2, 3) & " " & plate.Substring(5).ToLower())
        Expect("Plate confirmed. Registered owner identified and being contacted.", 10)
        Expect("[notify] ~g~The owner opened the vehicle.", 10)
        ' The owner is taken to be the last ped in World.GetAllPeds.
        Dim owner = World.GetAllPeds().Last()
        Assert.InRange(owner.Position.DistanceTo(car.Position), 0, 4)
        Expect("[notify] ~g~Dog rescued!~w~", 5)
        Expect("[callout] DogRescue ended", 7)
    End Sub

    <Fact>
    Public Sub WrongPlateIsRefusedAndHWaitsForTheCooldown()
        Arrive()
        Run("key H")
        Expect("[keyboard] open")
        Run("keyboard XX000X")
        Dim hint = Expect("[notify] ~y~Check the plate again or rescue the dog by breaking the window.", 10)
        ' The line just before the hint must be the dispatch reply, and it must not confirm the
        ' plate.
        Dim answer = Lines()(Array.IndexOf(Lines(), hint) - 1)
        Assert.StartsWith("[notify] ~b~Dispatch:~w~", answer)
        Assert.DoesNotContain("Plate confirmed", answer)
        Run("key H")
        Expect("[notify] ~c~[H] Owner search not available yet~w~")
        ' A second H during the cooldown opens no keyboard; after three more seconds, H opens one
        ' again.
        Assert.Equal(1, KeyboardsOpened())
        Run("wait 3", "key H", "wait 0.5")
        Assert.Equal(2, KeyboardsOpened())
    End Sub

    <Fact>
    Public Sub CancelledPlateLetsHWorkAgainAtOnce()
        Arrive()
        Run("key H")
        Expect("[keyboard] open")
        ' "keyboard" with no text cancels the entry, and then H works again without any cooldown
        ' or officer message.
        Run("keyboard", "wait 1", "key H", "wait 0.5")
        Assert.Equal(2, KeyboardsOpened())
        ExpectNone("[notify] ~b~Officer:")
    End Sub

    <Fact>
    Public Sub JSmashesTheWindowAndRescuesTheDog()
        Dim car = Arrive()
        Run("key J")
        Expect("[notify] ~y~Moving to the driver door...")
        Expect("[notify] ~g~Window smashed.~w~ The dog can be rescued.", 4)
        ' J walks the player to the driver door, which must end 1 to 1.4 units from the car's
        ' position.
        Assert.InRange(Game.LocalPlayer.Character.Position.DistanceTo(car.Position), 1, 1.4)
        Expect("[notify] ~g~Dog rescued!~w~", 5)
        Expect("[callout] DogRescue ended", 7)
    End Sub

    <Fact>
    Public Sub KeysDoNothingInACarOrFromAfar()
        Arrive(inPatrolCar:=True)
        ' H and J are pressed first while seated in the patrol car, then again on foot after
        ' moving away from the scene. Neither case may open the keyboard or start the walk to the
        ' door.
        Run("key H", "key J", "leave", "goto 253 200 105", "key H", "key J", "wait 1")
        ExpectNone("[keyboard] open")
        ExpectNone("Moving to the driver door")
    End Sub
End Class
