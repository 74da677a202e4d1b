' Runs the dual wielding script. The constructor reads settings, writing defaults for any that are
' missing, builds the main and guns menus, makes one entry per gun model and spawns a hidden
' object for each model the current episode uses. On every tick, general_tick drives two
' slow-motion effects, runs guysWithGunsTick for enemy second guns and watches the player's
' holster animations. On an unholster it finds which tracked model is attached to the player,
' picks the matching enabled entry and attaches that entry's object to the left hand; on a holster
' it hides the object again. TSecondGun.tick then adds the extra shots for whichever ped holds a
' second gun.
Imports System.Drawing
Imports System.Windows.Forms
Imports GTA
Imports GTA.Native

Partial Public Class DualGuns

    Inherits Script

    ' Attributes
    Private Shared playerChar As Ped = Nothing
    ''' <summary>
    ''' Countdown for the freeze after a nearby ped is hit: general_tick sets it to 500 and lowers
    ''' it by 10 per tick, so it lasts at most 50 ticks.
    ''' </summary>
    Private Shared timeSetTimescale As Double = 0
    Private OH As ObjectsHandler
    Dim bUseCustomRes As Boolean = False
    Private custom_height, custom_width As Short
    ''' <summary>
    ''' Screen scale relative to a 1680x1050 layout, handed to both menus; e.g. a 1920x1080 screen
    ''' gives about 1.1429 for width and 1.0286 for height.
    ''' </summary>
    Private Shared width_Coef As Double
    Private Shared height_Coef As Double
    Dim useHSSlowMo, scriptActive As Boolean
    Dim hkSlowMo As Keys

    ''' <summary>
    ''' Returns the first model from gunModelsList that has an object attached to p, skipping
    ''' objects of oldModel so the gun already in the left hand is not found again. When nothing
    ''' matches, the function ends without a Return and the caller gets the default Model, which it
    ''' tests with Hash = 0.
    ''' </summary>
    Private Function getPedDualGunModel(ByVal p As Ped, ByVal oldModel As Model) As Model
        For Each gunModel In gunModelsList
            For Each gun As GTA.Object In GTA.World.GetAllObjects(gunModel)
                If Exists(gun) AndAlso Exists(p) Then
                    If gun.Model <> oldModel AndAlso Native.Function.Call(Of Ped)("GET_PED_OBJECT_IS_ATTACHED_TO", gun) = p Then Return gunModel
                End If
            Next

        Next
    End Function

    Private mainMenu, gunsMenu As Menuz
    ''' <summary>
    ''' Enemy peds that already carry a second gun, kept so that each ped is armed only once; the
    ''' scan removes dead or vanished peds.
    ''' </summary>
    Private guysWithDualGuns As New List(Of Ped)
    Private timeSearchForGuysWithGuns As Double = 0
    Private allPeds As New List(Of Ped)
    ''' <summary>
    ''' Built in newGunCFG, in the same order as the player entries.
    ''' </summary>
    Private gunModelsList As New List(Of Model)
    ''' <summary>
    ''' Time scale of the freeze effect: 0 while frozen, then raised by 0.05 per tick back to 1.
    ''' </summary>
    Dim gametimeScale As Double = 1
    ''' <summary>
    ''' Budget of the hotkey slow motion, from 0 to 1000.
    ''' </summary>
    Dim lowTimeScaleAmount As Double = 1000
    Dim bUseLowTimeScaleAmount As Boolean = False
    ''' <summary>
    ''' Makes createGunModels do its spawning only once.
    ''' </summary>
    Private bInitialized As Boolean = False

    Public Sub New()
        ' Tick every 10 ms; the per-tick steps in general_tick (10, 0.05 and 3) count ticks, not
        ' measured time.
        Me.Interval = 10
        Script.Wait(500)
        width_Coef = Game.Resolution.Width / 1680
        height_Coef = Game.Resolution.Height / 1050

        ' settingsGetString writes any missing key with its default, so Settings.Save below stores
        ' every default in the file.
        bUseCustomRes = (settingsGetString("bUseCustomResolution", "general", "0") = "1")

        ' The setting string is converted implicitly to Short.
        custom_height = settingsGetString("custom_height", "general", Game.Resolution.Height)
        custom_width = settingsGetString("custom_width", "general", Game.Resolution.Width)

        ' A custom resolution replaces the game's in the coefficients.
        If bUseCustomRes = True Then
            width_Coef = custom_width / 1680
            height_Coef = custom_height / 1050

        End If
        Settings.Save()

        customCam = New Camera


        'carregar anims
        Native.Function.Call("request_anims", animSetGlock.Name)
        Native.Function.Call("request_anims", animSetDeagle.Name)
        Native.Function.Call("request_anims", animSetUzi.Name)
        Native.Function.Call("request_anims", animSetMP5.Name)
        Native.Function.Call("request_anims", animSetAK47.Name)
        Native.Function.Call("request_anims", animSetShotgun.Name)
        Native.Function.Call("request_anims", animSetBaretta.Name)

        ' Makes a new ObjectsHandler every 50 ms until one exists with its attachMaster. There is
        ' no limit, so New blocks until this succeeds, and createGun and the holster code rely on
        ' OH being ready.
        Do While Not Exists(OH) OrElse Not Exists(OH.attachMaster)
            OH = New ObjectsHandler
            Script.Wait(50)
        Loop

        ' Shared, so the nested TSecondGun.tick can compare its ped with the player.
        playerChar = Player.Character
        previousWeapon = Player.Character.Weapons.Current

        scriptActive = (settingsGetString("scriptActive", "general", "1") = "1")
        useHSSlowMo = (settingsGetString("useHSSlowMo", "general", "1") = "1")
        ' Tab is the fallback given to Helper.StringToKey when the setting is empty.
        hkSlowMo = Helper.StringToKey(settingsGetString("hkSlowMo", "general", ""), Keys.Tab)
        Settings.Save()

        mainMenu = New Menuz("Dual wielding mod", Player)
        gunsMenu = New Menuz("Gun setup", Player)

        mainMenu.width_Coef = width_Coef
        mainMenu.height_Coef = height_Coef
        mainMenu.textShadowColor = Color.Red

        ' The row order fixes the indices scriptKeyDown tests: 0 opens the guns menu, 1 toggles
        ' the script and 2 toggles headshot slow motion.
        mainMenu.addItem("guns", "Gun setup", "", "")
        mainMenu.addItem("scriptActive", "Script activated: ", scriptActive, "")
        mainMenu.addItem("useHSSlowMo", "Headshot slow motion: ", useHSSlowMo, "")

        ' createGunsCFG must come after gunsMenu is created, because each entry adds a row there,
        ' and before createGunModels, which spawns objects from those entries.
        createGunsCFG()
        createGunModels()

        gunsMenu.width_Coef = width_Coef
        gunsMenu.height_Coef = height_Coef
        gunsMenu.textShadowColor = Color.Red


        GUID = New System.Guid("d25455c2-aaaa-abba-cccc-7ada62ffacdd")
        ' Registers this script, with its menu name and a preview image path, with another script
        ' addressed by the second GUID string; the commands bound below let that script open or
        ' close these menus.
        SendScriptCommand("54934b85-ffff-ffff-ffff-1051db2f6b29", "add", GUID.ToString(), "Dual wielding mod", ".\scripts\Dual Guns Files\previewImg.png")

        BindScriptCommand("menu", AddressOf mainMenuShow)

        BindScriptCommand("closemenu", AddressOf closeAnyMenu)

        Game.Console.Print("DualGuns script v1.0 by Teo Varnell")
        Game.Console.Print("Anims by Rud Kessel")
    End Sub

    Private Sub mainMenuShow(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        mainMenu.bMenuON = True
        gunsMenu.bMenuON = False
    End Sub

    Private Sub closeAnyMenu(ByVal sender As Script, ByVal Parameter As ObjectCollection)
        mainMenu.bMenuON = False
        gunsMenu.bMenuON = False
    End Sub

    ' Methods

    Private Sub createGun(ByRef tGunCFG As TSecondGun)
        ' Retries every 10 ms with no limit until the object exists, then OH hides it; the spawn
        ' point is 50 units above a random spot within 5 units of the player.
        Do While Not Exists(tGunCFG.gun)
            tGunCFG.gun = GTA.World.CreateObject(tGunCFG.mModel, Player.Character.Position.Around(5) + Vector3.WorldUp * 50)
            Script.Wait(10)
        Loop
        OH.hideObject(tGunCFG.gun)
    End Sub


    Private Sub createGunModels()
        If bInitialized Then Return
        bInitialized = True


        createGun(ak47)
        createGun(m4)
        createGun(glock)
        createGun(deagle)
        createGun(uzi)
        createGun(mp5)
        createGun(shotgun)
        createGun(baretta)


        ' The eight base guns get objects in every episode and the episode guns only in their own
        ' episode, so the other entries keep a gun of Nothing.
        If Game.CurrentEpisode = GameEpisode.TLAD Then
            createGun(SweeperSG)
            createGun(SawOffSG)
            createGun(CZ75)
        ElseIf Game.CurrentEpisode = GameEpisode.TBOGT Then
            createGun(AA12)
            createGun(AA12Exp)
            createGun(Uzi2)
            createGun(Pistol44)
            createGun(P90)
            createGun(Deagle2)
        End If

    End Sub

    ''' <summary>
    ''' Makes the player's gun entries, in every episode, and adds each in the same order to
    ''' SecondGunList, as a row of gunsMenu and to gunModelsList.
    ''' </summary>
    Private Sub createGunsCFG()
        glock = newGunCFG("w_glock", Weapon.Handgun_Glock)
        deagle = newGunCFG("w_eagle", Weapon.Handgun_DesertEagle)
        uzi = newGunCFG("w_uzi", Weapon.SMG_Uzi)
        mp5 = newGunCFG("w_mp5", Weapon.SMG_MP5)
        ak47 = newGunCFG("w_ak47", Weapon.Rifle_AK47)
        m4 = newGunCFG("w_m4", Weapon.Rifle_M4)
        shotgun = newGunCFG("w_shotgun", Weapon.Shotgun_Baretta)
        baretta = newGunCFG("w_pumpshot", Weapon.Shotgun_Basic)
        ' SecondGunList and gunsMenu get one row per entry in this order, so scriptKeyDown can use
        ' gunsMenu.index to address the same player entry as long as these stay the first entries
        ' of SecondGunList.
        CZ75 = newGunCFG("w_cz75", Weapon.Episodic_7)
        SawOffSG = newGunCFG("w_sawnoff", Weapon.Episodic_6)
        Uzi2 = newGunCFG("w_gold_uzi", Weapon.Episodic_13)
        SweeperSG = newGunCFG("w_sweeper", Weapon.Episodic_2)
        Pistol44 = newGunCFG("w_44a", Weapon.Episodic_9)
        P90 = newGunCFG("w_p90", Weapon.Episodic_12)
        Deagle2 = newGunCFG("w_deagle2", Weapon.Episodic_24)
        AA12 = newGunCFG("w_aa12", Weapon.Episodic_11)
        AA12Exp = newGunCFG("w_aa12_exp", Weapon.Episodic_10)
        Settings.Save()
    End Sub

    ''' <summary>
    ''' One player gun entry. The model name is also its settings section, and the offsets are read
    ''' from there in degrees.
    ''' </summary>
    Private Function newGunCFG(ByVal sModel As String, ByVal tWeapon As Weapon) As TSecondGun
        Dim gunCFG As New TSecondGun
        gunCFG.sModel = sModel
        gunCFG.mModel = New Model(sModel)
        gunCFG.tWeapon = tWeapon
        ' Stored strings are converted implicitly to Double; a missing key is written as "0"
        ' first.
        gunCFG.attachOffset_X = settingsGetString("attachOffset_X", sModel, "0")
        gunCFG.attachOffset_Y = settingsGetString("attachOffset_Y", sModel, "0")
        gunCFG.attachOffset_Z = settingsGetString("attachOffset_Z", sModel, "0")
        gunCFG.rotationOffset_X = settingsGetString("rotationOffset_X", sModel, "0")
        gunCFG.rotationOffset_Y = settingsGetString("rotationOffset_Y", sModel, "0")
        gunCFG.rotationOffset_Z = settingsGetString("rotationOffset_Z", sModel, "0")
        ' A gun starts disabled unless its setting is "1".
        gunCFG.enabled = (settingsGetString("enabled", sModel, "0") = "1")
        gunCFG.bPlayerGun = True

        SecondGunList.Add(gunCFG)
        gunsMenu.addItem(sModel, sModel & ": ", gunCFG.enabled, "")
        gunModelsList.Add(gunCFG.mModel)
        Return gunCFG
    End Function

    Private Function settingsGetString(ByVal sOption As String, ByVal sCategory As String, ByVal sDefault As String) As String
        ' Asking with the sentinel as default tells a missing key apart from a stored one. Only a
        ' missing key gets sDefault written, and the value is then read back, so the result is
        ' either the stored value or sDefault. For example, a missing enabled key in section
        ' w_glock is written as "0", and "0" is returned.
        If Settings.GetValueString(sOption, sCategory, "-666.666.666") = "-666.666.666" Then
            Settings.SetValue(sOption, sCategory, sDefault)
        End If
        Return Settings.GetValueString(sOption, sCategory, "")
    End Function

    Private Sub msg(ByVal smsg As String, ByVal duracao As Integer)
        Native.Function.Call("PRINT_STRING_WITH_LITERAL_STRING_NOW", "STRING", smsg, duracao, 1)
    End Sub

    Private Sub scriptKeyDown(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyDown
        If mainMenu.bMenuON Then
            ' When keydown accepts the key as a selection, the row at mainMenu.index is acted on.
            If mainMenu.keydown(e.Key) = True Then

                If mainMenu.index = 0 Then
                    mainMenu.bMenuON = False
                    gunsMenu.bMenuON = True
                ElseIf mainMenu.index = 1 Then
                    scriptActive = Not scriptActive
                    ' Each toggle is saved at once and its row text updated.
                    Settings.SetValue("scriptActive", "general", If(scriptActive, "1", "0"))
                    Settings.Save()
                    mainMenu.updateAdditionalDescription("", mainMenu.index, scriptActive)
                ElseIf mainMenu.index = 2 Then
                    useHSSlowMo = Not useHSSlowMo
                    Settings.SetValue("useHSSlowMo", "general", If(useHSSlowMo, "1", "0"))
                    Settings.Save()
                    mainMenu.updateAdditionalDescription("", mainMenu.index, useHSSlowMo)
                End If
                ' Leaving here keeps the same key from reaching the guns menu, which row 0 has
                ' just opened, so that menu's first row does not also toggle.
                Exit Sub
            ElseIf e.Key = System.Windows.Forms.Keys.Back Then
                mainMenu.bMenuON = False
            End If
        End If
        If gunsMenu.bMenuON Then
            If gunsMenu.keydown(e.Key) = True Then
                ' The gunsMenu rows line up with the first entries of SecondGunList, so the row
                ' index picks the entry whose enabled flag flips.
                SecondGunList(gunsMenu.index).enabled = Not SecondGunList(gunsMenu.index).enabled
                gunsMenu.updateAdditionalDescription("", gunsMenu.index, SecondGunList(gunsMenu.index).enabled)
                If SecondGunList(gunsMenu.index).enabled Then
                    Settings.SetValue("enabled", SecondGunList(gunsMenu.index).sModel, "1")
                Else
                    Settings.SetValue("enabled", SecondGunList(gunsMenu.index).sModel, "0")

                End If
                Settings.Save()
                Exit Sub
            ElseIf e.Key = Keys.Back Then
                mainMenu.bMenuON = True
                gunsMenu.bMenuON = False
            End If
        End If

        ' The hotkey only starts slow motion when the budget is full, so it cannot restart while
        ' the effect runs or recharges.
        If scriptActive AndAlso e.Key = hkSlowMo AndAlso lowTimeScaleAmount = 1000 Then
            bUseLowTimeScaleAmount = True
        End If
    End Sub

    Private Sub scriptKeyUp(ByVal sender As Object, ByVal e As GTA.KeyEventArgs) Handles Me.KeyUp
    End Sub

    Private previousWeapon As Weapon = Weapon.None
    Dim animSetGlock As New AnimationSet("gun@handgun")
    Dim animSetDeagle As New AnimationSet("gun@deagle")
    Dim animSetUzi As New AnimationSet("gun@uzi")
    Dim animSetMP5 As New AnimationSet("gun@mp5k")
    Dim animSetAK47 As New AnimationSet("gun@ak47")
    Dim animSetShotgun As New AnimationSet("gun@shotgun")
    Dim animSetBaretta As New AnimationSet("gun@baretta")
    Dim animSetP90 As New AnimationSet("gun@p90")
    Dim animSetCZ75 As New AnimationSet("gun@cz75")
    Dim animSetSawOff As New AnimationSet("gun@sawnoff")
    Dim animSetGoldUzi As New AnimationSet("gun@gold_uzi")
    Dim animSetAA12 As New AnimationSet("gun@aa12")
    Dim animSet44A As New AnimationSet("gun@44a")
    Dim animSetTestGun As New AnimationSet("gun@test_gun")

    Dim customCam, gameCam As Camera
    Private timeWaitSetNewGun As Double = 500

    ''' <summary>
    ''' True when any tracked animation set is more than 0.2 into unholster, unholster_crouch or
    ''' holster_2_aim; general_tick then starts attaching the second gun.
    ''' </summary>
    Private Function unHolsterInProgress()
        Return ( _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "unholster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "unholster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "holster_2_aim") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "holster_2_aim") > 0.2 _
        )
    End Function

    ''' <summary>
    ''' The same test for holster, discard, holster_crouch and discard_crouch; a hit makes
    ''' general_tick hide the player's second gun.
    ''' </summary>
    Private Function holsterInProgress()
        Return ( _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "holster") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "discard") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "holster_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetDeagle, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetUzi, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetMP5, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAK47, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetShotgun, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetBaretta, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetSawOff, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetCZ75, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSet44A, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetAA12, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetGoldUzi, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetTestGun, "discard_crouch") > 0.2 OrElse _
        Player.Character.Animation.GetCurrentAnimationTime(animSetP90, "discard_crouch") > 0.2 _
        )
    End Function

    ''' <summary>
    ''' The animation checks run when this reaches 0; it then restarts at 50 and drops by
    ''' IntervalFix per tick.
    ''' </summary>
    Dim timeWaitCheck As Double = 0

    Private Sub general_tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Tick
        ' With the script off nothing here runs, but the menus still draw and take keys through
        ' their own handlers.
        If Not scriptActive Then Exit Sub

        If useHSSlowMo Then
            ' While the countdown lasts, the game runs at time scale 0 and the player's animations
            ' run 3.5 times faster; releasing aim ends it early.
            If timeSetTimescale > 0 Then
                timeSetTimescale -= 10

                Game.TimeScale = 0

                Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 3.5)
                gametimeScale = 0

                If timeSetTimescale <= 0 OrElse Not Game.isGameKeyPressed(GameKey.Aim) Then
                    Native.Function.Call("SET_CHAR_ALL_ANIMS_SPEED", Player.Character, 1.0)
                    ' Releasing aim early restores normal speed at once. When the countdown runs
                    ' out instead, gametimeScale stays 0 and the branch below raises it by 0.05
                    ' per tick, taking 20 ticks to get back to 1.
                    If timeSetTimescale > 0 Then
                        gametimeScale = 1
                        timeSetTimescale = 0
                        Game.TimeScale = 1
                    End If
                End If


            ElseIf gametimeScale < 1 Then
                gametimeScale += 0.05
                If gametimeScale > 1 Then gametimeScale = 1
                Game.TimeScale = gametimeScale
            End If
        End If

        If bUseLowTimeScaleAmount Then
            If lowTimeScaleAmount > 0 Then

                ' The hotkey effect only applies while no freeze is active, and a freeze in
                ' progress cancels it. The scale is 1 minus budget/1000, so 1000 gives 0 and 600
                ' gives 0.4. The budget falls by 10 per tick, so a full one lasts 100 ticks.
                If timeSetTimescale <= 0 AndAlso gametimeScale = 1 Then
                    Game.TimeScale = (1 - lowTimeScaleAmount * 0.001)
                Else
                    bUseLowTimeScaleAmount = False
                End If
                lowTimeScaleAmount -= 10
                If lowTimeScaleAmount <= 0 Then
                    bUseLowTimeScaleAmount = False
                    ' At the end the time scale goes back to the freeze effect's value.
                    Game.TimeScale = gametimeScale
                End If
            End If
        ElseIf lowTimeScaleAmount < 1000 Then
            ' Recharges by 3 per tick, so an empty budget takes 334 ticks to reach 1000.
            lowTimeScaleAmount += 3
            If lowTimeScaleAmount >= 1000 Then lowTimeScaleAmount = 1000
        End If

        guysWithGunsTick()

        If playerChar.Weapons.Current <> Weapon.Unarmed Then
            For Each nearPed As Ped In allPeds
                Try

                    If Exists(nearPed) Then
                        If nearPed.Position.DistanceTo(playerChar.Position) <= 35 Then
                            ' A ped within 35 units that is on screen and reports damage on body
                            ' part 0 sets the freeze countdown to 500 and heals the player by 10
                            ' while under 100. The ped leaves allPeds, so it triggers once until
                            ' the next scan rebuilds the list, and Exit For stops after one ped
                            ' per tick.
                            If Native.Function.Call(Of Integer)("GET_DAMAGE_TO_PED_BODY_PART", nearPed, 0) > 0 AndAlso nearPed.isOnScreen Then
                                timeSetTimescale = 500
                                If playerChar.Health < 100 Then playerChar.Health += 10
                                allPeds.Remove(nearPed)
                                Exit For
                            End If
                        End If
                    End If
                Catch
                End Try
            Next
        End If

        If timeWaitCheck <= 0 Then
            timeWaitCheck = 50

            ' Unholster takes priority; holster is only checked when no unholster animation is
            ' running.
            If unHolsterInProgress() Then

                previousWeapon = Player.Character.Weapons.Current

                Dim tmpDualModel As Model
                Dim timeout As Double = 0
                ' Polls every 10 ms, up to 200, for a tracked model attached to the player other
                ' than the current second gun; these waits hold up the rest of the tick.
                Do While timeout < 200 AndAlso tmpDualModel.Hash = 0


                    If Exists(playerDualGun) Then
                        tmpDualModel = Me.getPedDualGunModel(Player.Character, playerDualGun.mModel)
                    Else
                        tmpDualModel = Me.getPedDualGunModel(Player.Character, "")
                    End If

                    Script.Wait(10)
                    timeout += 10
                Loop

                If Exists(tmpDualModel) AndAlso tmpDualModel.Hash <> 0 Then
                    Dim newSecondGun As TSecondGun = Nothing

                    For Each obj In SecondGunList

                        ' Only an enabled player entry for the found model lets a second gun
                        ' appear; otherwise nothing changes.
                        If obj.bPlayerGun AndAlso obj.mModel.Hash = tmpDualModel.Hash AndAlso obj.enabled Then
                            newSecondGun = obj
                            Exit For
                        End If
                    Next

                    If Exists(newSecondGun) Then

                        Dim bNewGun = True
                        ' An enabled entry of that model with no ped is reused as is, with its
                        ' existing object.
                        For Each obj In SecondGunList
                            If Not Exists(obj.p) AndAlso obj.mModel = tmpDualModel AndAlso obj.enabled Then
                                bNewGun = False
                                newSecondGun = obj
                                Exit For

                            End If
                        Next

                        ' Otherwise the first enabled entry of the model is taken, its object
                        ' deleted and a new one made, with up to 10 tries 10 ms apart; if all
                        ' fail, the tick ends without a second gun.
                        If bNewGun Then
                            newSecondGun = New TSecondGun
                            newSecondGun.enabled = True
                            newSecondGun.mModel = tmpDualModel
                            For Each obj In SecondGunList
                                If obj.mModel = newSecondGun.mModel AndAlso obj.enabled Then
                                    newSecondGun = obj
                                    Exit For
                                End If
                            Next
                            Dim iTimeout As Int16 = 0
                            If Exists(newSecondGun.gun) Then newSecondGun.gun.Delete()
                            newSecondGun.gun = Nothing

                            Do While iTimeout < 10 AndAlso Not Exists(newSecondGun.gun)
                                'cria arma
                                newSecondGun.gun = GTA.World.CreateObject(newSecondGun.mModel, Player.Character.Position.Around(10) + Vector3.WorldUp * 50)
                                Script.Wait(10)
                                iTimeout += 1
                            Loop


                            If Not Exists(newSecondGun.gun) Then
                                newSecondGun = Nothing
                                Exit Sub
                            End If

                        End If

                        ' Setting p to the player makes the tick at the end of general_tick fire
                        ' for this entry.
                        playerDualGun = newSecondGun

                        playerDualGun.p = Player.Character
                        ' The glock unholster animation is played for every gun, and the code
                        ' waits until it reaches 0.8 or stops before moving the gun.
                        Player.Character.Animation.Play(animSetGlock, "unholster", 8, AnimationFlags.Unknown11 Or AnimationFlags.Unknown09)

                        Script.Wait(10)
                        'aguarda holster anim
                        Do While Player.Character.Animation.isPlaying(animSetGlock, "unholster") AndAlso _
                        Player.Character.Animation.GetCurrentAnimationTime(animSetGlock, "unholster") < 0.8
                            Script.Wait(10)
                        Loop

                        'remove arma original e joga na outra mao

                        For Each objGun In SecondGunList
                            ' Every player entry's object is hidden first, so only the chosen one
                            ' shows after the release and attach.
                            If Exists(objGun.gun) AndAlso objGun.bPlayerGun Then
                                OH.hideObject(objGun.gun)
                            End If
                        Next

                        OH.releaseObject(playerDualGun.gun, True, True)


                        ' Left-hand attach with the entry's offsets, with degrees converted to
                        ' radians as for enemies.
                        playerDualGun.gun.AttachToPed(Player.Character, Bone.Left_Hand, New Vector3(playerDualGun.attachOffset_X, playerDualGun.attachOffset_Y, playerDualGun.attachOffset_Z), New Vector3(Helper.DegreeToRadian(playerDualGun.rotationOffset_X), Helper.DegreeToRadian(playerDualGun.rotationOffset_Y), Helper.DegreeToRadian(playerDualGun.rotationOffset_Z)))
                        ' Waits for the animation to end, plus 100 ms, so the next check does not
                        ' take the animation this code started for a new unholster.
                        Do While Player.Character.Animation.isPlaying(animSetGlock, "unholster")
                            Script.Wait(10)
                        Loop
                        Script.Wait(100)
                    End If

                End If
            ElseIf holsterInProgress() Then
                ' Hiding the object and clearing p makes the entry count as free again for the
                ' reuse test above.
                previousWeapon = Player.Character.Weapons.Current

                'verificar se q a arma q o player está tirando é dual ou não
                If Exists(playerDualGun) Then
                    OH.hideObject(playerDualGun.gun)
                    playerDualGun.p = Nothing
                    playerDualGun = Nothing

                End If

            End If
        Else
            Me.timeWaitCheck -= IntervalFix()
        End If

        ' tick returns False when its ped is gone or dead, which drops the reference.
        If Exists(playerDualGun) Then


            If Not playerDualGun.tick() Then playerDualGun = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Shared by player entries and enemy copies. For player entries, enabled is the guns menu
    ''' toggle and bPlayerGun is True, while enemy copies have both False. p is the holder and gun
    ''' is the object in its left hand.
    ''' </summary>
    Private Class TSecondGun
        Public p As Ped = Nothing
        Public sModel As String
        Public mModel As Model
        Public gun As GTA.Object
        Public PTFX_Muzzle As String = "muz_pistol_small"
        Public PTFX_Shot As String = "wpn_bullet_trace"
        Public shot_sound As String
        Public attachOffset_X, attachOffset_Y, attachOffset_Z As Double
        Public rotationOffset_X, rotationOffset_Y, rotationOffset_Z As Double
        Public shootPower As Short = 10
        Public enabled As Boolean = False
        Public tWeapon As Weapon
        Public bPlayerGun As Boolean = False

        Public Function tick()
            Try
                ' A missing or dead holder is turned into an exception, so the Catch handles it
                ' like any other failure: it clears p, detaches the gun and returns False.
                If p Is Nothing OrElse p.Health <= 0 Then Throw New Exception("")
                If p.isShooting Then
                    ' Enemies off screen do nothing here; the player always does.
                    If p = playerChar OrElse p.isOnScreen Then
                        If p.Weapons.Current.Ammo > 1 Then

                            Dim vShoot, vPos, vDir, vRot, aimDirection As Vector3
                            ' The player aims along the camera and enemies along their facing.
                            aimDirection = Game.CurrentCamera.Direction
                            If p <> playerChar Then
                                aimDirection = p.Direction
                            End If
                            vPos = gun.Position + Vector3.WorldUp * 0.05F
                            ' The direction comes from the aim heading less 1, with the aim's
                            ' vertical part put back; vRot orients the tracer effect.
                            vDir = Helper.HeadingToDirection(Helper.DirectionToHeading(aimDirection) - 1)
                            vDir.Z = aimDirection.Z
                            vRot = Helper.DirectionToRotation(vDir, 0)
                            vShoot = vPos + vDir * 50
                            If p = playerChar AndAlso PTFX_Shot <> "" Then
                                Native.Function.Call("trigger_PTFX", "wpn_bullet_trace", vPos.X, vPos.Y, vPos.Z, -90.0 + vRot.X, 0, vRot.Z, 1.0)
                            End If
                            If PTFX_Muzzle <> "" Then
                                Native.Function.Call("trigger_PTFX_ON_OBJ", "muz_pistol_small", gun, 0.1, 0, 0.05, 0, 0, 0, 1.0)

                            End If
                            ' The bullet starts 0.5 along the aim from the gun, so it leaves ahead
                            ' of the object.
                            vPos += aimDirection * 0.5F
                            If p = playerChar Then
                                ' Only the player's second gun fires a real bullet, passing
                                ' shootPower; enemy second guns only show the muzzle effect.
                                Native.Function.Call("FIRE_SINGLE_BULLET", vPos.X, vPos.Y, vPos.Z, vShoot.X, vShoot.Y, vShoot.Z, CInt(shootPower))

                            End If

                            ' Each shot costs 2 more rounds while more than 2 are in the clip;
                            ' e.g. with 3 in the clip, ammo goes down by 2.
                            If p.Weapons.Current.AmmoInClip > 2 Then
                                p.Weapons.Current.Ammo -= 2
                            End If
                        End If
                    End If
                End If

                Return True
            Catch
                p = Nothing
                gun.Detach()

                Return False
            End Try


        End Function


    End Class

    ''' <summary>
    ''' A gun left in the world after its holder died, with the weapon type that decides which ammo
    ''' a pickup adds.
    ''' </summary>
    Private Class TDroppedGun
        Public g As GTA.Object
        Public tWeapon As Weapon
        Public time As Double = 20
    End Class


    Private Sub console_CMD(ByVal sender As System.Object, ByVal e As GTA.ConsoleEventArgs) Handles Me.ConsoleCommand
        ' Commands compare in lower case; each adds 100 rounds to one weapon, and guns prints the
        ' command names.
        If e.Command.ToLower = "deagle" Then
            Player.Character.Weapons.DesertEagle.Ammo += 100

        ElseIf e.Command.ToLower = "glock" Then
            Player.Character.Weapons.Glock.Ammo += 100
        ElseIf e.Command.ToLower = "mp5" Then
            Player.Character.Weapons.MP5.Ammo += 100
        ElseIf e.Command.ToLower = "uzi" Then
            Player.Character.Weapons.Uzi.Ammo += 100
        ElseIf e.Command.ToLower = "pumpshot" Then
            Player.Character.Weapons.BarettaShotgun.Ammo += 100
        ElseIf e.Command.ToLower = "shotgun" Then
            Player.Character.Weapons.BasicShotgun.Ammo += 100
        ElseIf e.Command.ToLower = "m4" Then
            Player.Character.Weapons.AssaultRifle_M4.Ammo += 100
        ElseIf e.Command.ToLower = "ak47" Then
            Player.Character.Weapons.AssaultRifle_AK47.Ammo += 100
        ElseIf e.Command.ToLower = "44" Then
            Player.Character.Weapons(Weapon.Episodic_9).Ammo += 100
        ElseIf e.Command.ToLower = "aa12e" Then
            Player.Character.Weapons(Weapon.Episodic_10).Ammo += 100
        ElseIf e.Command.ToLower = "aa12" Then
            Player.Character.Weapons(Weapon.Episodic_11).Ammo += 100
        ElseIf e.Command.ToLower = "p90" Then
            Player.Character.Weapons(Weapon.Episodic_12).Ammo += 100
        ElseIf e.Command.ToLower = "sawoff" Then
            Player.Character.Weapons(Weapon.Episodic_6).Ammo += 100
        ElseIf e.Command.ToLower = "sweeper" Then
            Player.Character.Weapons(Weapon.Episodic_2).Ammo += 100
        ElseIf e.Command.ToLower = "sawoff" Then
            Player.Character.Weapons(Weapon.Episodic_6).Ammo += 100
        ElseIf e.Command.ToLower = "cz75" Then
            Player.Character.Weapons(Weapon.Episodic_7).Ammo += 100
        ElseIf e.Command.ToLower = "uzig" Then
            Player.Character.Weapons(Weapon.Episodic_13).Ammo += 100
        ElseIf e.Command.ToLower = "guns" Then
            Game.Console.Print("Handguns")
            Game.Console.Print(" glock")
            Game.Console.Print(" deagle")
            Game.Console.Print(" 44")
            Game.Console.Print("SMG")
            Game.Console.Print(" mp5")
            Game.Console.Print(" uzi")
            Game.Console.Print(" uzig")
            Game.Console.Print(" p90")
            Game.Console.Print("Rifle")
            Game.Console.Print(" m4")
            Game.Console.Print(" ak47")
            Game.Console.Print("Shotgun")
            Game.Console.Print(" pumpshot")
            Game.Console.Print(" shotgun")
            Game.Console.Print(" aa12")
            Game.Console.Print(" aa12e")
            Game.Console.Print(" sawoff")
            Game.Console.Print(" sweeper")


        End If
    End Sub

    Private Function IntervalFix() As Double
        ' Works out to 250 divided by FPS: 10 at 25 FPS, 5 at 50 FPS, 2.5 at 100 FPS. Timers
        ' lowered by it drain in fewer ticks at low frame rates; e.g. the 1000 search timer takes
        ' 100 ticks at 25 FPS and 200 at 50 FPS.
        Return 25 / Game.FPS * 10
    End Function

    Private Sub GraphicsEventHandler(ByVal sender As Object, ByVal e As GTA.GraphicsEventArgs) Handles Me.PerFrameDrawing

        If Exists(mainMenu) Then mainMenu.Tick(e.Graphics)
        If Exists(gunsMenu) Then gunsMenu.Tick(e.Graphics)
    End Sub

End Class
