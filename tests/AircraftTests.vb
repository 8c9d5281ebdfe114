Imports System.IO
Imports GTA
Imports GTA.Math
Imports ScriptHost
Imports Xunit

''' <summary>
''' The aircraft on the main deck (AttachLN) and on the hangar deck (AttachXtra).
''' </summary>
Public Class AircraftTests
    Inherits GameTest

    ''' <summary>
    ''' Looks up each space-separated bone under the deck prefix ("" for the main deck, "hangar "
    ''' for the hangar deck) and joins the At results in order, so one assertion checks a whole row.
    ''' On a fresh game, Slots("hangar ", "misc_a misc_b") gives "haitun (0, 0, 1.15), haitun (0, 0,
    ''' 1.15)".
    ''' </summary>
    Private Function Slots(deck As String, bones As String) As String
        Return String.Join(", ", bones.Split(" "c).Select(Function(bone) At(deck & bone)))
    End Function

    <Fact>
    Public Sub EachDeckGetsItsDefaultAircraft()
        ' A thousand frames give the scripts time to finish setup before any slot is read, and
        ' most tests here start the same way.
        Run("frames 1000")
        ' Each model sits at its own height above the bone, the same on every slot it takes: j31b
        ' 1.6, j15a 2.2, mh65c 0.9 and haitun 1.15.
        Assert.Equal("j31b (0, 0, 1.6), j31b (0, 0, 1.6), j15a (0, 0, 2.2), j15a (0, 0, 2.2), j15a (0, 0, 2.2), mh65c (0, 0, 0.9), " &
                     "j31b (0, 0, 1.6), j31b (0, 0, 1.6), mh65c (0, 0, 0.9)", Slots("", "misc_f misc_g misc_h misc_i misc_j misc_k misc_m misc_n misc_o"))
        Assert.Equal("haitun (0, 0, 1.15), haitun (0, 0, 1.15), j31b (0, 0, 1.6), j31b (0, 0, 1.6), j31b (0, 0, 1.6), j31b (0, 0, 1.6), " &
                     "j15a (0, 0, 2.2), j15a (0, 0, 2.2), j15a (0, 0, 2.2), j15a (0, 0, 2.2), haitun (0, 0, 1.15), haitun (0, 0, 1.15), " &
                     "mh65c (0, 0, 0.9), mh65c (0, 0, 0.9)", Slots("hangar ", "misc_a misc_b misc_c misc_d misc_e misc_f misc_g misc_h misc_i misc_j misc_k misc_m misc_n misc_o"))
    End Sub

    <Fact>
    Public Sub IniKeysOfZeroAndModelsTheGameLacksLeaveSlotsEmpty()
        Dim ini As String = Path.Combine(Folder, "scripts", "TELDAZA-CV16LN.ini")
        Dim shipped As String = File.ReadAllText(ini)
        Try
            ' The ini is read when StartGame runs the scripts' Shared initialisers. The shipped
            ' file can therefore be restored in Finally right after, and it is restored even if
            ' StartGame throws, so later tests read the shipped values.
            File.WriteAllText(ini, "[VEHICLELOADERLN]" & vbCrLf & "MISC_F=0" & vbCrLf & "[VEHICLELOADERXT]" & vbCrLf & "MISC_C=0" & vbCrLf)
            StartGame(Language.American)
        Finally
            File.WriteAllText(ini, shipped)
        End Try
        ' Taking these hashes out of GameState.Models makes IS_MODEL_IN_CDIMAGE answer false for
        ' them. This happens before any frame runs, so setup already finds them missing.
        GameState.Models.Remove(New Model("mh65c").Hash)
        GameState.Models.Remove(New Model("j31b").Hash)
        Run("frames 1000")
        ' The ini zeroes misc_f, and misc_g and misc_k default to the removed j31b and mh65c,
        ' while misc_h keeps its j15a.
        Assert.Equal("nothing, nothing, j15a (0, 0, 2.2), nothing", Slots("", "misc_f misc_g misc_h misc_k"))
        Assert.Equal("haitun (0, 0, 1.15), nothing, nothing, j15a (0, 0, 2.2), nothing", Slots("hangar ", "misc_a misc_c misc_d misc_g misc_n"))
        ' An emptied slot still takes an aircraft: a J-20 brought there is offered the hook on
        ' both decks.
        Assert.Contains(HelpText("Hook J-20"), Run("vehicle j20", "goto misc_f", "frames 1"))
        Assert.Contains(HelpText("Hook J-20"), Run("goto hangar misc_c", "frames 1"))
    End Sub

    <Fact>
    Public Sub ReleaseThenParkOnTheMainDeck()
        ' The slot's own aircraft offers the unhook once the player is on foot next to it.
        Assert.Contains(HelpText("Unhook J-31B"), Run("frames 1000", "leave", "goto misc_f", "frames 1"))
        Dim jet As Vehicle = CType(Game.Part("misc_f"), Vehicle)
        ' Unhooking detaches the jet, unlocks it, drops its persistence and seats the player in
        ' it.
        Run("press 73")
        Assert.False(jet.IsAttachedTo(Game.Ship))
        Assert.Equal(VehicleLockStatus.Unlocked, jet.LockStatus)
        Assert.False(jet.IsPersistent)
        Assert.True(GameState.Player.CurrentVehicle = jet)
        ' The engine is started here so that parking can be seen to switch it off.
        jet.EngineRunning = True
        Assert.Contains(HelpText("Hook J-31B"), Run("frames 1"))
        ' Hooking again takes the player out. Within 200 frames the jet is back at misc_f with its
        ' usual offset, locked and persistent.
        Run("press 73", "frames 200")
        Assert.False(GameState.Player.IsInVehicle())
        Assert.Equal("j31b (0, 0, 1.6)", At("misc_f"))
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, jet.LockStatus)
        Assert.True(jet.IsPersistent)
        Assert.False(jet.EngineRunning)
        Assert.Contains(HelpText("Unhook J-31B"), Run("frames 1"))
    End Sub

    <Fact>
    Public Sub OnlyAnAllowedAircraftNearAFreeSlotOfItsKindParks()
        ' Frees the plane slot misc_f and the helicopter slot misc_k.
        Run("frames 1000", "leave", "goto misc_f", "press 73", "leave", "goto misc_k", "press 73", "leave")
        ' With misc_f and misc_k free, none of these gets the hook: the carrier's own deck model,
        ' a helicopter at the plane slot, a plane at the still occupied misc_g, and the J-20 at
        ' the helicopter slot misc_k.
        Assert.DoesNotContain("Hook", Run("vehicle cv16lnextra", "goto misc_f", "frames 1"))
        Assert.DoesNotContain("Hook", Run("vehicle haitun", "goto misc_f", "frames 1"))
        Assert.DoesNotContain("Hook", Run("vehicle j20", "goto misc_g", "frames 1"))
        Assert.DoesNotContain("Hook", Run("goto misc_k", "frames 1"))
        Dim slot As Vector3 = Game.Ship.GetBoneCoord("misc_f")
        ' At 6.1 above the bone the J-20 is too far and at 6 it is near enough, so the reach of a
        ' slot is 6 straight up.
        GameState.Player.CurrentVehicle.Position = slot + New Vector3(0, 0, 6.1F)
        Assert.DoesNotContain("Hook", Run("frames 1"))
        GameState.Player.CurrentVehicle.Position = slot + New Vector3(0, 0, 6)
        Assert.Contains(HelpText("Hook J-20"), Run("frames 1"))
        Run("press 73", "frames 200")
        ' The J-20 parks with its own height offset, 2.3.
        Assert.Equal("j20 (0, 0, 2.3)", At("misc_f"))
        Assert.Contains(HelpText("Hook Haitun"), Run("vehicle haitun", "goto misc_k", "frames 1"))
        Run("press 73", "frames 200")
        Assert.Equal("haitun (0, 0, 1.15)", At("misc_k"))
    End Sub

    <Fact>
    Public Sub AWreckOnTheMainDeckIsReleasedWithoutThePlayer()
        Run("frames 1000", "leave")
        Dim jet As Entity = Game.Part("misc_f")
        ' A wrecked aircraft is detached but not deleted, and the player is not seated in it. Its
        ' slot takes a J-20 at once.
        Run("wreck misc_f", "frames 1")
        Assert.True(jet.Exists)
        Assert.False(jet.IsAttachedTo(Game.Ship))
        Assert.False(GameState.Player.IsInVehicle())
        Assert.Contains(HelpText("Hook J-20"), Run("vehicle j20", "goto misc_f", "frames 1"))
    End Sub

    <Fact>
    Public Sub ReleaseThenParkOnTheHangarDeck()
        Assert.Contains(HelpText("Unhook Haitun"), Run("frames 1000", "leave", "goto hangar misc_a", "frames 1"))
        Dim helicopter As Vehicle = CType(Game.Part("hangar misc_a"), Vehicle)
        Run("press 73")
        ' On the hangar deck the released helicopter leaves the slot reading nothing, while the
        ' player is seated in it as on the main deck.
        Assert.Equal("nothing", At("hangar misc_a"))
        Assert.Equal(VehicleLockStatus.Unlocked, helicopter.LockStatus)
        Assert.True(GameState.Player.CurrentVehicle = helicopter)
        Assert.Contains(HelpText("Hook Haitun"), Run("frames 1"))
        Run("press 73", "frames 200")
        Assert.False(GameState.Player.IsInVehicle())
        Assert.Equal("haitun (0, 0, 1.15)", At("hangar misc_a"))
        Assert.Equal(VehicleLockStatus.CannotBeTriedToEnter, helicopter.LockStatus)
        Assert.True(helicopter.IsPersistent)
    End Sub

    <Fact>
    Public Sub AWreckOnTheHangarDeckIsReleasedWithoutThePlayer()
        Run("frames 1000", "leave", "goto hangar misc_f")
        Run("wreck hangar misc_a", "frames 1")
        Assert.Equal("nothing", At("hangar misc_a"))
        Assert.False(GameState.Player.IsInVehicle())
        ' A wreck empties hangar misc_a without seating the player. That slot then takes a Haitun
        ' but offers a J-20 no hook.
        Assert.DoesNotContain("Hook", Run("vehicle j20", "goto hangar misc_a", "frames 1"))
        Assert.Contains(HelpText("Hook Haitun"), Run("vehicle haitun", "goto hangar misc_a", "frames 1"))
    End Sub
End Class
