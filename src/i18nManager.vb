' Supplies translated UI text for one language code. The constructor points at a .txt file in the
' languages folder, makes sure the file exists and contains every built-in English entry, then
' loads it into a dictionary that GetText reads. Files hold one key=value pair per line, and lines
' starting with # are skipped. A missing file is created from the defaults, while an existing one
' keeps its own values and gets missing keys appended, so a translator's edits survive and new
' keys still appear. Lookup failures and bad format strings are logged and turned into visible
' fallback text instead of exceptions.
Imports System.IO
Imports Rage

''' <summary>
''' One instance serves one language. The file path is fixed in the constructor, so switching
''' language means constructing a new instance.
''' </summary>
Public Class i18nManager

    ''' <summary>
    ''' Filled only by LoadLanguage. Keys are compared case-sensitively, so "Menu_Title" and
    ''' "menu_title" are distinct entries.
    ''' </summary>
    Private LanguageData As New Dictionary(Of String, String)
    ''' <summary>
    ''' Set once in the constructor. For example, "de" gives the Languages folder path joined with
    ''' "de.txt".
    ''' </summary>
    Private LanguageFile As String


    ''' <summary>
    ''' English texts used both to create a new file and to fill keys that an existing file lacks.
    ''' The placeholders {0}, {1} and {2} are filled from GetText arguments, and the tilde codes are
    ''' in-game text formatting tokens passed through unchanged. VB string literals process no
    ''' escapes, so "\n" is stored as a backslash and an n, which keeps each entry on a single file
    ''' line.
    ''' </summary>
    Private DefaultEntries As New Dictionary(Of String, String) From {
        {"callout_start", "A new callout has been assigned to you."},
        {"callout_end", "The callout has ended."},
        {"menu_title", "Callout Options"},
        {"menu_subtitle", "Main Menu"},
        {"menu_settings", "Settings"},
        {"menu_language", "Language"},
        {"menu_language_desc", "Select a language:"},
        {"menu_difficulty", "Difficulty"},
        {"menu_difficulty_desc", "Select the difficulty:"},
        {"menu_save", "Save Settings"},
        {"difficulty_1", "1 – Easy"},
        {"difficulty_2", "2 – Light"},
        {"difficulty_3", "3 – Medium"},
        {"difficulty_4", "4 – Demanding"},
        {"difficulty_5", "5 – Hard"},
        {"difficulty_6", "6 – Very Hard"},
        {"difficulty_7", "7 – Extremely Hard"},
        {"notify_language_changed", "Language changed to: {0}"},
        {"notify_difficulty_changed", "Difficulty changed to: {0}"},
        {"notify_settings_saved", "Settings saved."},
        {"notify_plugin_initialized", "GarmeMexs: Plugin has been initialized."},
        {"notify_loaded_menu", "GarmeMexs loaded – press F7 to open the menu."},
        {"notify_menu_opened", "Menu opened."},
        {"notify_menu_closed", "Menu closed."},
        {"illegal_street_race", "Illegal street race!"},
        {"illegal_street_race_notify", "~r~Warning! ~w~Illegal street race in progress!"},
        {"callout_analysis", "Callout beendet! Dauer: {0} Sek | Getötete Verdächtige: {1} | Gefahrene Strecke: {2} km"},
        {"race_summary", "~y~~h~Race Summary~h~~s~\n~b~Duration:~s~ ~g~{0} sec~s~\n~r~Killed Suspects:~s~ ~y~{1}~s~\n~p~Distance Driven:~s~ ~b~{2} m~s~\n~g~Mission Completed!~s~"},
        {"notify_race_failed", "~r~You lost the race! The suspects escaped!"},
        {"race_blip_update", "Updating suspect positions..."},
        {"race_end", "The race has concluded. Good job, officer!"},
        {"suspects_last_known_area_4", "~o~Suspects last known area (Diff=4)."},
        {"suspects_last_known_area_5", "~o~Suspects last known area (Diff=5) – route enabled."},
        {"suspects_last_known_area_6", "~o~Suspects last known area (Diff=6). No route."},
        {"suspects_last_known_area_7", "~o~Suspects last known area (Diff=7). No route."},
        {"illegal_parking", "Illegal Parking Report!"},
        {"illegal_parking_notify", "A vehicle has been reported as illegally parked."},
        {"illegal_parking_arrive", "Drive to the vehicle and remove it"},
        {"illegal_parking_tow", "Call a tow truck"},
        {"illegal_parking_removed", "The vehicle has been removed. Callout completed!"},
        {"illegal_parking_call_tow", "Please call a tow truck via the backup menu to remove the vehicle."},
        {"illegal_parking_go_to_vehicle", "Drive to the illegally parked vehicle."},
        {"illegal_parking_left_area", "You have left the area. Callout ended."},
        {"illegal_parking_towed", "The vehicle has been towed away. Callout completed!"},
        {"menu_towtruck", "Tow Truck Services"},
        {"menu_tow_nearest", "Tow Nearest Vehicle"},
        {"notify_tow_requested", "Tow truck requested. The nearest vehicle will be towed."},
        {"notify_tow_no_vehicle", "No vehicle found nearby to tow."},
        {"notify_tow_spawn_failed", "No valid spawn location for the tow truck was found."},
        {"blip_towtruck", "Tow Truck"},
        {"blip_tow_target", "Vehicle to be Towed"},
        {"notify_tow_attached", "The vehicle has been successfully attached to the tow truck."},
        {"speeding_callout", "Speeding vehicle reported!"},
        {"notify_suspect_speeding", "Callout: Speeding suspect at Difficulty {0}"},
        {"speeding_suspect_fleeing", "The suspect is fleeing!"},
        {"speeding_suspect_stopping", "The suspect is stopping!"},
        {"veh_breakdown_title", "Vehicle with Engine Failure!"},
        {"veh_breakdown_sub", "Please assist the stranded driver on the highway."},
        {"veh_breakdown_notify", "The driver needs help! Difficulty {0}"},
        {"veh_breakdown_dialog_start", "Hello officer, my engine just died..."},
        {"veh_breakdown_dialog_reply", "No worries, I'll secure the area and help you out..."},
        {"veh_breakdown_request_tow", "Call a tow truck to remove the broken vehicle."},
        {"veh_breakdown_done", "Vehicle secured – callout completed!"},
        {"brawl", "A violent fight has erupted!"},
        {"brawl_notify", "~r~Warning: ~w~Brawl in progress at difficulty {0}! Respond immediately."},
        {"brawl_end", "Brawl callout concluded."},
        {"amok", "Active Shooter Situation!"},
        {"amok_notify", "~r~Warning: ~w~Active shooter detected! Difficulty {0}. Respond immediately!"},
        {"amok_end", "Active shooter neutralized. Callout concluded."},
        {"amok_ped_shooting", "~r~Suspect is shooting at civilians!"},
        {"amok_ped_shooting_police", "~r~Suspect is targeting police officers!"},
        {"amok_suspect_location", "Shooter last seen in the area."},
        {"amok_weapon_taser", "Suspect is armed with a ~y~Taser~s~."},
        {"amok_weapon_smg", "Suspect is armed with an ~r~SMG~s~!"},
        {"amok_weapon_rifle", "Suspect is armed with an ~r~Assault Rifle~s~!"},
        {"amok_civilians_fleeing", "Civilians are fleeing in panic!"},
        {"amok_police_response", "Multiple police units responding."},
        {"amok_area_lockdown", "Area is on lockdown – civilians advised to stay inside."},
        {"amok_shooting_random", "Suspect is shooting randomly into the air!"},
        {"amok_shooting_buildings", "Suspect is shooting at buildings and vehicles!"},
        {"amok_suspect_neutralized", "Suspect is down. Secure the area."},
        {"amok_suspect_arrested", "Suspect has been taken into custody."},
        {"amok_suspect_fleeing", "Suspect is fleeing the scene!"},
        {"amok_backup_request", "Backup requested for an active shooter incident."},
        {"amok_officer_down", "Officer down! Immediate assistance required!"},
        {"recklessdriving_callout", "Reckless Driving Incident"},
        {"recklessdriving_notify", "~r~Warning: ~w~Reckless driver spotted! Difficulty {0}. Proceed with caution!"},
        {"recklessdriving_suspect_fleeing", "The suspect is fleeing at high speed!"},
        {"recklessdriving_callout_completed", "Reckless driving callout concluded."},
        {"recklessdriving_vehicle_spotted", "Suspect vehicle spotted."},
        {"recklessdriving_backup_requested", "Backup requested for a reckless driver."},
        {"recklessdriving_backup_arrived", "Backup units have arrived."},
        {"recklessdriving_suspect_cuffed", "Suspect has been apprehended."},
        {"recklessdriving_suspect_down", "Suspect has been neutralized."},
        {"recklessdriving_pursuit_started", "A high-speed pursuit has begun!"},
        {"recklessdriving_pursuit_airunit", "Air unit has been dispatched to assist the pursuit."},
        {"recklessdriving_pursuit_swat", "SWAT is responding to assist with the pursuit!"},
        {"recklessdriving_pursuit_tactics", "Suspect is using evasive driving tactics."},
        {"recklessdriving_suspect_wrecked", "Suspect vehicle has crashed!"},
        {"recklessdriving_suspect_evading", "Suspect is attempting to evade police!"},
        {"recklessdriving_traffic_stop", "Initiating traffic stop..."},
        {"recklessdriving_no_compliance", "Suspect is not stopping – prepare for pursuit."},
        {"recklessdriving_nearby_civilians", "Nearby civilians are at risk – proceed with caution."},
        {"recklessdriving_pursuit_terminated", "Pursuit has been terminated."},
        {"recklessdriving_officer_down", "Officer down! Immediate assistance required!"},
        {"recklessdriving_pit_attempt", "Attempting PIT maneuver..."},
        {"recklessdriving_spike_attempt", "Setting up spike strips ahead!"},
        {"recklessdriving_suspect_boxed", "Suspect has been boxed in!"},
        {"bridgeattack_callout", "Stone throwers reported!"},
        {"bridgeattack_start", "~r~Alert: ~w~People have been reported throwing stones at moving cars!"},
        {"bridgeattack_end", "Bridge incident concluded. Area secured and suspects dispersed."},
        {"bridgeattack_summary", "~y~~h~Bridge Incident Summary~h~~s~\n- ~r~Number of Throwers:~s~ {0}\n- ~g~Apprehended/Neutralized:~s~ {1}\n- ~b~Total Duration:~s~ {2} sec\n~g~Good job, officer.~s~"},
        {"bridgeattack_notify_nearby", "Approaching the bridge."},
        {"bridgeattack_suspects_fleeing", "Suspects are fleeing the bridge on foot!"},
        {"bridgeattack_suspects_aggressive", "One or more suspects are attacking officers!"},
        {"bridgeattack_suspects_surrendering", "Suspects are surrendering without resistance."},
        {"bridgeattack_vehicle_damage", "Several vehicles reported damaged due to thrown objects."},
        {"bridgeattack_civilian_response", "Nearby civilians are reacting in panic or attempting to flee."},
        {"tractor_callout", "Tractor on the highway!"},
        {"tractor_start", "Tractor sighted! Difficulty: {0}"},
        {"tractor_callout_completed", "Callout completed. The situation is under control."},
        {"illegal_parking_mass_info", "There are multiple illegally parked vehicles. Secure the area."},
        {"illegal_parking_mass_call_tow", "Call tow trucks for the parked vehicles."},
        {"illegal_parking_mass_towed", "All illegally parked vehicles have been removed. Callout completed."},
        {"demo_callout", "Large Demonstration"},
        {"demo_message", "Large Demo – secure the intersection!"},
        {"demo_advisory", "Demonstration – Difficulty {0}"},
        {"demo_accepted", "~b~Dispatch:~w~ Proceed to the intersection and secure the demonstration."},
        {"demo_approach_hint", "Demo approaching – prepare yourself!"},
        {"demo_spawned", "~y~{0} demonstrators~w~ have assembled."},
        {"demo_escalation", "~r~Warning!~w~ Part of the demo is turning aggressive – intervene!"},
        {"demo_completed", "~g~Mission complete.~w~ Demo proceeded peacefully."},
        {"dog_rescue_options_title", "~b~Dog trapped in hot vehicle~w~"},
        {"dog_rescue_option_minigame", "~g~[E]~w~ Break open the door"},
        {"dog_rescue_option_minigame_running", "~y~Breaking into the vehicle...~w~"},
        {"dog_rescue_option_minigame_failed", "~c~[E] Break-in failed~w~"},
        {"dog_rescue_option_owner", "~g~[H]~w~ Try to locate the owner"},
        {"dog_rescue_option_owner_running", "~y~Searching for the owner...~w~"},
        {"dog_rescue_option_owner_found", "~c~Owner has already been contacted~w~"},
        {"dog_rescue_option_owner_cooldown", "~c~[H] Owner search not available yet~w~"},
        {"dog_rescue_option_window", "~r~Alternative:~w~ Smash a window"},
        {"dog_rescue_window_smashed", "~g~Window smashed.~w~ The dog can be rescued."},
        {"dog_rescue_owner_checking", "~b~Checking the license plate..."},
        {"dog_rescue_owner_not_found", "~r~The owner could not be reached right now."},
        {"dog_rescue_owner_found_notify", "~g~Owner reached.~w~ They are on the way to the vehicle."},
        {"dog_rescue_owner_spawn_failed", "~r~The owner could not arrive."},
        {"dog_rescue_owner_opened", "~g~The owner opened the vehicle."},
        {"dog_rescue_owner_late", "~r~The owner did not arrive in time."},
        {"dog_rescue_minigame_failed_other_options", "~r~The break-in failed.~w~ Other options are still available."},
        {"dog_rescue_option_owner_plate", "~g~[H]~w~ Run vehicle plate / contact owner"},
        {"dog_rescue_option_repeat", "~c~[J] Show options again"},
        {"dog_rescue_option_break_window", "~r~[J]~w~ Break driver window and rescue dog"},
        {"dog_rescue_break_window_start", "~y~Moving to the driver door..."},
        {"dog_rescue_plate_input_hint", "~b~Plate check:~w~ Enter the vehicle plate in the input box."},
        {"dog_rescue_plate_cancelled", "~y~Plate check cancelled."},
        {"dog_rescue_plate_wrong", "~r~Plate does not match the vehicle."},
        {"dog_rescue_plate_correct", "~g~Plate confirmed.~w~ Contacting dispatch..."},
        {"dog_rescue_radio_dispatch_1", "~b~Officer:~w~ Dispatch, requesting registered owner for this plate."},
        {"dog_rescue_radio_dispatch_2", "~b~Dispatch:~w~ Stand by. Checking DMV records..."},
        {"dog_rescue_owner_approaching", "~y~The owner is approaching the vehicle."},
        {"dog_rescue_radio_plate_request", "~b~Officer:~w~ Dispatch, run this plate and check registered owner information."},
        {"dog_rescue_radio_dispatch_checking", "~b~Dispatch:~w~ Copy that. Stand by while we check the database..."},
        {"dog_rescue_radio_plate_match", "~b~Dispatch:~w~ Plate confirmed. Registered owner identified and being contacted."},
        {"dog_rescue_wrong_plate_hint", "~y~Check the plate again or rescue the dog by breaking the window."},
        {"dog_rescue_radio_owner_contact", "~b~Dispatch:~w~ We are attempting to contact the registered owner by phone..."},
        {"dog_rescue_radio_wrong_no_pet", "~b~Dispatch:~w~ Negative. No dog or pet is registered to this vehicle owner."},
        {"dog_rescue_radio_wrong_vehicle_type", "~b~Dispatch:~w~ Negative. That plate belongs to a different vehicle type."},
        {"dog_rescue_radio_wrong_no_match", "~b~Dispatch:~w~ No match for the vehicle at your location. Recheck the plate."},
        {"dog_rescue_radio_wrong_owner_denies", "~b~Dispatch:~w~ Registered owner contacted. They report no dog inside their vehicle."},
        {"dog_rescue_radio_wrong_not_local", "~b~Dispatch:~w~ Plate returned, but the registered owner is not reported near your location."}
    }

    ''' <summary>
    ''' Each step depends on the one before it: the path must be set before the file is checked, and
    ''' the file must be created or merged before it is read. The folder must already exist;
    ''' Main.Initialize creates it before constructing this class.
    ''' </summary>
    Public Sub New(lang As String)
        ' The code is not validated, so any text becomes a file name, and an unknown code simply
        ' gets a new file seeded with English.
        LanguageFile = Path.Combine(Main.LanguageFolder, lang & ".txt")
        EnsureLanguageFile()
        LoadLanguage()
    End Sub


    ''' <summary>
    ''' Merges rather than overwrites, so user-edited values are never replaced. Any IO error is
    ''' logged and not rethrown, and the constructor still goes on to LoadLanguage.
    ''' </summary>
    Private Sub EnsureLanguageFile()
        Try
            If Not File.Exists(LanguageFile) Then
                ' Writes every default as key=value, in the order the dictionary enumerates them.
                Dim defaultLines = DefaultEntries.Select(Function(kvp) $"{kvp.Key}={kvp.Value}").ToList()
                File.WriteAllLines(LanguageFile, defaultLines)
                Game.LogTrivial($"[GarmeMexs - I18N] New language file created: {LanguageFile}")
            Else
                Dim lines = File.ReadAllLines(LanguageFile).ToList()
                ' A key is the text before the first "=", trimmed. A commented line such as
                ' "#menu_title=..." yields "#menu_title", so a commented-out entry does not count
                ' as present and its default is appended again.
                Dim existingKeys As New HashSet(Of String)(lines.Select(Function(line) line.Split("="c)(0).Trim()))
                For Each kvp In DefaultEntries
                    ' For example, a file holding only callout_start and menu_title keeps those
                    ' two lines and gets every other default appended after them.
                    If Not existingKeys.Contains(kvp.Key) Then
                        lines.Add($"{kvp.Key}={kvp.Value}")
                    End If
                Next
                ' Rewrites the file on every construction, even when nothing was added.
                ' File.WriteAllLines uses UTF-8, which keeps characters such as the dash in the
                ' difficulty texts.
                File.WriteAllLines(LanguageFile, lines)
            End If
        Catch ex As Exception
            Game.LogTrivial($"Error ensuring language file: {ex.Message}")
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the dictionary from the file. If the read fails, the dictionary stays empty after
    ''' Clear, so every GetText call returns the bracketed key.
    ''' </summary>
    Private Sub LoadLanguage()
        Try
            ' Clearing first makes a second call replace the entries instead of keeping stale
            ' ones.
            LanguageData.Clear()
            Dim lines = File.ReadAllLines(LanguageFile)
            For Each line In lines
                ' Lines without "=" are ignored, and only a "#" in the very first column marks a
                ' comment. " #key=x" with a leading space is loaded under the key "#key".
                If line.Contains("=") AndAlso Not line.StartsWith("#") Then
                    ' The limit of two parts keeps any later "=" in the value: "a=b=c" gives key
                    ' "a" and value "b=c". parts(1) always exists because the line contains "=".
                    Dim parts = line.Split({"="c}, 2)
                    Dim key = parts(0).Trim()
                    ' Trimming lets "key = value" work, but it also strips any intended leading or
                    ' trailing spaces from a text.
                    Dim value = parts(1).Trim()
                    ' Assigning through the indexer means a repeated key does not throw; the last
                    ' occurrence in the file wins.
                    LanguageData(key) = value
                End If
            Next
            Game.LogTrivial($"Language loaded: {Path.GetFileName(LanguageFile)}")
        Catch ex As Exception
            Game.LogTrivial($"Error loading language file: {ex.Message}")
        End Try
    End Sub


    ''' <summary>
    ''' Never throws for a missing key or a bad format, so callers always get a string to display.
    ''' </summary>
    Public Function GetText(key As String, ParamArray args() As Object) As String
        Dim text As String = ""
        If LanguageData.ContainsKey(key) Then
            text = LanguageData(key)
        Else
            ' Logged on every call, so a missing key used in a repeating loop fills the log.
            Game.LogTrivial($"Missing language key: {key}")
            ' The brackets make a missing entry visible in game; for example, GetText("nope")
            ' returns "[nope]".
            text = $"[{key}]"
        End If
        ' Formatting runs only when arguments are passed, so a text containing "{0}" fetched
        ' without arguments is returned with its braces intact. An explicit Nothing for args also
        ' skips formatting.
        If args IsNot Nothing AndAlso args.Length > 0 Then
            Try
                ' GetText("brawl_notify", 5) fills {0} and gives "~r~Warning: ~w~Brawl in progress
                ' at difficulty 5! Respond immediately.". A translated text that references {1}
                ' when only one argument is passed throws a FormatException, which is caught so
                ' the unformatted text is returned.
                text = String.Format(text, args)
            Catch ex As Exception
                Game.LogTrivial($"Formatting error for key '{key}': {ex.Message}")
            End Try
        End If
        Return text
    End Function


End Class
