' Loads the mod's settings and data files, and defines the small rocket, cannon and engine classes
' that those files fill in. loadConfig writes any missing default into the script's Settings,
' reads every value back into fields, then saves. loadJetConfig and loadJetAquirementPos walk INI
' files through ReadINI. ReadINI reads whichever file the shared iniFile field names, so each
' loader sets iniFile before its first read. Jet files become TCustomJetCFG entries holding lists
' of MR, cannon and engine objects, and pickup points become TJetAP entries with optional map
' blips. MR carries a rocket's hide, attach and launch steps.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.IO
Imports System.Media
Imports System.Runtime.InteropServices
Imports System.Windows.Forms


Partial Public Class AirCombat_IV
    Inherits GTA.Script

    '==================================================================================
    '=                                                                                =
    '=                     Configuration and settings                                 =
    '=                                                                                =
    '==================================================================================
    Private Sub loadConfig()
        ' Each default is written only when the key reads back as the -1 fallback, that is, when
        ' it is absent or unreadable, so values a user has edited survive every load. All defaults
        ' are written before anything is read back, so each field further down sees either the
        ' file's value or the default just set.
        If Settings.GetValueKey("hkShootRocket", "general", -1) = -1 Then
            Settings.SetValue("hkShootRocket", "general", Keys.Space)
        End If
        If Settings.GetValueKey("hkShootCannon", "general", -1) = -1 Then
            Settings.SetValue("hkShootCannon", "general", Keys.NumPad0)
        End If
        If Settings.GetValueKey("hkDropBomb", "general", -1) = -1 Then
            Settings.SetValue("hkDropBomb", "general", Keys.Q)
        End If
        If Settings.GetValueKey("hkSwitchGun", "general", -1) = -1 Then
            Settings.SetValue("hkSwitchGun", "general", Keys.RButton)
        End If
        If Settings.GetValueKey("hkSpawnEnemy", "general", -1) = -1 Then
            Settings.SetValue("hkSpawnEnemy", "general", Keys.D2)
        End If
        If Settings.GetValueKey("hkSpawnFugitive", "general", -1) = -1 Then
            Settings.SetValue("hkSpawnFugitive", "general", Keys.D3)
        End If

        If Settings.GetValueKey("hkJetMoveDown", "general", -1) = -1 Then
            Settings.SetValue("hkJetMoveDown", "general", Keys.ShiftKey)
        End If
        If Settings.GetValueKey("hkJetMoveUp", "general", -1) = -1 Then
            Settings.SetValue("hkJetMoveUp", "general", Keys.ControlKey)
        End If
        ' hkEject and hkEnterJet both default to F.
        If Settings.GetValueKey("hkEject", "general", -1) = -1 Then
            Settings.SetValue("hkEject", "general", Keys.F)
        End If
        If Settings.GetValueKey("hkEnterJet", "general", -1) = -1 Then
            Settings.SetValue("hkEnterJet", "general", Keys.F)
        End If
        If Settings.GetValueKey("hkSwitchCam", "general", -1) = -1 Then
            Settings.SetValue("hkSwitchCam", "general", Keys.X)
        End If
        If Settings.GetValueKey("hkFlare", "general", -1) = -1 Then
            Settings.SetValue("hkFlare", "general", Keys.E)
        End If
        If Settings.GetValueKey("hkTurnLeft", "general", -1) = -1 Then
            Settings.SetValue("hkTurnLeft", "general", Keys.NumPad7)
        End If

        If Settings.GetValueKey("hkTurnRight", "general", -1) = -1 Then
            Settings.SetValue("hkTurnRight", "general", Keys.NumPad9)
        End If
        If Settings.GetValueKey("hkRollLeft", "general", -1) = -1 Then
            Settings.SetValue("hkRollLeft", "general", Keys.NumPad4)
        End If
        If Settings.GetValueKey("hkRollRight", "general", -1) = -1 Then
            Settings.SetValue("hkRollRight", "general", Keys.NumPad6)
        End If
        If Settings.GetValueKey("hkUp", "general", -1) = -1 Then
            Settings.SetValue("hkUp", "general", Keys.NumPad5)
        End If
        If Settings.GetValueKey("hkDown", "general", -1) = -1 Then
            Settings.SetValue("hkDown", "general", Keys.NumPad8)
        End If
        If Settings.GetValueKey("hkSpawnMenu", "general", -1) = -1 Then
            Settings.SetValue("hkSpawnMenu", "general", Keys.D0)
        End If
        If Settings.GetValueKey("hkNextMenuItem", "general", -1) = -1 Then
            Settings.SetValue("hkNextMenuItem", "general", Keys.Right)
        End If
        If Settings.GetValueKey("hkPrevMenuItem", "general", -1) = -1 Then
            Settings.SetValue("hkPrevMenuItem", "general", Keys.Left)
        End If
        ' useResolutionFix is stored as the string "0" but read back with GetValueInteger, so only
        ' a stored 1 sets the flag.
        If Settings.GetValueKey("useResolutionFix", "general", -1) = -1 Then
            Settings.SetValue("useResolutionFix", "general", "0")
        End If
        ' The live game resolution is recorded as the default, so the stored width and height
        ' match the real ones until a user edits them.
        If Settings.GetValueKey("myGameWidth", "general", -1) = -1 Then
            Settings.SetValue("myGameWidth", "general", Game.Resolution.Width)
        End If
        If Settings.GetValueKey("myGameHeight", "general", -1) = -1 Then
            Settings.SetValue("myGameHeight", "general", Game.Resolution.Height)
        End If
        ' A missing AimEase reads as -1 and becomes 1.0; a user value of exactly -1 is replaced
        ' the same way.
        If Settings.GetValueFloat("AimEase", "general", -1) = -1 Then
            Settings.SetValue("AimEase", "general", "1.0")
        End If

        ' An empty string marks this key as absent, and later only the text "1" turns helicopter
        ' search on; any other text reads as off.
        If Settings.GetValueString("search_for_helicopter", "general", "") = "" Then
            Settings.SetValue("search_for_helicopter", "general", "1")
        End If

        ' -100 is the absent marker for both camera flags; they are read back at once, so on a
        ' first run the two booleans follow the default "0" just written and are false.
        If Settings.GetValueString("camPilotHidePlayer", "extra_cams", "-100") = "-100" Then
            Settings.SetValue("camPilotHidePlayer", "extra_cams", "0")
        End If
        If Settings.GetValueString("camPilotFixedRotation", "extra_cams", "-100") = "-100" Then
            Settings.SetValue("camPilotFixedRotation", "extra_cams", "0")
        End If

        camPilotHidePlayer = (Settings.GetValueString("camPilotHidePlayer", "extra_cams", "-100") = "1")
        camPilotFixedRotation = (Settings.GetValueString("camPilotFixedRotation", "extra_cams", "-100") = "1")

        ' For every space trip value 0 is the absent marker, so a value a user sets to exactly 0
        ' is replaced by its default on each load.
        If Settings.GetValueFloat("st_height_teleport", "space_trip", 0) = 0 Then
            Settings.SetValue("st_height_teleport", "space_trip", "4000.0")
        End If

        If Settings.GetValueFloat("st_height_teleport_back", "space_trip", 0) = 0 Then
            Settings.SetValue("st_height_teleport_back", "space_trip", "19700.0")
        End If

        If Settings.GetValueFloat("st_teleport_pos_x", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_x", "space_trip", "400")
        End If
        If Settings.GetValueFloat("st_teleport_pos_y", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_y", "space_trip", "220")
        End If
        If Settings.GetValueFloat("st_teleport_pos_z", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_z", "space_trip", "20000")
        End If

        If Settings.GetValueFloat("st_teleport_pos_back_x", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_back_x", "space_trip", "400")
        End If
        If Settings.GetValueFloat("st_teleport_pos_back_y", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_back_y", "space_trip", "220")
        End If
        If Settings.GetValueFloat("st_teleport_pos_back_z", "space_trip", 0) = 0 Then
            Settings.SetValue("st_teleport_pos_back_z", "space_trip", "3000")
        End If
        If Settings.GetValueFloat("st_time_check", "space_trip", 0) = 0 Then
            Settings.SetValue("st_time_check", "space_trip", "1000.0")
        End If

        'AI
        If Settings.GetValueKey("enemyJet_shoot_cannon", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("enemyJet_shoot_cannon", "enemy_cfg", 1)
        End If
        If Settings.GetValueKey("enemyJet_shoot_rocket", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("enemyJet_shoot_rocket", "enemy_cfg", 1)
        End If
        ' Enemy numbers are stored and read through GetValueKey, so they come back typed as Keys
        ' and are turned into plain integers with CInt below; for example, a stored 300 comes back
        ' as the Keys value 300 and becomes the integer 300.
        If Settings.GetValueKey("enemyJet_cannon_dmg", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("enemyJet_cannon_dmg", "enemy_cfg", 15)
        End If
        If Settings.GetValueKey("enemyJet_rocket_damage", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("enemyJet_rocket_damage", "enemy_cfg", 300)
        End If
        If Settings.GetValueKey("enemyJet_rocket_timewait", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("enemyJet_rocket_timewait", "enemy_cfg", 2000)
        End If

        If Settings.GetValueKey("maxRoundForEvade", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("maxRoundForEvade", "enemy_cfg", 200)
        End If

        If Settings.GetValueKey("maxRoundForFugitiveEvade", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("maxRoundForFugitiveEvade", "enemy_cfg", 300)
        End If

        If Settings.GetValueKey("drawEnemyRectDist", "enemy_cfg", -1) = -1 Then
            Settings.SetValue("drawEnemyRectDist", "enemy_cfg", 350)
        End If

        ' Each field from here reads back a key the block above made sure exists; the -1 fallback
        ' is what a failed read would give.
        hkShootRocket = Settings.GetValueKey("hkShootRocket", "general", -1)
        hkShootCannon = Settings.GetValueKey("hkShootCannon", "general", -1)
        hkDropBomb = Settings.GetValueKey("hkDropBomb", "general", -1)
        hkSwitchGun = Settings.GetValueKey("hkSwitchGun", "general", -1)

        hkSpawnEnemy = Settings.GetValueKey("hkSpawnEnemy", "general", -1)
        hkSpawnFugitive = Settings.GetValueKey("hkSpawnFugitive", "general", -1)
        hkJetMoveDown = Settings.GetValueKey("hkJetMoveDown", "general", -1)
        hkJetMoveUp = Settings.GetValueKey("hkJetMoveUp", "general", -1)
        hkEject = Settings.GetValueKey("hkEject", "general", -1)

        hkEnterJet = Settings.GetValueKey("hkEnterJet", "general", -1)
        hkSwitchCam = Settings.GetValueKey("hkSwitchCam", "general", -1)
        hkFlare = Settings.GetValueKey("hkFlare", "general", -1)
        hkTurnLeft = Settings.GetValueKey("hkTurnLeft", "general", -1)
        hkTurnRight = Settings.GetValueKey("hkTurnRight", "general", -1)

        hkRollLeft = Settings.GetValueKey("hkRollLeft", "general", -1)
        hkRollRight = Settings.GetValueKey("hkRollRight", "general", -1)
        hkUp = Settings.GetValueKey("hkUp", "general", -1)
        hkDown = Settings.GetValueKey("hkDown", "general", -1)
        hkSpawnMenu = Settings.GetValueKey("hkSpawnMenu", "general", -1)
        hkNextMenuItem = Settings.GetValueKey("hkNextMenuItem", "general", -1)
        hkPrevMenuItem = Settings.GetValueKey("hkPrevMenuItem", "general", -1)

        search_for_helicopter = (Settings.GetValueString("search_for_helicopter", "general", "") = "1")
        useResolutionFix = (Settings.GetValueInteger("useResolutionFix", "general", -1) = 1)
        ' With useResolutionFix set, the stored size replaces the live resolution; either way
        ' CShort narrows the value to a 16-bit integer.
        If useResolutionFix Then
            myGameWidth = CShort(Settings.GetValueInteger("myGameWidth", "general", -1))
            myGameHeight = CShort(Settings.GetValueInteger("myGameHeight", "general", -1))
        Else
            myGameWidth = CShort(Game.Resolution.Width)
            myGameHeight = CShort(Game.Resolution.Height)
        End If
        ' VB's / always divides in floating point, so the coefficients keep their fraction; a game
        ' width twice myWidth, for example, gives width_Coef 2.
        width_Coef = myGameWidth / myWidth
        height_Coef = myGameHeight / myHeight
        AimEase = Settings.GetValueFloat("AimEase", "general", -1)

        ' Keys.LButton has the value 1, so each flag is true exactly when the stored number is 1.
        ' The default 1 written above therefore turns both enemy weapons on, and a stored 0 turns
        ' them off.
        enemyJet_shoot_cannon = (Settings.GetValueKey("enemyJet_shoot_cannon", "enemy_cfg", -1) = Keys.LButton)
        enemyJet_shoot_rocket = (Settings.GetValueKey("enemyJet_shoot_rocket", "enemy_cfg", -1) = Keys.LButton)
        enemyJet_cannon_dmg = CInt(Settings.GetValueKey("enemyJet_cannon_dmg", "enemy_cfg", -1))
        enemyJet_rocket_damage = CInt(Settings.GetValueKey("enemyJet_rocket_damage", "enemy_cfg", -1))
        enemyJet_rocket_timewait = CInt(Settings.GetValueKey("enemyJet_rocket_timewait", "enemy_cfg", -1))

        maxRoundForEvade = CInt(Settings.GetValueKey("maxRoundForEvade", "enemy_cfg", -1))
        maxRoundForFugitiveEvade = CInt(Settings.GetValueKey("maxRoundForFugitiveEvade", "enemy_cfg", -1))
        drawEnemyRectDist = CInt(Settings.GetValueKey("drawEnemyRectDist", "enemy_cfg", -1))

        st_height_teleport = Settings.GetValueFloat("st_height_teleport", "space_trip", 0)
        st_height_teleport_back = Settings.GetValueFloat("st_height_teleport_back", "space_trip", 0)

        st_teleport_pos.X = Settings.GetValueFloat("st_teleport_pos_x", "space_trip", 0)
        st_teleport_pos.Y = Settings.GetValueFloat("st_teleport_pos_y", "space_trip", 0)
        st_teleport_pos.Z = Settings.GetValueFloat("st_teleport_pos_z", "space_trip", 0)

        st_teleport_pos_back.X = Settings.GetValueFloat("st_teleport_pos_back_x", "space_trip", 0)
        st_teleport_pos_back.Y = Settings.GetValueFloat("st_teleport_pos_back_y", "space_trip", 0)
        st_teleport_pos_back.Z = Settings.GetValueFloat("st_teleport_pos_back_z", "space_trip", 0)

        st_time_check = Settings.GetValueFloat("st_time_check", "space_trip", 0)
        ' Save writes the defaults added above to the settings file, so the next load finds them
        ' present and writes nothing new.
        Settings.Save()

    End Sub

    ''' <summary>
    ''' Reads every jet file in .\Scripts\JetFiles\Jets\ into TCustomJetCFGList, one entry a file,
    ''' in the order of their names. The rocket_N, cannon_N and engine_N sections are the ones
    ''' saveNewSetup writes; N counts up from 1 while the section has an enabled key. A missing key
    ''' keeps the class default, and -1 for a part id.
    ''' </summary>
    Private Sub loadJetConfig()
        ' n and sec are reused by the four section loops of every file.
        Dim n As Short
        Dim sec As String
        ' Directory.GetFiles throws DirectoryNotFoundException when the folder is missing. The
        ' OrderBy sorts by full path, which gives a stable name order to the list.
        For Each sFile As String In Directory.GetFiles(".\Scripts\JetFiles\Jets\", "*.ini").OrderBy(Function(f) f)
            ' ReadINI reads whichever file iniFile names, so this must be set before any read for
            ' this file.
            iniFile = sFile
            ' A new TCustomJetCFG for each file keeps every list entry separate, even though
            ' tmpTCustomJetCFG is a shared field.
            tmpTCustomJetCFG = New TCustomJetCFG
            With tmpTCustomJetCFG
                .fileName = Path.GetFileName(sFile)
                ' Without a display_name key the file name itself, extension included, is what
                ' gets shown.
                .display_name = ReadINI("display_name", "general", .fileName)
                .console_cmd_spawn = ReadINI("console_cmd_spawn", "general", "")
                .jetModel = ReadINI("jetModel", "general", "")
                .pilot_model = ReadINI("pilot_model", "general", "")
                .sEnemy_model = ReadINI("enemy_model", "general", "")
                ' The model text is kept as read in sEnemy_model and also assigned to enemy_model.
                .enemy_model = .sEnemy_model
                ' CDbl converts the text with the current culture; a value that is not a number
                ' throws InvalidCastException and ends the whole load.
                .maxJetSpeed = CDbl(ReadINI("maxJetSpeed", "general", "0"))
                .use_fake_jet = (ReadINI("use_fake_jet", "general", "0") = "1")
                .engineMinFxSize = CDbl(ReadINI("engineMinFxSize", "general", "0"))
                .engineIdleFxSize = CDbl(ReadINI("engineIdleFxSize", "general", "0"))
                .engineMaxFxSize = CDbl(ReadINI("engineMaxFxSize", "general", "0"))
                .skin_count = CShort(ReadINI("skin_count", "general", "0"))
                .skin = CShort(ReadINI("skin", "general", "0"))
                ' The preview path is relative to the jets folder; File.ReadAllBytes throws when
                ' the named file is missing.
                If ReadINI("preview", "general", "") <> "" Then
                    .texPreview = New Texture(File.ReadAllBytes(".\Scripts\JetFiles\Jets\" & ReadINI("preview", "general", "")))
                End If

                .cam1_ahead_Offset = CDbl(ReadINI("cam1_ahead_Offset", "cameras", "0"))
                .cam1_up_offset = CDbl(ReadINI("cam1_up_offset", "cameras", "0"))
                .cam2_ahead_Offset = CDbl(ReadINI("cam2_ahead_Offset", "cameras", "0"))
                .cam2_up_offset = CDbl(ReadINI("cam2_up_offset", "cameras", "0"))
                .cam3_ahead_Offset = CDbl(ReadINI("cam3_ahead_Offset", "cameras", "0"))
                .cam3_up_offset = CDbl(ReadINI("cam3_up_offset", "cameras", "0"))

                .soundCannon = ReadINI("soundCannon", "sounds", "")
                .soundJetIdle = ReadINI("soundJetIdle", "sounds", "")
                .soundJetAccel = ReadINI("soundJetAccel", "sounds", "")
                .soundJetAccel2 = ReadINI("soundJetAccel2", "sounds", "")
                .soundBombRelease = ReadINI("soundBombRelease", "sounds", "")
                .soundRocketMove = ReadINI("soundRocketMove", "sounds", "")

                ' Part ids are the door ids that the flaps helper shows.
                .cockpit_id = CShort(ReadINI("cockpit_id", "wings_flaps", "-1"))
                .left_wing_id = CShort(ReadINI("left_wing_id", "wings_flaps", "-1"))
                .right_wing_id = CShort(ReadINI("right_wing_id", "wings_flaps", "-1"))
                ' The wing angles fall back to the class's own values, passed as text, rather than
                ' to 0.
                .wingsAngle = CDbl(ReadINI("wingsAngle", "wings_flaps", .wingsAngle.ToString))
                .maxWingAngle = CDbl(ReadINI("maxWingAngle", "wings_flaps", .maxWingAngle.ToString))
                .left_flap_id = CShort(ReadINI("left_flap_id", "wings_flaps", "-1"))
                .right_flap_id = CShort(ReadINI("right_flap_id", "wings_flaps", "-1"))
                .idleFlapsAngle = CDbl(ReadINI("idleFlapsAngle", "wings_flaps", "0"))
                .minFlapsAngle = CDbl(ReadINI("minFlapsAngle", "wings_flaps", "0"))
                .maxFlapsAngle = CDbl(ReadINI("maxFlapsAngle", "wings_flaps", "0"))
                .rudder_1_id = CShort(ReadINI("rudder_1_id", "wings_flaps", "-1"))
                .rudder_2_id = CShort(ReadINI("rudder_2_id", "wings_flaps", "-1"))
                .rudder_idle_angle = CDbl(ReadINI("rudder_idle_angle", "wings_flaps", "0"))
                .rudder_min_angle = CDbl(ReadINI("rudder_min_angle", "wings_flaps", "0"))
                .rudder_max_angle = CDbl(ReadINI("rudder_max_angle", "wings_flaps", "0"))
                .elevator_1_id = CShort(ReadINI("elevator_1_id", "wings_flaps", "-1"))
                .elevator_2_id = CShort(ReadINI("elevator_2_id", "wings_flaps", "-1"))
                .elevator_idle_angle = CDbl(ReadINI("elevator_idle_angle", "wings_flaps", "0"))
                .elevator_min_angle = CDbl(ReadINI("elevator_min_angle", "wings_flaps", "0"))
                .elevator_max_angle = CDbl(ReadINI("elevator_max_angle", "wings_flaps", "0"))
                .back_gears_r_id = CShort(ReadINI("back_gears_r_id", "wings_flaps", "-1"))
                .back_gears_l_id = CShort(ReadINI("back_gears_l_id", "wings_flaps", "-1"))
                .front_gears_r_id = CShort(ReadINI("front_gears_r_id", "wings_flaps", "-1"))
                .front_gears_l_id = CShort(ReadINI("front_gears_l_id", "wings_flaps", "-1"))
                .gears_closed_angle = CDbl(ReadINI("gears_closed_angle", "wings_flaps", "0"))
                .gears_open_angle = CDbl(ReadINI("gears_open_angle", "wings_flaps", "0"))

                .moveLeftForce = CDbl(ReadINI("moveLeftForce", "controls", "0"))
                .moveRightForce = CDbl(ReadINI("moveRightForce", "controls", "0"))
                .rollLeftForce = CDbl(ReadINI("rollLeftForce", "controls", "0"))
                .rollRightForce = CDbl(ReadINI("rollRightForce", "controls", "0"))
                .moveUpForce = CDbl(ReadINI("moveUpForce", "controls", "0"))
                .moveDownForce = CDbl(ReadINI("moveDownForce", "controls", "0"))

                n = 1
                ' This loop runs while extra_N has an extraID key, so numbering must be
                ' continuous: with only extra_1 and extra_3 present, just extra_1 loads.
                While ReadINI("extraID", "extra_" & n.ToString, "") <> ""
                    sec = "extra_" & n.ToString
                    tmpExtra = New jetExtras
                    tmpExtra.extraID = CShort(ReadINI("extraID", sec, "-1"))
                    tmpExtra.initiallyEnabled = (ReadINI("initiallyEnabled", sec, "0") = "1")
                    tmpExtra.activateWhenFireCannon = (ReadINI("activateWhenFireCannon", sec, "0") = "1")
                    tmpExtra.activateWhenFireRocket = (ReadINI("activateWhenFireRocket", sec, "0") = "1")
                    tmpExtra.activateWhenFireBomb = (ReadINI("activateWhenFireBomb", sec, "0") = "1")
                    tmpExtra.activateWhenReleaseFlares = (ReadINI("activateWhenReleaseFlares", sec, "0") = "1")
                    ' Enum.Parse ignores case, so "numpad1" and "NumPad1" both work. A name that
                    ' is not a Keys member throws ArgumentException, and a missing hotkey gives
                    ' Keys.None.
                    tmpExtra.hotkey = [Enum].Parse(GetType(Keys), ReadINI("hotkey", sec, "None"), True)
                    tmpExtra.autoOffTime = CDbl(ReadINI("autoOffTime", sec, "0"))
                    .extraList.Add(tmpExtra)
                    n += 1
                End While

                n = 1
                ' A section counts when its enabled key is present, whatever its value, so
                ' enabled=0 still adds a disabled MR and keeps rocket_N+1 reachable.
                While ReadINI("enabled", "rocket_" & n.ToString, "") <> ""
                    sec = "rocket_" & n.ToString
                    tmpRocket = New MR
                    tmpRocket.enabled = (ReadINI("enabled", sec, "0") = "1")
                    tmpRocket.isBomb = (ReadINI("is_bomb", sec, "0") = "1")
                    tmpRocket.xAttach = CDbl(ReadINI("x", sec, "0"))
                    tmpRocket.yAttach = CDbl(ReadINI("y", sec, "0"))
                    tmpRocket.zAttach = CDbl(ReadINI("z", sec, "0"))
                    ' The model name and effect sizes fall back to MR's defaults when missing:
                    ' cj_rpg_rocket for the model and 1 for each size.
                    tmpRocket.model_name = ReadINI("model_name", sec, tmpRocket.model_name)
                    ' Both visibility flags default to "1", so a rocket is shown unless its file
                    ' sets 0.
                    tmpRocket.visible_fired = (ReadINI("visible_fired", sec, "1") = "1")
                    tmpRocket.visible_idle = (ReadINI("visible_idle", sec, "1") = "1")
                    tmpRocket.speed_multiplier = CDbl(ReadINI("speed_multiplier", sec, tmpRocket.speed_multiplier.ToString))
                    tmpRocket.explosion_size = CDbl(ReadINI("explosion_size", sec, tmpRocket.explosion_size.ToString))
                    tmpRocket.explosion_force = CDbl(ReadINI("explosion_force", sec, tmpRocket.explosion_force.ToString))
                    tmpRocket.propulsor_effect_size = CDbl(ReadINI("propulsor_effect_size", sec, tmpRocket.propulsor_effect_size.ToString))
                    ' Missing damage against jets falls back to 0.
                    tmpRocket.damage_against_jets = CDbl(ReadINI("damage_against_jets", sec, "0"))
                    .MRL.Add(tmpRocket)
                    n += 1
                End While

                n = 1
                While ReadINI("enabled", "cannon_" & n.ToString, "") <> ""
                    sec = "cannon_" & n.ToString
                    ' Cannon fallbacks come from the cannon class: size 1, trace_size 1, damage
                    ' 10, range 300 and shootTime 1.
                    tmpCannon = New cannon
                    tmpCannon.enabled = (ReadINI("enabled", sec, "0") = "1")
                    tmpCannon.offPosition.X = CDbl(ReadINI("x", sec, "0"))
                    tmpCannon.offPosition.Y = CDbl(ReadINI("y", sec, "0"))
                    tmpCannon.offPosition.Z = CDbl(ReadINI("z", sec, "0"))
                    tmpCannon.size = CDbl(ReadINI("size", sec, tmpCannon.size.ToString))
                    tmpCannon.trace_size = CDbl(ReadINI("trace_size", sec, tmpCannon.trace_size.ToString))
                    tmpCannon.damage = CInt(ReadINI("damage", sec, tmpCannon.damage.ToString))
                    tmpCannon.range = CDbl(ReadINI("range", sec, tmpCannon.range.ToString))
                    tmpCannon.shootTime = CShort(ReadINI("shootTime", sec, tmpCannon.shootTime.ToString))
                    .cannList.Add(tmpCannon)
                    n += 1
                End While
                ' One shootTime value is one group of cannons that fire together.
                .cannonCount = CShort(.cannList.Select(Function(c) c.shootTime).Distinct().Count())

                n = 1
                ' Engines need only an offset; each new engine also gets its own Light from the
                ' class initializer.
                While ReadINI("enabled", "engine_" & n.ToString, "") <> ""
                    sec = "engine_" & n.ToString
                    tmpEngine = New engine
                    tmpEngine.enabled = (ReadINI("enabled", sec, "0") = "1")
                    tmpEngine.offPosition.X = CDbl(ReadINI("x", sec, "0"))
                    tmpEngine.offPosition.Y = CDbl(ReadINI("y", sec, "0"))
                    tmpEngine.offPosition.Z = CDbl(ReadINI("z", sec, "0"))
                    .engineList.Add(tmpEngine)
                    n += 1
                End While
            End With
            ' The entry is added only after all its sections are read, so a throw partway through
            ' a file adds nothing for it and stops the files after it.
            TCustomJetCFGList.Add(tmpTCustomJetCFG)
        Next
    End Sub

    ''' <summary>
    ''' Reads the jet pickup points from .\Scripts\JetFiles\JetAquirementPos.ini, a section a point
    ''' (point_1, point_2, ...) while the section names a jetModel. Missing keys keep TJetAP's own
    ''' defaults. A point shown on the map gets its blip at checkPos.
    ''' </summary>
    Private Sub loadJetAquirementPos()
        Dim n As Short = 1
        Dim sec As String
        ' This points the shared iniFile at the pickup file, so a later jet-file read has to set
        ' iniFile again first.
        iniFile = ".\Scripts\JetFiles\JetAquirementPos.ini"
        ' Loading stops at the first point_N without a jetModel, so a gap in numbering hides every
        ' later point.
        While ReadINI("jetModel", "point_" & n.ToString, "") <> ""
            sec = "point_" & n.ToString
            tmpTJetAP = New TJetAP
            With tmpTJetAP
                ' Each axis is parsed with CSng, and a missing axis becomes 0.
                .checkPos = New Vector3(CSng(ReadINI("checkPos_x", sec, "0")), CSng(ReadINI("checkPos_y", sec, "0")), CSng(ReadINI("checkPos_z", sec, "0")))
                .jetPos = New Vector3(CSng(ReadINI("jetPos_x", sec, "0")), CSng(ReadINI("jetPos_y", sec, "0")), CSng(ReadINI("jetPos_z", sec, "0")))
                .heading = CDbl(ReadINI("heading", sec, .heading.ToString))
                .diameter = CDbl(ReadINI("diameter", sec, .diameter.ToString))
                ' Checkpoint alpha and colour parts are kept as Short and fall back to TJetAP's
                ' own values.
                .cpAlpha = CShort(ReadINI("cpAlpha", sec, .cpAlpha.ToString))
                .cpRcolor = CShort(ReadINI("cpRcolor", sec, .cpRcolor.ToString))
                .cpGcolor = CShort(ReadINI("cpGcolor", sec, .cpGcolor.ToString))
                .cpBcolor = CShort(ReadINI("cpBcolor", sec, .cpBcolor.ToString))
                ' Each boolean passes its current default as "1" or "0", so a missing key keeps
                ' that default and only "1" in the file turns it on.
                .checkPVisible = (ReadINI("checkPVisible", sec, If(.checkPVisible, "1", "0")) = "1")
                .autoCreateJet = (ReadINI("autoCreateJet", sec, If(.autoCreateJet, "1", "0")) = "1")
                .showOnMap = (ReadINI("showOnMap", sec, If(.showOnMap, "1", "0")) = "1")
                .jetModel = ReadINI("jetModel", sec, "")
                .skin = CShort(ReadINI("skin", sec, .skin.ToString))
                .display_name = ReadINI("display_name", sec, .display_name)
                If .showOnMap Then
                    ' Without showOnMap no blip is created, and tblip stays as TJetAP leaves it.
                    .tblip = Blip.AddBlip(.checkPos)
                End If
            End With
            TJetAPList.Add(tmpTJetAP)
            n += 1
        End While
    End Sub

    ''' <summary>
    ''' One generator, seeded once, serves every call, so calls in the same millisecond differ. The
    ''' max bound is exclusive, and min greater than max throws ArgumentOutOfRangeException. The
    ''' result is returned boxed as Object.
    ''' </summary>
    Private Function random(ByVal min As Integer, ByVal max As Integer) As Object
        ' The Static local lives as long as this script instance; for example, random(1, 4)
        ' returns 1, 2 or 3.
        Static rnd As New System.Random()
        Return rnd.Next(min, max)
    End Function

    ''' <summary>
    ''' Reads one key from the file named by iniFile through the Win32 GetPrivateProfileString call.
    ''' The default comes back when the file, section or key is missing, and the 500-character
    ''' buffer cuts longer values to 499 characters plus the terminator.
    ''' </summary>
    Private Function ReadINI(ByVal key_name As String, ByVal section_name As String, ByVal default_value As String) As String
        Dim sb As New System.Text.StringBuilder(500)
        GetPrivateProfileString(section_name, key_name, default_value, sb, 500, iniFile)
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' Writes one key into the file named by iniFile through WritePrivateProfileString, adding the
    ''' section and key when they do not exist yet.
    ''' </summary>
    Private Sub WriteINI(ByVal key_name As String, ByVal section_name As String, ByVal value As String)
        WritePrivateProfileString(section_name, key_name, value, iniFile)
    End Sub

    ''' <summary>
    ''' Adds a key named div to a section only when the section has none, so repeated calls leave a
    ''' single line. "-" picks the line of = signs and any other sChar picks the dotted line.
    ''' </summary>
    Private Sub writeDiv(ByVal section_name As String, Optional ByVal sChar As String = "-")
        If ReadINI("div", section_name, "") = "" Then
            If sChar = "-" Then
                WriteINI("div", section_name, "===============================================div")
            Else
                WriteINI("div", section_name, "...............................................div")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Creates an empty file at iniFile when none exists. Dispose closes the new stream at once so
    ''' later INI reads and writes can open the file, and Wait(100) pauses this script for 100 ms
    ''' afterwards.
    ''' </summary>
    Private Sub checkIniExists()
        If Not File.Exists(iniFile) Then
            File.CreateText(iniFile).Dispose()
            Wait(100)
        End If
    End Sub


    '==================================================================================
    '=                                                                                =
    '=                     Class for Rockets / Missiles                               =
    '=                                                                                =
    '==================================================================================
    Private Class MR
        ''' <summary>
        ''' One rocket or bomb slot: the game object, where it hangs on the jet, its launch state
        ''' and its effect handles. These initial values are the fallbacks loadJetConfig uses for
        ''' missing keys.
        ''' </summary>
        Public enabled As Boolean = False, rocket As GTA.Object, model_name As String = "cj_rpg_rocket", dir As Vector3, final_dir As Vector3 = Vector3.Zero, launched As Boolean = False, attached As Boolean = False, timeOut As Double = 0, ptfxID As Integer = 0, ptfxExpID As Integer = 0, ROff As Integer = 0, xAttach As Double, yAttach As Double, zAttach As Double, xRotAttach As Double, yRotAttach As Double, zRotAttach As Double, isBomb As Boolean = False
        Public visible_fired As Boolean = True, visible_idle As Boolean = True, speed_multiplier As Double = 1, explosion_size As Double = 1, explosion_force As Double = 1, propulsor_effect_size As Double = 1, timeResetPTFX As Double = 0, damage_against_jets As Double
        ''' <summary>
        ''' Holds the rocket's rotation as captured at launch, while it is still on the jet.
        ''' </summary>
        Public fixRotation As Vector3
        Public TRocketsJetLocked As TJet = Nothing ' TJet being locked
        Public THeliLocked As Vehicle = Nothing ' Helicopter being locked
        Public bReseting As Boolean = False

        '==================================================================================
        '=                                                                                =
        '=     GRAPHICAL FUNCTIONS (Hide, Attach, Launch)                                 =
        '=                                                                                =
        '==================================================================================
        Public Sub Hide(ByVal rocket As GTA.Object)
            ' Acts on the object passed in, not on the rocket field, and leaves it detached,
            ' hidden, frozen and without collision.
            rocket.Detach()
            rocket.Visible = False
            rocket.FreezePosition = True
            [Function].Call("SET_OBJECT_COLLISION", rocket, False)
        End Sub
        ''' <summary>
        ''' Puts the rocket back on the jet at its offsets with zero rotation and resets launch
        ''' state, so the slot can fire again. Collision and collision recording are switched off
        ''' and the propulsion effect is stopped before the object is attached.
        ''' </summary>
        Public Sub attach(ByVal jet As Vehicle)
            [Function].Call("SET_OBJECT_COLLISION", rocket, False)
            [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, 0)
            [Function].Call("stop_ptfx", ptfxID)


            ' Unfreezing undoes Hide, which leaves the object frozen.
            rocket.FreezePosition = False
            [Function].Call("ATTACH_OBJECT_TO_CAR", rocket, jet, 0, xAttach, yAttach, zAttach, 0, 0, 0)
            ' Visibility while attached follows visible_idle, so a slot can carry a rocket that is
            ' not seen.
            rocket.Visible = visible_idle
            [Function].Call("SET_OBJECT_DYNAMIC", rocket, 1)
            final_dir = Vector3.Zero
            launched = False
            attached = True
            ' Clearing the lock here means no target carries over into the next launch.
            TRocketsJetLocked = Nothing
            bReseting = False
        End Sub
        ''' <summary>
        ''' Has no declared return type, so its True or False comes back boxed as Object. A second
        ''' call before attach returns False and changes nothing.
        ''' </summary>
        Public Function launch(ByVal pDir As Vector3, ByVal bJetLocked As Boolean)
            If launched Then
                Return False
            End If
            [Function].Call("SET_OBJECT_COLLISION", rocket, True)
            rocket.FreezePosition = False
            launched = True
            attached = False
            ' timeOut restarts at 1000 on every launch.
            timeOut = 1000
            dir = pDir
            ' final_dir keeps the launch direction only for a locked shot; an unlocked shot leaves
            ' it at zero.
            If bJetLocked Then
                final_dir = pDir
            Else
                final_dir = Vector3.Zero
            End If
            ' A propulsor_effect_size of 0 or less skips the effect. Otherwise the old effect is
            ' stopped before a new one starts on the object, and its handle is kept in ptfxID so
            ' attach can stop it later.
            If propulsor_effect_size > 0 Then
                [Function].Call("stop_ptfx", ptfxID)
                ptfxID = [Function].Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", rocket, 0, 0, 0, 0, 0, 0, propulsor_effect_size)
            End If
            ' The rotation is read before Detach, so fixRotation is the orientation the rocket had
            ' on the jet.
            fixRotation = rocket.Rotation
            rocket.Detach()
            ' Collision recording, off while the rocket is attached, is switched on from launch.
            [Function].Call("SET_OBJECT_RECORDS_COLLISIONS", rocket, 1)
            rocket.Visible = visible_fired
            Return True
        End Function
    End Class

    '==================================================================================
    '=                                                                                =
    '=                     Class for 20 mm cannon                                     =
    '=                                                                                =
    '==================================================================================
    Private Class cannon
        ''' <summary>
        ''' One gun position, with offPosition taken from the section's x, y and z keys. These
        ''' initial values are the fallbacks loadJetConfig uses for missing keys.
        ''' </summary>
        Public enabled As Boolean = False, size As Double = 1, trace_size As Double = 1, damage As Integer = 10, range As Double = 300, shootTime As Short = 1, ptfx As Integer = 0, ptfxTrace As Integer = 0, offPosition As Vector3
    End Class
    '==================================================================================
    '=                                                                                =
    '=                     Class for Engines                                          =
    '=                                                                                =
    '==================================================================================
    Private Class engine
        ''' <summary>
        ''' One engine position; the initializer gives every instance its own Light, so no two
        ''' engines share one.
        ''' </summary>
        Public enabled As Boolean = False, ptfx As Integer = 0, engLight As Light = New Light(), offPosition As Vector3
    End Class
    '==================================================================================
    '=                                                                                =
    '=                     Class for jets in the game                                 =
    '=                                                                                =
    '==================================================================================
    Partial Private Class TJet

        ''' <summary>
        ''' Per-jet combat state: the jet, its pilot and its gear and flap part ids. The rest, rockets
        ''' and engines among it, is declared and created in the other part of TJet.
        ''' </summary>
        Public jet As Vehicle
        Public p As Ped
        ''' <summary>
        ''' The gear and flap ids are Short, like the part ids loadJetConfig reads, while the angles
        ''' are Double.
        ''' </summary>
        Public back_gear_l As Short, back_gear_r As Short, front_gear_l As Short, front_gear_r As Short, flaps_r As Short, flaps_l As Short, flap_idle_angle As Double, gears_closed_angle As Double

    End Class

End Class
