' Draws the per-frame screen overlay for the jet script, handles its "anyjet" console commands,
' and provides helpers for removing enemy jets, releasing helicopters, placing the cannon sound
' and saving a jet layout. The drawing handler checks three screens in order: the setup editor,
' which ends the frame's drawing when active; the spawn menu; and the in-jet HUD with altitude
' ladder, RPM dial, health bars, weapon icons, flare state and enemy roster. Each console mode
' command turns the other modes off. saveNewSetup writes the rocket, cannon and engine layout that
' the setup editor displays back to the current jet's INI file.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing


Partial Public Class AirCombat_IV
    Inherits Script

    ''' <summary>
    ''' The whole body sits in a Try with an empty Catch, so any exception silently drops the rest
    ''' of that frame's drawing and the next frame starts over.
    ''' </summary>
    Private Sub GraphicsEventHandler(sender As Object, e As GraphicsEventArgs) Handles Me.PerFrameDrawing
        Try


            ' Setup editor screen. SM_type selects which list is shown (0 rockets, 1 cannons, 2
            ' engines), and the SM_actual_* indices pick the entry within it.
            If bSetupHelpMode Then
                drawTextAux(e, "Jet Setup mode", 20, 20, Drawing.Color.White)
                drawTextAux(e, "  Controls:", 20, 50, Drawing.Color.White)
                drawTextAux(e, "   Navigate between itens: Left/Right arrow", 20, 70, Drawing.Color.White)
                drawTextAux(e, "   Navigate between types: Down arrow", 20, 90, Drawing.Color.White)
                drawTextAux(e, "   Move up or down: Numpad + or -", 20, 110, Drawing.Color.White)
                drawTextAux(e, "   Move item left, right, backward or forward: Numpads: 4, 6, 8, 2", 20, 130, Drawing.Color.White)
                drawTextAux(e, "   Move faster: hold Control", 20, 150, Drawing.Color.White)
                drawTextAux(e, "   Toggle enabled: Enter", 20, 170, Drawing.Color.White)
                drawTextAux(e, "   Generate oposite rocket, cannon or engine: G", 20, 190, Drawing.Color.White)
                drawTextAux(e, "   Toggle free camera: C", 20, 210, Drawing.Color.White)
                drawTextAux(e, "   Save actual setup: Numpad0", 20, 230, Drawing.Color.White)
                ' The is_bomb toggle only applies to rocket entries, so its help line appears only
                ' for type 0.
                If SM_type = 0 Then
                    drawTextAux(e, "   Toggle is_bomb: B", 20, 250, Drawing.Color.White)
                End If
                If SM_type = 0 Then
                    ' Item numbers are shown 1-based, so index 0 appears as "item: 1", matching
                    ' the rocket_1 naming used when saving.
                    drawTextAux(e, "Type: Rocket, item: " & (SM_actual_rocket + 1).ToString & ", enabled: " & myActualJet.MRL(SM_actual_rocket).enabled.ToString & ", is_bomb: " & myActualJet.MRL(SM_actual_rocket).isBomb.ToString, 20, 290, Drawing.Color.White)

                    drawTextAux(e, "X offset: " & myActualJet.MRL(SM_actual_rocket).xAttach.ToString, 20, 310, Drawing.Color.White)
                    drawTextAux(e, "Y offset: " & myActualJet.MRL(SM_actual_rocket).yAttach.ToString, 20, 330, Drawing.Color.White)
                    drawTextAux(e, "Z offset: " & myActualJet.MRL(SM_actual_rocket).zAttach.ToString, 20, 350, Drawing.Color.White)
                ElseIf SM_type = 1 Then
                    drawTextAux(e, "Type: Cannon, item: " & (SM_actual_cannon + 1).ToString & ", enabled: " & myActualJet.cannList(SM_actual_cannon).enabled.ToString, 20, 290, Drawing.Color.White)

                    drawTextAux(e, "X offset: " & myActualJet.cannList(SM_actual_cannon).offPosition.X.ToString, 20, 310, Drawing.Color.White)
                    drawTextAux(e, "Y offset: " & myActualJet.cannList(SM_actual_cannon).offPosition.Y.ToString, 20, 330, Drawing.Color.White)
                    drawTextAux(e, "Z offset: " & myActualJet.cannList(SM_actual_cannon).offPosition.Z.ToString, 20, 350, Drawing.Color.White)
                ElseIf SM_type = 2 Then
                    drawTextAux(e, "Type: Engine, item: " & (SM_actual_engine + 1).ToString & ", enabled: " & myActualJet.engineList(SM_actual_engine).enabled.ToString, 20, 290, Drawing.Color.White)

                    drawTextAux(e, "X offset: " & myActualJet.engineList(SM_actual_engine).offPosition.X.ToString, 20, 310, Drawing.Color.White)
                    drawTextAux(e, "Y offset: " & myActualJet.engineList(SM_actual_engine).offPosition.Y.ToString, 20, 330, Drawing.Color.White)
                    drawTextAux(e, "Z offset: " & myActualJet.engineList(SM_actual_engine).offPosition.Z.ToString, 20, 350, Drawing.Color.White)
                End If
                drawTextAux(e, "Actual jet file: " & myActualJet.fileName, 20, 390, Drawing.Color.White)
                ' Returning here means the spawn menu and the in-jet HUD are never drawn while the
                ' setup editor is on.
                Exit Sub
            End If

            ' Each entry takes 20 px of height. Entry j's name is drawn at y = 50 + 20j and the
            ' selection underline at 70 + 20j, just below it. For example, the third entry (j = 2)
            ' has its name at 90 and a red line at 110.
            If bSpawnMenuON = True Then
                drawTextAux(e, "Jet spawn menu:", 20, 20, Drawing.Color.White)
                Dim j As Short
                For j = 0 To TCustomJetCFGList.Count - 1
                    If j = SM_Current_index Then
                        drawLineAux(e, 20, 70 + j * 20, 500, 70 + j * 20, 2, System.Drawing.Color.Red)
                        If TCustomJetCFGList(j).texPreview IsNot Nothing Then
                            ' The preview image is drawn only for the selected entry, and it moves
                            ' down 20 px for each step through the list.
                            drawSpriteAux(e, TCustomJetCFGList(j).texPreview, 700, 220 + j * 20, 387, 200, 0, Drawing.Color.White, False)
                        End If
                    End If
                    drawTextAux(e, TCustomJetCFGList(j).display_name, 20, 50 + j * 20, Drawing.Color.White)
                Next
                ' The control help starts just below the last entry. With 4 jets it begins at y =
                ' 80 + 80 = 160.
                drawTextAux(e, "Controls:", 20, 80 + TCustomJetCFGList.Count * 20, Drawing.Color.White)
                drawTextAux(e, "   Navigate: " & hkPrevMenuItem.ToString & " and " & hkNextMenuItem.ToString, 20, 105 + TCustomJetCFGList.Count * 20, Drawing.Color.White)
                drawTextAux(e, "   Spawn: Enter", 20, 130 + TCustomJetCFGList.Count * 20, Drawing.Color.White)

                drawTextAux(e, "XBox 360 Control:", 20, 155 + TCustomJetCFGList.Count * 20, Drawing.Color.White)
                drawTextAux(e, "   Navigate: Dpad left or right", 20, 180 + TCustomJetCFGList.Count * 20, Drawing.Color.White)
                drawTextAux(e, "   Spawn: A spawn on air, X spawn on ground", 20, 205 + TCustomJetCFGList.Count * 20, Drawing.Color.White)
            End If


            'If the player is inside a jet
            If isInJet() Then
                ' The ladder values are Short, and tickY is converted with CShort, so pixel
                ' positions must stay within the Short range.
                Dim i As Short, tickY, ladderCentre, ladderBottom, ladderTop As Short
                Dim margTop, actualHeight_p As Double
                Dim healthFraction As Double
                'Jet RPM
                margTop = myHeight / 2
                ' The ladder centre moves with altitude at myHeight/500 px per unit. At myHeight
                ' 1080 and Z = 50, ladderCentre = 540 + 2.16 * 50 = 648.
                actualHeight_p = myHeight / 500
                ladderCentre = Math.Round(margTop + actualHeight_p * Player.Character.Position.Z)
                ladderBottom = 320
                ladderTop = 170

                ' The bottom bar slides 65 px left per enemy jet. The shift is clamped at 1365 (65
                ' * 21) once there are 22 or more, matching the 21 enemy icons drawn below.
                If jetList.Count > 0 Then
                    If jetList.Count < 22 Then
                        drawSpriteAux(e, texBotton, myWidth + Math.Round(myWidth / 4) - (65 * jetList.Count) + 115, 950, 1920, 220, 0, Drawing.Color.White, False)
                    Else
                        drawSpriteAux(e, texBotton, myWidth + Math.Round(myWidth / 4) - 1365 + 115, 950, 1920, 220, 0, Drawing.Color.White, False)
                    End If
                End If

                drawSpriteAux(e, texBackg, myWidth - 157, 188, 331, 403, 0, System.Drawing.Color.White, False)
                drawTextAux(e, groundDist.ToString, myWidth - 55, 330, Drawing.Color.FromArgb(175, 0, 255, 150))

                ' Ticks are 30 px apart around ladderCentre. Only those strictly between 170 and
                ' 320 are drawn. With centre 648, only i = -15 to -11 qualify (y = 198, 228, 258,
                ' 288, 318), giving five ticks.
                For i = -200 To 200
                    tickY = CShort(ladderCentre + (i * 30))
                    If tickY < ladderBottom AndAlso tickY > ladderTop Then
                        drawSpriteAux(e, texLineAux, myWidth - 38, tickY, 33, 8, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                    End If
                Next

                'trhp
                healthFraction = myJet.Health / 1000
                ' Negative health is clamped to 0. Health above 1000 gives a fraction over 1, and
                ' the health bar below is then skipped.
                If healthFraction < 0 Then healthFraction = 0

                ' The reset happens before the increment, so the angle can briefly exceed 360 for
                ' one frame. At full speed it advances 50 per frame, and at half speed 25.
                If rpmAnim >= 360 Then
                    rpmAnim = 0
                End If
                rpmAnim += 50 * (myJet.Speed / myActualJet.maxJetSpeed)
                drawSpriteAux(e, texJet, myWidth - 40, 115, 57, 73, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                ' The degree counter is scaled by roughly pi/180 into radians for the dial
                ' rotation.
                drawSpriteAux(e, texRpm, myWidth - 39, 416, 75, 75, rpmAnim * 0.017444444444444446, Drawing.Color.FromArgb(255, 255, 255, 255), True)

                If Exists(jetEnemyAttacking) OrElse bWarnEnemyMissileLock Then
                    drawSpriteAux(e, texMissileAlarm, Math.Round(myWidth / 2), 45, 300, 60, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                End If

                If Exists(TJetLocked) OrElse Exists(heliLocked) OrElse bWarnMyMissileLock Then
                    drawSpriteAux(e, texMissileLocked, Math.Round(myWidth / 2), 85, 300, 60, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                    If Exists(TJetLocked) Then
                        drawTargetedHUD(TJetLocked.jet)
                    End If
                    If Exists(heliLocked) Then
                        drawTargetedHUD(heliLocked)
                    End If
                End If
                ' Both warning flags are cleared right after being read, so an alarm stays up only
                ' while the flags are set again before each draw.
                bWarnEnemyMissileLock = False
                bWarnMyMissileLock = False

                If healthFraction <= 1 Then

                    ' The bar grows upward from y = 155 by up to 75 px, and its green channel
                    ' drops as health falls. At health 600 the bar ends at y = 110 with green 153,
                    ' giving an orange colour.
                    drawLineAux(e, myWidth - 20, 155, myWidth - 20, 155 - Math.Round(75 * healthFraction), 5, Drawing.Color.FromArgb(200, 255, CInt(255 * healthFraction), 0))

                End If

                'Missile or cannon
                For Each r As MR In myActualJet.MRL
                    ' Disabled entries are skipped but still keep their slot. Position comes from
                    ' the list index, so a disabled rocket leaves a gap in the row.
                    If r.enabled = False Then Continue For
                    If r.launched = False Then
                        If r.isBomb = False Then
                            ' Missiles are spaced 20 px per index and bombs 30 px. Unlaunched
                            ' icons are drawn at full white, and launched ones are dimmed to grey
                            ' 100.
                            drawSpriteAux(e, texMissile, myWidth - (20 * myActualJet.MRL.IndexOf(r)) - 15, 35, 15, 58, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                        Else
                            drawSpriteAux(e, texBomb, myWidth - (30 * myActualJet.MRL.IndexOf(r)) - 15, 35, 30, 58, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                        End If
                    Else
                        If r.isBomb = False Then
                            drawSpriteAux(e, texMissile, myWidth - (20 * myActualJet.MRL.IndexOf(r)) - 15, 35, 15, 58, 0, Drawing.Color.FromArgb(255, 100, 100, 100), False)
                        Else
                            drawSpriteAux(e, texBomb, myWidth - (30 * myActualJet.MRL.IndexOf(r)) - 15, 35, 30, 58, 0, Drawing.Color.FromArgb(255, 100, 100, 100), False)
                        End If
                    End If

                Next


                'flares
                If timeShowFlareAux <= 0 AndAlso timeOutMyFlare > 0 Then
                    ' While a flare timeout is running, the icon is drawn only on frames where
                    ' timeShowFlareAux has reached zero, and the counter is then rearmed to 50.
                    ' The tint darkens with the remaining time: timeOutMyFlare 1500 gives a grey
                    ' of 128. Once the timeout is zero or less, the icon is drawn in full white
                    ' every frame.
                    timeShowFlareAux = 50
                    drawSpriteAux(e, texFlares, myWidth - 270, 15, 35, 35, 0, Drawing.Color.FromArgb(255, CInt(255 - (255 * (timeOutMyFlare / 3000))), CInt(255 - (255 * (timeOutMyFlare / 3000))), CInt(255 - (255 * (timeOutMyFlare / 3000)))), False)
                ElseIf timeOutMyFlare <= 0 Then
                    drawSpriteAux(e, texFlares, myWidth - 270, 15, 35, 35, 0, Drawing.Color.FromArgb(255, 255, 255, 255), False)
                End If

                'Enemy Jets
                ' i places each icon 65 px further left from the right edge. Only indices below 21
                ' get an icon, and a "+" marks any extra jets.
                For i = jetList.Count - 1 To 0 Step -1

                    ' Entries whose jet or p no longer exists are skipped, leaving an empty slot
                    ' at their index.
                    If Exists(jetList.Item(i).jet) = False OrElse Exists(jetList.Item(i).p) = False Then Continue For


                    ' Icons are drawn only for the first 21 indices, and only when timeRemove is
                    ' -1000, the same value removeJet assigns. For i = 2 on a 1920-wide screen,
                    ' the icon sits at x = 1920 - 130 - 35 = 1755.
                    If i < 21 AndAlso jetList.Item(i).timeRemove = -1000 AndAlso Exists(jetList.Item(i).p) Then
                        healthFraction = jetList.Item(i).jet.Health / 1000
                        If healthFraction < 0 Then healthFraction = 0

                        ' Entries flagged is_hunter are tinted red, and all others yellow.
                        If jetList.Item(i).is_hunter Then
                            drawSpriteAux(e, texJet, myWidth - (65 * i) - 35, myHeight - 85, 57, 73, 0, Drawing.Color.FromArgb(100, 255, 0, 0), False)
                        Else
                            drawSpriteAux(e, texJet, myWidth - (65 * i) - 35, myHeight - 85, 57, 73, 0, Drawing.Color.FromArgb(100, 200, 200, 0), False)
                        End If

                        If healthFraction <= 1 Then
                            ' The enemy health bar rises from myHeight - 45 by up to 75 px, using
                            ' the same colour ramp as the player's bar.
                            drawLineAux(e, myWidth - (65 * i) - 10, myHeight - 45, myWidth - (65 * i) - 10, myHeight - Math.Round(45 + (75 * healthFraction)), 5, Drawing.Color.FromArgb(200, 255, CInt(255 * healthFraction), 0))
                        End If
                        ' The jet held in jetEnemyAttacking is labelled "Missile locked" above its
                        ' icon.
                        If jetList.Item(i).jet = jetEnemyAttacking Then
                            drawTextAux(e, "Missile", myWidth - (65 * i) - 75, myHeight - 110, Drawing.Color.FromArgb(175, 0, 255, 150))
                            drawTextAux(e, "locked", myWidth - (65 * i) - 75, myHeight - 85, Drawing.Color.FromArgb(175, 0, 255, 150))
                        End If

                    End If



                Next

                ' A "+" marks that more enemy jets exist than the 21 icon slots can show.
                If jetList.Count > 21 Then
                    drawTextAux(e, "+", 300, myHeight - 100, Drawing.Color.FromArgb(175, 0, 255, 150))
                End If

                ' The flaps helper text is only reachable inside the in-jet branch, and the
                ' console command refuses to enable it outside a jet.
                If bFlapsHelpMode = True Then
                    drawTextAux(e, "*** Flaps helper ***", 10, 10, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Hold the number of the Door ID to see what flap/gear/wing it is...", 10, 35, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, " then use this number in the .INI file in the wings_flaps section", 10, 60, Drawing.Color.FromArgb(255, 255, 255, 255))

                    drawTextAux(e, "Numpad 0 - Left front door", 10, 100, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Numpad 1 - Right front door", 10, 125, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Numpad 2 - Left rear door", 10, 150, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Numpad 3 - Right rear door", 10, 175, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Numpad 4 - Hood", 10, 200, Drawing.Color.FromArgb(255, 255, 255, 255))
                    drawTextAux(e, "Numpad 5 - Trunk", 10, 225, Drawing.Color.FromArgb(255, 255, 255, 255))
                End If

            End If

        Catch
        End Try
    End Sub


    ''' <summary>
    ''' Releases everything tied to one enemy entry and then removes it from jetList. Later entries
    ''' shift down by one, so callers looping by index must account for that.
    ''' </summary>
    Private Sub removeJet(pos As Short)
        Try
            ' Clears the attacker reference first, so the HUD stops showing a lock on a jet that
            ' is gone.
            If jetList(pos).jet = jetEnemyAttacking Then
                jetEnemyAttacking = Nothing
            End If
            Native.Function.Call("stop_ptfx", jetList(pos).PTFXSmoke)
            Native.Function.Call("stop_ptfx", jetList(pos).PTFXFire)
            Native.Function.Call("stop_ptfx", jetList(pos).PTFXExp)
            jetList(pos).jetblip.Delete()

            ' Sets the same marker value that the HUD loop checks before drawing an icon.
            jetList(pos).timeRemove = -1000
            ' Entries flagged isMP are left alone. Only the others have their jet and p handed
            ' back to the game with NoLongerNeeded.
            If jetList(pos).isMP = False Then
                If Exists(jetList(pos).jet) Then
                    jetList(pos).jet.NoLongerNeeded()
                End If
                If Exists(jetList(pos).p) Then
                    jetList(pos).p.NoLongerNeeded()
                End If
            End If

            ' Any exception in the steps above is swallowed and skips this removal, so the entry
            ' stays in the list.
            jetList.RemoveAt(pos)

        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Rotates X and Y around the vertical axis by an angle in degrees and leaves Z unchanged. For
    ''' example, (1, 0, z) rotated by 90 gives about (0, 1, z).
    ''' </summary>
    Private Function rotateVec(vec As GTA.Vector3, angle As Double)
        angle *= 0.01745277777777778
        Dim s As Double
        Dim c As Double

        s = Math.Sin(angle)
        c = Math.Cos(angle)
        ' X is saved first because the new Y still needs the original X after vec.X has been
        ' overwritten.
        Dim oldX As Double = vec.X
        vec.X = oldX * c - vec.Y * s
        vec.Y = oldX * s + vec.Y * c

        Return vec
    End Function


    ''' <summary>
    ''' Handles "anyjet &lt;word&gt;". With no parameter, or a different command, nothing happens.
    ''' </summary>
    Private Sub console_CMD(sender As Object, e As ConsoleEventArgs) Handles Me.ConsoleCommand

        If e.Command = "anyjet" Then
            If e.ParameterCount > 0 Then

                If e.Parameter(0) = "flaps" Then
                    ' Leaving setup mode unfreezes the jet that the setup command froze, so it is
                    ' not left hanging in the air.
                    If bSetupHelpMode AndAlso Exists(myJet) Then myJet.FreezePosition = False
                    bSetupHelpMode = False
                    bSpawnMenuON = False
                    bShowPosition = False
                    bFlapsHelpMode = Not bFlapsHelpMode
                    ' The flaps helper can only start while the player is inside a jet. Otherwise
                    ' the toggle is undone and a hint is shown.
                    If bFlapsHelpMode = True AndAlso Not isInJet() Then
                        msg("enter in an jet and repeat the command...", 3000)
                        bFlapsHelpMode = False
                    End If

                ElseIf e.Parameter(0) = "pos" Then
                    bSpawnMenuON = False
                    If bSetupHelpMode AndAlso Exists(myJet) Then myJet.FreezePosition = False
                    bSetupHelpMode = False
                    bFlapsHelpMode = False
                    bShowPosition = Not bShowPosition

                ElseIf e.Parameter(0) = "setup" Then
                    bSpawnMenuON = False
                    bShowPosition = False
                    bFlapsHelpMode = False
                    bSetupHelpMode = Not bSetupHelpMode
                    ' Setup mode requires myJet to exist, and the toggle is reverted if it does
                    ' not.
                    If bSetupHelpMode = True AndAlso Not Exists(myJet) Then
                        bSetupHelpMode = False
                        msg("Enter in a jet and repeat the command...", 3000)
                    ElseIf bSetupHelpMode = True Then
                        msg("Setup mode ON...", 5000)
                        myJet.FreezePosition = True
                        ' Freezes the jet and lifts it to 300 units above the ground beneath it,
                        ' giving a fixed view for editing attachment offsets.
                        myJet.Position = myJet.Position.ToGround + (Vector3.WorldUp * 300)
                        Dim r As MR
                        ' Every rocket is hidden and its effect stopped. Only the rocket at
                        ' SM_actual_rocket is then re-attached, given a new effect and made
                        ' visible, so just the entry being edited is shown.
                        For Each r In myActualJet.MRL
                            r.rocket.Visible = False
                            Native.Function.Call("stop_ptfx", r.ptfxID)
                            If myActualJet.MRL.IndexOf(r) = SM_actual_rocket Then
                                r.attach(myJet)
                                r.ptfxID = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", r.rocket, 0, 0, 0, 0, 0, 0, 1.0)
                                r.rocket.Visible = True
                            End If
                        Next
                    Else
                        msg("Setup mode OFF...", 5000)
                        myJet.FreezePosition = False
                    End If

                Else
                    ' Any other word is matched against each config's console_cmd_spawn. The first
                    ' match spawns that jet, and an unknown word does nothing.
                    Dim cfgjet As TCustomJetCFG
                    For Each cfgjet In TCustomJetCFGList
                        If cfgjet.console_cmd_spawn = e.Parameter(0) Then
                            spawnMyJet(cfgjet)
                            Return
                        End If
                    Next

                End If

            End If
        End If
    End Sub

    ''' <summary>
    ''' Places the cannon sound relative to the player based on camMode: 15 units along the camera
    ''' direction in mode 0, 30 units behind along the plane's direction in mode 4, and 10 units
    ''' ahead otherwise.
    ''' </summary>
    Private Sub sndCannonPlay()
        Dim pos As Vector3
        If camMode = 0 Then
            pos = Player.Character.Position + (GTA.Game.CurrentCamera.Direction * 15)
        ElseIf camMode = 4 Then
            pos = Player.Character.Position - (planeDir() * 30)
        Else
            pos = Player.Character.Position + (planeDir() * 10)
        End If
        ' The sound ID is stopped before replaying, so each shot restarts the same sound at the
        ' new position.
        Native.Function.Call("stop_sound", IDsndCannon)
        Native.Function.Call("PLAY_SOUND_FROM_position", IDsndCannon, myActualJet.soundCannon, pos.X, pos.Y, pos.Z)
    End Sub

    ''' <summary>
    ''' Releases every tracked helicopter and empties heliList.
    ''' </summary>
    Private Sub clearHeliList()
        Dim heliTemp As THeli
        For Each heliTemp In heliList
            ' Each helicopter has its own Try, so a failure on one does not stop the rest from
            ' being released.
            Try

                heliTemp.heli.Metadata.isAnHeli = False

                Dim lPed As Ped
                ' Only peds within 15 units that sit in this helicopter and are not controlled by
                ' a player are released.
                For Each lPed In World.GetPeds(heliTemp.heli.Position, 15)
                    If Exists(lPed) AndAlso lPed.CurrentVehicle = heliTemp.heli AndAlso Not Exists(lPed.GetControllingPlayer) Then
                        lPed.NoLongerNeeded()
                    End If
                Next

                heliTemp.heli.isRequiredForMission = False
                heliTemp.heli.NoLongerNeeded()
            Catch
            End Try
        Next
        ' The list is cleared even for helicopters whose release threw an error.
        heliList.Clear()
    End Sub

    ''' <summary>
    ''' Writes the enabled state, is_bomb flag and x/y/z offsets of each rocket, cannon and engine,
    ''' with names built as rocket_, cannon_ or engine_ plus a 1-based number. List index 0 becomes
    ''' rocket_1, and so on.
    ''' </summary>
    Private Sub saveNewSetup()
        msg("Saving...", 30000)
        Dim i As Short
        ' The INI path is built relative to the current working directory, using the loaded jet's
        ' fileName.
        iniFile = ".\Scripts\JetFiles\Jets\" & myActualJet.fileName
        checkIniExists()
        ' One Try covers all writes. An exception stops the remaining writes, keeps the values
        ' already written, and shows the error message for 60 seconds.
        Try
            For i = 1 To myActualJet.MRL.Count
                ' Booleans are stored as "1" or "0".
                If myActualJet.MRL(i - 1).enabled = True Then
                    WriteINI("enabled", "rocket_" & i.ToString, "1")
                Else
                    WriteINI("enabled", "rocket_" & i.ToString, "0")
                End If

                If myActualJet.MRL(i - 1).isBomb = True Then
                    WriteINI("is_bomb", "rocket_" & i.ToString, "1")
                Else
                    WriteINI("is_bomb", "rocket_" & i.ToString, "0")
                End If


                WriteINI("x", "rocket_" & i.ToString, myActualJet.MRL(i - 1).xAttach.ToString)
                WriteINI("y", "rocket_" & i.ToString, myActualJet.MRL(i - 1).yAttach.ToString)
                WriteINI("z", "rocket_" & i.ToString, myActualJet.MRL(i - 1).zAttach.ToString)
            Next

            For i = 1 To myActualJet.cannList.Count
                If myActualJet.cannList(i - 1).enabled = True Then
                    WriteINI("enabled", "cannon_" & i.ToString, "1")
                Else
                    WriteINI("enabled", "cannon_" & i.ToString, "0")
                End If

                WriteINI("x", "cannon_" & i.ToString, myActualJet.cannList(i - 1).offPosition.X.ToString)
                WriteINI("y", "cannon_" & i.ToString, myActualJet.cannList(i - 1).offPosition.Y.ToString)
                WriteINI("z", "cannon_" & i.ToString, myActualJet.cannList(i - 1).offPosition.Z.ToString)
            Next

            For i = 1 To myActualJet.engineList.Count
                If myActualJet.engineList(i - 1).enabled = True Then
                    WriteINI("enabled", "engine_" & i.ToString, "1")
                Else
                    WriteINI("enabled", "engine_" & i.ToString, "0")
                End If

                WriteINI("x", "engine_" & i.ToString, myActualJet.engineList(i - 1).offPosition.X.ToString)
                WriteINI("y", "engine_" & i.ToString, myActualJet.engineList(i - 1).offPosition.Y.ToString)
                WriteINI("z", "engine_" & i.ToString, myActualJet.engineList(i - 1).offPosition.Z.ToString)
            Next
            msg("Saved!", 3000)
        Catch ex As Exception
            msg("Error: " & ex.Message, 60000)
        End Try
    End Sub
End Class
