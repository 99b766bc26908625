' Runs the per-tick loop for the player's jet and the enemy jets around it. Each tick first waits
' out a settings-load delay, then reads the first Xbox pad, serves the spawn menu and the
' setup-help editing mode (which ends the tick early), and resets the world once after the player
' dies. While the player's jet vehicle and its configuration myActualJet both exist, it fires and
' steers rockets, bombs, flares and cannons, places the cameras, forces speed and steering through
' applied forces, animates moving parts through car-door natives, and runs enemy AI and lock-on
' timers. Almost every timer is a field counted down by Interval on each tick, and the whole body
' sits in one Try that shows an error message instead of letting the exception escape.
Imports GTA, System.Windows.Forms, Microsoft.Xna.Framework.Input
Imports Keys = System.Windows.Forms.Keys

Partial Public Class AirCombat_IV
    Inherits GTA.Script

    ''' <summary>
    ''' Handles the script's Tick event, so the body runs once per Interval. Several branches leave
    ''' with Exit Sub, which skips every later step of that tick, including the countdowns further
    ''' down, so those timers pause on such ticks.
    ''' </summary>
    Private Sub general_tick(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Tick
        Try
            ' Startup delay: while timeWaitLoadsettings is positive the tick does nothing else.
            ' loadSettingsAux runs once, on the tick where the counter falls to zero or below; for
            ' example 1000 with Interval 100 fires on the tenth tick.
            If timeWaitLoadsettings > 0 Then
                timeWaitLoadsettings -= Interval
                If timeWaitLoadsettings <= 0 Then
                    loadSettingsAux()
                End If
                Exit Sub
            End If
            ' The pad state is kept in controllerState, so the rocket, bomb, flare, cockpit-camera
            ' and cannon checks later in this tick all read this same snapshot.
            controllerState = GamePad.GetState(Microsoft.Xna.Framework.PlayerIndex.One)
            If controllerState.IsConnected Then
                ' A zero lastXBoxPacket means no packet has been seen yet. On the first connected
                ' tick the packet number is only recorded, so no button reacts on that tick.
                If lastXBoxPacket = 0 Then 'First packet(init)
                    lastXBoxPacket = controllerState.PacketNumber
                Else
                    ' Buttons in this block act only on ticks where the pad reports a new packet
                    ' number. A button held steady with no other change in the pad state is
                    ' therefore handled once, not on every tick.
                    If lastXBoxPacket <> controllerState.PacketNumber Then 'Check if it has changed
                        lastXBoxPacket = controllerState.PacketNumber
                        ' Restarts a 500 countdown that is decremented further on in this tick.
                        lastXBoxInput = 500
                        ' Menu input is ignored while timeWaitSelectSMItem is running, so after
                        ' any menu action the next one waits at least 100 of Interval.
                        If bSpawnMenuON AndAlso timeWaitSelectSMItem <= 0 Then
                            If controllerState.IsButtonDown(Buttons.DPadLeft) OrElse controllerState.IsButtonDown(Buttons.DPadRight) Then
                                timeWaitSelectSMItem = 100
                                If controllerState.IsButtonDown(Buttons.DPadRight) Then
                                    SM_Current_index += 1
                                End If
                                If controllerState.IsButtonDown(Buttons.DPadLeft) Then
                                    SM_Current_index -= 1
                                End If
                                ' The index wraps both ways. With 4 configs, left from 0 gives -1,
                                ' which wraps to 3, and right from 3 gives 4, which wraps to 0.
                                ' Pressing left and right together adds and subtracts 1, leaving
                                ' the index unchanged.
                                If SM_Current_index < 0 Then
                                    SM_Current_index = TCustomJetCFGList.Count - 1
                                End If
                                If SM_Current_index > TCustomJetCFGList.Count - 1 Then
                                    SM_Current_index = 0
                                End If
                            End If
                            ' A or X spawns the config at SM_Current_index; the loop finds the
                            ' entry whose position equals the index. The menu closes even when the
                            ' list is empty, and Exit Sub ends the tick before any jet logic sees
                            ' the new jet.
                            If controllerState.IsButtonDown(Buttons.A) OrElse controllerState.IsButtonDown(Buttons.X) Then
                                timeWaitSelectSMItem = 100
                                For i As Short = 0 To TCustomJetCFGList.Count - 1
                                    If i = SM_Current_index Then
                                        bSpawnMenuON = False
                                        spawnMyJet(TCustomJetCFGList.Item(i))
                                        Exit For
                                    End If
                                Next
                                bSpawnMenuON = False
                                Exit Sub
                            End If
                        End If
                        ' B ejects the pilot. Wait(500) then holds this script for about half a
                        ' second before the rest of the tick carries on.
                        If controllerState.IsButtonDown(Buttons.B) Then
                            ejectPilot()
                            Wait(500)
                        End If
                    End If
                    ' This runs on every connected tick, not only on new packets. Holding both
                    ' shoulders adds Interval each tick and toggles the menu once the sum exceeds
                    ' 200. With Interval 100 the counter reads 100, 200, 300, toggles on the third
                    ' tick and starts over, so a steady hold toggles the menu every third tick.
                    If controllerState.IsButtonDown(Buttons.LeftShoulder) AndAlso controllerState.IsButtonDown(Buttons.RightShoulder) Then
                        timeXControlSpawnMenuDown += Interval
                        If timeXControlSpawnMenuDown > 200 Then
                            timeXControlSpawnMenuDown = 0
                            bSpawnMenuON = Not bSpawnMenuON
                        End If
                        ' The player's tasks are cleared on each tick both shoulders are held,
                        ' whatever the counter shows.
                        Player.Character.Task.ClearAll()
                    Else
                        ' After release the counter drains by Interval, so a short release keeps
                        ' part of the progress; it can end slightly below zero, by less than one
                        ' Interval.
                        If timeXControlSpawnMenuDown > 0 Then timeXControlSpawnMenuDown -= Interval
                    End If
                End If
            End If

            ' The three draw components hidden by the pilot camera are restored once the player is
            ' out of the jet; bResetFaceDraw records that they were hidden, so the restore runs
            ' once and not on every tick.
            If Not isInJet() AndAlso bResetFaceDraw Then
                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {7, True})
                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {0, True})
                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {9, True})
                bResetFaceDraw = False
            End If
            If timeWaitSelectSMItem > 0 Then timeWaitSelectSMItem -= Interval
            If lastXBoxInput > 0 Then lastXBoxInput -= Interval

            ' Setup-help mode edits the current jet's rocket, cannon or engine offset live, chosen
            ' by SM_type 0, 1 or 2 and the matching SM_actual_* index. Holding Ctrl multiplies
            ' each step by 10: a rocket moves 0.1 instead of 0.01 per tick, a cannon or engine 0.2
            ' instead of 0.02. The block ends with Exit Sub, so no flight, weapon or enemy logic
            ' runs while it is on.
            If bSetupHelpMode Then
                Dim incPos As Double = 1
                If Game.isKeyPressed(Keys.ControlKey) Then incPos = 10
                ' Minus and plus move along Z, numpad 2 and 8 along Y, and numpad 6 and 4 along X;
                ' numpad 6 lowers X and numpad 4 raises it. Several keys held together all apply
                ' in the same tick.
                If Game.isKeyPressed(Keys.Subtract) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).zAttach -= 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.Z -= 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.Z -= 0.02 * incPos
                End If
                If Game.isKeyPressed(Keys.Add) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).zAttach += 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.Z += 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.Z += 0.02 * incPos
                End If
                If Game.isKeyPressed(Keys.NumPad2) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).yAttach -= 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.Y -= 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.Y -= 0.02 * incPos
                End If
                If Game.isKeyPressed(Keys.NumPad8) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).yAttach += 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.Y += 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.Y += 0.02 * incPos
                End If
                If Game.isKeyPressed(Keys.NumPad6) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).xAttach -= 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.X -= 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.X -= 0.02 * incPos
                End If
                If Game.isKeyPressed(Keys.NumPad4) Then
                    If SM_type = 0 Then myActualJet.MRL(SM_actual_rocket).xAttach += 0.01 * incPos
                    If SM_type = 1 Then myActualJet.cannList(SM_actual_cannon).offPosition.X += 0.02 * incPos
                    If SM_type = 2 Then myActualJet.engineList(SM_actual_engine).offPosition.X += 0.02 * incPos
                End If
                ' The selected cannon's or engine's effect is stopped and restarted at its current
                ' offset so the edited position shows at once; disabled entries are left alone.
                ' Because the counter is reloaded to 20 and then reduced by Interval, any Interval
                ' of 20 or more restarts the effect every second tick.
                If SM_TimeWaitPTFX <= 0 Then
                    SM_TimeWaitPTFX = 20
                    If SM_type = 1 Then
                        If myActualJet.cannList(SM_actual_cannon).enabled Then
                            Native.Function.Call("stop_ptfx", myActualJet.cannList(SM_actual_cannon).ptfx)
                            myActualJet.cannList(SM_actual_cannon).ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_machine", myJet, myActualJet.cannList(SM_actual_cannon).offPosition.X, myActualJet.cannList(SM_actual_cannon).offPosition.Y, myActualJet.cannList(SM_actual_cannon).offPosition.Z, 0, 0, 90.0, 1.0)
                        End If
                    ElseIf SM_type = 2 Then
                        If myActualJet.engineList(SM_actual_engine).enabled Then
                            Native.Function.Call("stop_ptfx", myActualJet.engineList(SM_actual_engine).ptfx)
                            myActualJet.engineList(SM_actual_engine).ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_pistol_large", myJet, myActualJet.engineList(SM_actual_engine).offPosition.X, myActualJet.engineList(SM_actual_engine).offPosition.Y, myActualJet.engineList(SM_actual_engine).offPosition.Z, 0, 0, -90.0, 1.0)
                        End If
                    End If
                Else
                    SM_TimeWaitPTFX -= Interval
                End If
                ' While camDeath is active it works as a free camera. SM_Obj_aux is first placed
                ' at the camera with its rotation so its relative offsets follow the camera's
                ' axes. Only one move applies per tick, forward taking priority: forward and back
                ' move half of the direction vector, left and right a quarter unit sideways.
                If camDeath.isActive AndAlso Exists(Game.DefaultCamera) Then
                    Dim pos As Vector3 = camDeath.Position
                    Dim pG As Double = pos.Z
                    SM_Obj_aux.Position = camDeath.Position
                    SM_Obj_aux.Rotation = camDeath.Rotation
                    If Game.isGameKeyPressed(GameKey.MoveForward) Then 'Forward
                        pos = pos + camDeath.Direction / 2
                    ElseIf Game.isGameKeyPressed(GameKey.MoveBackward) Then 'Backwards
                        pos = pos - camDeath.Direction / 2
                    ElseIf Game.isGameKeyPressed(GameKey.MoveLeft) Then 'Left
                        pos = SM_Obj_aux.GetOffsetPosition(Vector3.RelativeLeft / 4)
                    ElseIf Game.isGameKeyPressed(GameKey.MoveRight) Then 'Right
                        pos = SM_Obj_aux.GetOffsetPosition(Vector3.RelativeRight / 4)
                    End If
                    camDeath.Position = pos
                    ' Mouse X turns the view through rotateVec by the movement times -100, and
                    ' mouse Y tilts it by lowering the direction's Z by twice the movement; for
                    ' example a Y movement of 0.1 lowers Z by 0.2.
                    pos = rotateVec(camDeath.Direction, Game.Mouse.Movement.X * 5 * -20) : pos.Z -= Game.Mouse.Movement.Y * 2
                    camDeath.Direction = pos
                End If
                ' Setup mode ends the tick here, so nothing below runs while bSetupHelpMode is
                ' set.
                Exit Sub
            End If

            ' The read-out uses the ground height under the player rather than the player's own Z.
            ' It is shown for 100 and refreshed each tick, so it stays on screen while the flag is
            ' set.
            If bShowPosition Then
                Dim pos As Vector3 = Player.Character.Position
                pos.Z = pos.ToGround.Z
                msg("Position: " & pos.ToString & "    heading: " & Player.Character.Heading, 100)
            End If
            'Counters
            If Game.isKeyPressed(hkFlare) OrElse (controllerState.IsConnected AndAlso controllerState.IsButtonDown(Buttons.Y)) Then
                ' timeHKFlareDown measures how long the flare key or pad Y has been held, stopping
                ' once it reaches 100, possibly overshooting by less than one Interval. Flares are
                ' released only once it reaches 100, so a shorter tap releases nothing, and
                ' letting go resets it to 0.
                If timeHKFlareDown < 100 Then timeHKFlareDown += Interval
            Else
                timeHKFlareDown = 0
            End If

            ' checkHeli runs once per 500 window: when the counter runs out it is reloaded and
            ' checkHeli called; on the other ticks the counter only counts down.
            If timeCheckHeli <= 0 Then
                timeCheckHeli = 500
                checkHeli()
            Else
                timeCheckHeli -= Interval
            End If
            ' Invincibility is removed only on the tick this countdown crosses zero; a countdown
            ' already at zero leaves the player's invincibility as it is.
            If timeResetPlayerInv > 0 Then
                timeResetPlayerInv -= Interval
                If timeResetPlayerInv <= 0 Then
                    Player.Character.Invincible = False
                End If
            End If
            ' Edge detection: bResetPL is raised only on the tick the player goes from alive to
            ' dead, so the reset block below runs once per death, as soon as health is positive
            ' again.
            If Not Player.Character.isAlive AndAlso bPlayerWasAlive Then
                bPlayerWasAlive = False
                bResetPL = True
            End If
            bPlayerWasAlive = Player.Character.isAlive
            checkSpaceTrip()

            ' searchForOtherJets runs once per 1000 window in the same reload-and-count-down way
            ' as checkHeli.
            If timeSearchIdleJets <= 0 Then
                timeSearchIdleJets = 1000
                searchForOtherJets()
            Else
                timeSearchIdleJets -= Interval
            End If
            ' The flag is acted on only once the player is alive and in the water, and is then
            ' cleared. A downward speed of 31 or more kills; a slower one removes twice the
            ' downward speed from health, so Velocity.Z of -20 takes 40, and ragdolls the player
            ' for 6000.
            If bWaterImpact AndAlso Player.Character.isAlive AndAlso Player.Character.isInWater Then
                If Player.Character.Velocity.Z <= -31 Then
                    Player.Character.Die()
                Else
                    Player.Character.Health += Player.Character.Velocity.Z * 2 'I know that velocity.Z is a negative number. But it's the way to reduce the speed
                    Player.Character.ForceRagdoll(6000, False)
                End If
                bWaterImpact = False
            End If
            checkJetAP()
            'Release flares(of the player model)
            If timeOutMyFlare > 0 Then timeOutMyFlare -= Interval
            ' Released flares are recalled when the jet is gone or the first flare is over 400
            ' from it: every flare's effect stops and all are queued in myFlaresResetList, and
            ' myFlareReleased is cleared so this runs once.
            If myFlareReleased Then
                If Not Exists(myJet) OrElse myFlares.Item(0).flareObj.Position.DistanceTo(myJet.Position) > 400 Then
                    For Each f As Flare In myFlares
                        Native.Function.Call("stop_ptfx", f.PTFXFlare)
                        myFlaresResetList.Add(f)
                    Next
                    myFlareReleased = False
                End If
            End If
            Try
                ' Queued flares are reattached under the jet once the 200 set in
                ' timeWaitResetFlarePTFX at release has run out, then the queue is cleared. Any
                ' exception in this block is discarded, so the rest of the tick still runs.
                If myFlaresResetList.Count > 0 Then
                    If timeWaitResetFlarePTFX > 0 Then
                        timeWaitResetFlarePTFX -= Interval
                    Else
                        For Each f As Flare In myFlaresResetList
                            f.flareObj.AttachToVehicle(myJet, Vector3.WorldDown, Vector3.Zero)
                        Next
                        myFlaresResetList.Clear()
                    End If
                End If
            Catch
            End Try
            ' Post-death reset, run once when health is back above zero: the player is made
            ' visible and movable, time scale returns to 1 and the player stops being ignored. A
            ' swapped model is restored with its saved component variations behind a fade-out, and
            ' camDeath is moved to the player, shown for about 100 and turned off before the
            ' fade-in.
            If bResetPL AndAlso Player.Character.Health > 0 Then
                bResetPL = False
                Player.Character.Visible = True
                Player.Character.FreezePosition = False
                Game.TimeScale = 1
                Player.IgnoredByEveryone = False
                If Player.Model <> original_model Then
                    Game.FadeScreenOut(200, True)
                    ' Exceptions during the model restore are discarded so the fade-in still runs
                    ' and the screen does not stay black.
                    Try
                        Wait(500)
                        Player.Model = original_model
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 0, variation_0, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 1, variation_1, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 2, variation_2, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 4, variation_4, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 5, variation_5, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 7, variation_7, 0)
                        Native.Function.Call("SET_CHAR_COMPONENT_VARIATION", Player.Character, 9, variation_9, 0)
                        camDeath.Deactivate()
                        camDeath.Position = Player.Character.Position()
                        camDeath.Activate()
                        Wait(100)
                        camDeath.Deactivate()
                        Wait(200)
                    Catch
                    End Try
                    Game.FadeScreenIn(500, True)
                End If
                bWaterImpact = False
                ' Every enemy jet is removed, walking from the last index down to 0, so if
                ' removeJet takes its entry out of jetList the indexes still to visit are
                ' unaffected. Clearing timeLastAutoSpawnEnemies lets the next blast spawn enemies
                ' again at once.
                For i As Short = jetList.Count - 1 To 0 Step -1 'Near approach this one deletes all the enemy jets
                    removeJet(i)
                Next
                timeLastAutoSpawnEnemies = 0

                ' Every autopilot jet is flagged for a position reset, its spawned vehicle is
                ' deleted if it exists, and it is then passed to resetAPJet.
                For Each aj As TJetAP In TJetAPList
                    aj.resetPosition = True
                    If Exists(aj.createdJet) Then aj.createdJet.Delete()
                    resetAPJet(aj)
                Next
            End If
            setJet()
            If timeLastAutoSpawnEnemies > 0 Then timeLastAutoSpawnEnemies -= Interval
            ' The large block below needs both the jet vehicle and its configuration myActualJet;
            ' when either is missing, its Else branch only sets timeWaitMissileLock back to 300.
            If Exists(myJet) AndAlso Exists(myActualJet) Then
                If timeWaitShootRocket > 0 Then timeWaitShootRocket -= Interval
                If timeWaitShootBomb > 0 Then timeWaitShootBomb -= Interval
                If isInJet() Then
                    Player.Character.Task.ClearAll()
                    ' Pad A fires at most one rocket per 100: the first enabled, unlaunched
                    ' non-bomb rocket in MRL order whose launch returns True. A failed launch
                    ' moves on to the next rocket. launch receives planeDir scaled by 2.5 and
                    ' whether an enemy jet is locked.
                    If timeWaitShootRocket <= 0 AndAlso controllerState.IsConnected AndAlso controllerState.IsButtonDown(Buttons.A) Then
                        timeWaitShootRocket = 100
                        For Each r As MR In myActualJet.MRL
                            If r.enabled AndAlso Not r.isBomb AndAlso Not r.launched Then
                                If r.launch(planeDir() * 2.5, Exists(TJetLocked)) Then
                                    timeWaitSoundRocket = 150
                                    ' camMode 4 is the pilot camera, which uses the second sound
                                    ' of each pair here and in the alarm and lock tones below.
                                    If camMode <> 4 Then
                                        sndRocket.Play()
                                    Else
                                        sndRocket2.Play()
                                    End If
                                    Native.Function.Call("stop_sound", IDsndRocketMove)
                                    Native.Function.Call("PLAY_SOUND_FROM_object", IDsndRocketMove, myActualJet.soundRocketMove, r.rocket)
                                    timeWaitSoundRocket = 150
                                    ' The 3000 timeOut is the rocket's flight limit; it is counted
                                    ' down in the flight update below, at a third of the rate when
                                    ' a jet is locked.
                                    r.timeOut = 3000
                                    ' The locks are copied into the rocket at launch, so changing
                                    ' target afterwards does not redirect rockets already in
                                    ' flight.
                                    r.TRocketsJetLocked = TJetLocked
                                    r.THeliLocked = heliLocked
                                    Native.Function.Call("stop_ptfx", r.ptfxExpID)
                                    Exit For
                                End If
                            End If
                        Next
                    End If
                    ' Pad DPadDown drops the first enabled, unlaunched bomb at most once per 100.
                    ' launch's result is not checked, so the loop stops after the first candidate
                    ' even if it did not launch. The push is planeDir divided by 1.5 times
                    ' myJetSpeedAux plus 50 downward; at myJetSpeedAux 60 that is 40 along the
                    ' flight direction.
                    If timeWaitShootBomb <= 0 AndAlso controllerState.IsConnected AndAlso controllerState.IsButtonDown(Buttons.DPadDown) Then
                        timeWaitShootBomb = 100
                        For Each r As MR In myActualJet.MRL
                            If r.enabled AndAlso r.isBomb AndAlso Not r.launched Then
                                r.launch(planeDir() / 1.5 * myJetSpeedAux + Vector3.WorldDown * 50, False)
                                r.timeOut = 3000
                                Native.Function.Call("stop_sound", IDSndBombRelease)
                                Native.Function.Call("PLAY_SOUND_FROM_vehicle", IDSndBombRelease, myActualJet.soundBombRelease, myJet)
                                Exit For
                            End If
                        Next
                    End If
                    ' An extra with an ID above -1 is passed initiallyEnabled while its hotkey, or
                    ' the weapon or flare input it is linked to, is held, and the opposite value
                    ' otherwise, so the two states always differ. Without an auto-off time it
                    ' switches back as soon as the input stops. With one, timeOutToggle is
                    ' reloaded to autoOffTime on every triggered tick and the extra switches back
                    ' when that countdown reaches zero.
                    For Each jExtra As jetExtras In myActualJet.extraList
                        If jExtra.extraID > -1 Then
                            If (jExtra.hotkey <> Keys.None AndAlso Game.isKeyPressed(jExtra.hotkey)) OrElse (jExtra.activateWhenFireCannon AndAlso (Game.isKeyPressed(hkShootCannon) OrElse (Game.isGameKeyPressed(GameKey.Attack) AndAlso currWeapon = 1))) OrElse (jExtra.activateWhenFireRocket AndAlso (Game.isKeyPressed(hkShootRocket) OrElse (Game.isGameKeyPressed(GameKey.Attack) AndAlso currWeapon = 0))) OrElse (jExtra.activateWhenFireBomb AndAlso (Game.isKeyPressed(hkDropBomb) OrElse (Game.isGameKeyPressed(GameKey.Attack) AndAlso currWeapon = 2))) OrElse (jExtra.activateWhenReleaseFlares AndAlso Game.isKeyPressed(hkFlare)) Then
                                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", myJet, jExtra.extraID, jExtra.initiallyEnabled)
                                jExtra.timeOutToggle = jExtra.autoOffTime
                            ElseIf jExtra.autoOffTime <= 0 Then
                                Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", myJet, jExtra.extraID, Not jExtra.initiallyEnabled)
                            End If
                            If jExtra.timeOutToggle > 0 Then
                                jExtra.timeOutToggle -= Interval
                                If jExtra.timeOutToggle <= 0 Then
                                    jExtra.timeOutToggle = 0
                                    Native.Function.Call("TURN_OFF_VEHICLE_EXTRA", myJet, jExtra.extraID, Not jExtra.initiallyEnabled)
                                End If
                            End If
                        End If
                    Next
                    ' Flares fire only after the key has been held for 100. Each tick looks only
                    ' at the first attached flare in myFlares: it is released if
                    ' timeWaitNextRelFlare has run out, otherwise that gap is counted down, and
                    ' Exit For stops either way. With Interval 20 or more, a held key releases one
                    ' flare every second tick until none are attached.
                    If timeHKFlareDown >= 100 Then 'Flare
                        If Game.isKeyPressed(hkFlare) OrElse (controllerState.IsConnected AndAlso controllerState.IsButtonDown(Buttons.Y)) Then
                            For Each f As Flare In myFlares
                                If f.flareObj.isAttachedSomewhere Then
                                    If timeWaitNextRelFlare <= 0 Then
                                        f.flareObj.Detach()
                                        ' The flare is pushed along the flight direction with
                                        ' twice the jet's speed and 30 downward; the 3000 and 200
                                        ' timers start the recall and reattachment handled near
                                        ' the top of this method.
                                        f.flareObj.ApplyForce(planeDir() * myJet.Speed * 2 + Vector3.WorldDown * 30)
                                        f.PTFXFlare = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", f.flareObj, 0, 0, 0, 0, 0, 0, 0.5)
                                        myFlareReleased = True
                                        timeOutMyFlare = 3000
                                        timeWaitResetFlarePTFX = 200
                                        timeWaitNextRelFlare = 20
                                        Native.Function.Call("stop_sound", IDSndBombRelease)
                                        Native.Function.Call("PLAY_SOUND_FROM_vehicle", IDSndBombRelease, myActualJet.soundBombRelease, myJet)
                                    Else
                                        timeWaitNextRelFlare -= Interval
                                    End If
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                End If
                If timeShowFlareAux > 0 Then timeShowFlareAux -= Interval
                If timeWaitSoundRocket > 0 Then timeWaitSoundRocket -= Interval
                If Exists(camGun) Then
                    ' camMode places camGun relative to the player with offsets from the jet
                    ' config: 1 above and ahead, 2 below and ahead, 3 behind and above. Mode 4
                    ' sits at camPilotOffset on the jet, and mode 5 sits ahead of the jet's centre
                    ' by its model's Y dimension divided by 1.8. Modes 1, 2, 3 and 5 always copy
                    ' the jet's rotation.
                    If camMode = 1 Then 'Plane Bomb cam
                        camGun.Position = Player.Character.Position + planeDirUp() * myActualJet.cam1_up_offset + planeDir() * myActualJet.cam1_ahead_Offset
                        camGun.Direction = planeDir()
                        camGun.Rotation = myJet.Rotation
                    ElseIf camMode = 2 Then ' Bomb offset 1  
                        camGun.Position = Player.Character.Position - planeDirUp() * myActualJet.cam2_up_offset + planeDir() * myActualJet.cam2_ahead_Offset
                        camGun.Direction = planeDir()
                        camGun.Rotation = myJet.Rotation
                    ElseIf camMode = 3 Then ' Bomb offset 2  
                        camGun.Position = Player.Character.Position - planeDir() * myActualJet.cam3_ahead_Offset + planeDirUp() * myActualJet.cam3_up_offset
                        camGun.Direction = planeDir()
                        camGun.Rotation = myJet.Rotation
                    ElseIf camMode = 4 Then 'Pilot cam
                        camGun.Position = myJet.GetOffsetPosition(camPilotOffset)
                        Player.Character.Visible = Not camPilotHidePlayer
                        ' bFixedCockpitCam holds only until the mouse moves more than 0.01 on
                        ' either axis or the right stick leaves centre. After that the cockpit
                        ' camera keeps the jet's rotation Y but takes its direction from the
                        ' default camera, unless camPilotFixedRotation forces the jet's full
                        ' rotation.
                        If bFixedCockpitCam AndAlso (Math.Abs(Game.Mouse.Movement.X) > 0.01 OrElse Math.Abs(Game.Mouse.Movement.Y) > 0.01 OrElse (controllerState.IsConnected AndAlso (controllerState.ThumbSticks.Right.X <> 0 OrElse controllerState.ThumbSticks.Right.Y <> 0))) Then
                            bFixedCockpitCam = False
                        End If
                        If camPilotFixedRotation OrElse bFixedCockpitCam Then
                            camGun.Rotation = myJet.Rotation
                        Else
                            Dim aux As Vector3 = camGun.Rotation
                            aux.Y = myJet.Rotation.Y
                            camGun.Rotation = aux
                            If Exists(Game.DefaultCamera.Direction) Then camGun.Direction = Game.DefaultCamera.Direction
                        End If
                        If Not camPilotHidePlayer Then
                            ' The outer ranges catch heading differences that wrap past 360.
                            ' Example: camera 10 and jet 350 give -340, and camera 350 and jet 10
                            ' give 340, which count as front.
                            Dim direcX As Double = Game.CurrentCamera.Heading - myJet.Heading
                            ' A difference within 61 either side counts as looking forward: the
                            ' three draw components are hidden and bResetFaceDraw is set so they
                            ' can be restored later. Looking any other way draws them again.
                            If (direcX < -300 AndAlso direcX > -425) OrElse (direcX > 300 AndAlso direcX < 425) OrElse (direcX < 61 AndAlso direcX > -61) Then 'front
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {7, False})
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {0, False})
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {9, False})
                                bResetFaceDraw = True
                            Else
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {7, True})
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {0, True})
                                Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {9, True})
                            End If
                        End If
                    ElseIf camMode = 5 Then
                        camGun.Position = myJet.Position + (planeDir() * (myJet.Model.GetDimensions.Y / 1.8))
                        camGun.Rotation = myJet.Rotation
                    End If
                    ' Switching away from the pilot camera while the components are hidden
                    ' restores them once.
                    If camMode <> 4 AndAlso bResetFaceDraw Then
                        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {7, True})
                        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {0, True})
                        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", New Native.Parameter() {9, True})
                        bResetFaceDraw = False
                    End If
                    ' camGun is activated for any non-zero camMode. Mode 0 is not handled here;
                    ' the rocket-camera code below turns camGun off in that mode.
                    If camMode > 0 AndAlso Not camGun.isActive Then camGun.Activate()
                End If
                Try
                    ' Rockets that have finished their flight wait in MRLReset until their 200
                    ' timeResetPTFX runs out, then are reattached to the jet and removed. Walking
                    ' backwards keeps RemoveAt from skipping entries, and any exception in this
                    ' block is discarded.
                    For i As Short = myActualJet.MRLReset.Count - 1 To 0 Step -1
                        If myActualJet.MRLReset.Item(i).timeResetPTFX > 0 Then
                            myActualJet.MRLReset.Item(i).timeResetPTFX -= Interval
                        Else
                            myActualJet.MRLReset.Item(i).attach(myJet)
                            myActualJet.MRLReset.RemoveAt(i)
                        End If
                    Next
                Catch
                End Try
                ' Flight update for each enabled rocket that exists, is launched and is not
                ' already waiting in MRLReset.
                For Each r As MR In myActualJet.MRL
                    If Not r.enabled Then Continue For
                    If Exists(r.rocket) AndAlso r.launched AndAlso Not r.bReseting Then 'Update rocket trace
                        ' A rocket explodes only once it is more than 15 from the jet, and then on
                        ' any collision or when timeOut has reached zero. Collisions within 15 of
                        ' the jet, including with the jet itself, are ignored.
                        If r.rocket.Position.DistanceTo(myJet.Position) > 15 AndAlso (Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", r.rocket) OrElse r.timeOut <= 0) Then 'This rocket is out of the jet and it must be explode
                            Dim expPos As Vector3 = r.rocket.Position
                            ' The visual explosion is scaled by explosion_size, while the physical
                            ' reach below is scaled separately by explosion_force.
                            r.ptfxExpID = Native.Function.Call(Of Integer)("start_PTFX", "exp_ship_destroy", expPos.X, expPos.Y, expPos.Z, 0, 0, 0, r.explosion_size)
                            If Not Exists(r.TRocketsJetLocked) Then 'Use this to explode a free area
                                ' The game explosion is added on top of the manual pushes below.
                                World.AddExplosion(expPos, ExplosionType.Rocket, 100, True, True, 1)
                                Dim explodedSomething As Boolean = False
                                ' Vehicles within 20 × explosion_force that are less than 3 above
                                ' or below the blast, and are not jets or helicopters, are
                                ' detached, unfrozen and pushed away with 3 units of lift. The
                                ' offset is divided by a quarter of the distance, so a car 8 away
                                ' at force 1 gets its offset halved. Those within 15 ×
                                ' explosion_force also get petrol tank health -1.
                                For Each auxVeh As Vehicle In World.GetVehicles(expPos, 20 * r.explosion_force)
                                    If (Exists(auxVeh) AndAlso Math.Abs(auxVeh.Position.Z - expPos.Z) < 3) AndAlso Not auxVeh.Metadata.isAnJet AndAlso Not auxVeh.Metadata.isAnHeli Then
                                        explodedSomething = True
                                        ' Trains are not pushed: each is added to trainList as a
                                        ' trains entry and the vehicle is deleted.
                                        If Not auxVeh.Model.isTrain Then
                                            Native.Function.Call("detach_car", auxVeh)
                                            auxVeh.FreezePosition = False
                                            auxVeh.ApplyForce((auxVeh.Position - expPos + Vector3.WorldUp * 3) / (auxVeh.Position.DistanceTo(expPos) / 4) * r.explosion_force, Vector3.WorldUp * 4)
                                            If auxVeh.Position.DistanceTo(expPos) <= 15 * r.explosion_force Then auxVeh.PetrolTankHealth = -1
                                        Else
                                            trainList.Add(New trains(auxVeh))
                                            auxVeh.Delete()
                                        End If
                                    End If
                                Next
                                ' Peds within 25 × explosion_force, other than jet pilots, are
                                ' made ragdoll-ready, start a 5000 body-balance behaviour and are
                                ' pushed away with 2 units of lift; the offset is divided by a
                                ' tenth of the distance, so a ped 5 away at force 1 gets its
                                ' offset doubled.
                                For Each auxPed As Ped In World.GetPeds(expPos, 25 * r.explosion_force)
                                    If Exists(auxPed) AndAlso Not auxPed.Metadata.IsJetPilot Then
                                        explodedSomething = True
                                        auxPed.PreventRagdoll = False
                                        auxPed.Euphoria.BodyBalance.Start(5000)
                                        auxPed.ApplyForce((auxPed.Position - expPos + Vector3.WorldUp * 2) / (auxPed.Position.DistanceTo(expPos) / 10) * r.explosion_force, Vector3.WorldNorth)
                                    End If
                                Next
                                Dim auxObj As GTA.Object = Nothing
                                ' Every entry in trainList whose bCreate is set gets a new object
                                ' from its m, pos and rot fields, including entries added by
                                ' earlier blasts.
                                For Each auxTrain As trains In trainList
                                    If auxTrain.bCreate Then
                                        auxObj = World.CreateObject(auxTrain.m, auxTrain.pos)
                                        If Exists(auxObj) Then
                                            auxTrain.train = auxObj
                                            auxTrain.train.Rotation = auxTrain.rot
                                        End If
                                    End If
                                Next
                                ' When the blast touched any ground vehicle or ped and the
                                ' auto-spawn cooldown has run out, up to three attempts are made
                                ' to spawn an enemy jet, 50 apart, stopping at the first success.
                                ' The cooldown is then 15000 whether or not a spawn worked.
                                If explodedSomething AndAlso timeLastAutoSpawnEnemies <= 0 Then 'This rocket will spawn enemies
                                    For j As Short = 1 To 3
                                        If spawnEnemyJet(hkSpawnEnemy, True) Then Exit For
                                        Wait(50)
                                    Next
                                    timeLastAutoSpawnEnemies = 15000
                                End If
                            Else 'This rocket is a jet-locked rocket
                                ' A jet-locked rocket damages only its target, and only if it ends
                                ' within 10 of it. A live target loses a random amount between
                                ' damage_against_jets - 100 and damage_against_jets, with engine
                                ' and petrol tank health reset to 1000 so only Health drops. A
                                ' target already at 0 or below is passed to explodeEnemyJet. The
                                ' 1000 cooldown is set whether or not it hit.
                                If Exists(r.TRocketsJetLocked.jet) AndAlso r.rocket.Position.DistanceTo(r.TRocketsJetLocked.jet.Position) < 10 Then
                                    If r.TRocketsJetLocked.jet.Health > 0 Then
                                        r.TRocketsJetLocked.jet.Health -= random(CInt(r.damage_against_jets - 100), CInt(r.damage_against_jets))
                                        r.TRocketsJetLocked.jet.EngineHealth = 1000
                                        r.TRocketsJetLocked.jet.PetrolTankHealth = 1000
                                        r.TRocketsJetLocked.DamagedByPlayer = True
                                    Else
                                        explodeEnemyJet(r.TRocketsJetLocked, Nothing)
                                    End If
                                End If
                                timeLastAutoSpawnEnemies = 1000
                            End If
                            ' In every explosion case the trail effect and flight sound stop,
                            ' bReseting keeps the rocket out of this update, and it joins MRLReset
                            ' for reattachment after 200.
                            r.timeResetPTFX = 200
                            Native.Function.Call("stop_ptfx", r.ptfxID)
                            r.bReseting = True
                            myActualJet.MRLReset.Add(r)
                            Native.Function.Call("stop_sound", IDsndRocketMove)
                        Else
                            ' Rockets locked on a jet age at a third of the rate, so the 3000
                            ' timeOut set at launch lasts 9000 of ticks.
                            If Not Exists(r.TRocketsJetLocked) Then
                                r.timeOut -= Interval
                            Else
                                r.timeOut -= Interval / 3
                            End If

                            If Not r.isBomb Then
                                If Exists(r.TRocketsJetLocked) AndAlso Exists(r.TRocketsJetLocked.jet) Then
                                    ' An enemy below 500 health calls releaseEnemyFlare once the
                                    ' rocket comes within 150 of enemyFlares(0).
                                    If r.TRocketsJetLocked.jet.Health < 500 Then
                                        If r.rocket.Position.DistanceTo(enemyFlares(0).flareObj.Position) < 150 Then releaseEnemyFlare(r.TRocketsJetLocked)
                                    End If
                                    Dim dist As Double = r.rocket.Position.DistanceTo(r.TRocketsJetLocked.jet.Position)
                                    Dim dist2 As Double = -1
                                    Dim dir As Vector3
                                    ' When the target has released flares: a flare over 400 from
                                    ' the target is reset. If the rocket was also within 150 of
                                    ' it, every enabled player rocket within 150 of the flare
                                    ' loses its jet lock, and Exit Sub ends the tick. A flare
                                    ' still within 400 that comes within 10 of the rocket zeroes
                                    ' timeOut, so the rocket explodes on the next tick.
                                    If r.TRocketsJetLocked.flareReleased Then
                                        dist2 = enemyFlares(0).flareObj.Position.DistanceTo(r.TRocketsJetLocked.jet.Position)
                                        If dist2 > 400 Then
                                            If r.rocket.Position.DistanceTo(enemyFlares(0).flareObj.Position) < 150 Then
                                                resetEnemyFlare(r.TRocketsJetLocked)
                                                For Each enemyRocket As MR In myActualJet.MRL
                                                    If Not enemyRocket.enabled Then Continue For
                                                    If enemyRocket.rocket.Position.DistanceTo(enemyFlares(0).flareObj.Position) < 150 Then
                                                        enemyRocket.TRocketsJetLocked = Nothing
                                                    End If
                                                Next
                                                Exit Sub
                                            Else
                                                resetEnemyFlare(r.TRocketsJetLocked)
                                            End If
                                        Else
                                            If enemyFlares(0).flareObj.Position.DistanceTo(r.rocket.Position) < 10 Then r.timeOut = 0
                                        End If
                                    End If
                                    ' The steering vector is the offset to the target divided by a
                                    ' third of the distance to the jet, so when aiming at the jet
                                    ' its length is about 3 whatever the range; a jet 300 away
                                    ' gives offset/100. The middle flare of enemyFlares becomes
                                    ' the target while a released flare is within 150 of the
                                    ' enemy. dist2 stays -1 when no flare is out, which passes the
                                    ' 150 test but fails the flag test.
                                    If r.TRocketsJetLocked.flareReleased AndAlso dist2 < 150 Then
                                        dir = (enemyFlares(enemyFlares.Count / 2).flareObj.Position - r.rocket.Position) / (dist / 3)
                                    Else
                                        dir = (r.TRocketsJetLocked.jet.Position - r.rocket.Position) / (dist / 3)
                                    End If
                                    ' The steering term is scaled by 1.5 × myJetSpeedAux and
                                    ' speed_multiplier and added to the launch direction r.dir.
                                    ' For example length 3, myJetSpeedAux 60 and multiplier 1 add
                                    ' 270 toward the target. The sum is applied as the object's
                                    ' velocity, and its normalised form becomes the rotation.
                                    r.final_dir = r.dir + dir * (myJetSpeedAux * 1.5) * r.speed_multiplier
                                    Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.final_dir.X, r.final_dir.Y, r.final_dir.Z)
                                    r.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(r.final_dir), 0)
                                    ' Within 5 of the target timeOut is zeroed, so the rocket
                                    ' explodes next tick if it is then more than 15 from the
                                    ' player's jet.
                                    If r.rocket.Position.DistanceTo(r.TRocketsJetLocked.jet.Position) < 5 Then r.timeOut = 0

                                ElseIf Exists(r.THeliLocked) Then
                                    ' Helicopter homing divides the offset by the distance / 1.8,
                                    ' giving a steering vector of length 1.8 at any range, then
                                    ' scales it like the jet case.
                                    Dim dir As Vector3 = r.THeliLocked.Position - r.rocket.Position
                                    dir /= r.rocket.Position.DistanceTo(r.THeliLocked.Position) / 1.8
                                    r.final_dir = r.dir + dir * (myJetSpeedAux * 1.5) * r.speed_multiplier
                                    Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.final_dir.X, r.final_dir.Y, r.final_dir.Z)
                                    ' Within 80 of the helicopter, each ped within 15 of it that
                                    ' is inside it is told to leave immediately and scream. The
                                    ' isLeavingHeli metadata makes this happen once per ped.
                                    If r.rocket.Position.DistanceTo(r.THeliLocked.Position) < 80 Then
                                        For Each heliPed As Ped In World.GetPeds(r.THeliLocked.Position, 15)
                                            If (Exists(heliPed) AndAlso heliPed.CurrentVehicle = r.THeliLocked) AndAlso Not heliPed.Metadata.isLeavingHeli Then
                                                heliPed.Metadata.isLeavingHeli = True
                                                heliPed.Task.LeaveVehicleImmediately(r.THeliLocked)
                                                Native.Function.Call("ON_FIRE_SCREAM", heliPed)
                                            End If
                                        Next
                                    End If
                                    r.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(r.final_dir), 0)

                                ElseIf r.final_dir <> Vector3.Zero Then
                                    Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.final_dir.X, r.final_dir.Y, r.final_dir.Z)
                                    r.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(r.final_dir), 0)
                                Else
                                    ' A rocket that never homed: above jet speed 60, r.dir is
                                    ' scaled by 1.4 × jet speed × speed_multiplier, so speed 100
                                    ' gives 140. Slower jets use a fixed 50 instead.
                                    If myJet.Speed > 60 Then
                                        Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.dir.X * (myJet.Speed * 1.4) * r.speed_multiplier, r.dir.Y * (myJet.Speed * 1.4) * r.speed_multiplier, r.dir.Z * (myJet.Speed * 1.4) * r.speed_multiplier)
                                    Else
                                        Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.dir.X * 50 * r.speed_multiplier, r.dir.Y * 50 * r.speed_multiplier, r.dir.Z * 50 * r.speed_multiplier)
                                    End If
                                    r.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(r.dir), 0)
                                End If
                            Else
                                ' Bombs do not home: their velocity is r.dir times
                                ' speed_multiplier, set again each tick.
                                Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", r.rocket, r.dir.X * r.speed_multiplier, r.dir.Y * r.speed_multiplier, r.dir.Z * r.speed_multiplier)
                                r.fixRotation = Helper.DirectionToRotation(r.dir, 0)
                            End If
                        End If
                        ' The rotation is applied every tick, since the velocity set above does
                        ' not turn the object. A rocket in water has timeOut zeroed, so it
                        ' explodes on the next tick.
                        r.rocket.Rotation = r.fixRotation
                        If Native.Function.Call(Of Boolean)("IS_OBJECT_IN_WATER", r.rocket) Then
                            r.timeOut = 0 'Reset timeOut
                        End If
                        If Exists(camGun) Then
                            ' While game key 87 is held, camGun follows this rocket; homing
                            ' rockets look along final_dir. With several rockets in flight each
                            ' one sets the camera in turn, so the last one in MRL order ends up in
                            ' view. On release in camMode 0 the camera is turned off and the
                            ' player shown again.
                            If r.launched AndAlso Game.isGameKeyPressed(CType(87, GameKey)) Then 'Rocket cam view            
                                bRocketCamON = True
                                camGun.Position = r.rocket.Position
                                camGun.Rotation = r.rocket.Rotation
                                If Exists(r.TRocketsJetLocked) OrElse Exists(r.THeliLocked) Then
                                    camGun.Direction = r.final_dir
                                Else
                                    camGun.Direction = r.rocket.Direction
                                End If
                                If Not camGun.isActive Then camGun.Activate()
                            Else
                                If camMode = 0 AndAlso camGun.isActive Then
                                    camGun.Deactivate()
                                    Player.Character.Visible = True
                                    bRocketCamON = False
                                End If
                            End If
                        End If
                    End If
                Next
                ' bExplodeMyJet is set again on every tick the player's health is positive.
                If Not bExplodeMyJet And Player.Character.Health > 0 Then bExplodeMyJet = True
                ' Touching water above speed 30 destroys the jet.
                If Exists(myJet) AndAlso myJet.Speed > 30 AndAlso Native.Function.Call(Of Boolean)("IS_CAR_IN_WATER", myJet) Then
                    explodeMyJet()
                End If
                If Player.Character.CurrentVehicle <> myJet Then 'Check if the player is leaving the jet
                    ' With the player out of the jet and the jet more than 30 above ground, it
                    ' glides on. actualJetSpeed decays by 0.2 per tick, but only while above 40,
                    ' so from 120 it takes 200 ticks to reach 80. Above 80 the forward speed is
                    ' forced; below it only a small downward force acts. While rotation X is above
                    ' -5, an extra push keeps tipping it down.
                    Dim aPos As Vector3 = World.GetGroundPosition(myJet.Position, GroundType.Closest)
                    If aPos.DistanceTo(myJet.Position) > 30 Then
                        If actualJetSpeed > 40 Then
                            actualJetSpeed -= 0.2
                        End If
                        If actualJetSpeed > 80 Then 'Go to this forward speed
                            Native.Function.Call("SET_CAR_FORWARD_SPEED", myJet, actualJetSpeed)
                        Else
                            myJet.ApplyForce(Vector3.WorldDown / 2)
                        End If
                        If myJet.Rotation.X > -5 Then 'Adjust the jet trayectory
                            myJet.ApplyForce(Vector3.WorldDown / 10, Vector3.WorldNorth / 20)
                        End If
                    End If
                    ' Every enemy jet gets timeRemove 0 on each tick the player is out, the same
                    ' value used below to dismiss an escaped fugitive.
                    If jetList.Count > 0 Then 'Remove al jets when I'm leaving my jet
                        For i As Short = jetList.Count - 1 To 0 Step -1
                            jetList.Item(i).timeRemove = 0
                        Next
                    End If
                Else 'Real code. Controls, speed, etc
                    ' Flaps help mode opens doors 0 to 5 while numpad 0 to 5 are held and shuts
                    ' them otherwise, on the fake jet when the config uses one. The automatic part
                    ' animation further down runs only when this mode is off.
                    If bFlapsHelpMode Then
                        Dim jetAux As Vehicle = myJet
                        If Exists(myFakeJet) AndAlso myActualJet.use_fake_jet Then jetAux = myFakeJet
                        If Game.isKeyPressed(Keys.NumPad0) Then : Native.Function.Call("open_car_door", jetAux, 0) : Else : Native.Function.Call("shut_car_door", jetAux, 0) : End If
                        If Game.isKeyPressed(Keys.NumPad1) Then : Native.Function.Call("open_car_door", jetAux, 1) : Else : Native.Function.Call("shut_car_door", jetAux, 1) : End If
                        If Game.isKeyPressed(Keys.NumPad2) Then : Native.Function.Call("open_car_door", jetAux, 2) : Else : Native.Function.Call("shut_car_door", jetAux, 2) : End If
                        If Game.isKeyPressed(Keys.NumPad3) Then : Native.Function.Call("open_car_door", jetAux, 3) : Else : Native.Function.Call("shut_car_door", jetAux, 3) : End If
                        If Game.isKeyPressed(Keys.NumPad4) Then : Native.Function.Call("open_car_door", jetAux, 4) : Else : Native.Function.Call("shut_car_door", jetAux, 4) : End If
                        If Game.isKeyPressed(Keys.NumPad5) Then : Native.Function.Call("open_car_door", jetAux, 5) : Else : Native.Function.Call("shut_car_door", jetAux, 5) : End If
                    End If

                    ' Above speed 40, moveForceMultAux ramps up by 0.1 per tick while any steering
                    ' input is held, to at most 1, and drops back to 0.1 once none is held. A held
                    ' turn therefore reaches full strength after about ten ticks.
                    If myJet.Speed > 40 Then 'Action in the sky
                        If Not Game.isKeyPressed(hkTurnLeft) AndAlso Not Game.isKeyPressed(hkTurnRight) AndAlso Not Game.isKeyPressed(hkRollLeft) AndAlso Not Game.isKeyPressed(hkRollRight) AndAlso Not Game.isKeyPressed(hkUp) AndAlso Not Game.isKeyPressed(hkDown) AndAlso Not isTurningLeft() AndAlso Not isTurningRight() Then
                            moveForceMultAux = 0.1
                        Else
                            If moveForceMultAux < 1 Then
                                moveForceMultAux += 0.1
                            Else
                                moveForceMultAux = 1
                            End If
                        End If
                        ' Turns push sideways at a point a third ahead of the centre, rolls at a
                        ' point a tenth above it with an extra factor of 7, and hkUp and hkDown
                        ' push the front down and up with a factor of 2. Each force is scaled by
                        ' the config's matching value and the ramp.
                        If Game.isKeyPressed(hkTurnLeft) OrElse isTurningLeft() Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront / 3, Vector3.WorldEast * myActualJet.moveLeftForce * moveForceMultAux)
                        End If
                        If Game.isKeyPressed(hkTurnRight) OrElse isTurningRight() Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront / 3, Vector3.WorldWest * myActualJet.moveRightForce * moveForceMultAux)
                        End If
                        If Game.isKeyPressed(hkRollLeft) Then
                            myJet.ApplyForceRelative(Vector3.WorldUp / 10, Vector3.WorldEast * 7 * myActualJet.rollLeftForce * moveForceMultAux)
                        End If
                        If Game.isKeyPressed(hkRollRight) Then
                            myJet.ApplyForceRelative(Vector3.WorldUp / 10, Vector3.WorldWest * 7 * myActualJet.rollRightForce * moveForceMultAux)
                        End If
                        If Game.isKeyPressed(hkUp) Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront, Vector3.WorldDown * 2 * myActualJet.moveUpForce * moveForceMultAux)
                        End If
                        If Game.isKeyPressed(hkDown) Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront, Vector3.WorldUp * 2 * myActualJet.moveDownForce * moveForceMultAux)
                        End If
                    ElseIf myJet.Speed < 10 AndAlso groundDist < 8 Then 'Action on the Ground
                        If Not isTurningLeft() AndAlso Not isTurningRight() AndAlso Not isRollingLeft() AndAlso Not isRollingRight() AndAlso Not isGoingUp() AndAlso Not isGoingDown() Then
                            moveForceMultAux = 0.1
                        Else
                            If moveForceMultAux < 1 Then
                                moveForceMultAux += 0.1
                            Else
                                moveForceMultAux = 1
                            End If
                        End If
                        If isTurningLeft() Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront / 10, Vector3.WorldEast * myActualJet.moveLeftForce * moveForceMultAux * 3)
                        End If
                        If isTurningRight() Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront / 10, Vector3.WorldWest * myActualJet.moveRightForce * moveForceMultAux * 3)
                        End If
                        If isGoingDown() Then
                            myJet.ApplyForceRelative(Vector3.RelativeFront / 10, Vector3.WorldUp * 2 * myActualJet.moveDownForce * moveForceMultAux)
                        End If
                        If myJet.Speed > 5 AndAlso (isTurningLeft() OrElse isTurningRight()) Then 'Move the back
                            If isTurningLeft() Then
                                myJet.ApplyForceRelative(Vector3.RelativeBack / 10, Vector3.WorldEast * myActualJet.moveLeftForce * moveForceMultAux * -3)
                            End If
                            If isTurningRight() Then
                                myJet.ApplyForceRelative(Vector3.RelativeBack / 10, Vector3.WorldWest * myActualJet.moveRightForce * moveForceMultAux * -3)
                            End If
                        End If
                        If isTurningLeft() OrElse isTurningRight() Then 'Faking breaking, but it is necessary
                            bMustStop = False
                        End If
                    End If
                    ' actualJetSpeed is the forward speed forced on the jet. Accelerating under 80
                    ' and more than 10 above ground adds 0.1 plus a two-hundredth of itself, so 50
                    ' becomes about 50.35, or about 51.36 when Space adds another fiftieth. Nearer
                    ' the ground it just takes the jet's real speed. At 80 and above it adds
                    ' (maxJetSpeed + 100) / speed / 5, shrinking as speed rises: max 300 at 100
                    ' adds 0.8.
                    If isAccelerating() AndAlso groundDist < 700 Then 'Actions of speed and braking
                        bMustStop = False
                        If actualJetSpeed < 80 Then
                            If groundDist > 10 Then
                                actualJetSpeed += 0.1
                                actualJetSpeed += actualJetSpeed / 200

                                If Game.isKeyPressed(Keys.Space) Then actualJetSpeed += actualJetSpeed / 50
                            Else
                                actualJetSpeed = myJet.Speed
                            End If
                        Else
                            If actualJetSpeed < myActualJet.maxJetSpeed Then actualJetSpeed += (myActualJet.maxJetSpeed + 100) / actualJetSpeed / 5
                        End If
                    ElseIf isBraking Then
                        If actualJetSpeed > 60 Then actualJetSpeed -= 0.8
                    Else
                        If actualJetSpeed > 80 Then
                            actualJetSpeed -= 0.1
                        End If
                    End If

                    ' Pitching while above 80 and above half of maxJetSpeed costs twice the
                    ' acceleration step; for maxJetSpeed 300 at speed 200 that is 400 / 200 / 5 ×
                    ' 2 = 0.8 per tick.
                    If actualJetSpeed > 80 AndAlso actualJetSpeed > myActualJet.maxJetSpeed / 2 AndAlso (isGoingDown() OrElse isGoingUp()) Then actualJetSpeed -= (myActualJet.maxJetSpeed + 100) / actualJetSpeed / 5 * 2

                    ' More than 6 above ground the forward speed is forced on every tick. Near the
                    ' ground, braking pushes the jet back in proportion to its speed and zeroes
                    ' actualJetSpeed; below speed 2 it sets bMustStop, which then pins forward
                    ' speed to 0 on each tick until acceleration or a turn clears it.
                    If groundDist > 6 Then
                        Native.Function.Call("SET_CAR_FORWARD_SPEED", myJet, actualJetSpeed)
                    ElseIf isBraking AndAlso groundDist < 8 Then
                        myJet.ApplyForceRelative(Vector3.RelativeBack * (myJet.Speed * 0.01))
                        actualJetSpeed = 0
                        If myJet.Speed < 2 Then
                            bMustStop = True
                        End If
                    End If
                    If bMustStop Then Native.Function.Call("SET_CAR_FORWARD_SPEED", myJet, 0)

                    'Don't touch this code if you don't want complications, it does it work...
                    If timeWaterEffect <= 0 Then
                        ' Checked every 20, which is every second tick at an Interval of 20 or
                        ' more. Above speed 40 and below height 50, over ground at or below 0 or
                        ' while the 500 hold lasts, a spray is placed 60 - (50 - Z) behind the jet
                        ' and sized (50 - Z) / 20. At Z 20 that is 30 behind at size 1.5, so lower
                        ' flight gives a larger spray closer in.
                        timeWaterEffect = 20
                        If myJet.Speed > 40 AndAlso Player.Character.Position.Z < 50 Then
                            Dim pos As Vector3 = World.GetGroundPosition(Player.Character.Position, GroundType.Closest)
                            If timeKeepWaterEffect > 0 OrElse pos.Z <= 0 Then
                                pos -= planeDir() * (60 - (50 - myJet.Position.Z))
                                pos = pos.ToGround
                                Native.Function.Call("stop_ptfx", PTFXWater)
                                ' Ground found above 5 is replaced by 0, and the effect starts 10
                                ' below that point. Ground at or below 0 reloads the 500 hold;
                                ' other ground lets it count down.
                                If pos.Z > 5 Then pos.Z = 0
                                PTFXWater = Native.Function.Call(Of Integer)("start_ptfx", "water_fountain_castle_up", pos.X, pos.Y, pos.Z - 10, 0, 0, 0, (50 - Player.Character.Position.Z) / 20)
                                If pos.Z <= 0 Then
                                    timeKeepWaterEffect = 500
                                Else
                                    timeKeepWaterEffect -= Interval
                                End If
                            End If
                        ElseIf PTFXWater <> 0 Then
                            Native.Function.Call("stop_ptfx", PTFXWater)
                            PTFXWater = 0
                        End If
                    Else
                        timeWaterEffect -= Interval
                    End If
                    ' groundDist is refreshed here, after all of this tick's ground checks, so
                    ' those checks use the value from the previous tick.
                    groundDist = Math.Round(Math.Abs(World.GetGroundPosition(Player.Character.Position, GroundType.Closest).Z - Player.Character.Position.Z))
                    JetLowHealthEffects()
                    EnemyJetTick()
                    'Death when my jet is not exploding at the right time
                    If myJet.Health > 0 Then
                        ' While Health is positive, engine and petrol tank health are held at
                        ' 1000, so damage to the jet is tracked only through Health; at 0 or below
                        ' explodeMyJet runs.
                        myJet.EngineHealth = 1000.0F
                        myJet.PetrolTankHealth = 1000.0F
                    Else
                        explodeMyJet()
                    End If
                    If Not bFlapsHelpMode Then
                        Dim jetAux As Vehicle = myJet
                        If Exists(myFakeJet) AndAlso myActualJet.use_fake_jet Then jetAux = myFakeJet
                        ' Wings need a positive maxWingAngle and both wing IDs. When accelerating
                        ' above speed 60 the angle falls by 0.1 per tick down to about 1,
                        ' otherwise it rises by 0.3 per tick up to maxWingAngle, so the wings open
                        ' three times faster than they close.
                        If (myActualJet.maxWingAngle > 0 AndAlso myActualJet.left_wing_id > -1 AndAlso myActualJet.right_wing_id > -1) Then
                            If isAccelerating() AndAlso myJet.Speed > 60 Then
                                If myActualJet.wingsAngle > 1 Then myActualJet.wingsAngle -= 0.1
                            Else
                                If myActualJet.wingsAngle < myActualJet.maxWingAngle Then myActualJet.wingsAngle += 0.3
                            End If
                            Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_wing_id, True, myActualJet.wingsAngle * 0.017444444444444446)
                            Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_wing_id, True, myActualJet.wingsAngle * 0.017444444444444446)
                        End If

                        ' Flaps need all three angles and both IDs set. Rolling sets the two flaps
                        ' to opposite extremes, going down puts both at max, going up both at min,
                        ' and otherwise they sit at idle. When both IDs name the same part, only
                        ' the left call runs, so that part follows the left flap's angle.
                        If myActualJet.idleFlapsAngle > 0 AndAlso myActualJet.minFlapsAngle > -1 AndAlso myActualJet.maxFlapsAngle > 0 AndAlso myActualJet.left_flap_id > -1 AndAlso myActualJet.right_flap_id > -1 Then
                            If isRollingLeft() Then
                                Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_flap_id, True, myActualJet.minFlapsAngle * 0.017444444444444446)
                                If myActualJet.right_flap_id <> myActualJet.left_flap_id Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_flap_id, True, myActualJet.maxFlapsAngle * 0.017444444444444446)
                            ElseIf isRollingRight() Then
                                Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_flap_id, True, myActualJet.maxFlapsAngle * 0.017444444444444446)
                                If myActualJet.right_flap_id <> myActualJet.left_flap_id Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_flap_id, True, myActualJet.minFlapsAngle * 0.017444444444444446)
                            ElseIf isGoingDown() Then
                                Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_flap_id, True, myActualJet.maxFlapsAngle * 0.017444444444444446)
                                If myActualJet.right_flap_id <> myActualJet.left_flap_id Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_flap_id, True, myActualJet.maxFlapsAngle * 0.017444444444444446)
                            ElseIf isGoingUp() Then
                                Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_flap_id, True, myActualJet.minFlapsAngle * 0.017444444444444446)
                                If myActualJet.right_flap_id <> myActualJet.left_flap_id Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_flap_id, True, myActualJet.minFlapsAngle * 0.017444444444444446)
                            Else
                                Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.left_flap_id, True, myActualJet.idleFlapsAngle * 0.017444444444444446)
                                If myActualJet.right_flap_id <> myActualJet.left_flap_id Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.right_flap_id, True, myActualJet.idleFlapsAngle * 0.017444444444444446)
                            End If
                        End If

                        ' Rudders take min for a left roll or turn, max for a right one and idle
                        ' otherwise; an ID of -1 skips that rudder.
                        If myActualJet.rudder_idle_angle > 0 AndAlso myActualJet.rudder_min_angle > -1 AndAlso myActualJet.rudder_max_angle > 0 Then
                            If isRollingLeft() OrElse isTurningLeft() Then
                                If myActualJet.rudder_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_1_id, True, myActualJet.rudder_min_angle * 0.017444444444444446)
                                If myActualJet.rudder_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_2_id, True, myActualJet.rudder_min_angle * 0.017444444444444446)
                            ElseIf isRollingRight() OrElse isTurningRight() Then
                                If myActualJet.rudder_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_1_id, True, myActualJet.rudder_max_angle * 0.017444444444444446)
                                If myActualJet.rudder_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_2_id, True, myActualJet.rudder_max_angle * 0.017444444444444446)
                            Else
                                If myActualJet.rudder_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_1_id, True, myActualJet.rudder_idle_angle * 0.017444444444444446)
                                If myActualJet.rudder_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.rudder_2_id, True, myActualJet.rudder_idle_angle * 0.017444444444444446)
                            End If
                        End If

                        ' Elevators follow the same left and right rule as the rudders, with their
                        ' own angles and IDs.
                        If myActualJet.elevator_idle_angle > 0 AndAlso myActualJet.elevator_min_angle > -1 AndAlso myActualJet.elevator_max_angle > 0 Then
                            If isRollingLeft() OrElse isTurningLeft() Then
                                If myActualJet.elevator_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_1_id, True, myActualJet.elevator_min_angle * 0.017444444444444446)
                                If myActualJet.elevator_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_2_id, True, myActualJet.elevator_min_angle * 0.017444444444444446)
                            ElseIf isRollingRight() OrElse isTurningRight() Then
                                If myActualJet.elevator_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_1_id, True, myActualJet.elevator_max_angle * 0.017444444444444446)
                                If myActualJet.elevator_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_2_id, True, myActualJet.elevator_max_angle * 0.017444444444444446)
                            Else
                                If myActualJet.elevator_1_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_1_id, True, myActualJet.elevator_idle_angle * 0.017444444444444446)
                                If myActualJet.elevator_2_id <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.elevator_2_id, True, myActualJet.elevator_idle_angle * 0.017444444444444446)
                            End If
                        End If

                        ' Landing gear needs all four IDs and both angles other than the -100
                        ' marker. Near the ground (on all wheels, within 50 of the ground above,
                        ' or braking) the parts hold gears_open_angle while timeWaitCloseGears
                        ' counts down, then move to gears_closed_angle and reload
                        ' timeWaitOpenGears to 1000. Away from the ground the reverse happens, so
                        ' each change of situation waits up to 1000 before the parts move.
                        If myActualJet.back_gears_r_id > -1 AndAlso myActualJet.back_gears_l_id > -1 AndAlso myActualJet.front_gears_r_id > -1 AndAlso myActualJet.front_gears_l_id > -1 AndAlso myActualJet.gears_closed_angle <> -100 AndAlso myActualJet.gears_open_angle <> -100 Then
                            If jetAux.isOnAllWheels OrElse jetAux.Position.DistanceTo(World.GetGroundPosition(jetAux.Position, GroundType.NextAboveCurrent)) < 50 OrElse isBraking Then
                                If timeWaitCloseGears <= 0 Then
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_r_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_l_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_r_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_l_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    timeWaitOpenGears = 1000
                                Else
                                    timeWaitCloseGears -= Interval
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_r_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_l_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_r_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_l_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                End If
                            Else
                                If timeWaitOpenGears <= 0 Then
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_r_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_l_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_r_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_l_id, True, myActualJet.gears_open_angle * 0.017444444444444446)
                                    timeWaitCloseGears = 1000
                                Else
                                    timeWaitOpenGears -= Interval
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_r_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.front_gears_l_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_r_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                    Native.Function.Call("CONTROL_CAR_DOOR", jetAux, myActualJet.back_gears_l_id, True, myActualJet.gears_closed_angle * 0.017444444444444446)
                                End If
                            End If
                        End If
                    End If

                    ' Only enemy jets with timeRemove -1000 act; any whose vehicle or pilot no
                    ' longer exists is skipped.
                    For Each aj As TJet In jetList
                        If aj.timeRemove = -1000 Then 'This jet is spawned, so can act
                            If Not Exists(aj.jet) OrElse Not Exists(aj.p) Then Continue For
                            If Not aj.isMP Then
                                If Not Exists(aj.jet) OrElse Not Exists(aj.p) Then
                                    aj.timeRemove = 0
                                    Continue For
                                End If
                            End If
                            ' Enemy jets use the same health rule as the player's: engine and tank
                            ' held at 1000 while Health is positive, explodeEnemyJet once it is
                            ' not.
                            If aj.jet.Health > 0 Then
                                aj.jet.EngineHealth = 1000.0F
                                aj.jet.PetrolTankHealth = 1000.0F
                            Else
                                explodeEnemyJet(aj, Nothing)
                            End If
                            ' Each enemy engine effect is restarted every tick at twice the
                            ' player's engine size. The engine light is placed at the engine
                            ' offset, with its intensity equal to the distance to the player, so a
                            ' jet 200 away gets 200.
                            For Each _eng As engine In aj.engines
                                Native.Function.Call("stop_ptfx", _eng.ptfx)
                                _eng.ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_pistol_large", aj.jet, _eng.offPosition.X, _eng.offPosition.Y, _eng.offPosition.Z, 0, 0, -90.0, 2.0)
                                _eng.engLight.Intensity = aj.jet.Position.DistanceTo(Player.Character.Position)
                                _eng.engLight.Position = aj.jet.GetOffsetPosition(_eng.offPosition)
                            Next
                            ' Within 250 of the player, an enemy's gear parts are set to
                            ' gears_closed_angle and its flaps to flap_idle_angle; a part ID of -1
                            ' or an angle of -100 skips it.
                            If aj.jet.Position.DistanceTo(Player.Character.Position) < 250 Then
                                'Re-open gears when jet is idle
                                If aj.back_gear_l <> -1 AndAlso aj.gears_closed_angle <> -100 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.back_gear_l, True, aj.gears_closed_angle * 0.017444444444444446)
                                If aj.back_gear_r <> -1 AndAlso aj.gears_closed_angle <> -100 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.back_gear_r, True, aj.gears_closed_angle * 0.017444444444444446)
                                If aj.front_gear_l <> -1 AndAlso aj.gears_closed_angle <> -100 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.front_gear_l, True, aj.gears_closed_angle * 0.017444444444444446)
                                If aj.front_gear_r <> -1 AndAlso aj.gears_closed_angle <> -100 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.front_gear_r, True, aj.gears_closed_angle * 0.017444444444444446)
                                If aj.flaps_r <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.flaps_r, True, aj.flap_idle_angle * 0.017444444444444446)
                                If aj.flaps_l <> -1 Then Native.Function.Call("CONTROL_CAR_DOOR", aj.jet, aj.flaps_l, True, aj.flap_idle_angle * 0.017444444444444446)
                            End If
                            ' Every 250, for non-MP enemies while the player is in the jet, the AI
                            ' picks a target. If stepping along enemyDir takes the enemy farther
                            ' from the player's jet, it is heading away. Hunters within 400 then
                            ' drive to a random point ahead with speed 0, farther ones turn back
                            ' toward the player at half the player's speed. Fugitives keep running
                            ' within 2000 and beyond that escape and are marked for removal.
                            If isInJet() AndAlso Not aj.isMP Then
                                If aj.timeWait <= 0 Then
                                    aj.timeWait = 250
                                    If (aj.jet.Position + enemyDir(aj)).DistanceTo(myJet.Position) > aj.jet.Position.DistanceTo(myJet.Position) Then
                                        If aj.is_hunter Then
                                            If aj.jet.Position.DistanceTo(Player.Character.Position) < 400 Then
                                                ' Each target is raised by four times the jet's
                                                ' index in jetList and moved by returnJetOffPos, so
                                                ' several enemies chasing the same point are spread
                                                ' apart.
                                                aj.p.Task.DriveTo((aj.jet.Position + aj.jet.Direction * (maxRoundForEvade + 100)).Around(maxRoundForEvade) + Vector3.WorldUp * jetList.IndexOf(aj) * 4 + returnJetOffPos(aj), 80, False)
                                                aj.actualSpeed = 0
                                            Else
                                                aj.p.Task.DriveTo((Player.Character.Position + Vector3.WorldUp * 5).Around(10) + Vector3.WorldUp * jetList.IndexOf(aj) * 4 + returnJetOffPos(aj), 80, False)
                                                aj.actualSpeed = myJet.Speed * 0.5
                                            End If
                                        Else
                                            If aj.jet.Position.DistanceTo(Player.Character.Position) < 2000 Then
                                                aj.p.Task.DriveTo((aj.jet.Position + aj.jet.Direction * (maxRoundForFugitiveEvade + 100)).Around(maxRoundForFugitiveEvade) + Vector3.WorldUp * jetList.IndexOf(aj) * 4 + returnJetOffPos(aj), 80, False)
                                            Else
                                                msg("Fugitive has escaped...", 3000)
                                                aj.timeRemove = 0
                                            End If
                                        End If
                                    Else
                                        ' Heading toward the player: a hunter within 70 drives 100
                                        ' straight ahead with actualSpeed 120, within 150 it aims
                                        ' 30 ahead of the player with 100, and farther away it
                                        ' aims 15 ahead at 1.5 × the player's speed. A fugitive
                                        ' turns to a point 400 behind itself spread by 300, at
                                        ' half the player's speed when over 500 away.
                                        If aj.is_hunter Then
                                            If aj.jet.Position.DistanceTo(Player.Character.Position) < 70 Then
                                                aj.p.Task.DriveTo(aj.jet.Position + aj.jet.Direction * 100 - aj.jet.Direction * jetList.IndexOf(aj) * 4 + returnJetOffPos(aj), 10, False)
                                                aj.actualSpeed = 120
                                            Else
                                                If aj.jet.Position.DistanceTo(Player.Character.Position) < 150 Then
                                                    aj.p.Task.DriveTo(Player.Character.Position + myJet.Direction * 30 + Vector3.WorldUp * jetList.IndexOf(aj) * 4 + Vector3.WorldUp * planeDir().z - aj.jet.Direction * jetList.IndexOf(aj) * 10 + returnJetOffPos(aj), 80, False)
                                                    aj.actualSpeed = 100
                                                Else
                                                    aj.p.Task.DriveTo((Player.Character.Position + planeDir() * 15).Around(10) + Vector3.WorldUp * jetList.IndexOf(aj) * 4 - aj.jet.Direction * jetList.IndexOf(aj) * 10 + returnJetOffPos(aj), 80, False)
                                                    aj.actualSpeed = myJet.Speed * 1.5
                                                End If
                                            End If
                                        Else
                                            If aj.jet.Position.DistanceTo(Player.Character.Position) < 2000 Then
                                                aj.p.Task.DriveTo((aj.jet.Position - aj.jet.Direction * 400).Around(300) + Vector3.WorldUp * jetList.IndexOf(aj) * 4 - aj.jet.Direction * jetList.IndexOf(aj) * 10 + returnJetOffPos(aj), 45, False)
                                                If aj.jet.Position.DistanceTo(Player.Character.Position) > 500 Then
                                                    aj.actualSpeed = myJet.Speed / 2
                                                Else
                                                    aj.actualSpeed = myJet.Speed
                                                End If
                                            Else
                                                msg("Fugitive has escaped...", 3000)
                                                aj.timeRemove = 0
                                            End If
                                        End If
                                    End If
                                    ' An enemy in water with positive health is destroyed on its
                                    ' next 250 check.
                                    If Native.Function.Call(Of Boolean)("IS_CAR_IN_WATER", aj.jet) AndAlso aj.jet.Health > 0 Then
                                        explodeEnemyJet(aj, Nothing)
                                    End If
                                Else
                                    aj.timeWait -= Interval
                                End If
                            End If
                            ' Only hunters get a forced speed, capped at 200 and applied only
                            ' above 100, so the 0 set while evading leaves their speed to the
                            ' DriveTo task.
                            If Not aj.isMP Then
                                If aj.is_hunter Then
                                    'First check and modify the speed of aj
                                    If aj.actualSpeed > 200 Then aj.actualSpeed = 200
                                    If aj.actualSpeed > 100 Then Native.Function.Call("SET_CAR_FORWARD_SPEED", aj.jet, aj.actualSpeed)
                                End If
                                ' Below 150 from the ground an upward force grows as the jet
                                ' sinks, so 60 above gives 1.8. Under speed 30 the jet is pushed
                                ' along enemyDir by the shortfall, and a fugitive above 70 gets 70
                                ' - speed, a negative push that slows it.
                                Dim enemyDistanceFloor As Double = aj.jet.Position.DistanceTo(World.GetGroundPosition(aj.jet.Position, GroundType.NextAboveCurrent))
                                If enemyDistanceFloor < 150 Then aj.jet.ApplyForce(Vector3.WorldUp * (150 - enemyDistanceFloor) / 50)
                                If aj.jet.Speed < 30 Then aj.jet.ApplyForce(enemyDir(aj) * (30 - aj.jet.Speed))
                                If aj.is_fugitive AndAlso aj.jet.Speed > 70 Then aj.jet.ApplyForce(enemyDir(aj) * (70 - aj.jet.Speed))
                                If aj.timeWaitLaunch > 0 Then aj.timeWaitLaunch -= Interval
                                If enemyJet_shoot_rocket Then moveEnemyRockets(aj)

                                ' Within 300 of the player's jet, the enemy has it in its sights
                                ' when the point reached by following enemyDir for the whole
                                ' distance lies within a third of that distance of the player's
                                ' jet; at 240 apart the miss must be under 80. While aimed,
                                ' timeMissileAlarmValue falls by 1.5 per tick down to 10. Only
                                ' then, with rockets enabled, does the enemy claim the single
                                ' jetEnemyAttacking slot and lock on. Losing aim restores
                                ' timeWaitMissileLock and releases both.
                                If enemyJet_shoot_cannon OrElse enemyJet_shoot_rocket Then
                                    If aj.jet.Position.DistanceTo(myJet.Position) < 300 Then
                                        If myJet.Position.DistanceTo(aj.jet.Position + enemyDir(aj) * aj.jet.Position.DistanceTo(myJet.Position)) < aj.jet.Position.DistanceTo(myJet.Position) / 3 Then 'Put more dificult when going 
                                            If aj.timeMissileAlarmValue > 10 Then
                                                aj.timeMissileAlarmValue -= 1.5
                                                If jetEnemyAttacking = aj.jet Then jetEnemyAttacking = Nothing
                                                aj.lockedOnTarget = False
                                            Else
                                                If enemyJet_shoot_rocket Then
                                                    If jetEnemyAttacking = Nothing Then jetEnemyAttacking = aj.jet
                                                    aj.lockedOnTarget = True
                                                End If
                                            End If
                                            ' timeMissileAlarm grows by Interval × 25 / FPS, so it
                                            ' advances as if the game ran at 25 frames per second;
                                            ' Interval 100 at 50 frames adds 50. On reaching the
                                            ' threshold it restarts, sounds the alarm unless a
                                            ' rocket sound is within its 150 window, and sets
                                            ' bWarnEnemyMissileLock. A lower threshold means the
                                            ' alarm repeats more often.
                                            If aj.is_hunter Then
                                                If aj.timeMissileAlarm >= aj.timeMissileAlarmValue Then
                                                    aj.timeMissileAlarm = 0
                                                    If timeWaitSoundRocket <= 0 Then
                                                        If camMode <> 4 Then
                                                            sndAlarm.Play()
                                                        Else
                                                            sndAlarm2.Play()
                                                        End If
                                                    End If
                                                    bWarnEnemyMissileLock = True
                                                Else
                                                    aj.timeMissileAlarm += Interval * (25 / Game.FPS)
                                                End If
                                            End If
                                            ' Cannon fire needs the enemy within 10 in height of
                                            ' the player's jet. A direction difference up to 0.2
                                            ' aims 5 ahead of the player with a spread of 1; up to
                                            ' 0.5 it aims 10 ahead with a spread of 3.
                                            If enemyJet_shoot_cannon AndAlso Math.Abs(aj.jet.Position.Z - myJet.Position.Z) <= 10 Then 'If si between 10 meters from mi heigh
                                                If (aj.jet.Direction - Player.Character.Direction).DistanceTo(Vector3.Zero) <= 0.2 Then
                                                    aj.shoot20mm((Player.Character.Position + planeDir() * 5).Around(1), enemyJet_cannon_dmg)
                                                ElseIf (aj.jet.Direction - Player.Character.Direction).DistanceTo(Vector3.Zero) <= 0.5 Then
                                                    aj.shoot20mm((Player.Character.Position + planeDir() * 10).Around(3), enemyJet_cannon_dmg)
                                                End If
                                            End If
                                        Else
                                            aj.timeMissileAlarmValue = timeWaitMissileLock
                                            If jetEnemyAttacking = aj.jet Then jetEnemyAttacking = Nothing
                                            aj.lockedOnTarget = False
                                        End If
                                    Else
                                        aj.timeMissileAlarmValue = timeWaitMissileLock
                                        If jetEnemyAttacking = aj.jet Then jetEnemyAttacking = Nothing
                                        aj.lockedOnTarget = False
                                    End If
                                End If
                            End If
                            ' The player's lock on this enemy works the same way within 350, but
                            ' the cone is the distance divided by 3 / AimEase, so AimEase 1.5
                            ' widens it from a third to half the distance. With no lock held,
                            ' timeMissileLockValue falls by 2 per tick; at 10 or below the jet
                            ' becomes TJetLocked. While another jet holds the lock, this one's
                            ' value resets to 300, so only one enemy is locked at a time.
                            If aj.jet.Position.DistanceTo(myJet.Position) < 350 Then
                                If aj.jet.Position.DistanceTo(myJet.Position + planeDir() * myJet.Position.DistanceTo(aj.jet.Position)) < myJet.Position.DistanceTo(aj.jet.Position) / (3 / AimEase) Then 'Facilitate the aim
                                    If aj.timeMissileLockValue > 10 Then
                                        If Not Exists(TJetLocked) Then
                                            aj.timeMissileLockValue -= 2
                                        Else
                                            If Not TJetLocked.Equals(aj) Then
                                                aj.timeMissileLockValue = 300
                                            End If
                                        End If
                                        If Exists(TJetLocked) AndAlso TJetLocked.Equals(aj) Then
                                            TJetLocked = Nothing
                                        End If
                                    Else
                                        If Not Exists(TJetLocked) Then
                                            TJetLocked = aj
                                        End If
                                    End If
                                    ' The lock tone, drawTargetedHUD and bWarnMyMissileLock repeat
                                    ' each time timeMissileLock reaches the threshold, so the
                                    ' repeat rate rises as the threshold falls toward 10.
                                    If aj.timeMissileLock >= aj.timeMissileLockValue Then
                                        aj.timeMissileLock = 0
                                        If timeWaitSoundRocket <= 0 Then
                                            If camMode <> 4 Then
                                                sndMissileLock.Play()
                                            Else
                                                sndMissileLock2.Play()
                                            End If
                                        End If
                                        drawTargetedHUD(aj.jet)
                                        bWarnMyMissileLock = True
                                    Else
                                        aj.timeMissileLock += Interval * (25 / Game.FPS)
                                    End If
                                Else
                                    aj.timeMissileLockValue = 300
                                    If Exists(TJetLocked) AndAlso TJetLocked.Equals(aj) Then TJetLocked = Nothing
                                End If
                            Else
                                aj.timeMissileLockValue = 300
                                If Exists(TJetLocked) AndAlso TJetLocked.Equals(aj) Then TJetLocked = Nothing
                            End If
                            ' An enemy's flare timeout counts down only for non-MP jets.
                            If Not aj.isMP AndAlso aj.timeOutFlare > 0 Then aj.timeOutFlare -= Interval
                        End If
                    Next
                    ' Helicopters are considered for a lock only while no jet is locked; otherwise
                    ' every helicopter's threshold is reset to 300, so a jet lock takes priority.
                    If Not Exists(TJetLocked) Then
                        lockOnHeliTick()
                    Else
                        For Each hel As THeli In heliList
                            hel.timeMissileLockValue = 300
                        Next
                    End If
                    'Cannon shoot
                    If ((controllerState.IsConnected AndAlso controllerState.IsButtonDown(Buttons.X)) OrElse Game.isKeyPressed(hkShootCannon)) OrElse ((currWeapon = 1 AndAlso Game.isKeyPressed(Keys.LButton)) AndAlso isJetOk()) Then 'Shoot cannon
                        ' Pad X and the cannon hotkey fire without the isJetOk check; the left
                        ' mouse button with weapon 1 also needs isJetOk. A burst fires once
                        ' timeShoot20mm, counted down at Interval × 25 / FPS, reaches zero, and
                        ' then it is reloaded to 10. Only the enabled cannons whose shootTime
                        ' equals actualCannon fire, three bullets each, from the cannon's offset
                        ' toward a point c.range ahead of the player.
                        If timeShoot20mm <= 0 Then
                            timeShoot20mm = 10
                            sndCannonPlay()
                            For Each c As cannon In myActualJet.cannList
                                If Not c.enabled Then Continue For
                                If c.shootTime = myActualJet.actualCannon Then
                                    Native.Function.Call("stop_ptfx", c.ptfx)
                                    Native.Function.Call("stop_ptfx", c.ptfxTrace)
                                    Dim finalDir As Vector3 = Player.Character.Position + planeDir() * c.range
                                    c.ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_machine", myJet, c.offPosition.X, c.offPosition.Y, c.offPosition.Z, 0, 0, 90.0, c.size)
                                    c.ptfxTrace = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "wpn_bullet_trace", myJet, c.offPosition.X, c.offPosition.Y, c.offPosition.Z, -90.0, 0, 0, c.trace_size)
                                    Dim posBullet As Vector3 = myJet.GetOffsetPosition(c.offPosition)
                                    Native.Function.Call("FIRE_SINGLE_BULLET", posBullet.X, posBullet.Y, posBullet.Z, finalDir.X, finalDir.Y, finalDir.Z, c.damage)
                                    Native.Function.Call("FIRE_SINGLE_BULLET", posBullet.X, posBullet.Y, posBullet.Z, finalDir.X, finalDir.Y, finalDir.Z, c.damage)
                                    Native.Function.Call("FIRE_SINGLE_BULLET", posBullet.X, posBullet.Y, posBullet.Z, finalDir.X, finalDir.Y, finalDir.Z, c.damage)
                                End If
                            Next
                            ' actualCannon advances after each burst and wraps past cannonCount to
                            ' 1, so with cannonCount 2 the cannons alternate 1, 2, 1.
                            myActualJet.actualCannon += 1
                            If myActualJet.actualCannon > myActualJet.cannonCount Then myActualJet.actualCannon = 1
                        Else
                            timeShoot20mm -= Interval * (25 / Game.FPS)
                        End If
                    End If
                End If
            Else
                ' With no jet or no jet config the missile-lock threshold returns to its starting
                ' 300.
                timeWaitMissileLock = 300
            End If
            ' multi eases toward multiAux by 0.05 per tick and snaps to it when it would
            ' overshoot; going from 1.0 toward 1.12 gives 1.05, 1.10, then 1.12. It sets the size
            ' of the player's engine effects further down.
            If multi <> multiAux Then
                If multiAux > multi Then
                    multi += 0.05 'Depends the time in which I change the sound
                    If multiAux < multi Then multi = multiAux
                Else
                    multi -= 0.05
                    If multiAux > multi Then multi = multiAux
                End If
            End If
            If Exists(myJet) AndAlso Exists(myActualJet) Then
                ' On all wheels the arrow keys steer: a sideways push at a point ahead plus a
                ' small backward push of the direction divided by 18. Left wins when both are
                ' held, and bMustStop is cleared so the stop lock does not fight the turn.
                If myJet.isOnAllWheels Then
                    If Game.isKeyPressed(Keys.Left) OrElse Game.isKeyPressed(Keys.Right) Then
                        If Game.isKeyPressed(Keys.Left) Then
                            myJet.ApplyForce(myJet.Direction / 8, Vector3.WorldEast * 3.5) 'Breaking part
                            myJet.ApplyForce(myJet.Direction / -18)
                            bMustStop = False  'Impossible beack and turn at the same time
                        ElseIf Game.isKeyPressed(Keys.Right) Then
                            myJet.ApplyForce(myJet.Direction / 8, Vector3.WorldWest * 3.5)
                            myJet.ApplyForce(myJet.Direction / -18)
                            bMustStop = False  'Impossible beack and turn at the same time
                        End If
                    End If
                End If
                ' Throttle state sets the targets that multi and soundOffset ease toward.
                ' Accelerating uses the max effect size and offset 1, or 1.5 × that size and
                ' offset 13 with Space. Braking uses the min size and offset 20, idling the idle
                ' size and offset 15; both stop the acceleration sound and zero its restart
                ' countdown.
                If isAccelerating() Then 'Used to increment the sound of the jet when is 
                    If Game.isKeyPressed(Keys.Space) Then
                        multiAux = myActualJet.engineMaxFxSize * 1.5
                        soundOffsetAux = 13
                    Else
                        multiAux = myActualJet.engineMaxFxSize
                        soundOffsetAux = 1
                    End If
                ElseIf isBraking() Then
                    multiAux = myActualJet.engineMinFxSize
                    Native.Function.Call("stop_sound", IDSndJetAccel)
                    timeWaitIDSndJetAccel = 0
                    soundOffsetAux = 20
                Else
                    multiAux = myActualJet.engineIdleFxSize
                    Native.Function.Call("stop_sound", IDSndJetAccel)
                    timeWaitIDSndJetAccel = 0
                    soundOffsetAux = 15
                End If
                ' A drop of more than 200 health in one tick, or health reaching 0, destroys the
                ' jet, turns off camGun, sets camMode 0 and clears myJet. lastJetHealth is
                ' refreshed only while in the jet, so the drop is measured from the last in-jet
                ' tick.
                If myJet.Health < lastJetHealth Then
                    If myJet.Health <= 0 OrElse lastJetHealth - myJet.Health > 200 Then
                        explodeMyJet()
                        If Exists(camGun) Then camGun.Deactivate()
                        camMode = 0
                        myJet = Nothing
                    End If
                End If
            End If
            If isInJet() Then
                lastJetHealth = myJet.Health
                ' soundOffset eases toward soundOffsetAux by 0.1 per tick with the same snap as
                ' multi, so a change from 1 to 13 takes 120 ticks.
                If soundOffset <> soundOffsetAux Then
                    If soundOffsetAux > soundOffset Then
                        soundOffset += 0.1
                        If soundOffsetAux < soundOffset Then soundOffset = soundOffsetAux
                    Else
                        soundOffset -= 0.1
                        If soundOffsetAux > soundOffset Then soundOffset = soundOffsetAux
                    End If
                End If
                ' The idle and acceleration sounds are restarted on their helper objects when the
                ' config names them, then the 500 countdown starts. Braking and idling zero that
                ' countdown on every tick, so in those states both sounds restart every tick; only
                ' while accelerating do they run 500 between restarts.
                If timeWaitIDSndJetAccel <= 0 Then
                    If myActualJet.soundJetIdle <> "" Then
                        Native.Function.Call("stop_sound", IDSndJetIdle)
                        Native.Function.Call("PLAY_SOUND_FROM_object", IDSndJetIdle, myActualJet.soundJetIdle, soundAuxIdle)
                    End If
                    If myActualJet.soundJetAccel <> "" Then
                        Native.Function.Call("stop_sound", IDSndJetAccel)
                        Native.Function.Call("PLAY_SOUND_FROM_object", IDSndJetAccel, myActualJet.soundJetAccel, soundAuxAceel)
                    End If
                    timeWaitIDSndJetAccel = 500
                Else
                    timeWaitIDSndJetAccel -= Interval
                End If

                ' The sound helper objects are placed by camera mode. In mode 0 they sit along the
                ' camera direction at soundOffset, with half that for the idle and second helpers,
                ' so offset 20 puts the acceleration helper 20 out. The pilot camera uses fixed
                ' distances of 5, 30 and 15 behind the flight direction, and other modes place
                ' them behind at half the mode-0 distances.
                If camMode = 0 Then
                    soundAuxIdle.Position = Player.Character.Position + Game.CurrentCamera.Direction * (soundOffset * 0.5)
                    soundAuxAceel.Position = Player.Character.Position + Game.CurrentCamera.Direction * soundOffset
                    soundAuxAceel2.Position = Player.Character.Position + Game.CurrentCamera.Direction * soundOffset * 0.5
                ElseIf camMode = 4 Then
                    soundAuxIdle.Position = Player.Character.Position - planeDir() * 5
                    soundAuxAceel.Position = Player.Character.Position - planeDir() * 30
                    soundAuxAceel2.Position = Player.Character.Position - planeDir() * 15
                Else
                    soundAuxIdle.Position = Player.Character.Position - (planeDir() * (soundOffset * 0.5)) / 2
                    soundAuxAceel.Position = Player.Character.Position - (planeDir() * soundOffset) / 2
                    soundAuxAceel2.Position = Player.Character.Position - (planeDir() * soundOffset * 0.5) / 2
                End If
                ' Each enabled engine effect is restarted every tick at size multi, which is how
                ' the eased throttle value reaches the visible exhaust.
                For Each _eng As engine In myActualJet.engineList
                    If Not _eng.enabled Then Continue For
                    Native.Function.Call("stop_ptfx", _eng.ptfx)
                    _eng.ptfx = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "muz_pistol_large", myJet, _eng.offPosition.X, _eng.offPosition.Y, _eng.offPosition.Z, 0, 0, -90.0, 1 * multi)
                Next
            Else
                ' Outside the jet the offset target is 20 and the acceleration helpers sit 60
                ' behind the player, raised by the current soundOffset.
                soundOffsetAux = 20
                soundAuxAceel.Position = Player.Character.Position + Vector3.WorldUp * soundOffset - Player.Character.Direction * 60
                soundAuxAceel2.Position = Player.Character.Position + Vector3.WorldUp * soundOffset - Player.Character.Direction * 60
            End If

        Catch
            ' Any exception ends this tick with a 5000 on-screen message; the next tick starts
            ' again from the top.
            msg("AC-IV: An error occurred :(, reload the game...", 5000)
        End Try

    End Sub

End Class
