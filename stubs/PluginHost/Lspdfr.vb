' Stand-in for LSPD First Response's API (namespaces LSPD_First_Response...): the plug-in base,
' duty, callout registration and lifecycle, pursuits and backup, kept as plain flags and printed.
' The console host (Host.vb) plays the part of LSPDFR that offers and runs callouts.
Imports Rage
Imports LSPD_First_Response.[Mod].Callouts

Namespace LSPD_First_Response

    Public Enum EBackupResponseType
        Pursuit
    End Enum

    Public Enum EBackupUnitType
        LocalUnit
        AirUnit
        NooseTeam
    End Enum

End Namespace

Namespace LSPD_First_Response.[Mod].API

    Public MustInherit Class Plugin
        Public MustOverride Sub Initialize()
        Public MustOverride Sub [Finally]()
    End Class

    Public Delegate Sub OnDutyStateChangedEventHandler(onDuty As Boolean)

    Public Class LHandle
        Friend ReadOnly Suspects As New List(Of Ped)
        Friend ForceEnded As Boolean
    End Class

    Public NotInheritable Class Functions
        Friend Shared ReadOnly Registered As New Dictionary(Of String, Type)(StringComparer.OrdinalIgnoreCase)
        Private Shared ReadOnly cops As New HashSet(Of Ped)
        Private Shared ReadOnly busyCops As New HashSet(Of Ped)
        Friend Shared PlayerAvailable As Boolean = True

        Public Shared Event OnOnDutyStateChanged As OnDutyStateChangedEventHandler

        Friend Shared Sub SetDuty(onDuty As Boolean)
            Game.Print("lspdfr", If(onDuty, "on duty", "off duty"))
            RaiseEvent OnOnDutyStateChanged(onDuty)
        End Sub

        ''' <summary>Forgets the duty handlers, callouts and flags of an unloaded plug-in.</summary>
        Friend Shared Sub Reset()
            OnOnDutyStateChangedEvent = Nothing
            Registered.Clear()
            cops.Clear()
            busyCops.Clear()
            PlayerAvailable = True
        End Sub

        Public Shared Sub RegisterCallout(calloutType As Type)
            Dim info = DirectCast(Attribute.GetCustomAttribute(calloutType, GetType(CalloutInfoAttribute)), CalloutInfoAttribute)
            Registered(info.Name) = calloutType
            Game.Print("lspdfr", "callout registered: " & info.Name)
        End Sub

        Public Shared Function IsPedACop(ped As Ped) As Boolean
            ' Only peds passed to SetPedAsCop count as cops here, whereas LSPDFR also treats the
            ' game's own police peds as cops.
            Return cops.Contains(ped)
        End Function

        Public Shared Sub SetPedAsCop(ped As Ped)
            cops.Add(ped)
        End Sub

        Public Shared Function IsCopBusy(ped As Ped, includeBackup As Boolean) As Boolean
            Return busyCops.Contains(ped)
        End Function

        Public Shared Sub SetCopAsBusy(ped As Ped, isBusy As Boolean)
            If isBusy Then busyCops.Add(ped) Else busyCops.Remove(ped)
        End Sub

        Public Shared Sub SetPlayerAvailableForCalls(available As Boolean)
            PlayerAvailable = available
        End Sub

        Public Shared Function CreatePursuit() As LHandle
            Game.Print("lspdfr", "pursuit created")
            Return New LHandle()
        End Function

        Public Shared Sub AddPedToPursuit(pursuit As LHandle, ped As Ped)
            pursuit.Suspects.Add(ped)
            Game.Print("lspdfr", "pursuit suspect: " & ped.Handle.ToString())
        End Sub

        Public Shared Sub SetPursuitIsActiveForPlayer(pursuit As LHandle, isActive As Boolean)
            ' This only prints, and isActive changes no state, whereas LSPDFR makes the player
            ' take part in the pursuit.
            Game.Print("lspdfr", "pursuit active for player: " & isActive.ToString())
        End Sub

        Public Shared Function IsPursuitStillRunning(pursuit As LHandle) As Boolean
            Return Not pursuit.ForceEnded AndAlso pursuit.Suspects.Any(Function(p) p.Exists() AndAlso p.IsAlive AndAlso Not p.IsCuffed)
        End Function

        Public Shared Sub ForceEndPursuit(pursuit As LHandle)
            pursuit.ForceEnded = True
            Game.Print("lspdfr", "pursuit ended")
        End Sub

        Public Shared Sub RequestBackup(position As Vector3, responseType As EBackupResponseType, unitType As EBackupUnitType)
            ' This only prints: no units are created or sent, whereas LSPDFR dispatches the
            ' requested units to the position.
            Game.Print("lspdfr", "backup requested: " & unitType.ToString() & " " & responseType.ToString() & " to " & position.ToString())
        End Sub
    End Class

End Namespace

Namespace LSPD_First_Response.[Mod].Callouts

    Public Enum CalloutProbability
        Low = 2
        Medium = 3
        High = 4
    End Enum

    <AttributeUsage(AttributeTargets.Class)>
    Public Class CalloutInfoAttribute
        Inherits Attribute

        Public ReadOnly Name As String
        Public ReadOnly Probability As CalloutProbability

        Public Sub New(name As String, probability As CalloutProbability)
            Me.Name = name
            Me.Probability = probability
        End Sub
    End Class

    ''' <summary>The host calls these in LSPDFR's order: displayed, then accepted or not, Process each frame until End.</summary>
    Public MustInherit Class Callout
        Private ReadOnly distanceChecks As New List(Of Tuple(Of Single, Vector3))
        Private areaBlip As Blip
        Friend Running As Boolean

        Public Property CalloutPosition As Vector3
        Public Property CalloutMessage As String = ""
        Public Property CalloutAdvisory As String = ""

        Protected Sub ShowCalloutAreaBlipBeforeAccepting(position As Vector3, radius As Single)
            ' The radius is ignored and the blip is a single point, whereas LSPDFR shows an area
            ' of that radius on the map.
            areaBlip = New Blip(position)
        End Sub

        Protected Sub AddMinimumDistanceCheck(minimumDistance As Single, position As Vector3)
            distanceChecks.Add(Tuple.Create(minimumDistance, position))
        End Sub

        Private Sub RemoveAreaBlip()
            If areaBlip IsNot Nothing Then areaBlip.Delete()
        End Sub

        ''' <summary>False when the player stands within a minimum distance check.</summary>
        Public Overridable Function OnBeforeCalloutDisplayed() As Boolean
            Dim playerPosition = Game.LocalPlayer.Character.Position
            Return Not distanceChecks.Any(Function(c) playerPosition.DistanceTo(c.Item2) < c.Item1)
        End Function

        Public Overridable Function OnCalloutAccepted() As Boolean
            RemoveAreaBlip()
            Return True
        End Function

        Public Overridable Sub OnCalloutNotAccepted()
            RemoveAreaBlip()
        End Sub

        Public Overridable Sub Process()
        End Sub

        Public Overridable Sub [End]()
            RemoveAreaBlip()
            If Running Then Game.Print("callout", Me.GetType().Name & " ended")
            Running = False
        End Sub
    End Class

End Namespace
