' Runs the enemy-rocket, jet-setup and target-search side of the air-combat script, working on
' shared fields such as myJet, myActualJet, myFlares, jetList, heliList and jetEnemyAttacking.
' When the player enters a vehicle whose model matches a jet config, setJet prepares it: fake
' body, missiles, flares, sounds and flags. It blocks until he is seated, so isInJet then holds.
' moveEnemyRockets then launches and steers each enemy jet's rockets at the player's jet, or at a
' released flare, and detonates them. searchForOtherJets and searchHeliAux register other piloted
' jets and helicopters as targets. Small helpers report directions and jet status.
Imports System.Math
Imports GTA
Imports GTA.Native
Imports System.Windows.Forms
Imports System.Drawing

Partial Public Class AirCombat_IV
    Inherits Script


    ''' <summary>
    ''' Handles one enemy jet's rockets for one tick. At most one rocket is launched per call, and
    ''' the method returns right after a launch, so the remaining rockets are only moved on the next
    ''' call.
    ''' </summary>
    Private Sub moveEnemyRockets(ByVal j As TJet)
        Dim distance As Double
        Dim distance_player_flare As Double
        Dim flare_direction As Vector3

        For Each rr As MR In j.rockets
            If Exists(jetEnemyAttacking) Then
                ' Launching needs the jet's cooldown to have run out, a rocket not yet launched
                ' and a lock on the target. It also needs some jet to be attacking, which need not
                ' be this one.
                If j.timeWaitLaunch <= 0 And Not rr.launched And j.lockedOnTarget Then
                    rr.launch(enemyDir(j), True)
                    ' The life is counted down by Interval each tick while this jet is the
                    ' attacker, and by Interval/3 otherwise. With Interval 100, that gives 30
                    ' ticks in the first case and 90 in the second.
                    rr.timeOut = 3000
                    j.timeWaitLaunch = enemyJet_rocket_timewait
                    Native.Function.Call("stop_sound", IDsndRocketMoveEnemy)
                    Native.Function.Call("PLAY_SOUND_FROM_object", IDsndRocketMoveEnemy, myActualJet.soundRocketMove, rr.rocket)
                    Return
                End If
            End If

            If rr.launched Then
                ' Collisions and timeouts are only acted on once the rocket is more than 15 units
                ' from its own launcher. Touching the launcher right after launch therefore sets
                ' nothing off.
                If rr.rocket.Position.DistanceTo(j.jet.Position) > 15 Then
                    If Native.Function.Call(Of Boolean)("HAS_OBJECT_COLLIDED_WITH_ANYTHING", rr.rocket) Or rr.timeOut <= 0 Then

                        rr.ptfxExpID = Native.Function.Call(Of Integer)("START_PTFX", "exp_ship_destroy", rr.rocket.Position.X, rr.rocket.Position.Y, rr.rocket.Position.Z, 0, 0, 0, 1.0)
                        ' The explosion is almost powerless. Damage to the player's jet is applied
                        ' by hand below, and only within 10 units.
                        World.AddExplosion(rr.rocket.Position, ExplosionType.Rocket, 0.001, True, True, 1)
                        If rr.rocket.Position.DistanceTo(myJet.Position) < 10 Then

                            rr.ptfxExpID = Native.Function.Call(Of Integer)("start_PTFX_ON_veh", "exp_ship_destroy", myJet, 0, 0, 0, 0, 0, 0, 0.5)
                            ' Takes a random amount between enemyJet_rocket_damage minus 100 and
                            ' enemyJet_rocket_damage.
                            myJet.Health -= random(enemyJet_rocket_damage - 100, enemyJet_rocket_damage)
                            If myJet.Health > 0 Then
                                ' If the jet survives, engine and petrol tank health are reset to
                                ' full, so isJetOk, which needs all three health values above
                                ' zero, stays true.
                                myJet.EngineHealth = 1000
                                myJet.PetrolTankHealth = 1000
                            Else
                                explodeMyJet()
                            End If
                            lastJetHealth = myJet.Health
                        End If

                        ' The spent rocket goes back onto its launcher, and the launch cooldown
                        ' starts again.
                        rr.attach(j.jet)
                        Native.Function.Call("stop_sound", IDsndRocketMoveEnemy)
                        j.timeWaitLaunch = enemyJet_rocket_timewait
                    End If

                End If

                If rr.timeOut > 0 Then
                    If Exists(jetEnemyAttacking) AndAlso jetEnemyAttacking = j.jet Then
                        rr.timeOut -= Interval

                    Else
                        rr.timeOut -= Interval / 3
                    End If
                    If Exists(jetEnemyAttacking) Then
                        distance = rr.rocket.Position.DistanceTo(myJet.Position)
                        ' -1 means no flare distance was measured this tick.
                        distance_player_flare = -1
                        If myFlareReleased Then
                            distance_player_flare = myFlares(0).flareObj.Position.DistanceTo(myJet.Position)
                            ' A flare more than 400 units from the player's jet is spent. Its
                            ' effects are stopped, and every flare is queued in myFlaresResetList.
                            ' Because myFlareReleased is cleared here, the check below then steers
                            ' at the jet again.
                            If distance_player_flare > 400 Then
                                myFlareReleased = False
                                For Each eF As Flare In myFlares
                                    Native.Function.Call("stop_ptfx", eF.PTFXFlare)
                                    myFlaresResetList.Add(eF)
                                Next

                                ' A spent flare that ends within 50 units of this rocket clears
                                ' jetEnemyAttacking, which breaks the attack.
                                If myFlares(0).flareObj.Position.DistanceTo(rr.rocket.Position) < 50 Then
                                    jetEnemyAttacking = Nothing
                                End If
                            Else
                                ' A live flare within 10 units of the rocket makes it detonate on
                                ' the next tick.
                                If myFlares(0).flareObj.Position.DistanceTo(rr.rocket.Position) < 10 Then
                                    rr.timeOut = 0
                                End If
                            End If
                        End If
                        ' The rocket chases the flare while the flare is within 150 units of
                        ' either the player's jet or the rocket. Otherwise it chases the jet.
                        If myFlareReleased AndAlso (distance_player_flare < 150 OrElse myFlares(0).flareObj.Position.DistanceTo(rr.rocket.Position) < 150) Then
                            ' The offset is divided by a third of the rocket-to-player distance,
                            ' even when chasing a flare. If the player is 300 units away, the
                            ' steering vector has length 3. A flare 150 units away gives length
                            ' 1.5.
                            flare_direction = (myFlares(0).flareObj.Position - rr.rocket.Position) / (distance / 3)
                        Else
                            flare_direction = (myJet.Position - rr.rocket.Position) / (distance / 3)
                        End If

                        ' The steering vector is scaled by the launcher's speed times 1.15 times
                        ' the rocket's multiplier, then added to its stored direction. For
                        ' steering of length 3, speed 40 and multiplier 1, that adds 138.
                        rr.final_dir = rr.dir + flare_direction * j.jet.Speed * 1.15 * rr.speed_multiplier
                        rr.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(rr.final_dir), 0)
                        Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", rr.rocket, rr.final_dir.X, rr.final_dir.Y, rr.final_dir.Z)
                        If rr.rocket.Position.DistanceTo(myJet.Position) < 5 Then
                            rr.timeOut = 0
                        End If
                    Else
                        ' With no attacker, the rocket keeps the last homing velocity it had. If
                        ' it never homed, it flies straight along its launch direction at the
                        ' launcher's speed.
                        If rr.final_dir <> Vector3.Zero Then
                            Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", rr.rocket, rr.final_dir.X, rr.final_dir.Y, rr.final_dir.Z)
                            rr.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(rr.final_dir), 0)
                        Else
                            Native.Function.Call("SET_OBJECT_INITIAL_VELOCITY", rr.rocket, rr.dir.X * j.jet.Speed * rr.speed_multiplier, rr.dir.Y * j.jet.Speed * rr.speed_multiplier, rr.dir.Z * j.jet.Speed * rr.speed_multiplier)
                            rr.fixRotation = Helper.DirectionToRotation(Vector3.Normalize(rr.dir), 0)

                        End If

                    End If

                    ' The rotation is set every tick, so the model points along its flight path.
                    rr.rocket.Rotation = rr.fixRotation

                    ' Touching water ends the rocket's life, and it detonates on the next tick.
                    If Native.Function.Call(Of Boolean)("IS_OBJECT_IN_WATER", rr.rocket) Then
                        rr.timeOut = 0
                    End If
                End If
            End If

        Next
    End Sub

    ''' <summary>
    ''' Only proceeds when the player is in a vehicle and not yet counted as in a jet. If no config
    ''' matches the model, myActualJet stays Nothing and nothing else is set up.
    ''' </summary>
    Private Sub setJet()


        If Not Exists(Me.Player.Character.CurrentVehicle) OrElse isInJet() Then Return
        myActualJet = Nothing
        For Each cfg As TCustomJetCFG In TCustomJetCFGList
            If Player.Character.CurrentVehicle.Model = cfg.jetModel Then
                myActualJet = cfg
                Exit For
            End If
        Next
        If Not Exists(myActualJet) Then
            Return
        End If
        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 7, True)
        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 0, True)
        Native.Function.Call("SET_DRAW_PLAYER_COMPONENT", 9, True)
        bWaterImpact = False

        myJet = Player.Character.CurrentVehicle
        myJet.Metadata.falling = False
        'create my fake jet
        If myActualJet.use_fake_jet Then

            If Not Exists(myFakeJet) Then
                ' The fake jet is created 100 units above the player. After a 50 ms wait, creation
                ' is tried once more if it did not appear.
                myFakeJet = World.CreateVehicle(myActualJet.jetModel, Player.Character.Position + Vector3.WorldUp * 100)
            End If
            Wait(50)
            If Not Exists(myFakeJet) Then
                myFakeJet = World.CreateVehicle(myActualJet.jetModel, Player.Character.Position + Vector3.WorldUp * 100)
            End If
        End If
        If Exists(myFakeJet) AndAlso myActualJet.use_fake_jet Then
            myFakeJet.Repair()
            myFakeJet.CanBeDamaged = False
            myFakeJet.CanBeVisiblyDamaged = False
            myFakeJet.Visible = True
            myFakeJet.Dirtyness = 0
            ' The undamageable fake jet is attached at zero offset and the real jet is hidden, so
            ' the player sees the fake body while the real one takes the hits.
            Native.Function.Call("ATTACH_CAR_TO_CAR", myFakeJet, myJet, False, 0, 0, 0, 0, 0, 0)
            myJet.Visible = False
            myJet.Metadata.invisible = True
        End If

        lastJetHealth = myJet.Health

        'attach missiles
        For Each r As MR In myActualJet.MRL
            If Not Exists(r.rocket) Then
                ' Each missing missile is created hidden, 100 units up near the player, before
                ' being attached. Stopping ptfxExpID clears any explosion effect left over from an
                ' earlier shot.
                r.rocket = World.CreateObject(r.model_name, Player.Character.Position.Around(5) + Vector3.WorldUp * 100)
                r.rocket.Visible = False
                Wait(50)
            End If
            Native.Function.Call("stop_ptfx", r.ptfxExpID)
            r.attach(myJet)
        Next


        'attach flares
        If myFlares.Count = 0 Then
            ' Five flares are created only the first time. The same list is reused for every later
            ' jet.
            For i As Int16 = 1 To 5
                myFlares.Add(New Flare)
            Next
        End If
        For Each fl As Flare In myFlares
            If Not Exists(fl.flareObj) Then
                fl.flareObj = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(5) + Vector3.WorldUp * 50)
            End If
        Next
        For Each fl As Flare In myFlares
            ' Flares hang hidden under the jet until they are released.
            fl.flareObj.AttachToVehicle(myJet, Vector3.WorldDown, Vector3.Zero)
            fl.flareObj.Visible = False
        Next
        ' This flag makes searchForOtherJets skip the player's own jet.
        myJet.Metadata.isAnJet = True
        actualJetSpeed = myJet.Speed

        Player.IgnoredByEveryone = True
        timeWaitOpenGears = 0
        timeWaitCloseGears = 0
        soundOffsetAux = 20
        soundOffset = 20
        timeWaitIDSndJetAccel = 0
        ' The second acceleration sound plays only if the config names one.
        If myActualJet.soundJetAccel2 <> "" Then
            Native.Function.Call("PLAY_SOUND_FROM_object", IDSndJetAccel2, myActualJet.soundJetAccel2, soundAuxAceel2)
        End If

        If Not Game.CurrentEpisode = GameEpisode.GTAIV Then
            ' In episodes other than the base game, the player gets one round of Episodic_21, and
            ' it is selected.
            Player.Character.Weapons(Weapon.Episodic_21).Ammo = 1
            Player.Character.Weapons(Weapon.Episodic_21).Select()
        End If

        myJet.DoorLock = CType(4, DoorLock)

        Native.Function.Call("stop_sound", IDsndRocketMoveEnemy)
        Native.Function.Call("stop_sound", IDsndRocketMove)
        ' st_in_earth is true when the player is below st_height_teleport. searchHeliAux does
        ' nothing unless it is set.
        st_in_earth = (Player.Character.Position.Z < st_height_teleport)
        ' Blocks until the player is seated, dies or leaves the jet, so isInJet holds once this
        ' returns unless he died or left.
        While Player.Character.isAlive AndAlso Exists(Player.Character.CurrentVehicle) AndAlso Not Player.Character.isSittingInVehicle(myJet)
            Wait(100)
        End While
    End Sub

    ''' <summary>
    ''' First flags for removal any listed jet whose vehicle is gone, or any non-multiplayer jet
    ''' whose pilot is gone. Then it adds every live vehicle of a configured model that has a
    ''' driver, unless the vehicle is the player's, is flagged isAnJet, is already listed, or its
    ''' driver is flagged IsJetPilot.
    ''' </summary>
    Private Sub searchForOtherJets()
        Dim jet As TJet
        Dim driver As Ped = Nothing

        For Each j As TJet In jetList
            If Not Exists(j.jet) OrElse (Not j.isMP AndAlso Not Exists(j.p)) Then
                j.timeRemove = 0
            End If
        Next
        For Each dCfg As TCustomJetCFG In TCustomJetCFGList
            Dim allJets() As Vehicle = World.GetAllVehicles(dCfg.jetModel)
            For Each v As Vehicle In allJets
                If v <> myJet AndAlso Exists(v) AndAlso v.Health > 0 AndAlso Not v.Metadata.isAnJet Then
                    jet = Nothing
                    For Each jj As TJet In jetList
                        If jj.jet = v Then
                            jet = jj
                            Exit For
                        End If
                    Next
                    driver = v.GetPedOnSeat(VehicleSeat.Driver)
                    If Not Exists(jet) AndAlso Exists(driver) AndAlso Not driver.Metadata.IsJetPilot Then
                        If Not Exists(jet) Then
                            tmpJet = New TJet
                            tmpJet.jet = v
                            ' Gives the new entry its flares before it is filled in.
                            resetEnemyFlare(tmpJet) 'add flares


                        Else
                            jet.jetblip.Delete()

                        End If
                        tmpJet.jet = v
                        tmpJet.p = driver
                        tmpJet.is_hunter = False
                        tmpJet.is_fugitive = False
                        tmpJet.bAutoSpawn = False
                        tmpJet.isMP = True


                        tmpJet.jetblip = v.AttachBlip
                        tmpJet.jetblip.Color = CType(4, BlipColor)
                        ' checkPAux becomes a translucent grey marker, 10 units across.
                        tmpJet.checkPAux.Color = System.Drawing.Color.FromArgb(100, 100, 100, 100)
                        tmpJet.checkPAux.Visible = True
                        tmpJet.checkPAux.Diameter = 10
                        If Not Exists(jet) Then
                            jetList.Add(tmpJet)
                        End If

                    End If

                End If
            Next

        Next

        ' Helicopters are only searched when the option is on and the player is seated in his jet.
        If search_for_helicopter AndAlso isInJet() Then
            searchHeliAux("annihilator") 'Helicopters
            searchHeliAux("maverick") 'Helicopters
            searchHeliAux("polmav") 'Helicopters
            searchHeliAux("tourmav") 'Helicopters
        End If

    End Sub

    ''' <summary>
    ''' For each live helicopter of the given model that is not yet listed, builds a THeli and marks
    ''' the vehicle, then adds it to heliList.
    ''' </summary>
    Private Sub searchHeliAux(ByVal sModelName As String)
        Dim allHelis As Vehicle()
        If Not st_in_earth Then Return
        allHelis = World.GetAllVehicles(sModelName)
        For Each v As Vehicle In allHelis
            If Exists(v) AndAlso Not isHeliAdded(v) AndAlso v.Health > 0 Then
                If isInJet() Then
                    ' While the player is in his jet, the helicopter is marked as required for a
                    ' mission.
                    v.IsRequiredForMission = True
                End If
                tmpHeli = New THeli(v)
                v.Metadata.isAnHeli = True
                For Each occupant As Ped In World.GetPeds(v.Position, 15)
                    If Exists(occupant) AndAlso occupant.CurrentVehicle = v Then
                        ' isMP takes the value from the last occupant found within 15 units.
                        tmpHeli.isMP = Exists(occupant.GetControllingPlayer())

                    End If
                Next
                tmpHeli.timeMissileLockValue = 300
                tmpHeli.timeMissileLock = 300
                If isInJet() AndAlso Not tmpHeli.isMP Then
                    ' A helicopter not flown by a player is moved to a random spot within 300
                    ' units of a point 300 units ahead of the player, 20 to 100 units up.
                    tmpHeli.heli.Position = (Player.Character.Position + Player.Character.Direction * 300).Around(300) + Vector3.WorldUp * random(20, 100)
                End If
                heliList.Add(tmpHeli)

            End If

        Next
    End Sub

    ''' <summary>
    ''' Checks by linear scan whether the vehicle already appears in heliList.
    ''' </summary>
    Private Function isHeliAdded(ByVal v As Vehicle)
        For Each h In heliList
            If Exists(h.heli) AndAlso h.heli = v Then Return True
        Next
        Return False
    End Function

    Private Function planeDir()
        ' Turns the jet's local forward offset into a world-space direction.
        Return myJet.GetOffsetPosition(Vector3.RelativeFront) - myJet.Position
    End Function

    Private Function planeDirUp()
        ' Same as planeDir, but for the jet's up direction.
        Return myJet.GetOffsetPosition(Vector3.RelativeTop) - myJet.Position
    End Function

    Private Function enemyDir(ByVal enemy As TJet)
        ' Forward direction of an enemy jet, used as its rockets' launch direction.
        Return enemy.jet.GetOffsetPosition(Vector3.RelativeFront) - enemy.jet.Position
    End Function

    Private Function isInJet()
        ' Holds only after setJet has matched a config and the player is actually seated in myJet.
        Return Exists(Player.Character.CurrentVehicle) AndAlso Exists(myActualJet) AndAlso Player.Character.CurrentVehicle = myJet AndAlso Player.Character.isSittingInVehicle(myJet)
    End Function

    Private Function isJetOk()

        ' False if the player has left myJet or any of its three health values has reached zero.
        Return Exists(myJet) AndAlso myJet = Player.Character.CurrentVehicle AndAlso myJet.Health > 0 AndAlso myJet.EngineHealth > 0 AndAlso myJet.PetrolTankHealth > 0

    End Function

    Private Sub JetLowHealthEffects()
        Dim ptfxScale As Double
        ' Health 1000 gives a scale of 1.0, and negative health is clamped to 0. At health 450 the
        ' scale is 0.45, so smoke starts but no fire.
        ptfxScale = myJet.Health / 1000
        If ptfxScale < 0 Then
            ptfxScale = 0
        End If
        ' Smoke starts at half health or below, and fire at one fifth or below. Each effect starts
        ' only while its handle is still 0, so it is created once.
        If ptfxScale <= 0.5 AndAlso PTFXMyJetSmoke = 0 Then

            PTFXMyJetSmoke = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "ambient_steam_vent_oblong", myJet, 0, 0, 0, 0, 0, 0, 2)
        End If
        If ptfxScale <= 0.2 AndAlso PTFXMyJetFire = 0 Then


            PTFXMyJetFire = Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "ambient_fire_generic", myJet, 0, 0, 0, 0, 0, 0, 2)
        End If

    End Sub


End Class
