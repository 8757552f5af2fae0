' Stand-in for RAGE Plugin Hook (namespace Rage): a plain console world in place of GTA V, with
' only the members that the plug-in calls. Entities are records with a handle and a position,
' movement is instant and every event is printed. See shared/STANDIN.md.
Imports System.Drawing
Imports System.Threading
Imports System.Windows.Forms

Namespace Rage

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Shared ReadOnly Zero As New Vector3(0, 0, 0)
        Private Shared ReadOnly rnd As New Random()

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator

        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator

        Public Shared Operator *(a As Vector3, s As Single) As Vector3
            Return New Vector3(a.X * s, a.Y * s, a.Z * s)
        End Operator

        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator

        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Function Length() As Single
            Return CSng(Math.Sqrt(Dot(Me, Me)))
        End Function

        Public Function DistanceTo(other As Vector3) As Single
            Return (other - Me).Length()
        End Function

        Public Function ToNormalized() As Vector3
            Dim len = Length()
            Return If(len = 0, Zero, Me * (1 / len))
        End Function

        Public Sub Normalize()
            Dim n = ToNormalized()
            X = n.X
            Y = n.Y
            Z = n.Z
        End Sub

        ''' <summary>Heading 0 faces +Y and grows counter-clockwise.</summary>
        Public Function ToHeading() As Single
            Dim h = Math.Atan2(-X, Y) * 180 / Math.PI
            Return CSng(If(h < 0, h + 360, h))
        End Function

        Friend Shared Function FromHeading(heading As Single) As Vector3
            Dim r = heading * Math.PI / 180
            Return New Vector3(CSng(-Math.Sin(r)), CSng(Math.Cos(r)), 0)
        End Function

        Public Function Around(distance As Single) As Vector3
            Return Me + FromHeading(CSng(rnd.NextDouble() * 360)) * distance
        End Function

        Public Function Around(minDistance As Single, maxDistance As Single) As Vector3
            Return Around(CSng(minDistance + rnd.NextDouble() * (maxDistance - minDistance)))
        End Function

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure

    Public Structure PoolHandle
        Public ReadOnly Value As UInteger

        Public Sub New(value As UInteger)
            Me.Value = value
        End Sub

        Public Shared Operator =(a As PoolHandle, b As PoolHandle) As Boolean
            Return a.Value = b.Value
        End Operator

        Public Shared Operator <>(a As PoolHandle, b As PoolHandle) As Boolean
            Return a.Value <> b.Value
        End Operator

        Public Shared Operator =(a As PoolHandle, b As Integer) As Boolean
            Return a.Value = b
        End Operator

        Public Shared Operator <>(a As PoolHandle, b As Integer) As Boolean
            Return a.Value <> b
        End Operator

        Public Shared Widening Operator CType(h As PoolHandle) As UInteger
            Return h.Value
        End Operator

        Public Shared Widening Operator CType(h As PoolHandle) As Integer
            Return CInt(h.Value)
        End Operator

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function
    End Structure

    Public Structure Model
        Private Shared ReadOnly PedPrefixes As String() = {"a_", "s_", "u_", "g_", "cs_", "csb_", "ig_", "mp_"}
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public ReadOnly Property Hash As UInteger
            Get
                Return Game.GetHashKey(Name)
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Not String.IsNullOrEmpty(Name)
            End Get
        End Property

        Public ReadOnly Property IsPed As Boolean
            Get
                Dim lower = If(Name, "").ToLowerInvariant()
                ' The model is judged by its name prefix alone, whereas RAGE Plugin Hook asks the
                ' game about the model. So a ped model without one of these prefixes, such as
                ' "player_zero", counts as a vehicle here, and so does any other non-empty name.
                Return IsValid AndAlso PedPrefixes.Any(Function(p) lower.StartsWith(p))
            End Get
        End Property

        Public ReadOnly Property IsVehicle As Boolean
            Get
                Return IsValid AndAlso Not IsPed
            End Get
        End Property

        Public ReadOnly Property IsLoaded As Boolean
            Get
                Return IsValid
            End Get
        End Property

        ''' <summary>
        ''' Load has an empty body, and IsLoaded is true for any non-empty name, whereas in RAGE
        ''' Plugin Hook Load only requests the model and IsLoaded stays false until the game has
        ''' streamed it in.
        ''' </summary>
        Public Sub Load()
        End Sub

        ''' <summary>
        ''' This returns at once without waiting, because the stub treats every named model as
        ''' loaded.
        ''' </summary>
        Public Sub LoadAndWait()
        End Sub

        Public ReadOnly Property Dimensions As Vector3
            Get
                ' These are two fixed boxes chosen by IsPed, whereas RAGE Plugin Hook gives each
                ' model its own size from the game's bounds.
                Return If(IsPed, New Vector3(0.6F, 0.4F, 1.8F), New Vector3(2.0F, 5.0F, 1.5F))
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure

    Public MustInherit Class Entity
        Private pos As Vector3
        Private deleted As Boolean

        Protected Sub New(model As Model, position As Vector3, heading As Single)
            Me.Model = model
            Me.pos = position
            Me.Heading = heading
            Handle = World.Register(Me)
        End Sub

        Public ReadOnly Property Handle As PoolHandle
        Public ReadOnly Property Model As Model
        Public Property Heading As Single
        Public Property IsPersistent As Boolean
        ''' <summary>
        ''' Speed is always 0, because movement is instant here, whereas in the game it is the
        ''' entity's current speed.
        ''' </summary>
        Public ReadOnly Property Speed As Single = 0

        Public Overridable Property Position As Vector3
            Get
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property

        Public Function Exists() As Boolean
            Return Not deleted
        End Function

        Public Overridable Sub Delete()
            deleted = True
        End Sub

        Public Sub Dismiss()
            ' Dismiss only clears the flag. Nothing here ever removes a non-persistent entity,
            ' whereas the game may delete it once it is no longer needed, after which Exists turns
            ' false.
            IsPersistent = False
        End Sub

        Public Function DistanceTo(position As Vector3) As Single
            Return Me.Position.DistanceTo(position)
        End Function

        Public ReadOnly Property ForwardVector As Vector3
            Get
                Return Vector3.FromHeading(Heading)
            End Get
        End Property

        Public ReadOnly Property RightVector As Vector3
            Get
                Return Vector3.FromHeading(Heading - 90)
            End Get
        End Property

        Public ReadOnly Property UpVector As Vector3
            Get
                ' UpVector is always straight up, and ForwardVector and RightVector lie flat and
                ' come from Heading only, whereas in the game all three follow the entity's pitch
                ' and roll.
                Return New Vector3(0, 0, 1)
            End Get
        End Property

        Public Function AttachBlip() As Blip
            Return New Blip(Me)
        End Function

        ''' <summary>Puts the entity at once at the point, facing it (movement is instant here).</summary>
        Friend Sub MoveTo(target As Vector3)
            If target.DistanceTo(Position) > 0 Then Heading = (target - Position).ToHeading()
            Position = target
        End Sub
    End Class

    Public Class Ped
        Inherits Entity

        Public Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New(model, position, heading)
            Tasks = New TaskInvoker(Me)
            Inventory = New Inventory()
        End Sub

        Public Property Health As Integer = 200
        Public Property MaxHealth As Integer = 200
        Public Property Armor As Integer
        Public Property Accuracy As Integer
        Friend Cuffed As Boolean
        Public Property BlockPermanentEvents As Boolean
        Public Property KeepTasks As Boolean
        Public Property CanRagdoll As Boolean = True
        Public Property CanBePulledOutOfVehicles As Boolean = True
        Public Property RelationshipGroup As String = "CIVMALE"
        Public ReadOnly Property Tasks As TaskInvoker
        Public ReadOnly Property Inventory As Inventory
        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                Return If(vehicle IsNot Nothing AndAlso vehicle.Exists(), vehicle, Nothing)
            End Get
        End Property
        Friend vehicle As Vehicle
        Friend seat As Integer
        Public ReadOnly Property LastVehicle As Vehicle
        Friend TaskName As String = "none"

        Public ReadOnly Property IsCuffed As Boolean
            Get
                Return Cuffed
            End Get
        End Property

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Not IsAlive
            End Get
        End Property

        Public ReadOnly Property IsPlayer As Boolean
            Get
                Return Me Is Game.LocalPlayer.Character
            End Get
        End Property

        Public Overrides Property Position As Vector3
            Get
                Return If(CurrentVehicle IsNot Nothing, CurrentVehicle.Position, MyBase.Position)
            End Get
            Set(value As Vector3)
                MyBase.Position = value
            End Set
        End Property

        ''' <summary>
        ''' atGetIn is ignored: only a ped already seated counts, because boarding is instant here,
        ''' whereas RAGE Plugin Hook with atGetIn true also counts a ped that is still getting in.
        ''' </summary>
        Public Function IsInAnyVehicle(atGetIn As Boolean) As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Public Sub WarpIntoVehicle(target As Vehicle, seatIndex As Integer)
            LeaveVehicle()
            vehicle = target
            _LastVehicle = target
            seat = seatIndex
        End Sub

        Friend Sub LeaveVehicle()
            If CurrentVehicle IsNot Nothing Then MyBase.Position = CurrentVehicle.Position - CurrentVehicle.RightVector * 2
            vehicle = Nothing
        End Sub

        ''' <summary>Walks, or drives the vehicle it sits in, to the point at once.</summary>
        Friend Sub TravelTo(target As Vector3, task As String)
            TaskName = task
            If CurrentVehicle IsNot Nothing Then CurrentVehicle.MoveTo(target) Else MoveTo(target)
        End Sub

        Public Sub Kill()
            Health = 0
        End Sub
    End Class

    Public Class Vehicle
        Inherits Entity

        Private Shared ReadOnly rnd As New Random()

        Public Sub New(model As Model, position As Vector3, heading As Single)
            MyBase.New(model, position, heading)
            LicensePlate = rnd.Next(10, 99).ToString() & ChrW(65 + rnd.Next(26)) & ChrW(65 + rnd.Next(26)) & ChrW(65 + rnd.Next(26)) & rnd.Next(100, 999).ToString()
        End Sub

        Public Property LicensePlate As String
        Public Property IsEngineOn As Boolean = True
        ''' <summary>The tow truck this vehicle is attached to.</summary>
        Friend TowTruck As Vehicle

        Public ReadOnly Property Driver As Ped
            Get
                Return World.GetAllPeds().FirstOrDefault(Function(p) p.CurrentVehicle Is Me AndAlso p.seat = -1)
            End Get
        End Property

        Public Function CreateRandomDriver() As Ped
            ' The driver always has the same ped model here, whereas the game picks a random
            ' driver.
            Dim newDriver As New Ped("a_m_m_farmer_01", Position, Heading)
            newDriver.WarpIntoVehicle(Me, -1)
            Return newDriver
        End Function

        ''' <summary>Vehicles attached to this one as a tow truck move with it.</summary>
        Public Overrides Property Position As Vector3
            Get
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                Dim delta = value - MyBase.Position
                MyBase.Position = value
                For Each towed In World.GetAllVehicles().Where(Function(v) v.TowTruck Is Me)
                    towed.Position += delta
                Next
            End Set
        End Property
    End Class

    Public Class Blip
        Private ReadOnly pos As Vector3
        Private deleted As Boolean

        Public Sub New(position As Vector3)
            pos = position
            Handle = World.Register(Me)
        End Sub

        Friend Sub New(entity As Entity)
            Me.New(entity.Position)
            Me.Entity = entity
        End Sub

        Public ReadOnly Property Handle As PoolHandle
        Friend ReadOnly Entity As Entity
        Friend Hidden As Boolean
        Public Property Color As Color = Color.White
        Public Property Scale As Single = 1
        Public Property Name As String = ""
        Public Property IsFriendly As Boolean
        Public Property IsRouteEnabled As Boolean

        Public ReadOnly Property Position As Vector3
            Get
                Return If(Entity IsNot Nothing, Entity.Position, pos)
            End Get
        End Property

        ''' <summary>
        ''' The route color is ignored: only IsRouteEnabled is set, and no route is drawn.
        ''' </summary>
        Public Sub EnableRoute(routeColor As Color)
            IsRouteEnabled = True
        End Sub

        ''' <summary>A blip on an entity goes with it.</summary>
        Public Function Exists() As Boolean
            Return Not deleted AndAlso (Entity Is Nothing OrElse Entity.Exists())
        End Function

        Public Sub Delete()
            deleted = True
        End Sub
    End Class

    Public Enum VehicleDrivingFlags
        Normal = 786603
    End Enum

    Public Enum VehicleManeuver
        HandBrakeTurnLeftAndReverse = 1
    End Enum

    Public Enum WeaponHash
        StunGun
        Pistol
        MicroSMG
        AssaultRifle
        PumpShotgun
        AssaultShotgun
        Minigun
    End Enum

    Public Class WeaponAsset
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(hash As WeaponHash) As WeaponAsset
            Return New WeaponAsset(hash.ToString())
        End Operator

        Public Sub LoadAndWait()
        End Sub
    End Class

    Public Class WeaponDescriptor
        Public ReadOnly Asset As WeaponAsset
        Public ReadOnly Ammo As Short

        Friend Sub New(asset As WeaponAsset, ammo As Short)
            Me.Asset = asset
            Me.Ammo = ammo
        End Sub
    End Class

    Public Class WeaponDescriptorCollection
        Friend ReadOnly Items As New List(Of WeaponDescriptor)

        Public Sub Remove(asset As WeaponAsset)
            Items.RemoveAll(Function(w) w.Asset.Name = asset.Name)
        End Sub
    End Class

    Public Class Inventory
        Public ReadOnly Property Weapons As New WeaponDescriptorCollection()

        Public ReadOnly Property EquippedWeapon As WeaponDescriptor
            Get
                Return Weapons.Items.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' equipNow is ignored. The most recently given weapon always becomes EquippedWeapon,
        ''' because it goes to the end of the list after any copy of the same name is removed,
        ''' whereas in the game equipNow decides whether the ped holds it.
        ''' </summary>
        Public Sub GiveNewWeapon(weapon As WeaponAsset, ammo As Short, equipNow As Boolean)
            Weapons.Remove(weapon)
            Weapons.Items.Add(New WeaponDescriptor(weapon, ammo))
        End Sub
    End Class

    ''' <summary>Tasks that drive or walk move at once; every other task is only remembered.</summary>
    Public Class TaskInvoker
        Private ReadOnly ped As Ped

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub DriveToPosition(position As Vector3, speed As Single, flags As VehicleDrivingFlags)
            ped.TravelTo(position, "drive to " & position.ToString())
        End Sub

        Public Sub CruiseWithVehicle(vehicle As Vehicle, speed As Single, flags As VehicleDrivingFlags)
            ped.TaskName = "cruise"
        End Sub

        Public Sub FightAgainst(target As Ped)
            ped.TaskName = "fight " & target.Handle.ToString()
        End Sub

        Public Sub PerformDrivingManeuver(vehicle As Vehicle, maneuver As VehicleManeuver)
            ped.TaskName = "maneuver " & maneuver.ToString()
        End Sub

        Public Sub PutHandsUp(duration As Integer, facing As Ped)
            ped.TaskName = "hands up"
        End Sub

        Public Sub ReactAndFlee(fleeFrom As Ped)
            ped.TaskName = "flee"
        End Sub

        Public Sub Cower(duration As Integer)
            ped.TaskName = "cower"
        End Sub

        Public Sub StandStill(duration As Integer)
            ped.TaskName = "stand still"
        End Sub

        Public Sub Clear()
            ped.TaskName = "none"
        End Sub

        Public Sub ClearImmediately()
            Clear()
        End Sub
    End Class

    Public Class Player
        Public Property Character As Ped
    End Class

    Public NotInheritable Class Game
        Private Shared ReadOnly clock As Stopwatch = Stopwatch.StartNew()
        Friend Shared ReadOnly HeldKeys As New HashSet(Of Keys)
        Public Shared ReadOnly Property LocalPlayer As New Player()

        ''' <summary>Milliseconds since the host started.</summary>
        Public Shared ReadOnly Property GameTime As UInteger
            Get
                Return CUInt(clock.ElapsedMilliseconds)
            End Get
        End Property

        Private Shared shownSubtitle As String
        Private Shared shownHelp As String

        Friend Shared Sub Print(tag As String, text As String)
            Console.WriteLine("[" & tag & "] " & text)
        End Sub

        ''' <summary>A subtitle or help text shown again while it is on screen prints nothing new.</summary>
        Private Shared Sub Show(tag As String, text As String, ByRef shown As String)
            If text <> shown Then Print(tag, text)
            shown = text
        End Sub

        Public Shared Sub LogTrivial(text As String)
            Print("log", text)
        End Sub

        Public Shared Sub DisplayNotification(text As String)
            Print("notify", text)
        End Sub

        Public Shared Sub DisplayNotification(textureDictionary As String, textureName As String, title As String, subtitle As String, text As String)
            Print("notify", title & " | " & subtitle & " | " & text)
        End Sub

        Public Shared Sub DisplaySubtitle(text As String)
            Show("subtitle", text, shownSubtitle)
        End Sub

        ''' <summary>
        ''' The duration is ignored, and the text is printed only when it differs from the last
        ''' subtitle, whereas the game shows the subtitle for the given time.
        ''' </summary>
        Public Shared Sub DisplaySubtitle(text As String, duration As Integer)
            Show("subtitle", text, shownSubtitle)
        End Sub

        Public Shared Sub DisplayHelp(text As String)
            Show("help", text, shownHelp)
        End Sub

        ''' <summary>Key codes only: a modifier mask such as Keys.Control is never down.</summary>
        Public Shared Function IsKeyDown(key As Keys) As Boolean
            SyncLock HeldKeys
                Return (key And Keys.KeyCode) = key AndAlso HeldKeys.Contains(key)
            End SyncLock
        End Function

        ''' <summary>Jenkins one-at-a-time hash of the lower-case name.</summary>
        Public Shared Function GetHashKey(name As String) As UInteger
            Dim hash As ULong = 0
            For Each c In If(name, "").ToLowerInvariant()
                hash = (hash + AscW(c)) And &HFFFFFFFFUL
                hash = (hash + (hash << 10)) And &HFFFFFFFFUL
                hash = hash Xor (hash >> 6)
            Next
            hash = (hash + (hash << 3)) And &HFFFFFFFFUL
            hash = hash Xor (hash >> 11)
            hash = (hash + (hash << 15)) And &HFFFFFFFFUL
            Return CUInt(hash)
        End Function
    End Class

    Public NotInheritable Class World
        Private Shared ReadOnly objects As New Dictionary(Of UInteger, Object)
        Private Shared lastHandle As UInteger

        Friend Shared Function Register(o As Object) As PoolHandle
            SyncLock objects
                lastHandle += 1UI
                objects(lastHandle) = o
                Return New PoolHandle(lastHandle)
            End SyncLock
        End Function

        ''' <summary>Every ped, vehicle and blip ever made, in the order of their handles.</summary>
        Friend Shared Function All() As List(Of Object)
            SyncLock objects
                Return objects.OrderBy(Function(kv) kv.Key).Select(Function(kv) kv.Value).ToList()
            End SyncLock
        End Function

        Friend Shared Function FromHandle(handle As UInteger) As Object
            SyncLock objects
                Return If(objects.ContainsKey(handle), objects(handle), Nothing)
            End SyncLock
        End Function

        ''' <summary>Empties the world and puts the player on foot beside a patrol car.</summary>
        Friend Shared Sub Reset()
            SyncLock objects
                objects.Clear()
            End SyncLock
            Dim start As New Vector3(440, -980, 30)
            Game.LocalPlayer.Character = New Ped("mp_m_freemode_01", start, 0)
            Dim patrolCar As New Vehicle("police", start + New Vector3(3, 0, 0), 0)
        End Sub

        ''' <summary>The stand-in world is all street.</summary>
        Public Shared Function GetNextPositionOnStreet(position As Vector3) As Vector3
            Return position
        End Function

        Public Shared Function GetAllVehicles() As Vehicle()
            Return All().OfType(Of Vehicle)().Where(Function(v) v.Exists()).ToArray()
        End Function

        Public Shared Function GetAllPeds() As Ped()
            Return All().OfType(Of Ped)().Where(Function(p) p.Exists()).ToArray()
        End Function
    End Class

    ''' <summary>
    ''' Each fiber runs on its own thread, but only one at a time: it holds Sync while it runs and
    ''' lets go of it only inside Sleep and Yield. The host takes the same lock for each command.
    ''' </summary>
    Public Class GameFiber
        Friend Shared ReadOnly Sync As New Object()
        Friend Shared ReadOnly Threads As New List(Of Thread)
        Private ReadOnly body As Action
        Private ReadOnly name As String

        Public Sub New(body As Action)
            Me.New(body, "fiber")
        End Sub

        Public Sub New(body As Action, name As String)
            Me.body = body
            Me.name = name
        End Sub

        Public Shared Function StartNew(body As Action) As GameFiber
            Return StartNew(body, "fiber")
        End Function

        Public Shared Function StartNew(body As Action, name As String) As GameFiber
            Dim fiber As New GameFiber(body, name)
            fiber.Start()
            Return fiber
        End Function

        Public Sub Start()
            Dim t As New Thread(AddressOf Run) With {.IsBackground = True, .Name = name}
            SyncLock Threads
                Threads.Add(t)
            End SyncLock
            t.Start()
        End Sub

        Private Sub Run()
            Dim taken = False
            Try
                Monitor.Enter(Sync, taken)
                body()
            Catch ex As ThreadAbortException
            Catch ex As Exception
                Game.Print("error", "fiber " & name & ": " & ex.ToString())
            Finally
                ReleaseAll()
                SyncLock Threads
                    Threads.Remove(Thread.CurrentThread)
                End SyncLock
            End Try
        End Sub

        Friend Shared Function ReleaseAll() As Integer
            Dim depth = 0
            While Monitor.IsEntered(Sync)
                Monitor.Exit(Sync)
                depth += 1
            End While
            Return depth
        End Function

        Public Shared Sub Sleep(milliseconds As Integer)
            Dim depth = ReleaseAll()
            Try
                ' Other fibers and host commands may run during this sleep, because Sync is
                ' released first and then entered again as many times as it was held.
                Thread.Sleep(Math.Max(0, milliseconds))
            Finally
                For i = 1 To depth
                    Monitor.Enter(Sync)
                Next
            End Try
        End Sub

        ''' <summary>One frame.</summary>
        Public Shared Sub [Yield]()
            ' A frame here is a fixed 10 ms sleep, whereas in RAGE Plugin Hook Yield resumes the
            ' fiber on the next game tick.
            Sleep(10)
        End Sub
    End Class

End Namespace
