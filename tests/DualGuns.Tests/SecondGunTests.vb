''' <summary>
''' Checks the left-hand twin gun for the player and for armed peds, and the pickups a dead ped
''' leaves. Twins are found through Play.LeftHand, which returns the object attached to a ped's
''' Left_Hand bone. Each test enables its guns through the ini text it passes to Play.
''' </summary>
Public Class PlayerGunTests
    Private Const GlockAndEagleOn = "[w_glock]|enabled=1|[w_eagle]|enabled=1"

    <Fact>
    Public Sub DrawnEnabledGunGetsItsTwinAndHolsteringHidesIt()
        Dim game As New Play(GlockAndEagleOn)
        ' The one-second wait gives the script time to attach the twin after the draw.
        game.Run("weapon Handgun_Glock", "wait 1000")
        Dim twin = game.LeftHand(game.Hero)
        Assert.Equal(New Model("w_glock"), twin.Model)
        Assert.True(twin.Visible)

        game.Run("holster", "wait 1000")
        Assert.Null(game.LeftHand(game.Hero))
        Assert.False(twin.Visible)
    End Sub

    <Fact>
    Public Sub SwitchingGunsChangesTheTwinAndADisabledGunGetsNone()
        Dim game As New Play(GlockAndEagleOn)
        game.Run("weapon Handgun_Glock", "wait 1000")
        Dim glockTwin = game.LeftHand(game.Hero)

        game.Run("weapon Handgun_DesertEagle", "wait 1000")
        Assert.Equal(New Model("w_eagle"), game.LeftHand(game.Hero).Model)
        Assert.False(glockTwin.Visible)

        game.Run("holster", "wait 1000", "weapon SMG_Uzi", "wait 1000")
        Assert.Null(game.LeftHand(game.Hero))
    End Sub

    ''' <summary>
    ''' Each row gives the ammo before one shot, the ammo expected after it, and whether the twin's
    ''' muzzle, trace and bullet output appears. 100 drops to 98 and 2 drops to 0 with the twin
    ''' firing, while 1 stays at 1 with no twin shot.
    ''' </summary>
    <Theory>
    <InlineData(100, 98, True)>
    <InlineData(2, 2, True)>
    <InlineData(1, 1, False)>
    Public Sub TheTwinFiresWhileThePlayerShoots(ammo As Integer, left As Integer, fires As Boolean)
        Dim game As New Play(GlockAndEagleOn)
        game.Run("weapon Handgun_Glock", "wait 1000")
        game.Hero.Weapons.Current.Ammo = ammo

        Dim shot = game.Run("shoot", "wait 10")

        Assert.Equal(left, game.Hero.Weapons.Current.Ammo)
        Assert.Equal(fires, shot.Contains("effect: muz_pistol_small on w_glock"))
        Assert.Equal(fires, shot.Contains("effect: wpn_bullet_trace"))
        Assert.Equal(fires, shot.Contains("bullet: (0, 0.5, 0.05) to"))
    End Sub
End Class

Public Class EnemyGunTests
    Private Const GlockOn = "[w_glock]|enabled=1"

    <Fact>
    Public Sub ArmedPedInCombatGetsATwinThatShowsEffects()
        Dim game As New Play(GlockOn)
        game.Run("ped Handgun_Glock", "wait 10")
        Assert.Equal(New Model("w_glock"), game.LeftHand(game.Peds()(0)).Model)

        ' Unlike the player's twin, an enemy twin is expected to show its effects without printing
        ' a bullet.
        Dim shot = game.Run("shoot", "wait 10")
        Assert.Contains("effect: muz_pistol_small on w_glock", shot)
        Assert.DoesNotContain("bullet:", shot)
    End Sub

    <Fact>
    Public Sub PedsWithADisabledGunOutOfCombatOrFarAwayGetNone()
        Dim game As New Play(GlockOn)
        ' Only glock is enabled, so the Uzi ped is skipped. The second ped is taken out of combat,
        ' and the third is moved to 51 on X, which the test treats as beyond the 50-unit radius
        ' passed to World.GetPeds.
        game.Run("ped SMG_Uzi", "ped Handgun_Glock", "ped Handgun_Glock")
        game.Peds()(1).isInCombat = False
        game.Peds()(2).Position = New Vector3(51, 0, 0)

        game.Run("wait 10")

        Assert.All(game.Peds(), Sub(p) Assert.Null(game.LeftHand(p)))
    End Sub

    <Fact>
    Public Sub DeadPedDropsTheTwinAndWalkingOverItGivesAmmo()
        Dim game As New Play(GlockOn)
        ' The hero switches to an M4 so the test can show that the pickup reselects the held
        ' weapon instead of the glock.
        game.Run("ped Handgun_Glock", "wait 10", "weapon Rifle_M4", "wait 600")
        Dim twin = game.LeftHand(game.Peds()(0))

        game.Run("kill", "wait 10")
        Assert.True(twin.AttachedTo Is Nothing AndAlso twin.Visible)

        ' Standing 1.1 units away on X is inside the 1.2-unit pickup radius, so the pickup adds 20
        ' glock ammo and deletes the object.
        Dim pickup = game.Run(String.Format(Globalization.CultureInfo.InvariantCulture, "goto {0} {1} {2}", twin.Position.X + 1.1, twin.Position.Y, twin.Position.Z), "wait 10")
        Assert.Contains("sound: FRONTEND_GAME_PICKUP_WEAPON", pickup)
        Assert.Equal(20, game.Hero.Weapons.Glock.Ammo)
        Assert.Equal(Weapon.Rifle_M4, game.Hero.Weapons.Current.Type)
        Assert.False(twin.Visible)
        Assert.DoesNotContain(twin, Engine.Entities)
    End Sub

    <Fact>
    Public Sub APickupIsOnlyWithinReach()
        Dim game As New Play(GlockOn)
        game.Run("ped Handgun_Glock", "wait 10", "kill", "wait 10")
        Dim twin = Engine.Entities.OfType(Of GTA.Object)().Single(Function(o) o.Visible AndAlso o.AttachedTo Is Nothing AndAlso o.Model = New Model("w_glock"))

        ' At 1.3 units the hero is just outside the 1.2 radius, so no pickup sound plays.
        game.Hero.Position = twin.Position + New Vector3(1.3, 0, 0)
        Assert.DoesNotContain("sound:", game.Run("wait 10"))
    End Sub

    <Fact>
    Public Sub ADroppedGunIsReusedFirst()
        Dim game As New Play(GlockOn)
        game.Run("ped Handgun_Glock", "wait 10")
        Dim twin = game.LeftHand(game.Peds()(0))

        ' findIdleGun takes the dropped twin out of droppedGuns before any new object is spawned.
        ' The second ped therefore gets the same object, and standing on it later gives no pickup.
        game.Run("kill", "wait 10", "ped Handgun_Glock", "wait 1000")

        Assert.Same(twin, game.LeftHand(game.Peds()(1)))
        game.Hero.Position = twin.Position
        Assert.DoesNotContain("sound:", game.Run("wait 10"))
        Assert.True(twin.Visible)
    End Sub
End Class
