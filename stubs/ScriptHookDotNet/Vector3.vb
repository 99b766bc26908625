' Stand-in for the script host's GTA.Vector3: a plain 3D vector (X east, Y north, Z up).
Namespace GTA

    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3 = New Vector3(0, 0, 0)
        Public Shared ReadOnly Property WorldUp As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property WorldDown As Vector3 = New Vector3(0, 0, -1)
        Public Shared ReadOnly Property WorldNorth As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property WorldSouth As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property WorldEast As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property WorldWest As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeFront As Vector3 = New Vector3(0, 1, 0)
        Public Shared ReadOnly Property RelativeBack As Vector3 = New Vector3(0, -1, 0)
        Public Shared ReadOnly Property RelativeRight As Vector3 = New Vector3(1, 0, 0)
        Public Shared ReadOnly Property RelativeLeft As Vector3 = New Vector3(-1, 0, 0)
        Public Shared ReadOnly Property RelativeTop As Vector3 = New Vector3(0, 0, 1)
        Public Shared ReadOnly Property RelativeBottom As Vector3 = New Vector3(0, 0, -1)

        Public Function Length() As Single
            Return CSng(Math.Sqrt(X * X + Y * Y + Z * Z))
        End Function

        Public Function DistanceTo(v As Vector3) As Single
            Return (Me - v).Length()
        End Function

        Public Function DistanceTo2D(v As Vector3) As Single
            Return CSng(Math.Sqrt((X - v.X) ^ 2 + (Y - v.Y) ^ 2))
        End Function

        ''' <summary>A point at the given distance from this one, in a random horizontal direction.</summary>
        Public Function Around(distance As Single) As Vector3
            Dim a As Double = World.Random.NextDouble() * 2 * Math.PI
            Return New Vector3(CSng(X + Math.Cos(a) * distance), CSng(Y + Math.Sin(a) * distance), Z)
        End Function

        ''' <summary>The ground is flat at Z 0.</summary>
        Public Function ToGround() As Vector3
            ' Unlike the game, which looks up the ground height under the point, this stub keeps X
            ' and Y and sets Z to 0.
            Return New Vector3(X, Y, 0)
        End Function

        Public Shared Function Normalize(v As Vector3) As Vector3
            Dim l As Single = v.Length()
            If l = 0 Then Return Zero
            Return v / l
        End Function

        Public Shared Function Dot(a As Vector3, b As Vector3) As Single
            Return a.X * b.X + a.Y * b.Y + a.Z * b.Z
        End Function

        Public Shared Operator +(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3, b As Vector3) As Vector3
            Return New Vector3(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3) As Vector3
            Return New Vector3(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X * f, a.Y * f, a.Z * f)
        End Operator
        Public Shared Operator *(f As Single, a As Vector3) As Vector3
            Return a * f
        End Operator
        Public Shared Operator /(a As Vector3, f As Single) As Vector3
            Return New Vector3(a.X / f, a.Y / f, a.Z / f)
        End Operator
        Public Shared Operator =(a As Vector3, b As Vector3) As Boolean
            Return a.X = b.X AndAlso a.Y = b.Y AndAlso a.Z = b.Z
        End Operator
        Public Shared Operator <>(a As Vector3, b As Vector3) As Boolean
            Return Not a = b
        End Operator

        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "X:{0:0.##} Y:{1:0.##} Z:{2:0.##}", X, Y, Z)
        End Function
    End Structure

    Public NotInheritable Class Helper
        ''' <summary>Rotation in degrees: X pitch, Y roll, Z heading (0 north, 90 west).</summary>
        Public Shared Function DirectionToRotation(direction As Vector3, roll As Single) As Vector3
            Dim d As Vector3 = Vector3.Normalize(direction)
            Return New Vector3(CSng(Math.Asin(Math.Max(-1, Math.Min(1, d.Z))) * 180 / Math.PI), roll, CSng(Math.Atan2(-d.X, d.Y) * 180 / Math.PI))
        End Function
    End Class

End Namespace
