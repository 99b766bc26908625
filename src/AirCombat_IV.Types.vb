' Declares the data holders for the AirCombat_IV script: runtime state for each jet, with its
' spawn setup and a 20mm cannon that alternates sides, plus per-model configuration and small
' records for extras, enemy models, flares, trains, helicopters and jet spawn points. Most classes
' are plain field bags that other script code fills and reads; only TJet, trains and THeli carry
' behaviour. TJet.start works on the jet and pilot already held by the instance. The cannon
' cooldown in shoot20mm only advances when the method is called, scaled by Game.FPS, so the firing
' rate follows how often it is called.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms

Partial Public Class AirCombat_IV
    Inherits GTA.Script

    Partial Private Class TJet

        Public lastHealth As Double = 1000

        ' Parametres per als clons
        Public timeWait As Short = 1000

        ' timeShoot motrà quan s'ha de disparar un altre vegada
        Public rockets As New List(Of MR)

        ''' <summary>
        ''' Cannon cooldown, set to 10 after each shot and lowered on every later call until it is
        ''' zero or below.
        ''' </summary>
        Private timeShoot20mm As Short = 0
        ''' <summary>
        ''' Handles of the muzzle and tracer effects from the latest shot; shoot20mm stops both
        ''' before starting a new pair, so each jet keeps at most one pair alive.
        ''' </summary>
        Private dot20mmPTFX As Integer = 0
        Private dot20mmPTFXTrace As Integer = 0
        ''' <summary>
        ''' Chooses the firing side: 1 puts the effects at x offset +0.85, any other value at -0.85.
        ''' </summary>
        Private actual20mm As Short = 0

        Public PTFXFire As Integer = 0
        Public PTFXSmoke As Integer = 0
        Public PTFXExp As Integer = 0

        Public timeRemove As Short = -1000 ' Temps per eliminar un avió

        Public jetblip As Blip = Nothing ' AltBlip per als avions.

        Public timeWaitLaunch As Double = 0

        Public timeMissileAlarm As Double = 0
        Public timeMissileAlarmValue As Double = 300

        Public timeMissileLock As Double = 0
        Public timeMissileLockValue As Double = 300

        Public is_hunter As Boolean = False
        Public is_fugitive As Boolean = False

        Public isMP As Boolean = False
        Public bAutoSpawn As Boolean = False

        Public engines As New List(Of engine)

        Public bExplodeJet As Boolean = True

        Public lockedOnTarget As Boolean = False

        Public timeOutFlare As Double = 0
        Public flareReleased As Boolean = False

        ''' <summary>
        ''' start puts these four reset fields back to exactly these defaults, so a restarted jet
        ''' begins with the same reset state as a new one.
        ''' </summary>
        Public timeResetRot As Double = 100
        Public resetRot As Vector3 = Vector3.Zero
        Public resetHeading As Double = 0
        Public resetSpeed As Double = 0

        ''' <summary>
        ''' Has no initializer, so it reads 0 until start sets it to 100.
        ''' </summary>
        Public actualSpeed As Double
        Public checkPAux As Checkpoint = New Checkpoint() ' Pel tema només

        Public DamagedByPlayer As Boolean = False

        ''' <summary>
        ''' Brings a jet into flight: it turns on the engine, makes the pilot a mission character,
        ''' and gives a small upward push with an initial speed of 50. It then attaches and colours
        ''' the map blip and clears the reset-rotation state.
        ''' </summary>
        Public Sub start()
            Me.jet.EngineRunning = True
            Me.p.BecomeMissionCharacter()
            Me.jet.ApplyForce(Vector3.WorldUp * 5)
            Me.jet.Speed = 50
            ' The blip must be attached before its colour is set; hunters get colour 9 and every
            ' other jet gets colour 5.
            Me.jetblip = Me.jet.AttachBlip()
            If Me.is_hunter Then
                Me.jetblip.Color = CType(9, BlipColor)
            Else
                Me.jetblip.Color = CType(5, BlipColor)
            End If
            Me.resetRot = Vector3.Zero
            Me.resetHeading = 0
            Me.resetSpeed = 0
            Me.timeResetRot = 100

            Me.actualSpeed = 100
        End Sub

        ''' <summary>
        ''' Fires one cannon round from 5 units ahead of the jet, along its direction, to vecPosFin
        ''' with the given damage. Calls made during the cooldown only count it down.
        ''' </summary>
        Public Sub shoot20mm(ByVal vecPosFin As Vector3, ByVal dmg As Integer)
            ' Si falta temps per poder tornar a disparar: Ens en podem anar sense fer res.
            If Me.timeShoot20mm > 0 Then
                ' With the game at 25 FPS the step is 10, so the cooldown goes from 10 to 0 in one
                ' skipped call and the cannon fires every second call. At 50 FPS the step is 5, so
                ' two calls are skipped and it fires every third call.
                Me.timeShoot20mm -= (10 * (25 / Game.FPS))
                Return
            End If

            Me.timeShoot20mm = 10
            ' The old effects are stopped before new ones start, so flashes do not pile up on the
            ' jet.
            Native.Function.Call("stop_ptfx", Me.dot20mmPTFX)
            Native.Function.Call("stop_ptfx", Me.dot20mmPTFXTrace)

            If Me.actual20mm = 1 Then
                Me.dot20mmPTFX = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_machine", Me.jet, 0.85, 2.0, -0.3, 0, 0, 90.0, 2.0)
                Me.dot20mmPTFXTrace = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "wpn_bullet_trace", Me.jet, 0.85, 2.0, -0.3, -90.0, 0, 0, 3.0)
            Else
                Me.dot20mmPTFX = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_machine", Me.jet, -0.85, 2.0, -0.3, 0, 0, 90.0, 2.0)
                Me.dot20mmPTFXTrace = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "wpn_bullet_trace", Me.jet, -0.85, 2.0, -0.3, -90.0, 0, 0, 3.0)
            End If

            ' Calculem el punt on sortiràn les bales
            Dim Bpos As Vector3 = Me.jet.Position + (Me.jet.Direction * 5.0F)

            ' Disparem  bales .
            Native.Function.Call("FIRE_SINGLE_BULLET", Bpos.X, Bpos.Y, Bpos.Z, vecPosFin.X, vecPosFin.Y, vecPosFin.Z, dmg)

            ' Flips between 0 and 1 after each shot, so consecutive rounds come from opposite
            ' sides.
            Me.actual20mm += 1

            If Me.actual20mm > 1 Then
                Me.actual20mm = 0
            End If
        End Sub

    End Class

    ' Model per càrrega de metadades
    Private Class TCustomJetCFG
        Public jetModel As Model
        Public fileName As String
        Public display_name As String
        Public console_cmd_spawn As String

        Public pilot_model As Model
        Public enemy_model As Model

        Public sEnemy_model As String

        Public maxJetSpeed As Double

        Public use_fake_jet As Boolean

        ' Engines
        Public engineList As New List(Of engine)
        ''' <summary>
        ''' These three have no As clause, so they are Object and take whatever value is assigned.
        ''' </summary>
        Public engineMinFxSize
        Public engineIdleFxSize
        Public engineMaxFxSize

        ' Weapons
        Public cannList As New List(Of cannon)
        ''' <summary>
        ''' The cannon index and count both start at 0 and are independent of how many entries
        ''' cannList holds.
        ''' </summary>
        Public actualCannon As Short = 0
        Public cannonCount As Short = 0

        Public MRL As New List(Of MR)
        Public MRLReset As New List(Of MR)

        Public cam1_ahead_Offset As Double
        Public cam1_up_offset As Double

        Public cam2_ahead_Offset As Double
        Public cam2_up_offset As Double

        Public cam3_ahead_Offset As Double
        Public cam3_up_offset As Double

        ' Sounds
        Public soundCannon As String
        Public soundJetIdle As String
        Public soundJetAccel As String
        Public soundJetAccel2 As String

        Public soundBombRelease As String
        Public soundRocketMove As String

        ' Animacions de l'avió
        Public wingsAngle As Double = 20.0
        Public maxWingAngle As Double = 0.0

        Public idleFlapsAngle As Double

        Public minFlapsAngle As Double
        Public maxFlapsAngle As Double

        Public rudder_idle_angle As Double
        Public rudder_min_angle As Double
        Public rudder_max_angle As Double

        Public gears_closed_angle As Double
        Public gears_open_angle As Double

        Public elevator_idle_angle As Double
        Public elevator_min_angle As Double
        Public elevator_max_angle As Double

        Public cockpit_id As Short ' Cockpit.

        Public left_wing_id As Short
        Public right_wing_id As Short ' ID de part del model que fa de l'ala dreta.

        Public left_flap_id As Short
        Public right_flap_id As Short ' ID de part del model que fa de l'ala dreta.

        Public back_gears_r_id As Short
        Public back_gears_l_id As Short ' ID de part del model que fa de les rodes de darrere.
        Public front_gears_r_id As Short
        Public front_gears_l_id As Short ' ID de part del model que fa de les rodes de davant.

        Public rudder_1_id As Short ' ID de part del model que fa de la cua (Elevador i timo).
        Public rudder_2_id As Short ' ID de part del model que fa de la cua (Elevador i timo).

        Public elevator_1_id As Short
        Public elevator_2_id As Short

        Public moveLeftForce As Double
        Public moveRightForce As Double
        Public rollLeftForce As Double
        Public rollRightForce As Double
        Public moveUpForce As Double
        Public moveDownForce As Double

        ''' <summary>
        ''' Stays Nothing until a preview texture is assigned.
        ''' </summary>
        Public texPreview As GTA.Texture = Nothing

        Public extraList As New List(Of jetExtras)
        ''' <summary>
        ''' The skin count and the selected skin both start at 0.
        ''' </summary>
        Public skin_count As Short = 0
        Public skin As Short = 0

    End Class

    Private Class jetExtras
        Public extraID As Short
        Public initiallyEnabled As Boolean
        Public activateWhenFireCannon As Boolean
        Public activateWhenFireRocket As Boolean
        Public activateWhenFireBomb As Boolean
        Public activateWhenReleaseFlares As Boolean
        Public hotkey As Keys
        Public autoOffTime As Double
        ''' <summary>
        ''' The only field here with an explicit starting value; the other fields keep their type
        ''' defaults until they are filled.
        ''' </summary>
        Public timeOutToggle As Double = 0
        Public bShowing As Boolean
    End Class

    ' Tria d'enemics personalitzats .
    Private Class EnemyModel
        Public model As String
        Public jet_model As Short

        Public back_gear_l As Short
        Public back_gear_r As Short
        Public front_gear_l As Short
        Public front_gear_r As Short

        Public flaps_r As Short
        Public flaps_l As Short
        Public flap_idle_angle As Double

        Public gears_closed_angle As Double
    End Class
    Private Class Flare
        Public flareObj As GTA.Object = Nothing
        Public PTFXFlare As Integer = 0
    End Class


    ''' <summary>
    ''' Records a vehicle's placement so an object can be made from it later; bCreate starts True,
    ''' and train stays Nothing until such an object is assigned.
    ''' </summary>
    Private Class trains
        Public pos As Vector3
        Public rot As Vector3
        Public vel As Vector3
        Public m As Model
        Public train As GTA.Object = Nothing

        Public bCreate As Boolean = True
        Public speed As Double

        ''' <summary>
        ''' Copies position, rotation, speed and model from the vehicle; vel is left at its default.
        ''' </summary>
        Public Sub New(v As Vehicle)
            Me.pos = v.Position
            Me.rot = v.Rotation
            Me.speed = v.Speed
            Me.m = v.Model
        End Sub
    End Class

    Private Class THeli
        Public heli As Vehicle = Nothing
        Public heliBlip As Blip = Nothing

        Public timeMissileLockValue As Double = 0
        Public timeMissileLock As Double = 0

        Public isMP As Boolean = False

        ''' <summary>
        ''' Needs a live vehicle, because it attaches the blip and sets colour 6 at once.
        ''' </summary>
        Public Sub New(ByVal v As Vehicle)
            Me.heli = v
            Me.heliBlip = v.AttachBlip()
            Me.heliBlip.Color = CType(6, BlipColor)
        End Sub
    End Class

    ''' <summary>
    ''' Describes a jet spawn point, with a checkpoint drawn from the diameter, position and colour
    ''' fields, plus an optional auto-created jet and map blip.
    ''' </summary>
    Private Class TJetAP
        Public diameter As Double
        Public heading As Double
        Public checkPos As Vector3
        Public jetPos As Vector3
        ''' <summary>
        ''' Each spawn point gets its own Checkpoint instance when it is constructed.
        ''' </summary>
        Public cp As Checkpoint = New Checkpoint()
        Public cpAlpha As Short
        Public cpRcolor As Short
        Public cpGcolor As Short
        Public cpBcolor As Short

        ''' <summary>
        ''' No jet is auto-created by default, and createdJet stays Nothing until a vehicle is
        ''' stored in it.
        ''' </summary>
        Public autoCreateJet As Boolean = False
        Public createdJet As Vehicle = Nothing
        Public jetModel As Model = Nothing

        Public resetPosition As Boolean = True
        Public checkPVisible As Boolean = True
        Public showOnMap As Boolean = True
        Public tblip As Blip = Nothing

        Public display_name As String = ""
        Public skin As Short = 0
    End Class

End Class
