' Spawns enemy jets around the player and handles their decoy flares for the AirCombat_IV script.
' spawnEnemyJet builds a TJet from a randomly chosen custom jet configuration, adds its pilot, two
' hidden rockets and engine lights, and calls resetEnemyFlare before adding the jet to jetList and
' starting it. releaseEnemyFlare later detaches those flares and throws them outward in a fan.
' Both flare methods share one enemyFlares list, so the flares stay attached to whichever jet was
' reset last.
Imports GTA
Imports GTA.Native
Imports GTA.Font
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Windows.Forms
Imports System.Media
Imports System.IO

Partial Public Class AirCombat_IV
    Inherits Script


    ''' <summary>
    ''' Fires only when flareReleased is False and timeOutFlare has run down to zero or below;
    ''' firing sets the cooldown back to 5000.
    ''' </summary>
    Private Sub releaseEnemyFlare(j As TJet)
        If Not j.flareReleased Then
            If j.timeOutFlare <= 0 Then
                j.timeOutFlare = 5000
                ' i takes the values -5, 0, 5, 10 and 15 across the five flares that
                ' resetEnemyFlare creates. Each flare is pushed along the enemy direction rotated
                ' by its own i, so they spread out, with force twice the jet speed plus a downward
                ' push of 30.
                Dim i As Int16 = -5
                For Each f As Flare In enemyFlares
                    Native.Function.Call("stop_ptfx", f.PTFXFlare)
                    f.flareObj.Detach()
                    f.flareObj.ApplyForce(CType(Me.rotateVec(Me.enemyDir(j), i) * j.jet.Speed * 2, Vector3) + (Vector3.WorldDown * 30))
                    f.PTFXFlare = Native.Function.Call(Of Integer)("START_PTFX_ON_OBJ", "weap_rocket_player", f.flareObj, 0, 0, 0, 0, 0, 0, 1.5)
                    i += 5
                Next

                ' This flag blocks further volleys until resetEnemyFlare clears it.
                j.flareReleased = True
            End If

        End If
    End Sub

    ''' <summary>
    ''' Creates five Flare entries on first use and recreates any flare object that no longer
    ''' exists. It then stops each running effect and reattaches every flare, hidden, to this jet.
    ''' </summary>
    Private Sub resetEnemyFlare(j As TJet)
        If enemyFlares.Count = 0 Then
            For i As Int16 = 1 To 5
                enemyFlares.Add(New Flare)
            Next
        End If
        For Each f As Flare In enemyFlares
            If Not Exists(f.flareObj) Then
                f.flareObj = World.CreateObject("cj_proc_brick", Player.Character.Position.Around(5) + (Vector3.WorldUp * 50))
                j.flareReleased = True
            End If
            Native.Function.Call("stop_ptfx", f.PTFXFlare)
            f.flareObj.AttachToVehicle(j.jet, Vector3.WorldDown, Vector3.Zero)
            f.flareObj.Visible = False


        Next

        ' Clearing the flag re-arms releaseEnemyFlare for this jet, which is still subject to the
        ' timeout.
        j.flareReleased = False
    End Sub

    ''' <summary>
    ''' Returns True or False boxed as Object. The key sets the role: it marks a hunter when it
    ''' matches hkSpawnEnemy and a fugitive when it matches hkSpawnFugitive.
    ''' </summary>
    Private Function spawnEnemyJet(ByVal key As Windows.Forms.Keys, Optional bAutoSpawn As Boolean = False) As Object
        Dim actualCFG As TCustomJetCFG = Nothing
        Me.tmpJet = New TJet
        Me.tmpJet.is_hunter = (key = Me.hkSpawnEnemy)
        Me.tmpJet.is_fugitive = (key = Me.hkSpawnFugitive)
        Me.tmpJet.bAutoSpawn = bAutoSpawn
        Dim enemyCfg As Int16
        If (Me.TCustomJetCFGList.Count > 0) Then
            ' Out-of-range draws are clamped to the ends of the list, which favours the first and
            ' last configs. For example, with 3 configs a draw of -1 becomes index 0 and a draw of
            ' 4 becomes index 2.
            enemyCfg = CShort(Me.random(-2, (Me.TCustomJetCFGList.Count + 2)))
            If enemyCfg < 0 Then
                enemyCfg = 0
            ElseIf enemyCfg > (Me.TCustomJetCFGList.Count - 1) Then
                enemyCfg = Me.TCustomJetCFGList.Count - 1
            End If

            actualCFG = Me.TCustomJetCFGList(enemyCfg)
            ' The jet starts above the player and stays invisible until it is moved to its final
            ' spot.
            Me.tmpJet.jet = World.CreateVehicle(actualCFG.jetModel, (Player.Character.Position + (Vector3.WorldUp * CSng(200 - Me.groundDist))))

            Me.tmpJet.back_gear_l = actualCFG.back_gears_l_id
            Me.tmpJet.back_gear_r = actualCFG.back_gears_r_id
            Me.tmpJet.front_gear_l = actualCFG.front_gears_l_id
            Me.tmpJet.front_gear_r = actualCFG.front_gears_r_id

            Me.tmpJet.flaps_r = actualCFG.right_flap_id
            Me.tmpJet.flaps_l = actualCFG.left_flap_id

            Me.tmpJet.flap_idle_angle = actualCFG.idleFlapsAngle
            Me.tmpJet.gears_closed_angle = actualCFG.gears_closed_angle
        Else
            ' This branch only runs when the list is empty, so the message is shown and the spawn
            ' stops with False.
            If Me.TCustomJetCFGList.Count = 0 Then
                Me.msg("No enemy model was specified in the main INI file", 10000)
                Return False
            End If

            actualCFG = Me.TCustomJetCFGList(0)
            Me.tmpJet.jet = World.CreateVehicle(actualCFG.jetModel, (Player.Character.Position + (Vector3.WorldUp * CSng(200 - Me.groundDist))))

            Me.tmpJet.back_gear_l = -1
            Me.tmpJet.back_gear_r = -1
            Me.tmpJet.front_gear_l = -1
            Me.tmpJet.front_gear_r = -1

            Me.tmpJet.flaps_r = -1
            Me.tmpJet.flaps_l = -1

            Me.tmpJet.flap_idle_angle = -1
            Me.tmpJet.gears_closed_angle = -100
        End If

        If Exists(Me.tmpJet.jet) Then
            Me.tmpJet.jet.Visible = False
            ' The pilot model comes from the player's current jet settings, with m_m_fbi used when
            ' that setting is empty.
            If myActualJet.sEnemy_model <> "" Then
                Me.tmpJet.p = World.CreatePed(myActualJet.enemy_model, (Player.Character.Position + (Vector3.WorldUp * 20)))
            Else
                Me.tmpJet.p = World.CreatePed("m_m_fbi", (Player.Character.Position + (Vector3.WorldUp * 20)))
            End If

            If Exists(Me.tmpJet.p) Then
                Me.tmpJet.p.CancelAmbientSpeech()
                Me.tmpJet.p.Task.ClearAll()
                Me.tmpJet.p.Task.WarpIntoVehicle(Me.tmpJet.jet, VehicleSeat.Driver)

                ' Two rockets hang under the wings at x = -2.5 and x = 2.5, y = -3 and z = -0.3,
                ' kept hidden and attached to the jet.
                Me.tmpRocket = New MR
                Me.tmpRocket.rocket = World.CreateObject("cj_rpg_rocket", (Player.Character.Position.Around(5) + (Vector3.WorldUp * 100)))
                Me.tmpRocket.Hide(Me.tmpRocket.rocket)
                Me.tmpRocket.xAttach = -2.5
                Me.tmpRocket.yAttach = -3
                Me.tmpRocket.zAttach = -0.3
                Me.tmpRocket.attach(Me.tmpJet.jet)
                Me.tmpJet.rockets.Add(Me.tmpRocket)

                Me.tmpRocket = New MR
                Me.tmpRocket.rocket = World.CreateObject("cj_rpg_rocket", (Player.Character.Position.Around(5) + (Vector3.WorldUp * 100)))
                Me.tmpRocket.Hide(Me.tmpRocket.rocket)
                Me.tmpRocket.xAttach = 2.5
                Me.tmpRocket.yAttach = -3
                Me.tmpRocket.zAttach = -0.3
                Me.tmpRocket.attach(Me.tmpJet.jet)
                Me.tmpJet.rockets.Add(Me.tmpRocket)
                resetEnemyFlare(Me.tmpJet)

                ' Only enabled engines are copied. Each one keeps its offset and gets a goldenrod
                ' light of intensity 300.
                For Each eng As engine In actualCFG.engineList
                    If eng.enabled Then
                        Me.tmpEngine = New engine
                        Me.tmpEngine.offPosition.X = eng.offPosition.X
                        Me.tmpEngine.offPosition.Y = eng.offPosition.Y
                        Me.tmpEngine.offPosition.Z = eng.offPosition.Z
                        Me.tmpEngine.engLight.Intensity = 300
                        Me.tmpEngine.engLight.Enabled = True
                        Me.tmpEngine.engLight.Color = System.Drawing.Color.Goldenrod
                        Me.tmpJet.engines.Add(Me.tmpEngine)
                    End If
                Next

                ' Places the jet at a random point within 300 of a spot 50 above the player, gives
                ' it speed 50, and only then shows it.
                Me.tmpJet.jet.Position = (Player.Character.Position + (Vector3.WorldUp * 50)).Around(300)
                Me.tmpJet.jet.Speed = 50
                Me.tmpJet.jet.Visible = True

                Me.tmpJet.jet.Metadata.isAnJet = True
                Me.tmpJet.p.Metadata.IsJetPilot = True

                Me.jetList.Add(Me.tmpJet)
                ' A livery is applied only when the config defines skins.
                If actualCFG.skin_count > 0 Then

                    Native.Function.Call("SET_CAR_LIVERY", Me.tmpJet.jet, actualCFG.skin)
                End If
                Me.tmpJet.start()
                Return True
            End If
        End If

        ' Reached when the vehicle or its pilot could not be created. Deleting the jet avoids
        ' leaving an empty aircraft in the world.
        If Exists(Me.tmpJet.jet) Then Me.tmpJet.jet.Delete()
        Return False

    End Function

End Class
