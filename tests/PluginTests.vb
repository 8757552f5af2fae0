Imports Rage

' Loading, duty, one callout to its end, quitting; and the rules of settings, hotkeys and texts.
Public Class PluginTests
    Inherits HostTest

    <Fact>
    Public Sub FreshGameFolderGetsDefaultSettingsAndLanguage()
        Start()
        ' A fresh folder gets these three defaults in this order.
        Assert.Equal({"language=en", "difficulty=4 – Demanding", "menu_hotkey=F7"}, File.ReadAllLines(Main.SettingsFile))
        Dim english = File.ReadAllLines(Path.Combine(Main.LanguageFolder, "en.txt"))
        Assert.Equal("callout_start=A new callout has been assigned to you.", english.First())
        Assert.Contains("brawl_end=Brawl callout concluded.", english)
        Expect("successfully initialized! GarmeMexs: Plugin has been initialized.")
    End Sub

    <Fact>
    Public Sub LanguageFileKeepsItsValuesAndGetsMissingKeys()
        Directory.CreateDirectory(Main.LanguageFolder)
        ' The existing custom value stays first and is not repeated; missing keys are added after
        ' it.
        File.WriteAllLines(Path.Combine(Main.LanguageFolder, "en.txt"), {"notify_plugin_initialized=Eigener Text"})
        Start()
        Dim english = File.ReadAllLines(Path.Combine(Main.LanguageFolder, "en.txt"))
        Assert.Equal("notify_plugin_initialized=Eigener Text", english.First())
        Assert.Single(english, Function(l) l.StartsWith("notify_plugin_initialized="))
        Assert.Contains("brawl_end=Brawl callout concluded.", english)
        Expect("successfully initialized! Eigener Text")
    End Sub

    <Fact>
    Public Sub DutyRegistersEveryCallout()
        Start()
        ' Before duty nothing is registered, so the host rejects the callout.
        Run("callout Brawl")
        Expect("[host] unknown callout: Brawl")
        Run("duty on")
        Expect("[notify] GarmeMexs loaded – press F7 to open the menu. F7")
        For Each name In {"IllegalStreetRace", "IllegalParking", "RecklessDriving", "BridgeAttack", "Brawl", "ActiveShooter", "TractorOnHighway", "DogRescue", "Demo"}
            ' Declining ends each offer; each of the nine names is registered exactly once.
            Run("callout " & name, "decline")
            Assert.Single(Lines(), Function(l) l.Contains("callout registered: " & name))
        Next
        ' The only unknown callout is the one tried before duty.
        Assert.Equal(1, Lines().Count(Function(l) l.Contains("unknown callout")))
        Run("duty off")
        Expect("Player is off-duty. Callouts are not registered.")
    End Sub

    <Fact>
    Public Sub BrawlEndsWhenEveryFighterIsCuffedOrDead()
        Start()
        Offer("Brawl", "accept")
        ' The wait lets the fighters spawn once the player arrives; list prints each ped with its
        ' task.
        Run("goto callout", "wait 3.5", "list")
        Dim fighters = Others()
        Assert.Equal(3, fighters.Length)
        Assert.Equal(3, Lines().Count(Function(l) l.Contains(" task=fight ")))
        ' Every fighter is kept persistent while the callout runs.
        Assert.Equal(3, World.GetAllPeds().Count(Function(p) Not p.IsPlayer AndAlso p.IsPersistent))
        Run("cuff " & fighters(0).Handle.ToString(), "kill " & fighters(1).Handle.ToString())
        ' One fighter is cuffed and one dead, but the third still fights, so the callout must not
        ' end.
        Run("wait 1.5")
        ExpectNone("Brawl callout concluded.")
        Run("kill " & fighters(2).Handle.ToString())
        Expect("[notify] Brawl callout concluded.", 3)
        Expect("[callout] Brawl ended")
    End Sub

    <Fact>
    Public Sub DeclinedBrawlSpawnsNothing()
        Start()
        Offer("Brawl", "decline")
        ' A declined offer spawns no peds, even with the player at the spot.
        Run("goto callout", "wait 2")
        Assert.Empty(Others())
    End Sub

    <Fact>
    Public Sub QuitRunsFinally()
        Start()
        ' quit makes Execute return False, yet the unload cleanup still runs.
        Assert.False(Host.Execute("quit"))
        Expect("GarmeMexs has been unloaded and cleaned up.")
    End Sub

    <Fact>
    Public Sub ParseHotkeyMapsGermanNamesAndSkipsUnknownParts()
        Start()
        Assert.Equal({Keys.ControlKey, Keys.F7}, Main.ParseHotkey("Strg+F7"))
        ' Spaces around '+' are ignored, Umschalt maps to ShiftKey and Alt to Menu, and the
        ' unknown "Nix" is dropped.
        Assert.Equal({Keys.ShiftKey, Keys.Menu, Keys.F8}, Main.ParseHotkey("Umschalt + Alt + F8 + Nix"))
    End Sub

    <Fact>
    Public Sub LoadSettingTakesTheFirstExactKey()
        ' "difficulty = 7" does not match the exact key, so "3" is the first match; an empty value
        ' wins over the default, which is used only when the key is absent.
        Start("difficulty = 7", "difficulty=3", "difficulty=5", "language=")
        Assert.Equal("3", Main.LoadSetting("difficulty", "2"))
        Assert.Equal("", Main.LoadSetting("language", "en"))
        Assert.Equal("F7", Main.LoadSetting("menu_hotkey", "F7"))
    End Sub

    <Fact>
    Public Sub GetTextFormatsAndFallsBack()
        Directory.CreateDirectory(Main.LanguageFolder)
        File.WriteAllLines(Path.Combine(Main.LanguageFolder, "xx.txt"), {"broken=Hello {1}"})
        ' "xx" has only a broken entry: missing keys fall back to English, unknown keys come back
        ' bracketed, and a bad placeholder returns the raw text.
        Dim texts As New i18nManager("xx")
        Assert.Equal("Difficulty changed to: 5", texts.GetText("notify_difficulty_changed", 5))
        Assert.Equal("[no_such_key]", texts.GetText("no_such_key"))
        Assert.Equal("Hello {1}", texts.GetText("broken", "a"))
    End Sub
End Class
