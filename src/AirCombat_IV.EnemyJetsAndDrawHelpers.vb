' Handles enemy jets each tick and provides the world-space and screen-space drawing helpers for
' the HUD. EnemyJetTick walks jetList, follows each jet's health, starts damage effects, destroys
' dead jets and counts down a removal timer before passing the entry to removeJet. drawTargetedHUD
' places red checkpoint markers around a target, using camObjectAux, which it repositions on every
' call. The drawSpriteAux, drawLineAux and drawTextAux wrappers take coordinates in a reference
' layout and multiply them by the shared width_Coef and height_Coef.
Imports Microsoft.Xna.Framework
Imports System.Collections.Generic
Imports System.Resources
Imports System.Windows.Forms

Partial Public Class AirCombat_IV
    Inherits GTA.Script

    Private Sub drawTargetedHUD(target As GTA.Vehicle)
        ' Places the helper object 20 units behind the camera with the camera's rotation, so its
        ' offset positions give the camera's own up and side axes in world space.
        camObjectAux.Position = GTA.Game.CurrentCamera.Position - GTA.Game.CurrentCamera.Direction * 20
        camObjectAux.Rotation = GTA.Game.CurrentCamera.Rotation

        ' Marker size grows with distance so the markers stay readable; at 250 units coef is 2.
        Dim coef As Double = target.Position.DistanceTo(GTA.Game.CurrentCamera.Position) / 125
        Dim myVector3 As GTA.Vector3 = target.Position

        ' Position minus an offset point is the negated camera-relative offset, and each step adds
        ' to the running point. The markers land 3 and 6 units to each side of the target along
        ' the camera's vertical axis, then along its horizontal axis, with none at the centre.
        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeTop * 3)
        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeTop * 3)

        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeBottom * 9)
        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeBottom * 3)
        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        ' The 6-unit step cancels the last vertical offset and brings the point back to the
        ' target's level before the horizontal markers start.
        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeTop * 6)
        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeRight * 3)

        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeRight * 3)

        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeLeft * 9)

        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)

        myVector3 += camObjectAux.Position - camObjectAux.GetOffsetPosition(GTA.Vector3.RelativeLeft * 3)

        GTA.Native.Function.Call("DRAW_CHECKPOINT", myVector3.X, myVector3.Y, myVector3.Z, 1.0 * coef, 255, 0, 0)
    End Sub

    Private Sub EnemyJetTick()
        Dim newPos As GTA.Vector3
        Dim coef As Double
        Dim j As Short

        '*********************Tratamiento de aviones enemigos*********************
        For i As Short = jetList.Count - 1 To 0 Step -1 'Ahora me cargo los restantes
            ' j counts the doors broken below, so it must restart at 0 for each jet.
            j = 0
            If jetList(i).isMP = True Then
                If Exists(jetList(i).jet) Then
                    ' A timeRemove of -1000 marks a jet not yet scheduled for removal. Because
                    ' this branch sets a countdown, the destruction runs only once per jet.
                    If jetList(i).jet.Health <= 0 AndAlso jetList(i).timeRemove = -1000 Then
                        If Exists(TJetLocked) Then
                            If TJetLocked.Equals(jetList(i)) Then
                                TJetLocked = Nothing
                            End If
                        End If

                        If jetEnemyAttacking = jetList(i).jet Then jetEnemyAttacking = Nothing

                        ' Doors 0 to 5 are broken and the jet explodes only within 500 units of
                        ' the player's jet. A jet farther away just has its three effects stopped.
                        If jetList(i).jet.Position.DistanceTo(myJet.Position) < 500 Then
                            Do
                                GTA.Native.Function.Call("break_car_door", jetList(i).jet, CInt(j), False)
                                j += 1
                            Loop While j <= 5
                            explodeEnemyJet(jetList(i), Nothing)
                        Else
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXSmoke)
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXFire)
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXExp)
                        End If

                        ' This countdown is decremented by Interval below, and the entry is
                        ' removed once it reaches 0 or less.
                        jetList(i).timeRemove = 3000
                    ElseIf jetList(i).timeRemove <> -1000 Then
                        If jetList(i).timeRemove <= 0 Then
                            removeJet(i)
                            Exit For
                        Else
                            jetList(i).timeRemove -= Interval
                        End If
                    End If
                End If

            Else

                ' A jet that already has a removal countdown skips the health and marker handling
                ' and only ticks down.
                If jetList(i).timeRemove <> -1000 Then
                    If jetList(i).timeRemove <= 0 Then
                        removeJet(i)
                        Exit For
                    Else
                        jetList(i).timeRemove -= Interval

                        ' A nonzero resetRot means a pending restore of rotation, heading and
                        ' speed. After timeResetRot runs out, these values are applied once along
                        ' with a push, and then cleared.
                        If jetList(i).resetRot <> GTA.Vector3.Zero Then
                            If jetList(i).timeResetRot <= 0 Then
                                jetList(i).jet.Rotation = jetList(i).resetRot
                                jetList(i).jet.Heading = jetList(i).resetHeading
                                jetList(i).jet.Speed = jetList(i).resetSpeed
                                jetList(i).jet.ApplyForce(GTA.Vector3.WorldDown * 10, GTA.Vector3.WorldEast * 300 + GTA.Vector3.WorldNorth * 300)
                                jetList(i).resetRot = GTA.Vector3.Zero
                                jetList(i).timeResetRot = 0
                            Else
                                jetList(i).timeResetRot -= Interval
                            End If
                        End If
                    End If

                Else

                    ' Health is read as a fraction of 1000. For example, 350 gives 0.35, which
                    ' starts only the smoke, while 150 gives 0.15, which starts both smoke and
                    ' fire.
                    coef = jetList(i).jet.Health / 1000
                    ' asegurarnos de que el coeficiente no es negativo
                    If coef <= 0 Then
                        ' coef is clamped to 0 but not read again, because this branch only
                        ' destroys the jet.
                        coef = 0
                        If Exists(TJetLocked) Then
                            If TJetLocked.Equals(jetList(i)) Then
                                TJetLocked = Nothing
                            End If
                        End If

                        If jetEnemyAttacking = jetList(i).jet Then jetEnemyAttacking = Nothing

                        newPos = jetList(i).jet.Position

                        If newPos.DistanceTo(myJet.Position) < 500 Then
                            Do
                                GTA.Native.Function.Call("break_car_door", jetList(i).jet, CInt(j), False)
                                j += 1
                            Loop While j <= 5

                            explodeEnemyJet(jetList(i), Nothing)

                        Else
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXSmoke)
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXFire)
                            GTA.Native.Function.Call("stop_ptfx", jetList(i).PTFXExp)
                        End If

                        ' Non-MP jets wait 4000 before removal, compared with 3000 for MP jets.
                        jetList(i).timeRemove = 4000

                    Else
                        ' A handle of 0 means the effect has not started yet, so each effect is
                        ' started at most once per jet.
                        If coef <= 0.5 AndAlso jetList(i).PTFXSmoke = 0 Then
                            jetList(i).PTFXSmoke = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "ambient_steam_vent_oblong", jetList(i).jet, 0, 0, 0, 0, 0, 0, 2.0)
                        End If

                        If coef < 0.2 AndAlso jetList(i).PTFXFire = 0 Then
                            jetList(i).PTFXFire = GTA.Native.Function.Call(Of Integer)("START_PTFX_ON_VEH", "ambient_fire_generic", jetList(i).jet, 0, 0, 0, 0, 0, 0, 2.0)
                        End If
                    End If

                    ' This runs even on the tick the jet is destroyed. Markers are drawn only past
                    ' drawEnemyRectDist, and their size is the distance to the player character
                    ' divided by 60, so a jet 600 units away gets a size of 10.
                    If jetList(i).jet.isOnScreen Then

                        newPos = jetList(i).jet.Position
                        If newPos.DistanceTo(myJet.Position) > drawEnemyRectDist Then
                            ' Hunter jets are marked red and all other jets yellow.
                            If jetList(i).is_hunter Then
                                GTA.Native.Function.Call("DRAW_CHECKPOINT", jetList(i).jet.Position.X, jetList(i).jet.Position.Y, jetList(i).jet.Position.Z, jetList(i).jet.Position.DistanceTo(Player.Character.Position) / 60, 255, 0, 0)
                            Else
                                GTA.Native.Function.Call("DRAW_CHECKPOINT", jetList(i).jet.Position.X, jetList(i).jet.Position.Y, jetList(i).jet.Position.Z, jetList(i).jet.Position.DistanceTo(Player.Character.Position) / 60, 255, 255, 0)
                            End If
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Returns the player's jet speed with a floor of 40, so a speed of 25 gives 40. No return type
    ''' is declared, so the value comes back as Object.
    ''' </summary>
    Private Function myJetSpeedAux()
        If myJet.Speed > 40.0F Then
            Return myJet.Speed
        Else
            Return 40
        End If
    End Function

    Private Sub drawSpriteAux(ByVal e As GTA.GraphicsEventArgs, ByVal tex As GTA.Texture, ByVal x As Double, ByVal y As Double, ByVal w As Double, ByVal h As Double, ByVal rot As Double, ByVal col As System.Drawing.Color, Optional square As Boolean = False)
        ' The square option scales the height by width_Coef too, so the sprite keeps its
        ' proportions on any screen shape. Without it, height follows height_Coef.
        If square Then
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * width_Coef, rot, col)
        Else
            e.Graphics.DrawSprite(tex, x * width_Coef, y * height_Coef, w * width_Coef, h * height_Coef, rot, col)
        End If

    End Sub

    Private Sub drawLineAux(ByVal e As GTA.GraphicsEventArgs, ByVal xIni As Double, ByVal yIni As Double, ByVal xFin As Double, ByVal yFin As Double, ByVal w As Double, ByVal col As System.Drawing.Color)
        ' Line thickness follows width_Coef only.
        e.Graphics.DrawLine(xIni * width_Coef, yIni * height_Coef, xFin * width_Coef, yFin * height_Coef, w * width_Coef, col)
    End Sub

    Private Sub drawTextAux(ByVal e As GTA.GraphicsEventArgs, ByVal text As String, ByVal x As Double, ByVal y As Double, ByVal col As System.Drawing.Color)
        ' Only the position is scaled, and the text size is left as drawn.
        e.Graphics.DrawText(text, x * width_Coef, y * height_Coef, col)
    End Sub
End Class
