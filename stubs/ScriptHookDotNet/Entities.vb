' Stand-in for the game's entities as the script host shows them: vehicles, peds, objects, the
' player, models, blips and ped tasks. Each keeps plain state that World.Step moves.
Imports System.Windows.Forms

Namespace GTA

    ''' <summary>A bag of named values; a name never set answers Nothing.</summary>
    Public Class Metadata
        Private ReadOnly values As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
        Default Public Property Item(name As String) As Object
            Get
                Dim v As Object = Nothing
                values.TryGetValue(name, v)
                Return v
            End Get
            Set(value As Object)
                values(name) = value
            End Set
        End Property
        Public Property isAnJet As Object
            Get
                Return Item("isAnJet")
            End Get
            Set(value As Object)
                Item("isAnJet") = value
            End Set
        End Property
        Public Property IsJetPilot As Object
            Get
                Return Item("IsJetPilot")
            End Get
            Set(value As Object)
                Item("IsJetPilot") = value
            End Set
        End Property
        Public Property isAnHeli As Object
            Get
                Return Item("isAnHeli")
            End Get
            Set(value As Object)
                Item("isAnHeli") = value
            End Set
        End Property
        Public Property falling As Object
            Get
                Return Item("falling")
            End Get
            Set(value As Object)
                Item("falling") = value
            End Set
        End Property
        Public Property invisible As Object
            Get
                Return Item("invisible")
            End Get
            Set(value As Object)
                Item("invisible") = value
            End Set
        End Property
        Public Property isLeavingHeli As Object
            Get
                Return Item("isLeavingHeli")
            End Get
            Set(value As Object)
                Item("isLeavingHeli") = value
            End Set
        End Property
    End Class

    Public Structure Model
        Public ReadOnly Name As String

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator
        Public Shared Operator =(a As Model, b As Model) As Boolean
            Return String.Equals(a.Name, b.Name, StringComparison.OrdinalIgnoreCase)
        End Operator
        Public Shared Operator <>(a As Model, b As Model) As Boolean
            Return Not a = b
        End Operator

        ''' <summary>Every model has the same plain size: 10 wide, 12 long, 4 high.</summary>
        Public Function GetDimensions() As Vector3
            ' Every model gets this same box here, while the real host reads each model's
            ' dimensions from the game; Vehicle.Size halves the Y, so every vehicle counts as 6
            ' units in radius.
            Return New Vector3(10, 12, 4)
        End Function

        Public ReadOnly Property isTrain As Boolean
            Get
                Return Name IsNot Nothing AndAlso Name.ToLowerInvariant().Contains("train")
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Name
        End Function
    End Structure

    Public Class Blip
        Public Color As BlipColor
        Public Position As Vector3
        Friend Deleted As Boolean

        ''' <summary>A blip on the map at a fixed point.</summary>
        Public Shared Function AddBlip(position As Vector3) As Blip
            Dim b As New Blip With {.Position = position}
            World.Blips.Add(b)
            Return b
        End Function

        Public Sub Delete()
            Deleted = True
        End Sub
    End Class

    ''' <summary>What the world holds: position, rotation (X pitch, Y roll, Z heading, degrees), velocity.</summary>
    Public MustInherit Class Entity
        Public ReadOnly Handle As Integer
        Public Model As Model
        Public Velocity As Vector3
        Public Visible As Boolean = True
        Public FreezePosition As Boolean
        Public Health As Single
        Public IsRequiredForMission As Boolean
        Public ReadOnly Metadata As New Metadata
        Public Blip As Blip
        Friend Deleted As Boolean
        Public AttachedTo As Entity
        Public AttachOffset As Vector3
        Private pos As Vector3
        Private rot As Vector3

        Protected Sub New(model As Model, position As Vector3, health As Single)
            World.LastHandle += 1
            Handle = World.LastHandle
            Me.Model = model
            pos = position
            Me.Health = health
        End Sub

        Public Overridable Property Position As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.GetOffsetPosition(AttachOffset)
                Return pos
            End Get
            Set(value As Vector3)
                pos = value
            End Set
        End Property

        Public Overridable Property Rotation As Vector3
            Get
                If AttachedTo IsNot Nothing Then Return AttachedTo.Rotation
                Return rot
            End Get
            Set(value As Vector3)
                rot = value
            End Set
        End Property

        Public Property Heading As Single
            Get
                Return Rotation.Z
            End Get
            Set(value As Single)
                rot = Rotation
                rot.Z = value
            End Set
        End Property

        Public ReadOnly Property Direction As Vector3
            Get
                Return GetOffsetPosition(Vector3.RelativeFront) - Position
            End Get
        End Property

        ''' <summary>Local X right, Y front, Z up, turned by heading and pitch.</summary>
        Public Function GetOffsetPosition(offset As Vector3) As Vector3
            Dim h As Double = Rotation.Z * Math.PI / 180, p As Double = Rotation.X * Math.PI / 180
            Dim front As New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
            Dim right As New Vector3(CSng(Math.Cos(h)), CSng(Math.Sin(h)), 0)
            Dim up As New Vector3(CSng(Math.Sin(h) * Math.Sin(p)), CSng(-Math.Cos(h) * Math.Sin(p)), CSng(Math.Cos(p)))
            Return Position + right * offset.X + front * offset.Y + up * offset.Z
        End Function

        Public Function GetOffset(worldPosition As Vector3) As Vector3
            Dim d As Vector3 = worldPosition - Position
            Dim r As Vector3 = GetOffsetPosition(Vector3.RelativeRight) - Position
            Dim f As Vector3 = GetOffsetPosition(Vector3.RelativeFront) - Position
            Dim u As Vector3 = GetOffsetPosition(Vector3.RelativeTop) - Position
            Return New Vector3(Vector3.Dot(d, r), Vector3.Dot(d, f), Vector3.Dot(d, u))
        End Function

        ''' <summary>A push adds to the velocity; the rotation part is recorded only.</summary>
        Public Sub ApplyForce(direction As Vector3, Optional rotation As Vector3 = Nothing)
            Native.Function.Record("ApplyForce", {Me, direction, rotation})
            Velocity += direction
        End Sub

        Public Sub ApplyForceRelative(direction As Vector3, Optional rotation As Vector3 = Nothing)
            Native.Function.Record("ApplyForceRelative", {Me, direction, rotation})
            Velocity += GetOffsetPosition(direction) - Position
        End Sub

        Public Function AttachBlip() As Blip
            Blip = Blip.AddBlip(Position)
            Return Blip
        End Function

        Public Sub Delete()
            Deleted = True
            If Blip IsNot Nothing Then Blip.Delete()
        End Sub

        Public Sub NoLongerNeeded()
            IsRequiredForMission = False
        End Sub

        Public ReadOnly Property isOnScreen As Boolean
            Get
                ' Only the Visible flag is read here; the real host asks the game whether the
                ' entity is in view.
                Return Visible
            End Get
        End Property

        Public Sub Detach()
            If AttachedTo Is Nothing Then Return
            Dim p As Vector3 = Position, r As Vector3 = Rotation
            AttachedTo = Nothing
            pos = p : rot = r
            Velocity = Vector3.Zero
        End Sub

        Friend Sub AttachTo(target As Entity, offset As Vector3)
            AttachedTo = target
            AttachOffset = offset
        End Sub

        Friend Overridable Function Size() As Single
            Return 1
        End Function

        Public Function isTouching(other As Entity) As Boolean
            ' The real host asks the game whether the two entities touch; here it is only a
            ' distance below the sum of both Size values (1 for most entities, 6 for a vehicle, so
            ' two vehicles touch under 12 units apart).
            Return other IsNot Nothing AndAlso Position.DistanceTo(other.Position) < Size() + other.Size()
        End Function

        Public Overrides Function ToString() As String
            Return Me.GetType().Name & "#" & Handle
        End Function

        Public Shared Operator =(a As Entity, b As Entity) As Boolean
            Return a Is b
        End Operator
        Public Shared Operator <>(a As Entity, b As Entity) As Boolean
            Return a IsNot b
        End Operator
    End Class

    Public Class Vehicle
        Inherits Entity
        Public EngineHealth As Single = 1000
        Public PetrolTankHealth As Single = 1000
        Public EngineRunning As Boolean
        Public CanBeDamaged As Boolean = True
        Public CanBeVisiblyDamaged As Boolean = True
        Public Dirtyness As Single
        Public DoorLock As DoorLock
        Public Livery As Integer
        Public Exploded As Boolean
        ''' <summary>Door angles by door id; a broken door has NaN.</summary>
        Public ReadOnly Doors As New Dictionary(Of Integer, Single)

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub

        ''' <summary>How fast it moves; setting it points the velocity along the vehicle.</summary>
        Public Property Speed As Single
            Get
                Return Velocity.Length()
            End Get
            Set(value As Single)
                Velocity = Direction * value
            End Set
        End Property

        Public ReadOnly Property isOnAllWheels As Boolean
            Get
                ' Only the height is tested here, true at or below 1; the real host asks the game
                ' whether all wheels are on the ground.
                Return Position.Z <= 1
            End Get
        End Property

        Public Function GetPedOnSeat(seat As VehicleSeat) As Ped
            Return World.Peds.FirstOrDefault(Function(p) Not p.Deleted AndAlso p.CurrentVehicle Is Me AndAlso p.Seat = seat)
        End Function

        Public Sub Explode()
            Exploded = True
            Health = 0 : EngineHealth = -1 : PetrolTankHealth = -1
            World.AddExplosion(Position, ExplosionType.Rocket, 1)
        End Sub

        Public Sub Repair()
            Exploded = False
            Health = 1000 : EngineHealth = 1000 : PetrolTankHealth = 1000
            Doors.Clear()
        End Sub

        Friend Overrides Function Size() As Single
            Return Model.GetDimensions().Y / 2
        End Function
    End Class

    Public Class [Object]
        Inherits Entity

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 1000)
        End Sub

        Public ReadOnly Property isAttachedSomewhere As Boolean
            Get
                Return AttachedTo IsNot Nothing
            End Get
        End Property

        Public Sub AttachToVehicle(vehicle As Vehicle, offset As Vector3, rotation As Vector3)
            If vehicle Is Nothing Then Throw New ArgumentNullException(NameOf(vehicle))
            ' The rotation argument is ignored here; the real host also turns the object by it on
            ' the vehicle.
            AttachTo(vehicle, offset)
        End Sub
    End Class

    Public Class Ped
        Inherits Entity
        Public Invincible As Boolean
        Public PreventRagdoll As Boolean
        Public Seat As VehicleSeat
        Public RagdollTime As Integer
        Public ReadOnly Variations As New Dictionary(Of Integer, Integer)
        Public ReadOnly Task As PedTasks
        Public ReadOnly Weapons As New WeaponCollection
        Public ReadOnly Euphoria As New EuphoriaControl
        Private vehicle As Vehicle

        Friend Sub New(model As Model, position As Vector3)
            MyBase.New(model, position, 200)
            Task = New PedTasks(Me)
        End Sub

        Public ReadOnly Property CurrentVehicle As Vehicle
            Get
                If vehicle IsNot Nothing AndAlso vehicle.Deleted Then vehicle = Nothing
                Return vehicle
            End Get
        End Property

        Public Overrides Property Position As Vector3
            Get
                If CurrentVehicle IsNot Nothing Then Return vehicle.Position
                Return MyBase.Position
            End Get
            Set(value As Vector3)
                If CurrentVehicle IsNot Nothing Then LeaveVehicle()
                MyBase.Position = value
            End Set
        End Property

        Public Overrides Property Rotation As Vector3
            Get
                If CurrentVehicle IsNot Nothing Then Return vehicle.Rotation
                Return MyBase.Rotation
            End Get
            Set(value As Vector3)
                MyBase.Rotation = value
            End Set
        End Property

        Public ReadOnly Property isAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public ReadOnly Property isInWater As Boolean
            Get
                ' Only a height below 0 counts as water here; the real host asks the game whether
                ' the ped is in water.
                Return Position.Z < 0
            End Get
        End Property

        Public Function isSittingInVehicle(v As Vehicle) As Boolean
            Return v IsNot Nothing AndAlso CurrentVehicle Is v
        End Function

        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            If v Is Nothing OrElse v.Deleted Then Return
            AttachedTo = Nothing
            vehicle = v
            Me.Seat = seat
        End Sub

        Friend Sub LeaveVehicle()
            If vehicle Is Nothing Then Return
            Dim p As Vector3 = vehicle.Position, r As Vector3 = vehicle.Rotation
            vehicle = Nothing
            MyBase.Position = p
            MyBase.Rotation = New Vector3(0, 0, r.Z)
        End Sub

        Public Sub Die()
            If Not Invincible Then Health = 0
        End Sub

        Public Sub ForceRagdoll(time As Integer, tumble As Boolean)
            ' The tumble argument is ignored and only the time is stored; the real host makes the
            ' ped go limp.
            RagdollTime = time
        End Sub

        Public Sub BecomeMissionCharacter()
            IsRequiredForMission = True
        End Sub

        ''' <summary>
        ''' Empty here; the real host stops the ped's current speech.
        ''' </summary>
        Public Sub CancelAmbientSpeech()
        End Sub

        ''' <summary>The local player for his own character; no other players are in this world.</summary>
        Public Function GetControllingPlayer() As Player
            If World.Player IsNot Nothing AndAlso World.Player.Character Is Me Then Return World.Player
            Return Nothing
        End Function
    End Class

    Public Class PedTasks
        Private ReadOnly ped As Ped
        Public Target As Vector3

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        ''' <summary>
        ''' Empty here, as is ClearAllImmediately below; the real host cancels the ped's tasks.
        ''' </summary>
        Public Sub ClearAll()
        End Sub

        Public Sub ClearAllImmediately()
        End Sub

        Public Sub [GoTo](position As Vector3)
            Target = position
        End Sub

        Public Sub WarpIntoVehicle(v As Vehicle, seat As VehicleSeat)
            ped.WarpIntoVehicle(v, seat)
        End Sub

        Public Sub LeaveVehicleImmediately(v As Vehicle)
            If ped.CurrentVehicle Is v Then ped.LeaveVehicle()
        End Sub

        ''' <summary>Turns the ped's vehicle toward the point and sets its speed.</summary>
        Public Sub DriveTo(position As Vector3, speed As Single, obeyTrafficLaws As Boolean)
            Target = position
            Dim v As Vehicle = ped.CurrentVehicle
            If v Is Nothing OrElse v.FreezePosition Then Return
            v.Rotation = Helper.DirectionToRotation(position - v.Position, 0)
            v.Speed = speed
        End Sub
    End Class

    Public Class WeaponCollection
        Private ReadOnly items As New Dictionary(Of Weapon, WeaponInfo)
        Default Public ReadOnly Property Item(w As Weapon) As WeaponInfo
            Get
                If Not items.ContainsKey(w) Then items(w) = New WeaponInfo
                Return items(w)
            End Get
        End Property
    End Class

    Public Class WeaponInfo
        Public Ammo As Integer
        ''' <summary>
        ''' Empty here; the real host makes the ped take this weapon in hand.
        ''' </summary>
        Public Sub [Select]()
        End Sub
    End Class

    Public Class EuphoriaControl
        Public ReadOnly BodyBalance As New EuphoriaBehaviour
    End Class

    Public Class EuphoriaBehaviour
        ''' <summary>
        ''' Empty here; the real host starts this behaviour on the ped for the duration.
        ''' </summary>
        Public Sub Start(duration As Integer)
        End Sub
    End Class

    Public Class Player
        Public ReadOnly Character As Ped
        Public IgnoredByEveryone As Boolean

        Friend Sub New(character As Ped)
            Me.Character = character
        End Sub

        ''' <summary>A new model gives the character the default look.</summary>
        Public Property Model As Model
            Get
                Return Character.Model
            End Get
            Set(value As Model)
                Character.Model = value
                Character.Variations.Clear()
            End Set
        End Property
    End Class

End Namespace
