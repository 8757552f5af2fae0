' Hooks the plugin into the police mod. On load it prepares the settings and language files, reads
' the menu hotkey, and starts two game fibers: one runs the callout menu and the other polls the
' hotkey to toggle it. Settings come from a flat key=value file, which LoadSetting reads afresh on
' every call. When the player goes on duty, it asks a remote server for the latest version and
' registers the callouts; going off duty only logs.
Imports LSPD_First_Response
Imports LSPD_First_Response.Mod.API
Imports Rage
Imports System.Reflection
Imports System.Net.Http
Imports System.IO
Imports System.Windows.Forms

Public Class Main
    Inherits Plugin

    Public Shared ReadOnly PVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()
    ''' <summary>
    ''' A relative path, resolved against the game process's working directory.
    ''' </summary>
    Public Shared ReadOnly BaseFolder As String = Path.Combine("Plugins", "LSPDFR", "GarmeMexs")
    Public Shared ReadOnly LanguageFolder As String = Path.Combine(BaseFolder, "Languages")
    Public Shared ReadOnly SettingsFile As String = Path.Combine(BaseFolder, "settings.ini")
    ''' <summary>
    ''' Set once in Initialize and readable anywhere as Main.Language.
    ''' </summary>
    Public Shared Language As i18nManager
    Private calloutMenu As CalloutMenu
    ''' <summary>
    ''' Parsed once at initialization, so editing menu_hotkey in the settings file takes effect only
    ''' after the plugin is reloaded.
    ''' </summary>
    Private Shared menuHotkeys As Keys()

    ''' <summary>
    ''' Returns the version string the server reports, or the sentinel "Error", which the caller
    ''' checks for. It blocks the caller until the request finishes.
    ''' </summary>
    Private Shared Function GetLatestVersion(program As String) As String
        ' Sets TLS 1.2 for the whole process, not just for this client.
        System.Net.ServicePointManager.SecurityProtocol = System.Net.SecurityProtocolType.Tls12
        ' The server base comes from the optional update_server setting, which EnsureDirectories
        ' does not write into the default settings file.
        Dim url As String = $"{LoadSetting("update_server", "https://api.updates.example")}/getLatestVersion.php?program={program}"
        Dim latestVersion As String = "Error"
        Using client As New HttpClient()
            Try
                Dim responseTask = client.GetAsync(url)
                ' Wait wraps request failures in an AggregateException, which the first Catch
                ' below turns into "Error".
                responseTask.Wait()
                Dim response = responseTask.Result
                If response.IsSuccessStatusCode Then
                    Dim contentTask = response.Content.ReadAsStringAsync()
                    contentTask.Wait()
                    ' Pulls the first quoted latest_version value out of the JSON text without a
                    ' parser. A body containing "latest_version": "1.2.3" yields 1.2.3.
                    Dim match = System.Text.RegularExpressions.Regex.Match(contentTask.Result, """latest_version""\s*:\s*""(.*?)""")
                    If match.Success Then
                        latestVersion = match.Groups(1).Value
                    Else
                        latestVersion = "Error"
                    End If
                End If
            Catch ex As AggregateException
                latestVersion = "Error"
            Catch ex As Exception
            End Try
        End Using
        Return latestVersion
    End Function

    ''' <summary>
    ''' Order matters here. The folders and the settings file must exist before settings are read
    ''' and before i18nManager writes its language file into LanguageFolder.
    ''' </summary>
    Public Overrides Sub Initialize()
        Game.LogTrivial("[GarmeMexs - Main] Plugin is initializing...")
        EnsureDirectories()
        Dim langCode As String = LoadSetting("language", "en")
        Language = New i18nManager(langCode)
        ' A value that cannot be parsed gives an empty array, which IsHotkeyPressed treats as
        ' never pressed.
        menuHotkeys = ParseHotkey(LoadSetting("menu_hotkey", "F7"))
        AddHandler Functions.OnOnDutyStateChanged, AddressOf OnDutyStateChanged
        calloutMenu = New CalloutMenu()
        GameFiber.StartNew(Sub()
                               calloutMenu.ProcessMenus()
                           End Sub)
        ' Polls every 10 ms. After a toggle it waits for release, so holding the keys toggles the
        ' menu once instead of on every cycle.
        GameFiber.StartNew(Sub()
                               While True
                                   If IsHotkeyPressed(menuHotkeys) Then
                                       calloutMenu.Toggle()
                                       While IsHotkeyPressed(menuHotkeys)
                                           GameFiber.Sleep(10)
                                       End While
                                   End If
                                   GameFiber.Sleep(10)
                               End While
                           End Sub)
        ' Language is already assigned at this point, so GetText can be called.
        Game.LogTrivial("[GarmeMexs - Main] successfully initialized! " & Language.GetText("notify_plugin_initialized"))
    End Sub

    Private Shared Sub OnDutyStateChanged(OnDuty As Boolean)
        Game.LogTrivial("[GarmeMexs - Main] OnDutyStateChanged: " & OnDuty)
        ' Raw setting text, shown to the player as written, such as "Strg+F7".
        Dim KeyBind As String = LoadSetting("menu_hotkey", "F7")

        If OnDuty Then
            Try
                Dim latestVersion As String = GetLatestVersion("GarmeMexs")
                ' Any text difference from PVersion triggers the notice. An "Error" result skips
                ' it, so a failed check stays silent.
                If latestVersion <> "Error" AndAlso PVersion <> latestVersion Then
                    Game.DisplayNotification("commonmenu", "mp_alerttriangle", "GarmeMexs", "Update available", $"New version: {latestVersion}")
                    Game.LogTrivial($"[GarmeMexs - Main] Update available: {latestVersion}")
                End If
            Catch ex As Exception
                Game.LogTrivial($"[GarmeMexs - Main] Fehler beim Abrufen der Version: {ex.Message}")
            End Try
            ' Shown on every switch to on duty, after the version check has returned.
            Game.DisplayNotification(Language.GetText("notify_loaded_menu") & " " & KeyBind)
            Try
                ' Runs on each on-duty transition, not once per session.
                RegisterCallouts()
            Catch ex As Exception
                Game.LogTrivial("[GarmeMexs - Main] Error registering callouts: " & ex.Message)
            End Try
        Else
            Game.LogTrivial("[GarmeMexs - Main] Player is off-duty. Callouts are not registered.")
        End If
    End Sub
    ''' <summary>
    ''' One Try surrounds all nine registrations, so an exception on one skips the registrations
    ''' listed after it.
    ''' </summary>
    Private Shared Sub RegisterCallouts()
        Try
            Functions.RegisterCallout(GetType(Callouts.Traffic.IllegalStreetRace))
            Functions.RegisterCallout(GetType(Callouts.Traffic.IllegalParking))
            Functions.RegisterCallout(GetType(Callouts.Traffic.RecklessDriving))
            Functions.RegisterCallout(GetType(Callouts.Traffic.BridgeAttack))
            Functions.RegisterCallout(GetType(Callouts.Disturbance.Brawl))
            Functions.RegisterCallout(GetType(Callouts.Terror.ActiveShooter))
            Functions.RegisterCallout(GetType(Callouts.Traffic.TractorOnHighway))
            Functions.RegisterCallout(GetType(Callouts.Traffic.DogRescue))
            Functions.RegisterCallout(GetType(Callouts.Disturbance.Demo))
            Game.LogTrivial("[GarmeMexs - Main] callouts registered successfully.")
        Catch ex As Exception
            Game.LogTrivial("[GarmeMexs - Main] Error registering callouts: " & ex.Message)
        End Try
    End Sub

    Public Overrides Sub [Finally]()
        Game.LogTrivial("GarmeMexs has been unloaded and cleaned up.")
    End Sub

    ''' <summary>
    ''' CreateDirectory also creates missing parent folders. The settings file gets defaults only
    ''' when it is absent; an existing file is never merged with new keys.
    ''' </summary>
    Private Shared Sub EnsureDirectories()
        If Not Directory.Exists(BaseFolder) Then
            Directory.CreateDirectory(BaseFolder)
        End If
        If Not Directory.Exists(LanguageFolder) Then
            Directory.CreateDirectory(LanguageFolder)
        End If
        If Not File.Exists(SettingsFile) Then
            File.WriteAllLines(SettingsFile, New String() {
                "language=en",
                "difficulty=4 – Demanding",
                "menu_hotkey=F7"
            })
        End If
    End Sub

    ''' <summary>
    ''' Reads the whole file on each call, and the first line beginning exactly with the key
    ''' followed by "=" wins. So "lang" does not match "language=en", and a leading space hides a
    ''' line.
    ''' </summary>
    Public Shared Function LoadSetting(key As String, defaultValue As String) As String
        If Not File.Exists(SettingsFile) Then Return defaultValue
        Dim lines = File.ReadAllLines(SettingsFile)
        For Each line In lines
            If line.StartsWith(key & "=") Then
                ' Splits at the first "=" only. "menu_hotkey=Strg+F7" returns "Strg+F7", and
                ' values may themselves contain "=".
                Return line.Split({"="c}, 2)(1).Trim()
            End If
        Next
        Return defaultValue
    End Function

    ''' <summary>
    ''' Splits on "+" and maps STRG, UMSCHALT and ALT to the keys ControlKey, ShiftKey and Menu, so
    ''' "Strg+F7" gives {ControlKey, F7}. Parts that are not a Keys name are logged and skipped.
    ''' </summary>
    Public Shared Function ParseHotkey(hotkey As String) As Keys()
        Dim keyStrings As String() = hotkey.Split("+"c)
        Dim keyList As New List(Of Keys)
        For Each k In keyStrings
            Dim key = k.Trim()
            Select Case key.ToUpper()
                Case "STRG"
                    key = "ControlKey"
                Case "UMSCHALT"
                    key = "ShiftKey"
                Case "ALT"
                    key = "Menu"
            End Select
            Try
                ' The True argument ignores case, so "f7" and "F7" both give Keys.F7.
                Dim parsedKey = CType([Enum].Parse(GetType(Keys), key, True), Keys)
                keyList.Add(parsedKey)
            Catch ex As Exception
                Game.LogTrivial($"[GarmeMexs - Main] Fehler beim Parsen der Taste: {key}")
            End Try
        Next
        Return keyList.ToArray()
    End Function

    ''' <summary>
    ''' True only when all keys are down at once. An empty array returns False.
    ''' </summary>
    Public Shared Function IsHotkeyPressed(hotkeys As Keys()) As Boolean
        If hotkeys.Length = 0 Then Return False
        For Each key In hotkeys
            ' Each key is checked on every poll, so the order of keys in the setting does not
            ' matter.
            If Not Game.IsKeyDown(key) Then Return False
        Next
        Return True
    End Function
End Class
