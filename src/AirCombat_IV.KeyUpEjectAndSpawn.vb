' Handles key releases and seat changes for a jet-combat script. In setup-help mode, arrow,
' numpad, add and subtract releases redraw only the rocket being edited. Otherwise a release can
' fire flares, close the rocket camera, or open and drive the jet spawn menu, which ends in
' spawnMyJet. ejectPilot either throws the player out of a moving jet, walks them out of a stopped
' one, or moves them into a nearby configured jet. setupModeKeypress edits the rocket, cannon and
' engine lists of myActualJet through the shared SM_type and SM_actual_* indexes, and
' checkSM_Index wraps those indexes back into range after each change.
Imports GTA
Imports GTA.Native
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media
Imports Microsoft.Xna.Framework.Input

Partial Public Class AirCombat_IV
    Inherits Script

#Region "Keypress event"

    ''' <summary>
    ''' In setup-help mode the method leaves right after the rocket refresh, so flares, the rocket
    ''' camera and the spawn menu are ignored there. Outside that mode the checks run one after
    ''' another, so a single release can satisfy more than one of them.
    ''' </summary>
    Private Sub keyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles MyBase.KeyUp

        If bSetupHelpMode Then
            '/* Handle key pressses for the ship engines configuration */
            If e.Key = Keys.Up _
                Or e.Key = Keys.Down _
                Or e.Key = Keys.Left _
                Or e.Key = Keys.Right _
                Or e.Key = Keys.NumPad6 _
                Or e.Key = Keys.NumPad4 _
                Or e.Key = Keys.NumPad8 _
                Or e.Key = Keys.NumPad2 _
                Or e.Key = Keys.Subtract _
                Or e.Key = Keys.Add Then

                ' Every rocket is hidden and its particle effect stopped. Only the rocket whose
                ' list index equals SM_actual_rocket is then reattached to myJet and given a new
                ' effect, so after each adjustment key just the selected rocket is visible.
                For Each _ROCKET As MR In myActualJet.MRL
                    _ROCKET.rocket.Visible = False
                    Native.Function.Call("stop_ptfx", _ROCKET.ptfxID)

                    ' IndexOf rescans MRL for each rocket to get its position, which is compared
                    ' with the setup-mode selection.
                    If myActualJet.MRL.IndexOf(_ROCKET) = SM_actual_rocket Then
                        _ROCKET.attach(myJet)
                        _ROCKET.ptfxID = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", _
                                              "weap_rocket_player", _
                                              _ROCKET.rocket, _
                                              0, _
                                              0, _
                                              0, _
                                              0, _
                                              0, _
                                              0, _
                                              2.0)
                        _ROCKET.rocket.Visible = True

                    End If
                Next

            End If
            Exit Sub
        Else

            ' A tap, held under 100 ms, fans out every flare once the 3000 ms cooldown has reached
            ' zero.
            If isInJet() AndAlso e.Key = hkFlare AndAlso timeOutMyFlare <= 0 AndAlso timeHKFlareDown < 100 Then
                ' The release sound is stopped before it is played, so a repeated tap restarts it
                ' rather than layering a second copy.
                Native.Function.Call("stop_sound", IDSndBombRelease)
                Native.Function.Call("PLAY_SOUND_FROM_vehicle", IDSndBombRelease, myActualJet.soundBombRelease, myJet)
                ' Setting the cooldown to 3000 makes the condition above false until
                ' timeOutMyFlare is brought back down to zero or below.
                timeOutMyFlare = 3000
                timeWaitResetFlarePTFX = 200
                ' posDelta rises by 5 after each flare, so the flares get -5, 0, 5, 10 and so on
                ' as the rotation passed to rotateVec, fanning their push directions around
                ' planeDir(). Three flares use -5, 0 and 5.
                Dim posDelta As Int16 = -5
                For Each f As Flare In myFlares

                    f.flareObj.Detach()
                    ' The push is the rotated direction scaled by twice the jet's current speed,
                    ' plus a fixed 30 straight down. At speed 40 the rotated direction is
                    ' multiplied by 80, so faster jets throw flares harder while the downward part
                    ' stays the same.
                    f.flareObj.ApplyForce(CType((rotateVec(planeDir(), posDelta) * myJet.Speed) * 2, Vector3) + Vector3.WorldDown * 30)
                    ' The new effect handle is kept on the flare so it can be stopped later.
                    f.PTFXFlare = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", _
                                                                            "weap_rocket_player", _
                                                                            f.flareObj, _
                                                                            0, _
                                                                            0, _
                                                                            0, _
                                                                            0, _
                                                                            0, _
                                                                            0, 0.5)
                    posDelta = posDelta + 5
                Next
                myFlareReleased = True
            End If

            '/* cmaera system for gun mode when im using a rocket */
            If e.Key = Keys.RButton And bRocketCamON And camGun.isActive Then
                bRocketCamON = False
                camGun.Deactivate()
            End If


            If e.Key = hkSpawnMenu Then
                ' With no jet configurations the menu is forced off and a message is shown.
                ' Otherwise the spawn key toggles the menu.
                If TCustomJetCFGList.Count = 0 Then
                    msg("There is no jets installed...", 6000)
                    bSpawnMenuON = False

                Else
                    bSpawnMenuON = Not bSpawnMenuON
                End If
            End If


            '/* Spawn menu key pressess */
            If bSpawnMenuON = True Then

                ' Enter spawns the entry at SM_Current_index and closes the menu. If no entry
                ' matches that index, the loop finishes without spawning and the error message is
                ' shown.
                If e.Key = Keys.Enter Then
                    For i As Int16 = 0 To (TCustomJetCFGList.Count - 1)
                        If i = SM_Current_index Then
                            bSpawnMenuON = False
                            spawnMyJet(TCustomJetCFGList(i))
                            Exit Sub
                        End If
                    Next
                    msg("Error detecting the jet :(", 6000)
                ElseIf e.Key = hkNextMenuItem Or e.Key = hkPrevMenuItem Then

                    If e.Key = hkNextMenuItem Then
                        SM_Current_index = SM_Current_index + 1
                    End If

                    If e.Key = hkPrevMenuItem Then
                        SM_Current_index = SM_Current_index - 1
                    End If


                    ' The selection wraps in both directions. With 4 jets, stepping back from 0
                    ' gives -1, which becomes 3, and stepping forward from 3 gives 4, which
                    ' becomes 0.
                    If SM_Current_index < 0 Then
                        SM_Current_index = TCustomJetCFGList.Count - 1
                    End If

                    If SM_Current_index > (TCustomJetCFGList.Count - 1) Then
                        SM_Current_index = 0
                    End If
                End If
            End If

        End If

    End Sub

#End Region

#Region "Eject seat"
    ''' <summary>
    ''' Does nothing for a dead player. Otherwise it picks a path: a moving jet faster than 5 ejects
    ''' the pilot into the air, a jet slower than 2 lets the pilot climb out, and with no jet it
    ''' looks for a configured jet to enter.
    ''' </summary>
    Private Sub ejectPilot()

        ' The flag keeps the second block from running after an ejection. Without it, that block
        ' would go on to the exit-or-enter logic in the same call.
        Dim bIsFlyingByPlayer As Boolean = False

        If Player.Character.isAlive = True Then

            '/* Try to eject without Area51 */
            If isInJet() = True AndAlso myJet.Speed > 5 = True Then

                bIsFlyingByPlayer = True

                '/* Remove jet locked */
                TJetLocked = Nothing

                If Exists(camGun) Then
                    camGun.Deactivate()
                End If
                camMode = 0
                Player.Character.Visible = True

                '/* Play cool effects */
                If ptfxEject <> 0 Then
                    Native.Function.Call("stop_ptfx", ptfxEject)
                End If

                ptfxEject = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "shot_directed_steam", myJet, 0, 2.5, _
                                                   0, 0, _
                                                   0, 0, _
                                                   1.5)


                ' A cockpit_id of -1 means the jet has no cockpit door to break.
                If myActualJet.cockpit_id > -1 Then
                    '/* break glass for cockpit in the jet */
                    Native.Function.Call("break_car_door", myJet, CInt(myActualJet.cockpit_id), False)
                End If

                sndEject.Play()

                '/* prepare player to do his "death on the air" stuff */
                Dim posP As Vector3 = myJet.GetOffsetPosition(Vector3.WorldUp * (myActualJet.jetModel.GetDimensions().Z))
                ' Invincibility covers the warp and the fling. timeResetPlayerInv is set to 250
                ' further down.
                Player.Character.Invincible = True

                Native.Function.Call("ON_FIRE_SCREAM", Player.Character)

                Native.Function.Call("WARP_CHAR_FROM_CAR_TO_COORD", Player.Character, posP.X, posP.Y, posP.Z)

                bWaterImpact = True


                ' The player keeps the jet's forward momentum and gets a 15-unit push along the
                ' jet's up axis. At speed 60 that is 60 along planeDir() plus 15 along
                ' planeDirUp().
                Player.Character.Velocity = ((planeDirUp() * 15) + (planeDir() * myJet.Speed))
                ' Ejecting costs health in proportion to speed: at speed 80 the player loses 10.
                Player.Character.Health -= (myJet.Speed / 8)

                ' Each non-MP enemy jet that still has its vehicle and pilot is sent to a point
                ' 1000 units ahead along its own heading, chosen within 100 units of that point,
                ' at speed 80. This sends them away from the player.
                For Each plane As TJet In jetList
                    If Not plane.isMP Then
                        If Exists(plane.jet) Then
                            If Exists(plane.p) Then
                                plane.p.Task.DriveTo((plane.jet.Position + (plane.jet.Direction * 1000)).Around(100), 80, False)
                            End If
                        End If
                    End If
                Next

                timeResetPlayerInv = 250
                clearHeliList()
                Player.IgnoredByEveryone = False

            End If

            '/* Try to leave jet in warloading */
            If bIsFlyingByPlayer = False Then
                If isInJet() = True Then
                    '/* Remove jet locked */
                    TJetLocked = Nothing

                    If Exists(camGun) Then
                        camGun.Deactivate()
                    End If
                    camMode = 0
                    Player.Character.Visible = True

                    '/* Leave the jet in the square near the jetpack thing */

                    If myJet.Speed < 2 Then
                        ' posEnd is half the model's length plus 2 units ahead of the jet's
                        ' centre, then dropped to the ground. A 16-unit-long jet puts the player
                        ' 10 units in front.
                        Dim posEnd As Vector3 = myJet.Position + (myJet.Direction * ((myJet.Model.GetDimensions().Y / 2) + 2))
                        Dim nPos As Vector3 = posEnd.ToGround()


                        '/* Emulate door opening without crash the player model with the jet parts */
                        If myActualJet.cockpit_id <> -1 Then
                            If Exists(myFakeJet) = True And myActualJet.use_fake_jet = True Then
                                ' The cockpit door is opened on the real jet, and on the fake jet
                                ' too when one is used. The 1000 ms wait lets the opening be seen
                                ' before the screen fades.
                                Native.Function.Call("CONTROL_CAR_DOOR", myFakeJet, CInt(myActualJet.cockpit_id), True, 0.6977777777777778)
                            End If

                            Native.Function.Call("CONTROL_CAR_DOOR", myJet, CInt(myActualJet.cockpit_id), True, 0.6977777777777778)
                            Wait(1000)
                        End If

                        ' The warp happens behind the fade. Because it is inside Try, a failure
                        ' only shows a message and the screen still fades back in.
                        Game.FadeScreenOut(250, True)

                        Wait(500)
                        Try

                            Player.Character.Task.ClearAll()
                            Native.Function.Call("WARP_CHAR_FROM_CAR_TO_COORD", Player.Character, nPos.X, nPos.Y, nPos.Z)
                        Catch
                            msg("Error trying to exit the jet...", 5000)
                        End Try


                        Game.FadeScreenIn(250, False)

                        ' After the fade-in, the door is closed again 300 ms later on both models.
                        If myActualJet.cockpit_id <> -1 Then
                            Wait(300)
                            If Exists(myFakeJet) = True And myActualJet.use_fake_jet = True Then
                                Native.Function.Call("CONTROL_CAR_DOOR", myFakeJet, CInt(myActualJet.cockpit_id), True, 0)
                            End If

                            Native.Function.Call("CONTROL_CAR_DOOR", myJet, CInt(myActualJet.cockpit_id), True, 0)
                        End If

                        '/* joking with chaff */
                        If bMustStop = True Then
                            Native.Function.Call("SET_CAR_FORWARD_SPEED", myJet, 0)
                        End If

                    End If

                    For Each plane As TJet In jetList
                        If Not plane.isMP Then
                            If Exists(plane.jet) Then
                                If Exists(plane.p) Then
                                    plane.p.Task.DriveTo((plane.jet.Position + (plane.jet.Direction * 1000)).Around(100), 80, False)
                                End If
                            End If
                        End If
                    Next
                    clearHeliList()
                    Player.IgnoredByEveryone = False
                Else
                    '/* Same loop but now looking for "normal" owned jets :D */
                    Dim jetToEnter As Vehicle = Nothing


                    ' For each configuration in order, the player's current vehicle is used if its
                    ' model matches. Otherwise the nearest vehicle of that model within 7 units of
                    ' a point just ahead of the player is used. The first configuration that
                    ' yields a vehicle becomes myActualJet.
                    For Each _JET As TCustomJetCFG In TCustomJetCFGList
                        '/* Check if player is in the plane :D */
                        If Exists(Player.Character.CurrentVehicle) Then
                            If Player.Character.CurrentVehicle.Model = _JET.jetModel Then
                                jetToEnter = Player.Character.CurrentVehicle
                            End If
                        End If

                        ' Once jetToEnter is found it stays set, and Exit For stops the search.
                        If Not Exists(jetToEnter) Then
                            jetToEnter = World.GetClosestVehicle(Player.Character.Position + Player.Character.Direction, 7, _JET.jetModel)
                        End If

                        If Exists(jetToEnter) = True Then
                            myActualJet = _JET
                            Exit For
                        End If
                    Next

                    If Exists(jetToEnter) Then

                        If Exists(camGun) Then
                            camGun.Deactivate()
                        End If
                        camMode = 0
                        Player.Character.Visible = True

                        ' The player walks to a point one unit in front of the jet while the door
                        ' opens.
                        Player.Character.Task.ClearAllImmediately()
                        Player.Character.Task.GoTo(jetToEnter.Position + jetToEnter.Direction)


                        If myActualJet.cockpit_id <> -1 Then
                            If Exists(myFakeJet) = True And myActualJet.use_fake_jet = True Then
                                Native.Function.Call("CONTROL_CAR_DOOR", myFakeJet, CInt(myActualJet.cockpit_id), True, 0.6977777777777778)
                            End If

                            Native.Function.Call("CONTROL_CAR_DOOR", jetToEnter, CInt(myActualJet.cockpit_id), True, 0.6977777777777778)
                            Wait(1000)
                        End If


                        Game.FadeScreenOut(250, True)

                        Wait(500)
                        Try
                            ' Drawable variations of components 0, 1, 2, 4, 5, 7 and 9 are stored
                            ' in fields before Player.Model is replaced with the pilot model,
                            ' which swaps out the current character.
                            variation_0 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 0)
                            variation_1 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 1)
                            variation_2 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 2)
                            variation_4 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 4)
                            variation_5 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 5)
                            variation_7 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 7)
                            variation_9 = Native.Function.Call(Of Integer)("GET_CHAR_DRAWABLE_VARIATION", Player.Character, 9)

                            Player.Model = myActualJet.pilot_model
                            Player.Character.Task.WarpIntoVehicle(jetToEnter, VehicleSeat.Driver)
                        Catch
                            msg("Error trying to enter the jet...", 5000)
                        End Try
                        Game.FadeScreenIn(250, False)

                        If myActualJet.cockpit_id <> -1 Then
                            Wait(300)
                            If Exists(myFakeJet) = True And myActualJet.use_fake_jet = True Then
                                Native.Function.Call("CONTROL_CAR_DOOR", myFakeJet, CInt(myActualJet.cockpit_id), True, 0)
                            End If

                            Native.Function.Call("CONTROL_CAR_DOOR", jetToEnter, CInt(myActualJet.cockpit_id), True, 0)
                        End If
                    End If
                End If
            End If
        End If

    End Sub
#End Region

#Region "Spawn my Jet"
    ''' <summary>
    ''' Holding Shift, or A on a connected controller, when this runs spawns the jet 50 units up and
    ''' launches it at speed 100. Otherwise it is placed on the ground in front of the player. The
    ''' screen stays faded out throughout, and every exit path fades it back in.
    ''' </summary>
    Private Sub spawnMyJet(ByVal j As TCustomJetCFG)

        Dim jetSpeedUp As Boolean = Game.isKeyPressed(Keys.ShiftKey) OrElse (controllerState.IsConnected = True AndAlso controllerState.IsButtonDown(Buttons.A))

        camMode = 0
        If camGun.isActive Then
            camGun.Deactivate()
        End If
        msg("Creating jet: " & j.display_name, 3000)

        Game.FadeScreenOut(500, True)

        Try
            Player.Model = j.pilot_model

            Dim pos As Vector3
            If jetSpeedUp = True Then
                pos = Player.Character.Position + Vector3.WorldUp * 50

            Else
                ' The spawn point is 15 units along the camera's direction, and Z is then reset to
                ' half a unit above the player, so camera pitch cannot bury the jet or lift it
                ' into the air.
                pos = Player.Character.Position + (Game.CurrentCamera.Direction * 15)

                pos.Z = Player.Character.Position.Z + 0.5
            End If

            Dim jet As Vehicle = World.CreateVehicle(j.jetModel, pos)

            Wait(50)

            ' Creation is tried once more after a 50 ms wait. If it still fails, the method fades
            ' in and leaves early, because the shared fade-in at the end is skipped.
            If Not Exists(jet) Then
                jet = World.CreateVehicle(j.jetModel, pos)
            End If


            If Not Exists(jet) Then
                Game.FadeScreenIn(250, False)
                Wait(300)
                msg("error creating jet", 2000)
                Exit Sub
            End If

            jet.Heading = Player.Character.Heading

            ' A livery is applied only when the configuration lists skins, and actualSkin records
            ' which one was used.
            If j.skin_count > 0 Then
                Native.Function.Call("SET_CAR_LIVERY", jet, CInt(j.skin))
                actualSkin = j.skin
            End If

            Player.Character.WarpIntoVehicle(jet, VehicleSeat.Driver)

            If jetSpeedUp = True Then
                jet.Speed = 100
            End If

        Catch
            msg("error creating jet", 2000)

        End Try

        Game.FadeScreenIn(250, False)
    End Sub
#End Region

#Region "Setup mode keypress events"

    ''' <summary>
    ''' Edits myActualJet while in setup mode. C toggles a camera copied from the current view, and
    ''' B toggles the bomb flag of the selected rocket. Down moves SM_type through 0, 1 and 2
    ''' (rockets, cannons, engines). Left and Right step through the chosen list, G mirrors the
    ''' selected part, Enter toggles it on or off, and NumPad0 saves.
    ''' </summary>
    Private Sub setupModeKeypress(ByVal e As GTA.KeyEventArgs)

        '/* Camera death :) */
        If e.Key = Keys.C Then
            If Not camDeath.isActive Then
                camDeath.Position = Game.CurrentCamera.Position
                camDeath.Direction = Game.CurrentCamera.Direction
                camDeath.FOV = Game.CurrentCamera.FOV

                camDeath.Activate()
            Else
                camDeath.Deactivate()
            End If
        End If

        If e.Key = Keys.B Then
            myActualJet.MRL.Item(SM_actual_rocket).isBomb = Not myActualJet.MRL.Item(SM_actual_rocket).isBomb
        End If

        ' Changing the list type resets all three selections to 0, so an index from one list is
        ' never carried into another.
        If e.Key = Keys.Down Then
            SM_type = SM_type + 1
            SM_actual_rocket = 0
            SM_actual_cannon = 0
            SM_actual_engine = 0
        End If

        If SM_type < 0 Then
            SM_type = 2
        End If

        ' Down from type 2 gives 3, which wraps to 0.
        If SM_type > 2 Then
            SM_type = 0
        End If

        If e.Key = Keys.Left Then
            If SM_type = 0 Then
                SM_actual_rocket = SM_actual_rocket - 1
            End If
            If SM_type = 1 Then
                SM_actual_cannon = SM_actual_cannon - 1
            End If
            If SM_type = 2 Then
                SM_actual_engine = SM_actual_engine - 1
            End If


        End If

        If e.Key = Keys.Right Then
            If SM_type = 0 Then
                SM_actual_rocket = SM_actual_rocket + 1
            End If
            If SM_type = 1 Then
                SM_actual_cannon = SM_actual_cannon + 1
            End If
            If SM_type = 2 Then
                SM_actual_engine = SM_actual_engine + 1
            End If
        End If

        ' Wraps any index that Left or Right moved outside its list, before G or Enter use it.
        checkSM_Index()

        ' G copies the selected part's position, with X negated, onto the next part in the list
        ' (or part 0 when the last one is selected), enables that copy, and moves the selection
        ' onto it. With 4 rockets and rocket 3 at x 2.5, rocket 0 gets x -2.5, and the selection
        ' becomes 4, which then wraps to 0.
        If e.Key = Keys.G Then
            Dim opos_index As Int16 = 0
            If SM_type = 0 Then
                If SM_actual_rocket = myActualJet.MRL.Count - 1 Then
                    opos_index = 0
                Else
                    opos_index = SM_actual_rocket + 1
                End If

                myActualJet.MRL(opos_index).xAttach = myActualJet.MRL(SM_actual_rocket).xAttach * -1
                myActualJet.MRL(opos_index).yAttach = myActualJet.MRL(SM_actual_rocket).yAttach
                myActualJet.MRL(opos_index).zAttach = myActualJet.MRL(SM_actual_rocket).zAttach
                myActualJet.MRL(opos_index).enabled = True
                SM_actual_rocket = SM_actual_rocket + 1
                msg("Oposite rocket generated!", 2000)
            ElseIf SM_type = 1 Then
                If SM_actual_cannon = myActualJet.cannList.Count - 1 Then
                    opos_index = 0
                Else
                    opos_index = SM_actual_cannon + 1
                End If

                myActualJet.cannList(opos_index).offPosition.X = myActualJet.cannList(SM_actual_cannon).offPosition.X * -1
                myActualJet.cannList(opos_index).offPosition.Y = myActualJet.cannList(SM_actual_cannon).offPosition.Y
                myActualJet.cannList(opos_index).offPosition.Z = myActualJet.cannList(SM_actual_cannon).offPosition.Z
                myActualJet.cannList(opos_index).enabled = True
                SM_actual_cannon = SM_actual_cannon + 1
                msg("Oposite cannon generated!", 2000)
            ElseIf SM_type = 2 Then
                If SM_actual_engine = myActualJet.engineList.Count - 1 Then
                    opos_index = 0
                Else
                    opos_index = SM_actual_engine + 1
                End If

                myActualJet.engineList(opos_index).offPosition.X = myActualJet.engineList(SM_actual_engine).offPosition.X * -1
                myActualJet.engineList(opos_index).offPosition.Y = myActualJet.engineList(SM_actual_engine).offPosition.Y
                myActualJet.engineList(opos_index).offPosition.Z = myActualJet.engineList(SM_actual_engine).offPosition.Z
                myActualJet.engineList(opos_index).enabled = True
                SM_actual_engine = SM_actual_engine + 1
                msg("Oposite engine generated!", 2000)
            End If
            ' The 500 ms pause leaves time to read the message before the index is wrapped.
            Wait(500)

            checkSM_Index()
        End If

        If e.Key = Keys.Enter Then
            If SM_type = 0 Then
                myActualJet.MRL.Item(SM_actual_rocket).enabled = Not myActualJet.MRL.Item(SM_actual_rocket).enabled

            ElseIf SM_type = 1 Then
                myActualJet.cannList.Item(SM_actual_cannon).enabled = Not myActualJet.cannList.Item(SM_actual_cannon).enabled

            ElseIf SM_type = 2 Then
                myActualJet.engineList.Item(SM_actual_engine).enabled = Not myActualJet.engineList.Item(SM_actual_engine).enabled

            End If


        End If

        If e.Key = Keys.NumPad0 Then
            saveNewSetup()
        End If
    End Sub

    ''' <summary>
    ''' Wraps each selection: past the last item goes to 0, and below 0 goes to the last item. With
    ''' an empty list Count-1 is -1, so the index is set to 0 and stays there.
    ''' </summary>
    Private Sub checkSM_Index()
        If SM_actual_rocket > myActualJet.MRL.Count - 1 Then
            SM_actual_rocket = 0
        End If

        If SM_actual_cannon > myActualJet.cannList.Count - 1 Then
            SM_actual_cannon = 0
        End If

        If SM_actual_engine > myActualJet.engineList.Count - 1 Then
            SM_actual_engine = 0
        End If

        If SM_actual_rocket < 0 Then
            SM_actual_rocket = myActualJet.MRL.Count - 1
        End If

        If SM_actual_cannon < 0 Then
            SM_actual_cannon = myActualJet.cannList.Count - 1
        End If

        If SM_actual_engine < 0 Then
            SM_actual_engine = myActualJet.engineList.Count - 1
        End If
    End Sub

#End Region

    ''' <summary>
    ''' Returns the point 25 units per slot to the right of the jet, relative to the jet's position,
    ''' with slots centred on the list's middle. Math.Round rounds halves to even. With 5 jets,
    ''' Round(2.5) is 2, so indexes 0 to 4 get -50, -25, 0, 25 and 50. With 3 jets, Round(1.5) is 2,
    ''' giving -50, -25 and 0.
    ''' </summary>
    Private Function returnJetOffPos(ByVal j As TJet) As Object
        Return j.jet.GetOffsetPosition(Vector3.RelativeRight * ((jetList.IndexOf(j) - Math.Round(jetList.Count / 2)) * 25)) - j.jet.Position
    End Function

End Class
