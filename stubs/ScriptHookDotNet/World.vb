' Stand-in for the game world: what the script creates and finds, on flat ground at Z 0 with
' water below it. Step moves it on by one script tick.
Namespace GTA

    Public NotInheritable Class World
        Friend Shared LastHandle As Integer
        Friend Shared Random As New Random(1)
        Public Shared ReadOnly Vehicles As New List(Of Vehicle)
        Public Shared ReadOnly Peds As New List(Of Ped)
        Public Shared ReadOnly Objects As New List(Of [Object])
        Public Shared ReadOnly Blips As New List(Of Blip)
        Public Shared Player As Player
        ''' <summary>How long the player has been dead, in ms; the game brings him back after RespawnTime.</summary>
        Public Shared DeadTime As Integer
        Public Const RespawnTime As Integer = 3000

        Friend Shared Sub Reset()
            Vehicles.Clear() : Peds.Clear() : Objects.Clear() : Blips.Clear()
            LastHandle = 0
            Random = New Random(1)
            DeadTime = 0
            Player = New Player(CreatePed("player", New Vector3(0, 0, 0)))
        End Sub

        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            Dim v As New Vehicle(model, position)
            Vehicles.Add(v)
            Return v
        End Function

        Public Shared Function CreatePed(model As Model, position As Vector3) As Ped
            Dim p As New Ped(model, position)
            Peds.Add(p)
            Return p
        End Function

        Public Shared Function CreateObject(model As Model, position As Vector3) As [Object]
            Dim o As New [Object](model, position)
            Objects.Add(o)
            Return o
        End Function

        Public Shared Function GetVehicles(position As Vector3, radius As Single) As Vehicle()
            Return Vehicles.Where(Function(v) Not v.Deleted AndAlso v.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        Public Shared Function GetAllVehicles(model As Model) As Vehicle()
            Return Vehicles.Where(Function(v) Not v.Deleted AndAlso v.Model = model).ToArray()
        End Function

        Public Shared Function GetClosestVehicle(position As Vector3, radius As Single, model As Model) As Vehicle
            Return GetVehicles(position, radius).Where(Function(v) v.Model = model).OrderBy(Function(v) v.Position.DistanceTo(position)).FirstOrDefault()
        End Function

        Public Shared Function GetPeds(position As Vector3, radius As Single) As Ped()
            Return Peds.Where(Function(p) Not p.Deleted AndAlso p.Position.DistanceTo(position) <= radius).ToArray()
        End Function

        ''' <summary>
        ''' The type is ignored and Z is always 0, whereas the real host asks the game for the
        ''' ground height at that point.
        ''' </summary>
        Public Shared Function GetGroundPosition(position As Vector3, type As GroundType) As Vector3
            Return position.ToGround()
        End Function

        ''' <summary>
        ''' Only position, type and power are recorded; nothing is damaged or pushed, and the
        ''' optional arguments are ignored, unlike the real call, which sets off an explosion in the
        ''' game.
        ''' </summary>
        Public Shared Sub AddExplosion(position As Vector3, type As ExplosionType, power As Single, Optional playSound As Boolean = True, Optional noVisual As Boolean = False, Optional camShake As Single = 1)
            Native.Function.Record("AddExplosion", {position, type, power})
        End Sub

        ''' <summary>One tick of ms: vehicles and loose objects move at their velocity, peds on
        ''' foot fall to the ground, and a dead player comes back after RespawnTime.</summary>
        Friend Shared Sub [Step](ms As Integer)
            Dim dt As Single = ms / 1000.0F
            For Each e As Entity In Vehicles.Cast(Of Entity)().Concat(Objects).ToList()
                If e.Deleted OrElse e.FreezePosition OrElse e.AttachedTo IsNot Nothing Then Continue For
                e.Position += e.Velocity * dt
            Next
            For Each p As Ped In Peds
                If p.Deleted OrElse p.FreezePosition OrElse p.CurrentVehicle IsNot Nothing OrElse p.AttachedTo IsNot Nothing Then Continue For
                If p.Position.Z > 0 OrElse p.Velocity.Z > 0 Then p.Velocity += Vector3.WorldDown * 9.8F * dt
                Dim pos As Vector3 = p.Position + p.Velocity * dt
                If pos.Z <= 0 AndAlso p.Position.Z >= 0 Then pos.Z = 0 : p.Velocity = Vector3.Zero
                p.Position = pos
            Next
            Dim me_ As Ped = Player.Character
            If me_.isAlive Then
                DeadTime = 0
            Else
                DeadTime += ms
                If DeadTime >= RespawnTime Then
                    me_.LeaveVehicle()
                    me_.Position = me_.Position.ToGround()
                    me_.Velocity = Vector3.Zero
                    me_.Health = 200
                    DeadTime = 0
                End If
            End If
        End Sub
    End Class

End Namespace
