''' <summary>
''' Covers headshot slow motion and the slow-motion key, read through GTA.Game.TimeScale and the
''' hero's AnimationSpeed. Headshot arms the hero, spawns an armed ped, waits 600 ms, sets health to
''' 50, aims and lands a headshot.
''' </summary>
Public Class SlowMotionTests
    Private Shared Function Headshot(game As Play) As Play
        game.Run("weapon Handgun_Glock", "ped SMG_Uzi", "wait 600", "health 50", "aim on", "headshot", "wait 20")
        Return game
    End Function

    <Fact>
    Public Sub HeadshotFreezesTheWorldSpeedsThePlayerHealsThenRampsBack()
        Dim game = Headshot(New Play())
        ' Right after the headshot the world is frozen, the hero moves at 3.5 times speed, and
        ' health rises by 10, from 50 to 60.
        Assert.Equal(0.0F, GTA.Game.TimeScale)
        Assert.Equal(3.5F, game.Hero.AnimationSpeed)
        Assert.Equal(60, game.Hero.Health)

        ' 550 ms later the hero is back to normal speed while the time scale is still ramping, and
        ' 300 ms more brings it to 1.
        game.Run("wait 550")
        Assert.Equal(1.0F, game.Hero.AnimationSpeed)
        Assert.InRange(GTA.Game.TimeScale, 0.01, 0.99)
        game.Run("wait 300")
        Assert.Equal(1.0F, GTA.Game.TimeScale)
    End Sub

    <Fact>
    Public Sub LettingGoOfAimEndsItAtOnce()
        Dim game = Headshot(New Play())

        game.Run("aim off", "wait 10")

        Assert.Equal(1.0F, GTA.Game.TimeScale)
        Assert.Equal(1.0F, game.Hero.AnimationSpeed)
    End Sub

    <Theory>
    <InlineData("unarmed")>
    <InlineData("far")>
    <InlineData("off screen")>
    <InlineData("turned off")>
    Public Sub NoSlowMotionUnlessArmedNearOnScreenAndTurnedOn(why As String)
        Dim game As New Play(If(why = "turned off", "[general]|useHSSlowMo=0", Nothing))
        game.Run("ped SMG_Uzi", If(why = "unarmed", "wait 10", "weapon Handgun_Glock"), "wait 600", "aim on")
        ' 36 units away and off screen are the conditions the test expects to rule slow motion
        ' out.
        If why = "far" Then game.Peds()(0).Position = New Vector3(36, 0, 0)
        If why = "off screen" Then game.Peds()(0).isOnScreen = False

        game.Run("headshot", "wait 20")

        Assert.Equal(1.0F, GTA.Game.TimeScale)
        Assert.Equal(1.0F, game.Hero.AnimationSpeed)
    End Sub

    <Fact>
    Public Sub TabDipsTheTimeScaleOnlyWithAFullBudget()
        Dim game As New Play()
        game.Run("key Tab", "wait 10")
        Assert.Equal(0.0F, GTA.Game.TimeScale)
        game.Run("wait 500")
        Assert.InRange(GTA.Game.TimeScale, 0.4, 0.6)
        game.Run("wait 500")
        Assert.Equal(1.0F, GTA.Game.TimeScale)

        ' A second press right after the first dip does nothing. After a further 3400 ms wait the
        ' budget has refilled and Tab dips again.
        game.Run("key Tab", "wait 10")
        Assert.Equal(1.0F, GTA.Game.TimeScale)

        game.Run("wait 3400", "key Tab", "wait 10")
        Assert.Equal(0.0F, GTA.Game.TimeScale)
    End Sub

    <Fact>
    Public Sub TheSlowMotionKeyComesFromTheSettings()
        ' hkSlowMo in the general section replaces Tab, so Tab does nothing and F5 dips the time
        ' scale.
        Dim game As New Play("[general]|hkSlowMo=F5")
        game.Run("key Tab", "wait 10")
        Assert.Equal(1.0F, GTA.Game.TimeScale)

        game.Run("key F5", "wait 10")
        Assert.Equal(0.0F, GTA.Game.TimeScale)
    End Sub
End Class

Public Class ConsoleTests
    <Fact>
    Public Sub GunNamesAddAmmoAndGunsListsThem()
        Dim game As New Play()

        ' Gun names and numbers typed at the console each add 100 ammo, and guns prints the list
        ' from the Handguns header down to sweeper.
        Dim printed = game.Run("console glock", "console PumpShot", "console 44", "console guns")

        Assert.Equal(100, game.Hero.Weapons.Glock.Ammo)
        Assert.Equal(100, game.Hero.Weapons.BarettaShotgun.Ammo)
        Assert.Equal(100, game.Hero.Weapons(Weapon.Episodic_9).Ammo)
        Assert.StartsWith("console: Handguns" & Environment.NewLine & "console:  glock", printed)
        Assert.EndsWith("console:  sweeper" & Environment.NewLine, printed)
    End Sub
End Class
