' Stand-in for the script host's native calls: every call is recorded, and the ones whose effect
' the script reads back act on the plain world.
Namespace GTA.Native

    Public Class Parameter
        Public ReadOnly Value As Object
        Private Sub New(value As Object)
            Me.Value = value
        End Sub
        Public Shared Widening Operator CType(v As Integer) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Single) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Double) As Parameter
            Return New Parameter(CSng(v))
        End Operator
        Public Shared Widening Operator CType(v As Boolean) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As String) As Parameter
            Return New Parameter(v)
        End Operator
        Public Shared Widening Operator CType(v As Entity) As Parameter
            Return New Parameter(v)
        End Operator
    End Class

    Public NotInheritable Class [Function]
        Private Shared lastId As Integer

        Public Shared Sub [Call](name As String, ParamArray args As Parameter())
            Run(name, args)
        End Sub

        Public Shared Function [Call](Of T)(name As String, ParamArray args As Parameter()) As T
            Return CType(Run(name, args), T)
        End Function

        Friend Shared Sub Record(name As String, args As Object())
            Dim text As IEnumerable(Of String) = args.Select(Function(a) If(TypeOf a Is Single, CSng(a).ToString("0.###", Globalization.CultureInfo.InvariantCulture), If(a Is Nothing, "Nothing", a.ToString())))
            Host.Natives.Add(name & "(" & String.Join(", ", text) & ")")
        End Sub

        Private Shared Function Run(name As String, args As Parameter()) As Object
            Dim a As Object() = args.Select(Function(p) If(p Is Nothing, Nothing, p.Value)).ToArray()
            Record(name, a)
            Select Case name.ToUpperInvariant()
                Case "GET_SOUND_ID", "START_PTFX", "START_PTFX_ON_VEH", "START_PTFX_ON_OBJ"
                    lastId += 1
                    Return lastId
                Case "PRINT_STRING_WITH_LITERAL_STRING_NOW"
                    Host.Print("msg", CStr(a(1)))
                Case "SET_CAR_FORWARD_SPEED"
                    CType(a(0), Vehicle).Speed = CSng(a(1))
                Case "WARP_CHAR_FROM_CAR_TO_COORD"
                    CType(a(0), Ped).Position = New Vector3(CSng(a(1)), CSng(a(2)), CSng(a(3)))
                Case "ATTACH_OBJECT_TO_CAR", "ATTACH_CAR_TO_CAR"
                    CType(a(0), Entity).AttachTo(CType(a(1), Entity), New Vector3(CSng(a(3)), CSng(a(4)), CSng(a(5))))
                Case "SET_OBJECT_INITIAL_VELOCITY"
                    CType(a(0), Entity).Velocity = New Vector3(CSng(a(1)), CSng(a(2)), CSng(a(3)))
                Case "SET_CAR_LIVERY"
                    CType(a(0), Vehicle).Livery = CInt(a(1))
                Case "CONTROL_CAR_DOOR"
                    CType(a(0), Vehicle).Doors(CInt(a(1))) = CSng(a(3))
                Case "OPEN_CAR_DOOR"
                    CType(a(0), Vehicle).Doors(CInt(a(1))) = 1
                Case "SHUT_CAR_DOOR"
                    CType(a(0), Vehicle).Doors(CInt(a(1))) = 0
                Case "BREAK_CAR_DOOR"
                    CType(a(0), Vehicle).Doors(CInt(a(1))) = Single.NaN
                ' Here a collision only means lying at or below Z 0 or touching a live vehicle or
                ' ped other than the one the object is attached to, not the game's collision test.
                Case "HAS_OBJECT_COLLIDED_WITH_ANYTHING"
                    Dim o As Entity = CType(a(0), Entity)
                    If o.Position.Z <= 0 Then Return True
                    Return World.Vehicles.Cast(Of Entity)().Concat(World.Peds).Any(Function(e) Not e.Deleted AndAlso e IsNot o.AttachedTo AndAlso o.isTouching(e))
                Case "IS_OBJECT_IN_WATER", "IS_CAR_IN_WATER"
                    Return CType(a(0), Entity).Position.Z < 0
                Case "GET_CHAR_DRAWABLE_VARIATION"
                    Dim v As Integer = 0
                    CType(a(0), Ped).Variations.TryGetValue(CInt(a(1)), v)
                    Return v
                Case "SET_CHAR_COMPONENT_VARIATION"
                    CType(a(0), Ped).Variations(CInt(a(1))) = CInt(a(2))
            End Select
            Return Nothing
        End Function
    End Class

End Namespace
