Public Class StartUpTests
    <Fact>
    Public Sub StartUpWritesDefaultsRequestsAnimsMakesGunsAndRegisters()
        Dim game As New Play()

        For Each setting In {"bUseCustomResolution=0", "custom_height=1080", "custom_width=1920", "scriptActive=1", "useHSSlowMo=1", "hkSlowMo="}
            Assert.Contains(setting, game.Settings())
        Next
        Assert.Matches("\[w_glock\]\nattachOffset_X=0\n(.+\n){5}enabled=0", game.Settings())
        Assert.Contains("anims requested: gun@baretta", game.Started)
        Assert.Contains("console: DualGuns script v1.0 by Teo Varnell", game.Started)
        Assert.Contains("text ""Dual wielding mod""", game.Run("key Insert", "wait 10", "frame"))
    End Sub
End Class
