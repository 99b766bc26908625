' Stand-in for the script host's Game, cameras, drawing and the small types the script uses.
Imports System.Drawing
Imports System.Windows.Forms

Namespace GTA

    Public Enum GameKey
        MoveForward = 1
        MoveBackward = 2
        MoveLeft = 3
        MoveRight = 4
        Attack = 5
        VehicleFlyThrottleUp = 6
        VehicleFlyThrottleDown = 7
        VehicleFlyRollLeftOnly = 8
        VehicleFlyRollRightOnly = 9
    End Enum

    Public Enum GameEpisode
        GTAIV
        TLAD
        TBOGT
    End Enum

    Public Enum BlipColor
        White = 0
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum DoorLock
        None = 0
    End Enum

    Public Enum ExplosionType
        Rocket
    End Enum

    Public Enum GroundType
        Closest
        NextAboveCurrent
    End Enum

    Public Enum Weapon
        Unarmed
        Episodic_21
    End Enum

    Public Class Font
    End Class

    Public Class Texture
        Public ReadOnly Data As Byte()
        Public Sub New(data As Byte())
            Me.Data = data
        End Sub
    End Class

    Public Class Checkpoint
        Public Position As Vector3
        Public Diameter As Single
        Public Color As Color
        Public Visible As Boolean
    End Class

    Public Class Light
        Public Position As Vector3
        Public Intensity As Single
        Public Enabled As Boolean
        Public Color As Color
    End Class

    Public Class Camera
        Public Position As Vector3
        Public Rotation As Vector3
        Public FOV As Single = 45

        Public Property Direction As Vector3
            Get
                Dim h As Double = Rotation.Z * Math.PI / 180, p As Double = Rotation.X * Math.PI / 180
                Return New Vector3(CSng(-Math.Sin(h) * Math.Cos(p)), CSng(Math.Cos(h) * Math.Cos(p)), CSng(Math.Sin(p)))
            End Get
            Set(value As Vector3)
                Rotation = Helper.DirectionToRotation(value, Rotation.Y)
            End Set
        End Property

        Public ReadOnly Property Heading As Single
            Get
                Return Rotation.Z
            End Get
        End Property

        Public ReadOnly Property isActive As Boolean
            Get
                Return Game.ActiveCamera Is Me
            End Get
        End Property

        Public Sub Activate()
            Game.ActiveCamera = Me
        End Sub

        Public Sub Deactivate()
            If isActive Then Game.ActiveCamera = Nothing
        End Sub

        Public Sub LookAt(target As Entity)
            Direction = target.Position - Position
        End Sub
    End Class

    Public Class GameConsole
        Public Sub Print(text As String)
            Host.Print("console", text)
        End Sub
    End Class

    Public Class MouseState
        Public Movement As PointF
    End Class

    Public NotInheritable Class Game
        Public Shared ReadOnly Console As New GameConsole
        Public Shared ReadOnly Mouse As New MouseState
        Public Shared TimeScale As Single = 1
        Public Shared FadedOut As Boolean
        Friend Shared ActiveCamera As Camera

        Public Shared ReadOnly Property FPS As Single
            Get
                ' Fixed here; the real host reports the game's measured frame rate.
                Return 25
            End Get
        End Property

        Public Shared ReadOnly Property Resolution As Size
            Get
                ' Fixed here; the real host returns the game's actual screen size.
                Return New Size(1680, 1050)
            End Get
        End Property

        Public Shared ReadOnly Property CurrentEpisode As GameEpisode
            Get
                ' Always GTAIV here; the real host reports the episode that is running.
                Return GameEpisode.GTAIV
            End Get
        End Property

        Public Shared Function isKeyPressed(key As Keys) As Boolean
            Return Host.HeldKeys.Contains(key)
        End Function

        Public Shared Function isGameKeyPressed(key As GameKey) As Boolean
            Return Host.HeldGameKeys.Contains(key)
        End Function

        Public Shared Sub FadeScreenOut(time As Integer, wait As Boolean)
            ' Time and wait are ignored and the flag changes at once; the real host fades over the
            ' given time and can wait for it.
            FadedOut = True
        End Sub

        Public Shared Sub FadeScreenIn(time As Integer, wait As Boolean)
            ' As with FadeScreenOut, time and wait are ignored here, unlike the real host's
            ' gradual fade.
            FadedOut = False
        End Sub

        ''' <summary>The game's own camera, behind the player and looking where he looks.</summary>
        Public Shared ReadOnly Property DefaultCamera As Camera
            Get
                Dim c As New Camera
                Dim p As Ped = World.Player.Character
                c.Rotation = New Vector3(0, 0, p.Heading)
                c.Position = p.Position - c.Direction * 5 + Vector3.WorldUp * 2
                Return c
            End Get
        End Property

        Public Shared ReadOnly Property CurrentCamera As Camera
            Get
                Return If(ActiveCamera, DefaultCamera)
            End Get
        End Property
    End Class

    Public Class GraphicsEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As New Graphics
    End Class

    ''' <summary>Records what one frame draws, a line each.</summary>
    Public Class Graphics
        Public ReadOnly Drawn As New List(Of String)

        Public Sub DrawText(text As String, x As Single, y As Single, color As Color)
            Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "text {0:0} {1:0} ""{2}""", x, y, text))
        End Sub

        Public Sub DrawSprite(texture As Texture, x As Single, y As Single, width As Single, height As Single, rotation As Single, color As Color)
            Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "sprite {0:0} {1:0} {2:0}x{3:0} argb {4},{5},{6},{7}", x, y, width, height, color.A, color.R, color.G, color.B))
        End Sub

        Public Sub DrawLine(x1 As Single, y1 As Single, x2 As Single, y2 As Single, width As Single, color As Color)
            Drawn.Add(String.Format(Globalization.CultureInfo.InvariantCulture, "line {0:0} {1:0} {2:0} {3:0} argb {4},{5},{6},{7}", x1, y1, x2, y2, color.A, color.R, color.G, color.B))
        End Sub
    End Class

    Public Class KeyEventArgs
        Inherits EventArgs
        Public ReadOnly Key As Keys
        Public Sub New(key As Keys)
            Me.Key = key
        End Sub
    End Class

    Public Class ConsoleEventArgs
        Inherits EventArgs
        Public ReadOnly Command As String
        Private ReadOnly parameters As String()

        Public Sub New(line As String)
            Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
            Command = If(words.Length > 0, words(0), "")
            parameters = words.Skip(1).ToArray()
        End Sub

        Public ReadOnly Property ParameterCount As Integer
            Get
                Return parameters.Length
            End Get
        End Property

        Public ReadOnly Property Parameter(index As Integer) As String
            Get
                Return parameters(index)
            End Get
        End Property
    End Class

End Namespace
