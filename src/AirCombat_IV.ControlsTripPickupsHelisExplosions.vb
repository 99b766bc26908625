' Answers flight-input queries and runs several per-tick checks for the jet script: altitude
' teleports, jet pickup pads, enemy helicopter tracking and lock-on, and the destruction of the
' player's or an enemy jet. Each input query combines a game key, a custom hotkey and the XInput
' controller state, and a positive lastXBoxInput makes the controller the deciding source. The
' space-trip and pad checks count their own timers down by Interval, so they act only every few
' ticks. Lock-on ages per-heli timers and sets the shared heliLocked, which checkHeli clears when
' it removes a dead heli. A collision in lock-on calls explodeMyJet, and that ends by clearing the
' heli list.
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class AirCombat_IV
    Inherits Script

#Region "Check Key pressed with controller"

    ''' <summary>
    ''' True when the throttle-up game key is held and lastXBoxInput is not positive, or when a
    ''' connected controller's right trigger is above zero; with lastXBoxInput at 1, a held key
    ''' alone gives False.
    ''' </summary>
    Private Function isAccelerating() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isGameKeyPressed(GameKey.VehicleFlyThrottleUp) Then

            If Not controllerState.IsConnected OrElse controllerState.Triggers.Right = 0 Then Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Same rule as isAccelerating, using the throttle-down game key and the left trigger.
    ''' </summary>
    Private Function isBraking() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isGameKeyPressed(GameKey.VehicleFlyThrottleDown) Then

            If Not controllerState.IsConnected OrElse controllerState.Triggers.Left = 0 Then Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' The hkTurnRight hotkey counts only while lastXBoxInput is not positive; otherwise only a
    ''' held right shoulder button on a connected controller does.
    ''' </summary>
    Private Function isTurningRight() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isKeyPressed(hkTurnRight) Then

            If Not controllerState.IsConnected OrElse Not controllerState.IsButtonDown(Microsoft.Xna.Framework.Input.Buttons.RightShoulder) Then Return False

        End If

        Return True


    End Function

    Private Function isTurningLeft() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isKeyPressed(hkTurnLeft) Then

            If Not controllerState.IsConnected OrElse Not controllerState.IsButtonDown(Microsoft.Xna.Framework.Input.Buttons.LeftShoulder) Then Return False

        End If

        Return True

    End Function

    ''' <summary>
    ''' Three sources, checked in turn: the roll-left game key, which is ignored while lastXBoxInput
    ''' is positive; the hkRollLeft hotkey, which counts in every case; and a negative left stick X
    ''' on a connected controller.
    ''' </summary>
    Private Function isRollingLeft() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isGameKeyPressed(GameKey.VehicleFlyRollLeftOnly) Then

            If Not Game.isKeyPressed(hkRollLeft) Then

                If Not controllerState.IsConnected OrElse Not (controllerState.ThumbSticks.Left.X < 0) Then Return False

            End If
            Return True
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Mirrors isRollingLeft with the roll-right game key, hkRollRight and a positive stick X.
    ''' </summary>
    Private Function isRollingRight() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isGameKeyPressed(GameKey.VehicleFlyRollRightOnly) Then

            If Not Game.isKeyPressed(hkRollRight) Then

                If Not controllerState.IsConnected OrElse Not (controllerState.ThumbSticks.Left.X > 0) Then Return False

            End If
            Return True
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' hkJetMoveUp is skipped while lastXBoxInput is positive, but hkUp and the stick are still
    ''' checked.
    ''' </summary>
    Private Function isGoingUp() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isKeyPressed(hkJetMoveUp) Then

            If Not Game.isKeyPressed(hkUp) Then

                ' A stick Y below zero counts as going up, and above zero as going down in
                ' isGoingDown.
                If Not controllerState.IsConnected OrElse Not (controllerState.ThumbSticks.Left.Y < 0) Then Return False

            End If
            Return True
        Else

            Return True

        End If

    End Function

    Private Function isGoingDown() As Boolean


        If lastXBoxInput > 0 OrElse Not Game.isKeyPressed(hkJetMoveDown) Then

            If Not Game.isKeyPressed(hkDown) Then

                If Not controllerState.IsConnected OrElse Not (controllerState.ThumbSticks.Left.Y > 0) Then Return False

            End If
            Return True
        Else

            Return True

        End If
    End Function

#End Region

#Region "Check Space Trip"
    ''' <summary>
    ''' Runs its body only when st_time_check_aux has counted down to zero, then reloads it, so the
    ''' altitude test happens once per st_time_check. st_in_earth gives the two teleports
    ''' hysteresis: climbing above st_height_teleport sends the jet to st_teleport_pos, and only
    ''' dropping below st_height_teleport_back sends it back.
    ''' </summary>
    Private Sub checkSpaceTrip()

        If st_time_check_aux > 0 Then

            st_time_check_aux -= Interval

        Else

            st_time_check_aux = st_time_check


            ' The timer has already been reloaded, so while the player is out of a jet the check
            ' still waits a full period.
            If Not isInJet() Then Exit Sub


            If st_in_earth Then

                If Player.Character.Position.Z > st_height_teleport Then

                    st_in_earth = False

                    Game.FadeScreenOut(2000, True)

                    ' A failed move is ignored, but the fade-in below still runs so the screen is
                    ' not left dark.
                    Try

                        myJet.Position = st_teleport_pos

                    Catch

                    End Try
                    Game.FadeScreenIn(500, False)

                End If

            Else

                If Player.Character.Position.Z < st_height_teleport_back Then

                    st_in_earth = True

                    Game.FadeScreenOut(2000, True)
                    Try

                        myJet.Position = st_teleport_pos_back

                    Catch

                    End Try

                    Game.FadeScreenIn(500, False)

                End If
            End If
        End If
    End Sub
#End Region

#Region "Jet AP"
    ''' <summary>
    ''' Two jobs per pad: warping an on-foot player who stands in a visible pad checkpoint into a
    ''' fresh jet, and, every 500 ms of Interval, reapplying the checkpoint's settings and
    ''' respawning the pad's auto-created jet when it is gone.
    ''' </summary>
    Private Sub checkJetAP()


        If timeSetAP > 0 Then timeSetAP -= Interval

        For Each ap As TJetAP In TJetAPList

            If ap.cp.Visible AndAlso Not Exists(Player.Character.CurrentVehicle) Then


                ' Horizontal distance is tested against the radius, half the diameter, and height
                ' within 2 units; with diameter 6 the player must be within 3 units across.
                If Player.Character.Position.DistanceTo2D(ap.cp.Position) < 0.5 * ap.diameter AndAlso Math.Abs(Player.Character.Position.Z - ap.cp.Position.Z) <= 2 Then

                    Game.FadeScreenOut(250, True)
                    Wait(500)

                    Try

                        Dim v As Vehicle
                        ' Clears vehicles within a radius equal to the model's Y dimension around
                        ' the spawn point before creating the jet there.
                        For Each v In World.GetVehicles(ap.jetPos, ap.jetModel.GetDimensions.Y)
                            If Exists(v) Then v.Delete()
                        Next

                        v = World.CreateVehicle(ap.jetModel, ap.jetPos)
                        ' Only auto-create pads keep the jet, so the refresh below sees it exists
                        ' and does not spawn another.
                        If ap.autoCreateJet Then ap.createdJet = v


                        If ap.skin <> 0 Then

                            Native.Function.Call("SET_CAR_LIVERY", New Native.Parameter() {v, CInt(ap.skin)})
                            actualSkin = ap.skin

                        End If

                        v.Heading = ap.heading

                        Player.Character.WarpIntoVehicle(v, VehicleSeat.Driver)

                        timeWaitCloseGears = 100
                        Game.FadeScreenIn(250, False)
                        Wait(500)

                    Catch

                        Game.FadeScreenIn(250, False)
                        Wait(500)

                        msg("An error occured, try again.", 3000)

                        ' Moves the player back along their facing by diameter minus distance plus
                        ' 1; with diameter 6 and distance 2 that is 5 units.
                        Player.Character.Position = Player.Character.Position - Player.Character.Direction * (ap.diameter - Player.Character.Position.DistanceTo(ap.cp.Position) + 1.0)

                    End Try

                End If

            End If

            ' The refresh runs for every pad in the same tick because the timer is reloaded only
            ' after the loop.
            If timeSetAP <= 0 Then

                ap.cp.Position = ap.checkPos
                ap.cp.Diameter = ap.diameter
                ap.cp.Color = Color.FromArgb(ap.cpAlpha, ap.cpRcolor, ap.cpGcolor, ap.cpBcolor)
                ap.cp.Visible = ap.checkPVisible
                If ap.autoCreateJet AndAlso Not Exists(ap.createdJet) Then

                    Dim v As Vehicle
                    For Each v In World.GetVehicles(ap.jetPos, 10.0F)
                        If Exists(v) Then v.Delete()
                    Next

                    ap.createdJet = World.CreateVehicle(ap.jetModel, ap.jetPos)

                    If Exists(ap.createdJet) AndAlso ap.skin <> 0 Then

                        Native.Function.Call("SET_CAR_LIVERY", New Native.Parameter() {ap.createdJet, CInt(ap.skin)})

                    End If

                    ' Flags the new jet for resetAPJet, which places it and sets its heading.
                    ap.resetPosition = True

                End If

                resetAPJet(ap)

            End If

        Next

        If timeSetAP <= 0 Then timeSetAP = 500

    End Sub

    ''' <summary>
    ''' Acts once per flag, and only when the player is within 500 units of the pad's jet position;
    ''' clearing resetPosition stops later calls from pulling the jet back. Any error is swallowed.
    ''' </summary>
    Private Sub resetAPJet(ByVal ap As TJetAP)
        Try

            If Exists(ap.createdJet) AndAlso ap.resetPosition Then

                If Player.Character.Position.DistanceTo(ap.jetPos) < 500.0F Then

                    ap.resetPosition = False

                    ap.createdJet.Position = ap.jetPos

                    ap.createdJet.Heading = ap.heading

                    ap.createdJet.Repair()

                End If

            End If

        Catch

        End Try
    End Sub

#End Region

#Region "heli"

    ''' <summary>
    ''' Walks the list backwards so RemoveAt does not skip the next entry. A heli stays only if it
    ''' exists and its health, engine health and fuel tank health are all above zero; any other
    ''' entry loses its blip, releases heliLocked if it held it, and is removed.
    ''' </summary>
    Private Sub checkHeli()

        Try

            Dim heli As THeli = Nothing
            Dim i As Short

            For i = heliList.Count - 1 To 0 Step -1

                heli = heliList(i)

                If Exists(heli.heli) AndAlso heli.heli.Health > 0 Then

                    If heli.heli.EngineHealth > 0 AndAlso heli.heli.PetrolTankHealth > 0 Then Continue For

                End If

                'remove the exploded or missing heli

                If Exists(heli.heliBlip) Then heli.heliBlip.Delete()
                If Exists(heli.heli) AndAlso heli.heli = heliLocked Then heliLocked = Nothing

                heliList.RemoveAt(i)

            Next

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Handles only live helis, split by distance to the jet: under 700 units they can be locked on
    ''' and can destroy the jet by touching it, between 700 and 2000 their lock state is reset, and
    ''' beyond 2000 non-MP helis are released.
    ''' </summary>
    Private Sub lockOnHeliTick()

        Dim heli As THeli = Nothing
        Dim i As Short
        Dim ped As Ped

        For i = heliList.Count - 1 To 0 Step -1

            heli = heliList(i)

            If Exists(heli.heli) AndAlso heli.heli.Health > 0 AndAlso heli.heli.EngineHealth > 0 AndAlso heli.heli.PetrolTankHealth > 0 Then


                If heli.heli.Position.DistanceTo(myJet.Position) < 700.0F Then

                    If Not heli.isMP AndAlso heli.heli.Speed > 1.0F AndAlso heli.heli.Speed < 40 Then heli.heli.ApplyForce(heli.heli.Direction)

                    ' Aim test: the point along planeDir at the heli's range must lie within range
                    ' / (3 * AimEase) of the heli; at range 300 with AimEase 1 that is 100 units.
                    If heli.heli.Position.DistanceTo(myJet.Position + CType(planeDir() * myJet.Position.DistanceTo(heli.heli.Position), Vector3)) < myJet.Position.DistanceTo(heli.heli.Position) / (3 * AimEase) Then

                        ' While aimed with no heli locked, the threshold falls by 2 per tick from
                        ' 300; only once it is 10 or less can this heli claim heliLocked. If
                        ' another heli holds the lock, the threshold goes back to 300.
                        If heli.timeMissileLockValue > 10 Then

                            If Not Exists(heliLocked) Then

                                heli.timeMissileLockValue -= 2
                            ElseIf heliLocked <> heli.heli Then

                                heli.timeMissileLockValue = 300

                            End If


                            If heliLocked = heli.heli Then heliLocked = Nothing

                        ElseIf Not Exists(heliLocked) Then

                            heliLocked = heli.heli

                        End If

                        ' timeMissileLock counts up to the threshold; on reaching it the counter
                        ' restarts, the lock sound plays unless timeWaitSoundRocket is still
                        ' positive (camMode 4 uses the second sound), the target HUD is drawn and
                        ' the warning flag is set.
                        If heli.timeMissileLock >= heli.timeMissileLockValue Then

                            heli.timeMissileLock = 0

                            If timeWaitSoundRocket <= 0 Then

                                If camMode <> 4 Then

                                    sndMissileLock.Play()

                                Else

                                    sndMissileLock2.Play()

                                End If
                            End If

                            drawTargetedHUD(heli.heli)
                            bWarnMyMissileLock = True
                        Else

                            ' Scales by 25 / FPS; with Interval 20 at 50 FPS this adds 10 per
                            ' tick.
                            heli.timeMissileLock += Interval * (25 / Game.FPS)

                        End If

                    Else

                        'lost lock on
                        heli.timeMissileLockValue = 300
                        If heliLocked = heli.heli Then heliLocked = Nothing

                    End If

                    ' Contact only destroys the jet above speed 30.
                    If Exists(myJet) AndAlso myJet.Speed > 30 AndAlso heli.heli.isTouching(myJet) Then

                        explodeMyJet()

                    End If

                ElseIf heli.heli.Position.DistanceTo(myJet.Position) > 2000.0F Then


                    ' MP helis are left alone; for the rest the heli and every non-player ped
                    ' within 15 units sitting in it are marked no longer needed.
                    If Not heli.isMP Then

                        heli.heli.NoLongerNeeded()
                        For Each ped In World.GetPeds(heli.heli.Position, 15.0F)

                            If Exists(ped) Then

                                If ped.CurrentVehicle = heli.heli Then

                                    If Not Exists(ped.GetControllingPlayer) Then

                                        ped.NoLongerNeeded()

                                    End If
                                End If
                            End If
                        Next
                    End If

                Else

                    heli.timeMissileLockValue = 300

                    If heliLocked = heli.heli Then heliLocked = Nothing

                End If

                If heli.heli.isOnScreen Then

                    ' Beyond drawEnemyRectDist a marker is drawn with size equal to the distance
                    ' to the player / 60, so at 1200 units it is 20.
                    If heli.heli.Position.DistanceTo(myJet.Position) > drawEnemyRectDist Then


                        Native.Function.Call("DRAW_CHECKPOINT", New Native.Parameter() {heli.heli.Position.X, heli.heli.Position.Y, heli.heli.Position.Z, heli.heli.Position.DistanceTo(Player.Character.Position) / 60, 255, 150, 0})

                    End If
                End If
            End If
        Next
    End Sub

#End Region

#Region "explodeMyJet"
    ''' <summary>
    ''' The gun camera is dropped and camMode reset on every call, but the rest runs only while
    ''' bExplodeMyJet is set, and it is cleared at once so the explosion happens a single time.
    ''' </summary>
    Private Sub explodeMyJet()

        If Exists(camGun) Then

            camGun.Deactivate()

        End If

        camMode = 0

        If Not bExplodeMyJet Then Exit Sub

        bExplodeMyJet = False

        TJetLocked = Nothing

        If Exists(myFakeJet) AndAlso myActualJet.use_fake_jet Then

            myFakeJet.Visible = False
            myJet.Visible = True

        End If

        ' The pilot is hidden, killed and frozen, and bResetPL is set.
        If isInJet() Then

            Player.Character.Task.ClearAllImmediately()

            Player.Character.Detach()
            Player.Character.Visible = False
            Player.Character.Die()
            Player.Character.FreezePosition = True
            bResetPL = True

        End If

        Native.Function.Call("stop_sound", IDSndJetIdle)
        Native.Function.Call("stop_sound", IDSndJetAccel)
        Native.Function.Call("stop_sound", IDSndJetAccel2)

        ' The death camera sits 15 units ahead along planeDir and 5 up, moved randomly within 10,
        ' and time slows to 0.2.
        If isInJet() Then

            camDeath.Deactivate()
            camDeath.Position = (myJet.Position + CType(planeDir() * 15, Vector3) + Vector3.WorldUp * 5).Around(10)
            camDeath.LookAt(myJet)
            camDeath.Activate()
            Game.TimeScale = 0.2

        End If

        ' Rotation, heading and speed are saved before Explode and put back after the 100 ms wait,
        ' and then an off-centre downward force is applied.
        Dim v1 As Vector3 = myJet.Rotation

        Dim Heading As Double = myJet.Heading
        Dim speed As Double = myJet.Speed

        World.AddExplosion(myJet.Position, ExplosionType.Rocket, 1.0F)

        Native.Function.Call("stop_ptfx", PTFXMyExp)
        PTFXMyExp = Native.Function.Call(Of Integer)("start_PTFX_ON_VEH", "exp_ship_destroy", myJet, 0, 0, 0, 0, 0, 0, 1.0)

        myJet.Explode()

        Native.Function.Call("stop_ptfx", PTFXMyJetSmoke)
        Native.Function.Call("stop_ptfx", PTFXMyJetFire)

        PTFXMyJetSmoke = 0
        PTFXMyJetFire = 0

        For Each v As Vehicle In World.GetVehicles(myJet.Position, 10.0F)
            If Exists(v) Then

                World.AddExplosion(v.Position, ExplosionType.Rocket, 1.0F)
                v.Explode()

            End If
        Next

        'remove propeller rotation, useless it is not attached
        For Each r As MR In myActualJet.MRL

            If r.enabled Then

                Native.Function.Call("stop_ptfx", r.ptfxID)

            End If
        Next

        For Each e As engine In myActualJet.engineList

            If e.enabled Then

                Native.Function.Call("stop_ptfx", e.ptfx)

            End If
        Next

        ' Every enemy jet with a pilot gets timeRemove set to 0, and non-MP pilots are sent to
        ' drive toward a point 1000 units ahead, within 100 of it.
        For Each j As TJet In jetList

            If Exists(j.jet) AndAlso Exists(j.p) Then

                If Not j.isMP Then

                    j.p.Task.DriveTo((j.jet.Position + j.jet.Direction * 1000).Around(100), 80, False)

                End If

                j.timeRemove = 0

            End If

        Next

        Native.Function.Call("stop_ptfx", PTFXWater)

        Wait(100)

        myJet.Rotation = v1

        myJet.Heading = Heading
        myJet.Speed = speed

        myJet.ApplyForce(Vector3.WorldDown * 10, Vector3.WorldEast * 300 + Vector3.WorldNorth * 300)

        clearHeliList()

    End Sub

    ''' <summary>
    ''' When jet is given, the matching entry in jetList replaces j; if none matches, the passed j
    ''' is used. bExplodeJet makes the explosion happen once, and all errors are swallowed.
    ''' </summary>
    Private Sub explodeEnemyJet(ByVal j As TJet, Optional jet As Vehicle = Nothing)

        Try

            If jet <> Nothing Then

                Dim i As Short

                For i = 0 To jetList.Count - 1

                    If jetList(i).jet = jet Then

                        j = jetList(i)

                        Exit For

                    End If

                Next
            End If

            If Not j.bExplodeJet Then Exit Sub

            j.bExplodeJet = False

            ' Each kill by the player lowers timeWaitMissileLock by 25, with 125 as the floor: 200
            ' becomes 175, and 130 becomes 125.
            If j.DamagedByPlayer Then

                If timeWaitMissileLock > 125 Then

                    timeWaitMissileLock -= 25

                Else

                    timeWaitMissileLock = 125

                End If
            End If

            ' Stores the jet's rotation, heading and speed and sets timeResetRot to 100 before the
            ' explosion.
            j.resetRot = j.jet.Rotation
            j.resetHeading = j.jet.Heading
            j.resetSpeed = j.jet.Speed

            j.timeResetRot = 100

            World.AddExplosion(j.jet.Position, ExplosionType.Rocket, 1.0F)
            j.PTFXExp = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "exp_ship_destroy", j.jet, 0, 0, 0, 0, 0, 0, 2.0)

            j.jet.Explode()

            Native.Function.Call("stop_ptfx", j.PTFXSmoke)
            Native.Function.Call("stop_ptfx", j.PTFXFire)

            j.PTFXSmoke = 0
            j.PTFXFire = 0

            If Exists(j.p) Then

                j.p.Die()

            End If

            j.jet.ApplyForce(Vector3.WorldDown * 20)

            'remove rocket rotation, useless it is not attached in the gun
            For Each r As MR In j.rockets

                Native.Function.Call("stop_ptfx", r.ptfxID)

            Next

            'remove propeller rotation, useless it is not attached
            For Each e As engine In j.engines

                Native.Function.Call("stop_ptfx", e.ptfx)

                ' Each engine's light is turned on after its effect is stopped.
                e.engLight.Enabled = True

            Next

        Catch

        End Try

    End Sub

#End Region

End Class
