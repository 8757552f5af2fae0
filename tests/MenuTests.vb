Imports Rage

' The menu, its settings and the tow truck service, driven by the keys the host holds down.
Public Class MenuTests
    Inherits HostTest

    ''' <summary>
    ''' German language file; writing it before Start makes "de" a second language the settings can
    ''' switch to, with only two of its texts translated.
    ''' </summary>
    Private Shared ReadOnly LanguageFile As String = Path.Combine(Main.LanguageFolder, "de.txt")

    ''' <summary>
    ''' F7 opens the main menu on its first item, so one Down reaches Settings and Enter opens it;
    ''' Expect waits because the menu prints asynchronously.
    ''' </summary>
    Private Sub OpenSettings()
        Run("key F7", "key Down", "key Enter")
        Expect("[menu] GarmeMexs - Settings")
    End Sub

    ''' <summary>
    ''' The first Enter opens Tow Truck Services and the second picks its first entry.
    ''' </summary>
    Private Sub TowNearestVehicle()
        Run("key F7", "key Enter", "key Enter")
        Expect("[menu] > Tow Nearest Vehicle")
    End Sub

    <Fact>
    Public Sub HotkeyOpensAndClosesTheMainMenu()
        Start()
        Run("key F7")
        Expect("[menu] GarmeMexs - Main Menu")
        Expect("[menu] > Tow Truck Services")
        Expect("[menu]   Settings")
        Run("key F7")
        Expect("[menu] closed Main Menu")
    End Sub

    <Fact>
    Public Sub ConfiguredHotkeyNeedsAllItsKeys()
        ' Strg is read as ControlKey, so F7 alone must not open the menu; the short wait gives a
        ' wrong opening time to print before ExpectNone looks.
        Start("menu_hotkey=Strg+F7")
        Run("key F7", "wait 0.2")
        ExpectNone("[menu]")
        Run("key ControlKey+F7")
        Expect("[menu] GarmeMexs - Main Menu")
    End Sub

    <Fact>
    Public Sub LanguageChangeIsSavedShownAndPreselected()
        Directory.CreateDirectory(Main.LanguageFolder)
        File.WriteAllLines(LanguageFile, {"menu_settings=Einstellungen", "notify_language_changed=Sprache geändert: {0}"})
        ' The en dash in the difficulty value and the line order must both survive the rewrite at
        ' 165, where only the language line changes.
        Start("language=en", "difficulty=4 – Demanding", "menu_hotkey=F7")
        OpenSettings()
        Expect("[menu] > Language: < en >")
        Run("key Right")
        Expect("[notify] Sprache geändert: de")
        ' The header already uses the German menu_settings text right after the switch.
        Expect("[menu] Einstellungen - Settings")
        Assert.Equal({"language=de", "difficulty=4 – Demanding", "menu_hotkey=F7"}, File.ReadAllLines(Main.SettingsFile))
        ' Reloading from disk shows that the saved language, not the default, is preselected.
        Host.Unload()
        Start()
        OpenSettings()
        Expect("[menu] > Language: < de >")
    End Sub

    <Fact>
    Public Sub DifficultyChangeIsSavedAndReadByCallouts()
        Start()
        OpenSettings()
        ' Down moves from Language to Difficulty, and Right raises the default 4 to 5; the file is
        ' already updated before Settings is saved.
        Run("key Down", "key Right")
        Expect("[notify] Difficulty changed to: 5 – Hard")
        Assert.Contains("difficulty=5 – Hard", File.ReadAllLines(Main.SettingsFile))
        Run("key Down", "key Enter")
        Expect("[notify] Settings saved.")
        ' The Brawl offer shows the stored difficulty.
        Run("duty on", "callout Brawl")
        Expect("| Difficulty 5 |")
    End Sub

    <Fact>
    Public Sub SavingASettingDropsLinesWithoutEqualsAndKeepsTheRest()
        ' The comment line has no '=' and is dropped, while the URL line is kept whole although
        ' its query holds another '='.
        Start("# my settings", "language=en", "update_server=http://127.0.0.1:1/?a=b")
        OpenSettings()
        Run("key Down", "key Right")
        Expect("[notify] Difficulty changed to: 3 – Medium")
        ' The missing difficulty key is appended last; without it one Right step ends at 3 rather
        ' than 5.
        Assert.Equal({"language=en", "update_server=http://127.0.0.1:1/?a=b", "difficulty=3 – Medium"}, File.ReadAllLines(Main.SettingsFile))
    End Sub

    <Fact>
    Public Sub LanguageListWithoutLanguageFolderOffersEnglishOnly()
        Start()
        Directory.Delete(Main.LanguageFolder, True)
        Dim menu As New CalloutMenu()
        ' ProcessMenus must run on its own fiber to handle keys; Show opens the menu without the
        ' hotkey.
        GameFiber.StartNew(AddressOf menu.ProcessMenus)
        menu.Show()
        Run("key Down", "key Enter", "key Right")
        Expect("[menu] > Language: < en >")
        ' Expect could match a line printed before Right took effect, so the last selection line
        ' checks the final state.
        Assert.EndsWith(": < en >", Lines().Last(Function(l) l.StartsWith("[menu] > ")))
    End Sub

    <Fact>
    Public Sub TowTruckCouplesTheNearestVehicleAndDrivesOff()
        Start()
        ' The host starts with exactly one vehicle; the player stands two units from it, so it is
        ' the nearest.
        Dim car = World.GetAllVehicles().Single()
        car.Position = New Vector3(-350, -120, 38)
        Run("goto -352 -120 38")
        TowNearestVehicle()
        Expect("LS Customs – BURTON priorisiert!", 2)
        Dim truck = World.GetAllVehicles().Single(Function(v) v.Model.Name = "towtruck")
        Assert.Equal("s_m_y_dockwork_01", truck.Driver.Model.Name)
        Expect("TowTruck now drives to the towing yard via an optimized route!", 20)
        ' Once coupled, the car stays within 1 to 10 units of the truck and is more than 300 units
        ' from where it was parked.
        Assert.InRange(car.Position.DistanceTo(truck.Position), 1, 10)
        Assert.True(car.Position.DistanceTo(New Vector3(-350, -120, 38)) > 300)
        Expect("[notify] Vehicle coupled.")
        Expect("heads for the tow yard on an optimized route.", 10)
        Run("wait 0.3")
        ' After the short wait, car, truck and driver are no longer persistent, so the game may
        ' remove them.
        Assert.All({car, truck, truck.Driver}, Sub(e) Assert.False(e.IsPersistent))
    End Sub

    <Fact>
    Public Sub TowTruckLeavesThePlayersOwnCar()
        Start()
        ' Entering and leaving marks the only car as the player's own, which the service skips.
        Run("enter " & World.GetAllVehicles().Single().Handle.ToString(), "leave")
        TowNearestVehicle()
        Expect("[notify] No vehicle found that can be towed away.")
    End Sub

    <Fact>
    Public Sub TowingTheIllegallyParkedCarEndsTheCall()
        Start()
        ' The single-car scenario is wanted; towing its car must end the callout within 25
        ' seconds.
        OfferParking(mass:=False)
        Run("goto callout")
        Expect("[subtitle] Call a tow truck")
        TowNearestVehicle()
        Expect("[subtitle] The vehicle has been towed away. Callout completed!", 25)
    End Sub
End Class
