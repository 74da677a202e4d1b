''' <summary>
''' Drives the menus through the Play host with key commands, then reads the printed frame and the
''' saved ini. The tests check row toggles, saving across a restart, wrap-around with its control
''' block, closing, and scaled drawing. Each test starts a fresh Play, which deletes old ini files
''' unless keep is set. A Play(keep:=True) is how a test sees what the previous game saved.
''' </summary>
Public Class MenuTests
    Private Shared Function OpenMainMenu(game As Play) As String
        ' Insert followed by Return reaches the main menu, and the waits give the menu a tick to
        ' draw before frame prints it.
        Return game.Run("wait 10", "key Insert", "key Return", "wait 10", "frame")
    End Function

    <Fact>
    Public Sub MainMenuRowsToggleShowAndSave()
        Dim game As New Play()
        Dim frame = OpenMainMenu(game)
        Assert.Contains("text ""Gun setup""", frame)
        Assert.Contains("text ""Script activated: True""", frame)

        ' Down then Return, done twice, toggles the second and third rows, and each toggle is
        ' written to the ini at once as 0.
        frame = game.Run("key Down", "key Return", "key Down", "key Return", "wait 10", "frame")
        Assert.Contains("text ""Script activated: False""", frame)
        Assert.Contains("text ""Headshot slow motion: False""", frame)
        Assert.Contains("scriptActive=0", game.Settings())
        Assert.Contains("useHSSlowMo=0", game.Settings())

        Assert.DoesNotContain("Gun setup", game.Run("key Back", "wait 10", "frame"))

        ' The cursor is expected to stay on the last row toggled, so Return, then Up and Return,
        ' flip both rows back to True before a kept restart reads them.
        game.Run("key Insert", "key Return", "wait 10", "key Return", "key Up", "key Return")
        frame = OpenMainMenu(New Play(keep:=True))
        Assert.Contains("text ""Script activated: True""", frame)
        Assert.Contains("text ""Headshot slow motion: True""", frame)
    End Sub

    <Fact>
    Public Sub UpWrapsToTheLastRowAndBlocksControlUntilTheCountdownEnds()
        Dim game As New Play()
        OpenMainMenu(game)

        Dim frame = game.Run("key Up", "wait 10", "frame")
        ' From the first row, Up wraps to the last one, and the red line at y 138.9 is what the
        ' test expects to be drawn for that row.
        Assert.Contains("line (22.9, 138.9)-(308.6, 138.9) width 3 Red", frame)
        Assert.False(Engine.Player.CanControlCharacter)
        ' Control stays blocked for a countdown that the test expects to end within 300 ms.
        game.Run("wait 300")
        Assert.True(Engine.Player.CanControlCharacter)

        game.Run("key Up", "key Back", "wait 10")
        Assert.True(Engine.Player.CanControlCharacter)
    End Sub

    <Fact>
    Public Sub GunSetupTogglesTheGunSavesItAndKeepsItAfterARestart()
        Dim game As New Play()
        OpenMainMenu(game)
        Dim frame = game.Run("key Return", "key Return", "wait 10", "frame")
        Assert.Contains("text ""w_glock: True""", frame)
        Assert.Contains("text ""w_eagle: False""", frame)
        ' Six lines sit between the [w_glock] header and its enabled key, as in the defaults
        ' checked at startup.
        Assert.Matches("\[w_glock\]\n(.+\n){6}enabled=1", game.Settings())

        Assert.Contains("Script activated", game.Run("key Back", "wait 10", "frame"))

        game = New Play(keep:=True)
        OpenMainMenu(game)
        Assert.Contains("text ""w_glock: True""", game.Run("key Return", "wait 10", "frame"))
    End Sub

    <Fact>
    Public Sub TheModsMenuClosesBothMenus()
        Dim game As New Play()
        OpenMainMenu(game)
        game.Run("key Return")

        Dim frame = game.Run("key Insert", "wait 10", "frame")
        Assert.DoesNotContain("w_glock", frame)
        Assert.DoesNotContain("Script activated", frame)
    End Sub

    <Fact>
    Public Sub MenuDrawsTitleRowsLineAndSpriteScaled()
        Engine.Reset()
        Dim menu As New Menuz("Title", Engine.Player)
        menu.width_Coef = 2
        menu.height_Coef = 0.5
        menu.addItem("a", "Row A", "", ".\scripts\Dual Guns Files\previewImg.png")
        menu.addItem("b", "Row B: ", "True")
        menu.bMenuON = True
        Dim g As New GTA.Graphics

        menu.Tick(g)

        ' Rows are expected 12.5 apart in y (38, then 50.5). Each text is drawn twice, black
        ' offset by (4, 1) under white, and row A's sprite is drawn last.
        Assert.Equal({
            "rect (336, 18) 800x14.5 64000000", "text ""Title"" at (44, 13.5) Black", "text ""Title"" at (40, 12.5) White",
            "rect (336, 38) 800x14.5 64000000", "text ""Row A"" at (44, 33.5) Black", "text ""Row A"" at (40, 32.5) White",
            "rect (336, 50.5) 800x14.5 64000000", "text ""Row B: True"" at (44, 46) Black", "text ""Row B: True"" at (40, 45) White",
            "line (40, 42.5)-(540, 42.5) width 3 Black", "line (40, 41.5)-(540, 41.5) width 3 White",
            "sprite 96-byte image at (1000, 50) 100x100"}, g.Calls)
    End Sub

    <Fact>
    Public Sub CustomResolutionScalesTheMenus()
        Dim game As New Play("[general]|bUseCustomResolution=1|custom_width=840|custom_height=525")

        Assert.Contains("text ""Dual wielding mod"" at (10, 12.5) White", OpenMainMenu(game))
    End Sub
End Class
