' Gives armed peds near the player a second gun in the left hand, ticks those guns, and turns them
' into pickups when their holder dies or disappears. general_tick calls guysWithGunsTick on every
' tick. Each call first ticks the enemy entries in SecondGunList and handles one pickup from
' droppedGuns. Then, once every 1000 units of the search timer, it drops dead peds from
' guysWithDualGuns, rebuilds allPeds and arms new peds in combat. Dropped guns are reused through
' findIdleGun before new objects are spawned, so the same object can pass from ped to floor to
' another ped.
Imports GTA
Imports GTA.Native


Partial Public Class DualGuns

    ''' <summary>
    ''' Gun objects detached from lost or dead peds, waiting for the player to pick them up or for
    ''' findIdleGun to hand them to a new enemy; each keeps its weapon type so a pickup knows which
    ''' ammo to add.
    ''' </summary>
    Dim droppedGuns As New List(Of TDroppedGun)
    ''' <summary>
    ''' Scratch reference reused for each new dropped entry; every Add gets a freshly created
    ''' object, so list entries are not shared.
    ''' </summary>
    Dim tmpDroppedGun As TDroppedGun

    ' Methods

    Private Sub guysWithGunsTick()

        ' Set to the player entry that matches the ped's weapon; its offsets and effects are
        ' copied into the enemy's own entry.
        Dim gunTemplate As TSecondGun

        Try
            For Each s In SecondGunList
                ' Enemy entries are created with enabled False, so this skips player entries whose
                ' menu toggle is on; a disabled player entry still passes but is rejected next
                ' unless its ped exists and is not the player.
                If Not s.enabled Then

                    ' tick returns False once its ped is gone or dead; the gun is then kept in the
                    ' world as a pickup instead of being deleted.
                    If (Exists(s.p) AndAlso s.p <> Player.Character) AndAlso Not s.tick() Then
                        If Exists(s.gun) Then
                            s.gun.Detach()

                            tmpDroppedGun = New TDroppedGun
                            tmpDroppedGun.g = s.gun
                            tmpDroppedGun.tWeapon = s.tWeapon

                            droppedGuns.Add(tmpDroppedGun)

                        End If
                        ' Only one entry is removed per tick, and Exit For leaves right after the
                        ' removal so the enumerator is not advanced over a changed list.
                        SecondGunList.Remove(s)
                        Exit For
                    End If


                End If
            Next
            For Each obj In droppedGuns
                If Exists(obj.g) Then
                    ' Pickup radius is 1.2 units from the player; at most one gun is picked up per
                    ' tick, for the same reason as above.
                    If Player.Character.Position.DistanceTo(obj.g.Position) <= 1.2 Then
                        obj.g.Visible = False
                        ' The current weapon is saved and reselected after the ammo change, so a
                        ' pickup does not switch what the player holds.
                        Dim playerWeapon As Weapon = Player.Character.Weapons.Current
                        Player.Character.Weapons.FromType(obj.tWeapon).Ammo += 20
                        Player.Character.Weapons.Select(playerWeapon)
                        Native.Function.Call("play_sound_frontend", -1, "FRONTEND_GAME_PICKUP_WEAPON")
                        ' Taken out of the list and deleted, so it can no longer be picked up or
                        ' reused by findIdleGun.
                        droppedGuns.Remove(obj)
                        obj.g.Delete()
                        Exit For
                    End If
                End If
            Next
        Catch
        End Try

        ' The ped scan runs when this timer runs out and restarts it at 1000; it drops by
        ' IntervalFix each tick, e.g. by 5 at 50 FPS, so a scan every 200 ticks.
        If timeSearchForGuysWithGuns <= 0 Then
            timeSearchForGuysWithGuns = 1000

            Try

                ' Walking backwards lets RemoveAt(i) drop a ped without shifting the indices still
                ' to visit.
                For i As Short = guysWithDualGuns.Count - 1 To 0 Step -1
                    ' A ped that vanished or died loses its entry and its gun goes to droppedGuns
                    ' as in the first loop, so the gun is dropped whichever pass notices first.
                    If Not Exists(guysWithDualGuns(i)) OrElse guysWithDualGuns(i).Health <= 0 Then
                        For Each obj In SecondGunList
                            If obj.p = guysWithDualGuns(i) Then
                                If Exists(obj.gun) Then
                                    obj.gun.Detach()
                                    tmpDroppedGun = New TDroppedGun
                                    tmpDroppedGun.g = obj.gun
                                    tmpDroppedGun.tWeapon = obj.tWeapon

                                    droppedGuns.Add(tmpDroppedGun)

                                End If
                                SecondGunList.Remove(obj)
                                Exit For
                            End If
                        Next
                        ' Once removed, the Contains test below no longer excludes this ped if it
                        ' shows up alive again.
                        guysWithDualGuns.RemoveAt(i)
                    End If
                Next

            Catch
            End Try

            Dim tmpGun As GTA.Object = Nothing

            ' Rebuilt on every scan with living peds within 50 units other than the player;
            ' general_tick reads it for the freeze trigger and removes peds from it between scans.
            allPeds.Clear()
            For Each p As Ped In World.GetPeds(Player.Character.Position, 50)


                If Exists(p) AndAlso p.Health > 0 AndAlso p <> Player.Character Then

                    allPeds.Add(p)


                    ' A ped gets a second gun only once, only while armed and in combat, and only
                    ' if the player entry for its current weapon is enabled in the guns menu.
                    ' Shotgun_Baretta goes with the shotgun entry and Shotgun_Basic with the
                    ' baretta entry, matching the weapon types createGunsCFG gives those entries.
                    If Not guysWithDualGuns.Contains(p) AndAlso p.Weapons.Current <> Weapon.Unarmed AndAlso p.isInCombat AndAlso _
                               ((p.Weapons.Current = Weapon.Handgun_Glock AndAlso glock.enabled) OrElse _
                               (p.Weapons.Current = Weapon.Handgun_DesertEagle AndAlso deagle.enabled) OrElse _
                               (p.Weapons.Current = Weapon.SMG_Uzi AndAlso uzi.enabled) OrElse _
                               (p.Weapons.Current = Weapon.SMG_MP5 AndAlso mp5.enabled) OrElse _
                               (p.Weapons.Current = Weapon.Shotgun_Baretta AndAlso shotgun.enabled) OrElse _
                               (p.Weapons.Current = Weapon.Shotgun_Basic AndAlso baretta.enabled) OrElse _
                               (p.Weapons.Current = Weapon.Rifle_AK47 AndAlso ak47.enabled) OrElse _
                               (p.Weapons.Current = Weapon.Rifle_M4 AndAlso m4.enabled)) Then

                        Try
                            If p.Weapons.Current = Weapon.Handgun_Glock Then
                                ' Reuses a dropped gun of the same model before spawning one.
                                ' findIdleGun takes that object out of droppedGuns.
                                tmpGun = Me.findIdleGun(glock.mModel.Hash)
                                If Not Exists(tmpGun) Then
                                    ' With no free dropped gun of this model, a new object is made
                                    ' 50 units above a random point within 5 units of the player
                                    ' and is attached right below.
                                    tmpGun = GTA.World.CreateObject(glock.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If

                                gunTemplate = glock
                            ElseIf p.Weapons.Current = Weapon.Handgun_DesertEagle Then
                                tmpGun = Me.findIdleGun(deagle.mModel.Hash)
                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(deagle.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = deagle
                            ElseIf p.Weapons.Current = Weapon.SMG_Uzi Then
                                tmpGun = Me.findIdleGun(uzi.mModel.Hash)

                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(uzi.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = uzi
                            ElseIf p.Weapons.Current = Weapon.SMG_MP5 Then
                                tmpGun = Me.findIdleGun(mp5.mModel.Hash)
                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(mp5.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = mp5
                            ElseIf p.Weapons.Current = Weapon.Shotgun_Basic Then
                                tmpGun = Me.findIdleGun(baretta.mModel.Hash)

                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(baretta.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = baretta
                            ElseIf p.Weapons.Current = Weapon.Shotgun_Baretta Then
                                tmpGun = Me.findIdleGun(shotgun.mModel.Hash)

                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(shotgun.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = shotgun
                            ElseIf p.Weapons.Current = Weapon.Rifle_AK47 Then
                                tmpGun = Me.findIdleGun(ak47.mModel.Hash)

                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(ak47.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = ak47
                            ElseIf p.Weapons.Current = Weapon.Rifle_M4 Then
                                tmpGun = Me.findIdleGun(m4.mModel.Hash)

                                If Not Exists(tmpGun) Then
                                    tmpGun = GTA.World.CreateObject(m4.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50) 'god please forgive me
                                End If
                                gunTemplate = m4

                            Else
                                ' A weapon matching none of the branches skips this ped without
                                ' touching the lists.
                                Continue For
                            End If

                            ' If creation failed the ped stays out of guysWithDualGuns, so a later
                            ' scan tries again.
                            If Exists(tmpGun) Then
                                ' Rotations are stored in degrees and converted to radians for the
                                ' attach.
                                tmpGun.AttachToPed(p, Bone.Left_Hand, New Vector3(gunTemplate.attachOffset_X, gunTemplate.attachOffset_Y, gunTemplate.attachOffset_Z), New Vector3(Helper.DegreeToRadian(gunTemplate.rotationOffset_X), Helper.DegreeToRadian(gunTemplate.rotationOffset_Y), Helper.DegreeToRadian(gunTemplate.rotationOffset_Z)))
                                guysWithDualGuns.Add(p)

                                ' Each enemy gets its own entry copied from the template, because
                                ' p and gun differ per ped.
                                tmpSecondGun = New TSecondGun
                                tmpSecondGun.attachOffset_X = gunTemplate.attachOffset_X
                                tmpSecondGun.attachOffset_Y = gunTemplate.attachOffset_Y
                                tmpSecondGun.attachOffset_Z = gunTemplate.attachOffset_Z
                                tmpSecondGun.rotationOffset_X = gunTemplate.rotationOffset_X
                                tmpSecondGun.rotationOffset_Y = gunTemplate.rotationOffset_Y
                                tmpSecondGun.rotationOffset_Z = gunTemplate.rotationOffset_Z
                                ' enabled False is what marks this as an enemy entry for the first
                                ' loop; bPlayerGun keeps its default False, so the player's gun
                                ' selection in general_tick skips it. shootPower is not copied and
                                ' keeps the class default.
                                tmpSecondGun.enabled = False
                                tmpSecondGun.gun = tmpGun
                                tmpSecondGun.mModel = gunTemplate.mModel
                                tmpSecondGun.sModel = gunTemplate.sModel
                                tmpSecondGun.p = p
                                tmpSecondGun.PTFX_Muzzle = gunTemplate.PTFX_Muzzle
                                tmpSecondGun.PTFX_Shot = gunTemplate.PTFX_Shot
                                tmpSecondGun.shot_sound = gunTemplate.shot_sound
                                tmpSecondGun.tWeapon = gunTemplate.tWeapon

                                SecondGunList.Add(tmpSecondGun)
                            End If
                        Catch
                        End Try
                    End If
                End If
            Next


        Else
            Me.timeSearchForGuysWithGuns -= IntervalFix()
        End If

    End Sub

    ''' <summary>
    ''' Takes the first dropped gun with a matching model hash out of droppedGuns and makes it
    ''' visible, or returns Nothing if there is none.
    ''' </summary>
    Private Function findIdleGun(ByVal gunModelHash As Integer) As GTA.Object
        For Each obj In droppedGuns
            ' Matching is by model hash; objects that no longer exist are passed over and stay in
            ' the list.
            If Exists(obj.g) AndAlso obj.g.Model.Hash = gunModelHash Then
                obj.g.Visible = True
                ' Returning right after Remove ends the loop before the enumerator moves on.
                droppedGuns.Remove(obj)
                Return obj.g
            End If
        Next
        Return Nothing
    End Function

End Class
