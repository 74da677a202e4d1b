''' <summary>
''' Checks start-up: the default settings written to the ini, the animation request and console
''' greeting, and the hidden guns for each episode. ObjectsHandler is also exercised directly
''' through its create, hide and release calls.
''' </summary>
Public Class StartUpTests
    <Fact>
    Public Sub StartUpWritesDefaultsRequestsAnimsMakesGunsAndRegisters()
        Dim game As New Play()

        For Each setting In {"bUseCustomResolution=0", "custom_height=1080", "custom_width=1920", "scriptActive=1", "useHSSlowMo=1", "hkSlowMo="}
            Assert.Contains(setting, game.Settings())
        Next
        ' A fresh ini gets the glock section with attachOffset_X=0 first, five more lines, then
        ' enabled=0, so the glock starts disabled.
        Assert.Matches("\[w_glock\]\nattachOffset_X=0\n(.+\n){5}enabled=0", game.Settings())
        Assert.Contains("anims requested: gun@baretta", game.Started)
        Assert.Contains("console: DualGuns script v1.0 by Teo Varnell", game.Started)
        Assert.Contains("text ""Dual wielding mod""", game.Run("key Insert", "wait 10", "frame"))
    End Sub
End Class

Public Class HiddenGunTests
    ''' <summary>
    ''' The expected hidden-gun counts are 8 in the base game and 3 and 6 more in the two episodes,
    ''' all invisible and attached to a cj_dart_1 object.
    ''' </summary>
    <Theory>
    <InlineData(GameEpisode.GTAIV, 8)>
    <InlineData(GameEpisode.TLAD, 11)>
    <InlineData(GameEpisode.TBOGT, 14)>
    Public Sub EpisodeGunsAreSpawnedHiddenOnlyInTheirEpisode(episode As GameEpisode, hidden As Integer)
        Dim game As New Play(episode:=episode)

        Dim guns = Engine.Entities.OfType(Of GTA.Object)().Where(Function(o) o.AttachedTo IsNot Nothing).ToList()
        Assert.Equal(hidden, guns.Count)
        Assert.All(guns, Sub(g) Assert.False(g.Visible))
        Assert.All(guns, Sub(g) Assert.Equal("cj_dart_1", g.AttachedTo.Model.ToString()))
    End Sub

    <Fact>
    Public Sub ObjectsHandlerHidesAndReleasesObjectsVehiclesAndPeds()
        Engine.Reset()
        Dim handler As New ObjectsHandler
        Dim spot As New Vector3(1, 2, 3)
        ' attachMaster, the object that hidden entities are attached to, starts invisible and
        ' without collision.
        Assert.False(handler.attachMaster.Visible OrElse handler.attachMaster.Collision)

        Dim gun = handler.createObject("w_glock", spot)
        handler.hideObject(gun)
        Assert.True(gun.AttachedTo = handler.attachMaster AndAlso Not gun.Visible)
        ' The flags passed to each release call set the end state, as the asserts show. The object
        ' comes back visible, without collision and unfrozen, the vehicle visible without
        ' collision, and the ped still hidden but with collision.
        handler.releaseObject(gun, False, True)
        Assert.True(gun.AttachedTo Is Nothing AndAlso gun.Visible AndAlso Not gun.Collision AndAlso Not gun.FreezePosition)

        Dim car = handler.createVehicle("", spot)
        ' An empty model name gives a vehicle with model hash 0, still placed at the given spot.
        Assert.Equal(0, car.Model.Hash)
        Assert.Equal(spot, car.Position)
        handler.hideVehicle(car)
        Assert.True(car.AttachedTo = handler.attachMaster AndAlso Not car.Visible)
        handler.releaseVehicle(car, False, True)
        Assert.True(car.AttachedTo Is Nothing AndAlso car.Visible AndAlso Not car.Collision)

        Dim guy = handler.createPed("", spot)
        Assert.Equal(spot, guy.Position)
        handler.hidePed(guy)
        Assert.True(guy.AttachedTo = handler.attachMaster AndAlso Not guy.Visible)
        handler.releasePed(guy, True, False)
        Assert.True(guy.AttachedTo Is Nothing AndAlso Not guy.Visible AndAlso guy.Collision)

        Assert.Equal(New Model("banshee"), handler.createVehicle("banshee", spot).Model)
    End Sub
End Class
