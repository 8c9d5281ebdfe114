Imports System.IO
Imports GTA
Imports GTA.Math
Imports ScriptHost
Imports Xunit

''' <summary>
''' The carrier's own parts: CV16LN, GarageDoors and Funnels.
''' </summary>
Public Class CarrierTests
    Inherits GameTest

    ''' <summary>
    ''' The help shown near each guide plate, which the plate and distance tests look for at misc_a
    ''' and misc_b.
    ''' </summary>
    Const GuidePlateHelp As String = "help text: Press ~INPUT_VEH_HEADLIGHT~ to Raise/Release Guide Plate."

    <Fact>
    Public Sub SetupAttachesEveryPartOnceAndMarksTheShipReady()
        Run("frames 1000")
        ' SHIPREDY on the plate is how setup marks the carrier ready, and the error test below
        ' checks that it stays unset while setup fails.
        Assert.Equal("SHIPREDY", Game.Ship.NumberPlate)
        Assert.Equal("cv16lnextra (0, 0, 0)", At("chassis"))
        ' The deck part takes both colours of the carrier.
        Dim deck As Vehicle = CType(Game.Part("chassis"), Vehicle)
        Assert.Equal(Game.Ship.PrimaryColor, deck.PrimaryColor)
        Assert.Equal(Game.Ship.SecondaryColor, deck.SecondaryColor)
        Assert.Equal("elevatorf (0, 0, 0)", At("mod_col_1"))
        Assert.Equal("elevatorr (0, 0, 0)", At("mod_col_2"))
        Assert.Equal("garagedoorf (0, -20, 0)", At("mod_col_3"))
        Assert.Equal("garagedoorr (0, -20, 0)", At("mod_col_4"))
        ' One guide plate model serves three bones.
        For Each bone As String In {"mod_col_5", "misc_a", "misc_b"}
            Assert.Equal("guideplate (0, 0, 0)", At(bone))
        Next
        Assert.Equal("stt_prop_track_slowdown_t2 (0, 0, 0)", At("misc_p"))
        ' The player, the carrier, its hangar deck, 8 parts, and 9 + 14 aircraft.
        Assert.Equal(34, GameState.Entities.Count)
        ' The handles before and after another 1000 frames must match, so once setup is done it
        ' neither adds nor replaces a part.
        Dim before As Integer() = GameState.Entities.Select(Function(entity) entity.Handle).ToArray()
        Run("frames 1000")
        Assert.Equal(before, GameState.Entities.Select(Function(entity) entity.Handle).ToArray())
    End Sub

    <Fact>
    Public Sub AtlnRebuildsEveryPartWithoutDoublingAny()
        Run("frames 1000")
        Dim elevator As Entity = Game.Part("mod_col_1")
        ' ATLN deletes the old parts and builds them again: the old elevator no longer exists
        ' while a new one sits at mod_col_1. The counts stay at one deck, three plates and 34
        ' entities in all.
        Run("cheat ATLN", "frames 1000")
        Assert.False(elevator.Exists)
        Assert.Equal("elevatorf (0, 0, 0)", At("mod_col_1"))
        Assert.Equal(1, Count("cv16lnextra"))
        Assert.Equal(3, Count("guideplate"))
        Assert.Equal(34, GameState.Entities.Count)
    End Sub

    <Fact>
    Public Sub SinklnTurnsTheSinkingOnAndOff()
        Run("frames 1000")
        Assert.Contains("notification: Sinking Now...", Run("cheat SINKLN"))
        Run("frames 10")
        ' The carrier starts at height 0 and sinks 0.265 a frame, so after 10 frames Z is -2.65,
        ' compared to three decimals.
        Assert.Equal(-10 * 0.265, Game.Ship.Position.Z, 3)
        Assert.Contains("notification: Stop Sinking Now...", Run("cheat SINKLN"))
        ' A second SINKLN stops it, and Z holds over the next 10 frames.
        Dim stopped As Single = Game.Ship.Position.Z
        Run("frames 10")
        Assert.Equal(stopped, Game.Ship.Position.Z)
    End Sub

    <Fact>
    Public Sub WarplnPutsThePlayerInTheCarrier()
        Run("frames 1000", "vehicle j20", "cheat WARPLN")
        Assert.True(GameState.Player.CurrentVehicle = Game.Ship)
    End Sub

    <Fact>
    Public Sub ElevatorsGoDownAndBackUp()
        ' Pressing 74 near mod_col_1 lowers the front elevator to -11 within 600 frames and leaves
        ' the rear one. Near mod_col_4, the rear garage door, the same key works the rear
        ' elevator.
        Run("frames 1000", "goto mod_col_1", "press 74", "frames 600")
        Assert.Equal("elevatorf (0, 0, -11)", At("mod_col_1"))
        Assert.Equal("elevatorr (0, 0, 0)", At("mod_col_2"))
        Run("press 74", "frames 600")
        Assert.Equal("elevatorf (0, 0, 0)", At("mod_col_1"))
        Run("goto mod_col_4", "press 74", "frames 600")
        Assert.Equal("elevatorr (0, 0, -11)", At("mod_col_2"))
    End Sub

    <Fact>
    Public Sub GuidePlatesRiseAndFall()
        Assert.Contains(GuidePlateHelp, Run("frames 1000", "goto misc_a", "frames 1"))
        ' The plate at misc_a tilts to -56 on X in 40 frames while the plate at mod_col_5 stays
        ' flat, so a press works only the plate nearby. A second press lowers it back.
        Run("press 74", "frames 40")
        Assert.Equal(-56, Game.Part("misc_a").AttachRotation.X, 3)
        Assert.Equal(0, Game.Part("mod_col_5").AttachRotation.X)
        Run("press 74", "frames 40")
        Assert.Equal(0, Game.Part("misc_a").AttachRotation.X, 3)
    End Sub

    <Fact>
    Public Sub PartsAnswerOnlyWithinTheirDistance()
        Run("frames 1000", "leave")
        Dim plate As Vector3 = Game.Ship.GetBoneCoord("misc_b")
        ' Guide plates answer up to 10 above their bone and elevators up to 15, and 10.1 and 15.1
        ' are just outside.
        GameState.Player.Position = plate + New Vector3(0, 0, 10.1F)
        Assert.DoesNotContain(GuidePlateHelp, Run("frames 1"))
        GameState.Player.Position = plate + New Vector3(0, 0, 10)
        Assert.Contains(GuidePlateHelp, Run("frames 1"))
        Dim elevator As Vector3 = Game.Ship.GetBoneCoord("mod_col_4")
        GameState.Player.Position = elevator + New Vector3(0, 0, 15.1F)
        Run("press 74")
        Assert.Equal("elevatorr (0, 0, 0)", At("mod_col_2"))
        GameState.Player.Position = elevator + New Vector3(0, 0, 15)
        Run("press 74")
        ' A press from within reach moves the rear elevator 0.02 down at once. At that rate the
        ' -11 reached in ElevatorsGoDownAndBackUp takes 550 steps, inside its 600 frames.
        Assert.Equal("elevatorr (0, 0, -0.02)", At("mod_col_2"))
    End Sub

    <Fact>
    Public Sub APartKnockedOffIsDeleted()
        Run("frames 1000")
        Dim door As Entity = Game.Part("mod_col_3")
        ' A detached part still exists until the next frame, when it is found off the carrier and
        ' deleted.
        Run("detach mod_col_3")
        Assert.True(door.Exists)
        Run("frames 1")
        Assert.False(door.Exists)
    End Sub

    <Fact>
    Public Sub AbortDeletesEveryPartAndAircraftAndTheSmoke()
        Run("frames 1000", "abort")
        ' Abort leaves only the player and the carrier, removes the smoke effect and sets the
        ' plate to REFRESHH.
        Assert.Equal({"player_zero", "cv16ln"}, GameState.Entities.Select(Function(entity) entity.Info.Name))
        Assert.Empty(GameState.Effects)
        Assert.Equal("REFRESHH", Game.Ship.NumberPlate)
    End Sub

    <Fact>
    Public Sub AChineseGameShowsTheChineseHelpTexts()
        ' The language is set by starting a new game with it.
        StartGame(Language.Chinese)
        Assert.Contains("help text: 按 ~INPUT_VEH_HEADLIGHT~ 控制擋焰板。", Run("frames 1000", "goto mod_col_5", "frames 1"))
    End Sub

    <Fact>
    Public Sub AnErrorInATickIsLoggedAndTheNextTicksRunOn()
        Dim log As String = Path.Combine(Folder, "scripts", "TELDAZA-CV16LN.log")
        File.Delete(log)
        ' Taking the front elevator's model out makes setup fail with a NullReferenceException
        ' inside ZENDEVIA.Helper.AttachTo. The log is deleted first so that only this run's errors
        ' are read.
        Dim elevator As Integer = New Model("elevatorf").Hash
        Dim info As ModelInfo = GameState.Models(elevator)
        GameState.Models.Remove(elevator)
        Run("frames 1000")
        Assert.Contains("Object reference not set to an instance of an object", File.ReadAllText(log))
        Assert.Contains("ZENDEVIA.Helper.AttachTo", File.ReadAllText(log))
        ' The failed setup leaves the plate unset. Once the model is back, later ticks run setup
        ' again and mark the ship ready.
        Assert.NotEqual("SHIPREDY", Game.Ship.NumberPlate)
        GameState.Models.Add(elevator, info)
        Run("frames 1000")
        Assert.Equal("SHIPREDY", Game.Ship.NumberPlate)
    End Sub

    <Fact>
    Public Sub GarageDoorsOpenAndClose()
        Const help As String = "help text: Press ~INPUT_THROW_GRENADE~ to Open/Close Garage Door.~n~Press ~INPUT_VEH_HEADLIGHT~ to Use Elevator."
        Assert.Contains(help, Run("frames 1000", "goto mod_col_3", "frames 1"))
        ' Pressing 58 raises the front garage door to 8 in 200 frames and leaves the rear one.
        ' Near mod_col_2, the rear elevator, the same key works the rear door.
        Run("press 58", "frames 200")
        Assert.Equal("garagedoorf (0, -20, 8)", At("mod_col_3"))
        Assert.Equal("garagedoorr (0, -20, 0)", At("mod_col_4"))
        Run("press 58", "frames 200")
        Assert.Equal("garagedoorf (0, -20, 0)", At("mod_col_3"))
        Run("goto mod_col_2", "press 58", "frames 200")
        Assert.Equal("garagedoorr (0, -20, 8)", At("mod_col_4"))
    End Sub

    <Fact>
    Public Sub FunnelSmokeGrowsWithSpeedAndGoesWithTheCarrier()
        Run("frames 1000", "speed 50", "frames 1")
        ' Single fails unless exactly one effect exists, so all the funnel smoke is one effect on
        ' the carrier's exhaust bone.
        Dim smoke As Effect = GameState.Effects.Values.Single()
        Assert.Equal("core/ent_amb_smoke_foundry_white", smoke.Asset & "/" & smoke.Name)
        Assert.True(smoke.Entity = Game.Ship)
        Assert.Equal(Game.Ship.GetBoneIndex("exhaust"), smoke.Bone)
        Assert.Equal(New Vector3(1, 1, 1), smoke.Colour)
        Assert.Equal(0.86F, smoke.Alpha)
        Assert.Equal(3000, smoke.FarClip)
        Assert.Equal(3.5F, smoke.Scale)
        Assert.Equal(30, smoke.Offset.Z, 3)
        ' The scale follows speed: 3.5 at speed 50 and 4 at 150.
        Run("speed 150", "frames 1")
        Assert.Equal(4, smoke.Scale)
        ' A wrecked carrier loses its smoke within two frames, and the smoke comes back the frame
        ' after its health is restored.
        Run("wreck ship", "frames 2")
        Assert.Empty(GameState.Effects)
        Game.Ship.Health = 1000
        Run("frames 1")
        Assert.Single(GameState.Effects)
    End Sub
End Class
