' A GTA IV script that lets the player fly a jet with rockets, cannon, bombs, flares, extra camera
' modes and enemy spawning. The constructor sets the tick interval and remembers the player's
' model. loadSettingsAux then creates hidden helper objects, loads HUD textures and WAV sounds
' from Scripts\JetFiles, reserves native sound IDs, reads the configuration and creates the
' cameras that keyDown relies on. keyDown routes each key press through a chain of checks: livery
' cycling, flare reset, enemy spawning, camera cycling, weapon switching, rocket or bomb launch,
' and ejection. Most fields are timers, flags and handles shared by these steps.
Imports GTA
Imports System.Media
Imports System.Windows.Forms

Partial Public Class AirCombat_IV
    Inherits Script

    Private timeWaitLoadsettings As Double = 500
    Private iniFile As String = ""
    ''' <summary>
    ''' Invisible brick created in loadSettingsAux with collision turned off, as are the next two
    ''' objects.
    ''' </summary>
    Private soundAuxIdle As GTA.Object
    Private soundAuxAceel As GTA.Object
    Private soundAuxAceel2 As GTA.Object
    Private soundOffset As Double = 0
    Private soundOffsetAux As Double = 0
    Private ptfxEject As Integer
    Private multi As Double = 1
    Private multiAux As Double = 0

    Private lastJetHealth As Double = 1000

    ''' <summary>
    ''' The jet whose livery, position freeze and forward speed keyDown changes.
    ''' </summary>
    Private myJet As Vehicle = Nothing
    Private myFakeJet As Vehicle = Nothing

    Private actual20mm As Short = 0
    Private dot20mmPTFX As Integer = 0
    Private dot20mmPTFXTrace As Integer = 0
    ''' <summary>
    ''' Selected weapon, cycled by hkSwitchGun as 0 rocket, 1 cannon, 2 bomb and back to 0. The left
    ''' mouse button fires a rocket when it is 0 and drops a bomb when it is 2.
    ''' </summary>
    Private currWeapon As Short = 0
    Private timeShoot20mm As Short = 0
    Private trainList As List(Of trains) = New List(Of trains)
    Private trainListAux As List(Of trains) = New List(Of trains)
    Private bResetPL As Boolean = False
    Private timeWaitSoundRocket As Double = 0
    ''' <summary>
    ''' Player model captured in the constructor, before any change made while flying.
    ''' </summary>
    Private original_model As Model = Nothing

    Private PTFXMyJetSmoke As Integer = 0
    Private PTFXMyJetFire As Integer = 0

    Private rpmAnim As Double = 0

    Private width_Coef As Double
    Private height_Coef As Double
    Private myWidth As Short
    Private myHeight As Short
    Private myGameWidth As Short
    Private myGameHeight As Short
    Private useResolutionFix As Boolean = False

    ''' <summary>
    ''' Bombs can only be dropped while this is greater than 8.
    ''' </summary>
    Private groundDist As Double

    Private PTFXMyExp As Integer
    Private bExplodeMyJet As Boolean = True
    Private PTFXWater As Integer = 0

    Private timeWaterEffect As Double = 0
    Private timeKeepWaterEffect As Double = 0
    Private actualJetSpeed As Double = 40
    Private bWaterImpact As Boolean = False

    Private timeWaitCloseGears As Double = 0

    Private timeWaitOpenGears As Double = 0
    Private timeSearchIdleJets As Double = 5000

    Private bWarnEnemyMissileLock As Boolean = False
    Private bWarnMyMissileLock As Boolean = False

    Private bPlayerWasAlive As Boolean = True
    'st=spawn teleport
    Private st_height_teleport As Double
    Private st_height_teleport_back As Double

    Private st_time_check As Double
    Private st_time_check_aux As Double
    Private st_teleport_pos As Vector3

    Private st_teleport_pos_back As Vector3
    Private st_in_earth As Boolean = True

    ''' <summary>
    ''' Set when camMode enters 4. It is the pilot eye point in the jet's local frame, taken from
    ''' the character's position.
    ''' </summary>
    Private camPilotOffset As Vector3
    Private camPilotDir As Vector3
    Private camPilotOriginalDir As Vector3
    Private camPilotOriginalPlaneDir As Vector3

    ''' <summary>
    ''' When camMode becomes 4, the player character's visibility is set to the negation of this
    ''' flag.
    ''' </summary>
    Private camPilotHidePlayer As Boolean = False
    Private camPilotFixedRotation As Boolean = False
    Private timeResetPlayerInv As Double = 0
    Private moveForceMultAux As Double = 0.1

    Private bSpawnMenuON As Boolean = False

    ''' <summary>
    ''' Set to True each time the cockpit camera mode 4 is entered.
    ''' </summary>
    Private bFixedCockpitCam As Boolean = True
    Private camObjectAux As GTA.Object = Nothing
    Private bMustStop As Boolean = False
    Private bResetFaceDraw As Boolean = False
    Private search_for_helicopter As Boolean = True
    Private variation_0 As Short = 0
    Private variation_1 As Short = 0
    Private variation_2 As Short = 0

    Private variation_4 As Short = 0
    Private variation_5 As Short = 0

    Private variation_7 As Short = 0

    Private variation_9 As Short = 0

    'xbox control variables----------------------------------------------
    Private controllerState As Microsoft.Xna.Framework.Input.GamePadState
    Private lastXBoxPacket As Double = 0
    Private lastXBoxInput As Double = 0

    Private timeWaitShootRocket As Double = 0
    Private timeWaitShootBomb As Double = 0
    Private timeWaitSelectSMItem As Double = 0
    Private timeXControlSpawnMenuDown As Double = 0
    Private timeWaitMissileLock As Double = 300

    Private AimEase As Double = 1

    Private SM_Current_index As Short = 0
    ''' <summary>
    ''' Invisible, non-colliding brick created in loadSettingsAux.
    ''' </summary>
    Private SM_Obj_aux As GTA.Object = Nothing
    Private SM_actual_rocket As Short = 0
    Private SM_actual_cannon As Short = 0
    Private SM_actual_engine As Short = 0
    Private SM_type As Short = 0
    Private SM_TimeWaitPTFX As Double = 50

    Private hkShootRocket As Keys
    Private hkShootCannon As Keys
    Private hkDropBomb As Keys
    Private hkSwitchGun As Keys
    Private hkSpawnEnemy As Keys
    Private hkSpawnFugitive As Keys
    Private hkJetMoveDown As Keys
    Private hkJetMoveUp As Keys
    Private hkEject As Keys
    Private hkEnterJet As Keys
    Private hkSwitchCam As Keys
    Private hkFlare As Keys
    Private hkTurnLeft As Keys
    Private hkTurnRight As Keys
    Private hkRollLeft As Keys
    Private hkRollRight As Keys
    Private hkUp As Keys
    Private hkDown As Keys
    Private hkSpawnMenu As Keys
    Private hkNextMenuItem As Keys
    Private hkPrevMenuItem As Keys
    Private bFlapsHelpMode As Boolean = False
    Private bShowPosition As Boolean = False
    ''' <summary>
    ''' While True, keyDown hands every key to setupModeKeypress and skips all other handling.
    ''' </summary>
    Private bSetupHelpMode As Boolean = False

    ''' <summary>
    ''' Loaded from WAV files in loadSettingsAux. In camera mode 4 the rocket launch plays
    ''' sndRocket2 instead of sndRocket.
    ''' </summary>
    Private sndRocket As SoundPlayer = New Media.SoundPlayer
    Private sndEject As SoundPlayer = New Media.SoundPlayer
    Private sndAlarm As SoundPlayer = New Media.SoundPlayer
    Private sndMissileLock As SoundPlayer = New Media.SoundPlayer

    Private sndRocket2 As SoundPlayer = New Media.SoundPlayer
    Private sndAlarm2 As SoundPlayer = New Media.SoundPlayer
    Private sndMissileLock2 As SoundPlayer = New Media.SoundPlayer

    ''' <summary>
    ''' Native sound IDs reserved once in loadSettingsAux and reused. Each sound is stopped before
    ''' it is replayed on the same ID.
    ''' </summary>
    Private IDsndCannon As Integer = 0
    Private IDSndJetIdle As Integer = 0
    Private IDSndJetAccel As Integer = 0
    Private IDSndJetAccel2 As Integer = 0
    Private IDSndBombRelease As Integer = 0
    Private IDsndRocketMove As Integer = 0
    Private IDsndRocketMoveEnemy As Integer = 0
    Private timeWaitIDSndJetAccel As Double = 0

    Private camDeath As Camera
    ''' <summary>
    ''' Activated for any camMode above 0 and deactivated for mode 0. keyDown prints an error
    ''' instead if it does not exist.
    ''' </summary>
    Private camGun As Camera

    'camera variables-----------------------------------
    Private camMode As Short = 0

    Private bRocketCamON As Boolean = False
    Private tmpRocket As MR
    ''' <summary>
    ''' Jet currently locked. Whether it exists is passed to each rocket launch, and the reference
    ''' is stored on the launched rocket slot.
    ''' </summary>
    Private TJetLocked As TJet = Nothing
    Private jetEnemyAttacking As Vehicle = Nothing

    Private myRockets As List(Of GTA.Object) = New List(Of GTA.Object)
    Private tmpCannon As cannon

    Private texMissile As Texture
    Private texBomb As Texture
    Private texJet As Texture
    Private texRpm As Texture
    Private texMissileAlarm As Texture
    Private texMissileLocked As Texture
    Private texBackg As Texture
    Private texLineAux As Texture
    Private texBotton As Texture
    Private texFlares As Texture
    Private tmpEngine As engine

    Private enemyJet_shoot_cannon As Boolean
    Private enemyJet_shoot_rocket As Boolean
    Private enemyJet_cannon_dmg As Integer
    Private enemyJet_rocket_damage As Integer
    Private enemyJet_rocket_timewait As Integer
    Private maxRoundForEvade As Integer
    Private maxRoundForFugitiveEvade As Integer
    Private maxAutoSpawnEnemies As Short = 2
    Private timeLastAutoSpawnEnemies As Double = 0
    Private drawEnemyRectDist As Double = 350

    Private tmpTCustomJetCFG As TCustomJetCFG
    Private TCustomJetCFGList As List(Of TCustomJetCFG) = New List(Of TCustomJetCFG)
    Private myActualJet As TCustomJetCFG = Nothing
    ''' <summary>
    ''' Livery index, starting at 1. With skin_count 3, presses give 2 (shown as Skin: 3) and then
    ''' wrap to 0 (shown as Skin: 1).
    ''' </summary>
    Private actualSkin As Short = 1
    Private tmpExtra As jetExtras = Nothing

    Private tmpEnemyModel As EnemyModel
    Private timeOutMyFlare As Double = 0
    Private myFlareReleased As Boolean = False
    Private timeHKFlareDown As Double = 0
    Private timeWaitNextRelFlare As Double = 0
    Private timeShowFlareAux As Double = 0

    Private myFlares As List(Of Flare) = New List(Of Flare)
    Private myFlaresResetList As List(Of Flare) = New List(Of Flare)
    Private enemyFlares As List(Of Flare) = New List(Of Flare)

    Private timeWaitResetFlarePTFX As Double = 0
    Private tmpJet As TJet
    Private jetList As List(Of TJet) = New List(Of TJet)
    Private tmpHeli As THeli = Nothing
    Private heliList As List(Of THeli) = New List(Of THeli)

    ''' <summary>
    ''' Helicopter target stored on each launched rocket next to TJetLocked.
    ''' </summary>
    Private heliLocked As Vehicle = Nothing
    Private timeCheckHeli As Double = 0

    Private tmpTJetAP As TJetAP = Nothing
    Private TJetAPList As List(Of TJetAP) = New List(Of TJetAP)
    Private timeSetAP As Double = 1000

    ''' <summary>
    ''' Win32 INI read API. Auto lets the runtime choose ANSI or Unicode marshalling.
    ''' </summary>
    Private Declare Auto Function GetPrivateProfileString Lib "Kernel32" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpDefault As String, _
        ByVal lpReturnedString As System.Text.StringBuilder, _
        ByVal nSize As Int32, _
        ByVal lpFileName As String) As Int32

    ''' <summary>
    ''' Win32 INI write counterpart of GetPrivateProfileString.
    ''' </summary>
    Private Declare Auto Function WritePrivateProfileString Lib "Kernel32" ( _
        ByVal lpAppName As String, _
        ByVal lpKeyName As String, _
        ByVal lpString As String, _
        ByVal lpFileName As String) As Int32

    Public Sub New()
        ' Milliseconds between script ticks.
        Interval = 10
        original_model = Player.Model
        Game.Console.Print("Air Combat IV script by PelriRia v1.5.1, loading files...")
    End Sub

    ''' <summary>
    ''' One-time setup. It builds helper objects, textures, sounds, sound IDs, configuration and
    ''' cameras, in that order, and prints a completion line to the console.
    ''' </summary>
    Private Sub loadSettingsAux()
        ' Each helper brick is placed at a point around the player at the given distance, raised
        ' by WorldUp times the factor. It is hidden and its collision is turned off so it cannot
        ' affect play.
        soundAuxIdle = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(23) + Vector3.WorldUp * 7)
        soundAuxIdle.Visible = False
        Native.Function.Call("set_object_collision", soundAuxIdle, False)

        soundAuxAceel = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(3) + Vector3.WorldUp * 5)
        soundAuxAceel.Visible = False
        Native.Function.Call("set_object_collision", soundAuxAceel, False)

        soundAuxAceel2 = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(4) + Vector3.WorldUp * 7)
        soundAuxAceel2.Visible = False
        Native.Function.Call("set_object_collision", soundAuxAceel2, False)

        SM_Obj_aux = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(5) + Vector3.WorldUp * 7)
        SM_Obj_aux.Visible = False
        Native.Function.Call("set_object_collision", SM_Obj_aux, False)

        camObjectAux = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(6) + Vector3.WorldUp * 7)
        camObjectAux.Visible = False
        Native.Function.Call("set_object_collision", camObjectAux, False)

        ' File.ReadAllBytes uses a path relative to the working directory and throws if a file is
        ' absent, which stops the rest of the setup.
        texMissile = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\missile.png"))
        texBomb = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\bomb.png"))
        texJet = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\jet.png"))
        texRpm = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\speed.png"))
        texMissileAlarm = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\missile_alarm.png"))
        texMissileLocked = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\missileLocked.png"))
        texBackg = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\Back.png"))
        texLineAux = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\Line.png"))
        texBotton = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\Botton.png"))
        texFlares = New Texture(System.IO.File.ReadAllBytes(".\Scripts\JetFiles\Flare.png"))

        ' SoundPlayer.Load reads the WAV synchronously, so later Play calls do not have to load
        ' the file.
        sndRocket.SoundLocation = ".\Scripts\JetFiles\rocketLaunch.wav"
        sndRocket.Load()

        sndEject.SoundLocation = ".\Scripts\JetFiles\eject.wav"
        sndEject.Load()

        sndAlarm.SoundLocation = ".\Scripts\JetFiles\alarm.wav"
        sndAlarm.Load()

        sndMissileLock.SoundLocation = ".\Scripts\JetFiles\missileLock.wav"
        sndMissileLock.Load()

        sndRocket2.SoundLocation = ".\Scripts\JetFiles\rocketLaunch2.wav"
        sndRocket2.Load()

        sndAlarm2.SoundLocation = ".\Scripts\JetFiles\alarm2.wav"
        sndAlarm2.Load()

        sndMissileLock2.SoundLocation = ".\Scripts\JetFiles\missileLock2.wav"
        sndMissileLock2.Load()

        ' Each call reserves a separate native sound ID for one looping or repeated sound.
        IDSndJetIdle = Native.Function.Call(Of Integer)("get_sound_id")
        IDSndJetAccel = Native.Function.Call(Of Integer)("get_sound_id")
        IDSndJetAccel2 = Native.Function.Call(Of Integer)("get_sound_id")
        IDsndCannon = Native.Function.Call(Of Integer)("get_sound_id")
        IDSndBombRelease = Native.Function.Call(Of Integer)("get_sound_id")
        IDsndRocketMove = Native.Function.Call(Of Integer)("get_sound_id")
        IDsndRocketMoveEnemy = Native.Function.Call(Of Integer)("get_sound_id")

        ' Fixed numbers assigned before the configuration files are read.
        myWidth = 1680
        myHeight = 1050

        ' The general configuration is read first, then the jet configuration, then the
        ' acquirement positions.
        loadConfig()

        loadJetConfig()
        loadJetAquirementPos()

        ' Created here. keyDown checks that camGun exists before switching camera modes.
        camDeath = New Camera
        camGun = New Camera

        Game.Console.Print("Air Combat IV, load complete...")
    End Sub

    Private Sub msg(ByVal sMsg As String, ByVal time As Integer)
        ' Shows sMsg as an on-screen text line for time milliseconds.
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", sMsg, time, 1)
    End Sub

    ''' <summary>
    ''' Key handler. Each check is independent, so one key can trigger several actions, except that
    ''' a successful rocket launch or bomb drop leaves with Exit Sub before the later checks run.
    ''' </summary>
    Private Sub keyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyDown
        If bSetupHelpMode Then
            setupModeKeypress(e)
            Exit Sub
        End If

        Dim attempt As Short
        Dim speedBeforeFreeze As Double
        Dim rocketSlot As MR
        Dim bombSlot As MR

        ' Livery cycling works only in a jet that has at least one skin. The index wraps once it
        ' passes skin_count - 1.
        If isInJet() AndAlso e.Key = Keys.Subtract AndAlso myActualJet.skin_count > 0 Then
            actualSkin += 1
            If actualSkin > myActualJet.skin_count - 1 Then
                actualSkin = 0
            End If
            Native.Function.Call("SET_CAR_LIVERY", myJet, actualSkin)
            msg("Skin: " & (actualSkin + 1).ToString(), 2000)
        End If

        ' Pressing the flare key while no flare timeout is running zeroes the hold timer and the
        ' wait before the next release.
        If isInJet() AndAlso e.Key = hkFlare AndAlso timeOutMyFlare <= 0 Then
            timeHKFlareDown = 0
            timeWaitNextRelFlare = 0
        End If

        ' Tries to spawn up to three times, 50 ms apart, and stops at the first success. The key
        ' is passed on so spawnEnemyJet can tell an enemy spawn from a fugitive spawn.
        If isInJet() AndAlso (e.Key = hkSpawnEnemy OrElse e.Key = hkSpawnFugitive) Then
            For attempt = 1 To 3
                If spawnEnemyJet(e.Key, False) Then
                    Exit For
                End If
                Wait(50)
            Next
        End If

        If isInJet() AndAlso e.Key = hkSwitchCam Then
            If Exists(camGun) Then
                camMode += 1
                If camMode > 5 Then
                    camMode = 0
                End If
                ' Entering the cockpit view freezes the jet for 10 ms while the pilot offset and
                ' rotations are captured. It then unfreezes the jet and restores the speed read
                ' before the freeze with SET_CAR_FORWARD_SPEED.
                If camMode = 4 Then
                    Player.Character.Visible = Not camPilotHidePlayer
                    speedBeforeFreeze = myJet.Speed
                    myJet.FreezePosition = True
                    Wait(10)
                    ' The eye point is 0.7 up and 0.06 along the character's facing direction.
                    ' GetOffset converts it into the jet's local frame so it moves with the plane.
                    camPilotOffset = myJet.GetOffset(Player.Character.GetOffsetPosition(Vector3.WorldUp * 0.7F + Player.Character.Direction * 0.06F))
                    ' All three rotations start equal to the jet's current rotation.
                    camPilotDir = myJet.Rotation
                    camPilotOriginalDir = myJet.Rotation
                    camPilotOriginalPlaneDir = myJet.Rotation
                    myJet.FreezePosition = False
                    Native.Function.Call("SET_CAR_FORWARD_SPEED", myJet, speedBeforeFreeze)
                    bFixedCockpitCam = True
                Else
                    ' Leaving mode 4 for any other mode always makes the character visible again.
                    Player.Character.Visible = True
                End If
                If camMode > 0 Then
                    camGun.Activate()
                Else
                    camGun.Deactivate()
                End If
            Else
                msg("Error creating extra camera...", 3000)
            End If
        End If

        ' Weapon switching only happens while in the jet and when isJetOk allows it.
        If isInJet() AndAlso e.Key = hkSwitchGun AndAlso isJetOk() Then
            currWeapon += 1
            If currWeapon > 2 Then
                currWeapon = 0
            End If
            If currWeapon = 0 Then
                msg("Rocket", 1000)
            ElseIf currWeapon = 1 Then
                msg("Cannon", 1000)
            ElseIf currWeapon = 2 Then
                msg("Bomb", 1000)
            End If
        End If

        ' Scans the MRL slots in order and fires the first one that is enabled, not a bomb and not
        ' yet launched, provided launch returns True. If launch returns False, the next slot is
        ' tried. Exit Sub limits each press to one rocket.
        If (e.Key = hkShootRocket OrElse (currWeapon = 0 AndAlso e.Key = Keys.LButton)) AndAlso isInJet() AndAlso isJetOk() Then
            For Each rocketSlot In myActualJet.MRL
                If rocketSlot.enabled AndAlso Not rocketSlot.isBomb AndAlso Not rocketSlot.launched Then
                    ' The launch vector is the plane direction scaled by 2.5, together with
                    ' whether a jet is currently locked.
                    If rocketSlot.launch(planeDir() * 2.5, Exists(TJetLocked)) Then
                        timeWaitSoundRocket = 150
                        If camMode <> 4 Then
                            sndRocket.Play()
                        Else
                            sndRocket2.Play()
                        End If
                        ' The rocket-move sound is stopped and replayed on the new rocket, so it
                        ' follows only the latest rocket launched.
                        Native.Function.Call("stop_sound", IDsndRocketMove)
                        Native.Function.Call("PLAY_SOUND_FROM_object", IDsndRocketMove, myActualJet.soundRocketMove, rocketSlot.rocket)
                        timeWaitSoundRocket = 150
                        rocketSlot.timeOut = 3000
                        ' The locked jet and helicopter at the moment of launch are copied to the
                        ' slot. Later lock changes do not affect this rocket.
                        rocketSlot.TRocketsJetLocked = TJetLocked
                        rocketSlot.THeliLocked = heliLocked
                        Native.Function.Call("stop_ptfx", rocketSlot.ptfxExpID)
                        Exit Sub
                    End If
                End If
            Next
        End If

        ' A bomb needs groundDist above 8, together with hkDropBomb or the left button while
        ' weapon 2 is selected. The first enabled, unlaunched bomb slot is launched and the method
        ' exits.
        If (groundDist > 8 AndAlso (e.Key = hkDropBomb OrElse (currWeapon = 2 AndAlso e.Key = Keys.LButton))) AndAlso isInJet() AndAlso isJetOk() Then
            For Each bombSlot In myActualJet.MRL
                If bombSlot.enabled AndAlso bombSlot.isBomb AndAlso Not bombSlot.launched Then
                    ' Initial velocity is the plane direction divided by 1.5 and multiplied by
                    ' myJetSpeedAux, plus 50 downward. For a unit direction and a speed factor of
                    ' 60, that gives 40 forward and 50 down.
                    bombSlot.launch(planeDir() / 1.5 * myJetSpeedAux() + Vector3.WorldDown * 50, False)
                    bombSlot.timeOut = 3000
                    Native.Function.Call("stop_sound", IDSndBombRelease)
                    ' The bomb-release sound is restarted from the player's jet on its reserved
                    ' ID.
                    Native.Function.Call("PLAY_SOUND_FROM_vehicle", IDSndBombRelease, myActualJet.soundBombRelease, myJet)
                    Exit Sub
                End If
            Next
        End If

        ' Ejection is checked without the isInJet test that guards the other actions.
        If e.Key = hkEject Then
            ejectPilot()
        End If
    End Sub

End Class
