' Spawns, animates and removes the moving parts of a ship vehicle, and runs a smoke effect on its
' exhaust bone. When the player's last vehicle has the ship model and its plate lacks the ready
' marker, AttachShip attaches a companion vehicle and props to named bones of the ship. It then
' writes the marker so that setup runs once. Each tick, CV16LN handles cheat strings, moves the
' elevators and guide plates on a nearby headlight press, and deletes parts that are no longer
' attached. Funnels reads the shared CV16LN.liaoning field to run a looped smoke effect sized by
' speed, and on abort both classes remove what they made.
Imports System.Drawing
Imports System.Windows.Forms

Imports GTA
Imports GTA.Native
Imports GTA.Math

''' <summary>
''' Holds the ship, its spawned parts and each part's current offset. The ship field is shared, so
''' Funnels reads it without a reference to this instance.
''' </summary>
Public Class CV16LN
    Inherits Script
    ''' <summary>
    ''' While True, each tick pushes the ship downward. The SINKLN cheat toggles it.
    ''' </summary>
    Dim sinking As Boolean = False
    ''' <summary>
    ''' Compared with the player's last vehicle to decide which vehicle is the ship.
    ''' </summary>
    Public Shared CV16LNHash As Model = "cv16ln"

    Public ele_front As Model = "elevatorf"
    Public ele_rear As Model = "elevatorr"

    Public slow_down As Model = "stt_prop_track_slowdown_t2"

    ''' <summary>
    ''' All three plates use the same model and differ only in the bone each one is attached to.
    ''' </summary>
    Public gde_plate_left As Model = "guideplate"
    Public gde_plate_right As Model = "guideplate"
    Public gde_plate_rear As Model = "guideplate"

    Public Shared player As Ped
    Public Shared captain As Ped
    Public Shared liaoning As Vehicle
    ''' <summary>
    ''' Companion vehicle that AttachShip attaches to the ship's chassis bone. OnTick deletes it
    ''' whenever it is found detached.
    ''' </summary>
    Public Shared extra As Vehicle
    Public ele_front_prop As Prop
    Public ele_rear_prop As Prop

    Public plate_left_prop As Prop
    Public plate_right_prop As Prop
    Public plate_rear_prop As Prop

    Public slow_down_prop As Prop

    Public Shared posoffset As Vector3 = Vector3.Zero
    Public Shared rotoffset As Vector3 = Vector3.Zero

    ''' <summary>
    ''' Vertical offset of each elevator from its bone: 0 at rest, -11 when lowered. Select Case in
    ''' OnTick acts only on these exact values, so each move ends by snapping the value.
    ''' </summary>
    Public ele_front_Z As Single = 0
    Public ele_rear_Z As Single = 0

    ''' <summary>
    ''' Angle factor of each guide plate: 0 when flat, 2.8 when raised. The X rotation applied to
    ''' the prop is this value times -20.
    ''' </summary>
    Public plate_left_Z As Single = 0
    Public plate_right_Z As Single = 0
    Public plate_rear_Z As Single = 0

    Public lnList As New List(Of Vehicle)

    ''' <summary>
    ''' Help strings picked by game language in the constructor. They are Public Shared, so code
    ''' outside this class can read them; here only helpGP is displayed.
    ''' </summary>
    Public Shared helpGP As String
    Public Shared helpEle As String
    Public Shared helpHK As String
    Public Shared helpUH As String
    Public Shared helpFS As String
    Public Sub New()

        ' Only Chinese gets translated text, and every other language falls back to English. The
        ' tilde tokens are game input and newline markers and are kept the same in both languages.
        If Game.Language = GTA.Language.Chinese Then
            helpGP = "按 ~INPUT_VEH_HEADLIGHT~ 控制擋焰板。"
            helpEle = "按 ~INPUT_THROW_GRENADE~ 使用機庫大門。~n~按 ~INPUT_VEH_HEADLIGHT~ 使用升降台。"
            helpHK = "按 ~INPUT_VEH_DUCK~ 鎖定"
            helpUH = "按 ~INPUT_VEH_DUCK~ 解放"
            helpFS = "。"
        Else
            helpGP = "Press ~INPUT_VEH_HEADLIGHT~ to Raise/Release Guide Plate."
            helpEle = "Press ~INPUT_THROW_GRENADE~ to Open/Close Garage Door.~n~Press ~INPUT_VEH_HEADLIGHT~ to Use Elevator."
            helpHK = "Press ~INPUT_VEH_DUCK~ to Hook "
            helpUH = "Press ~INPUT_VEH_DUCK~ to Unhook "
            helpFS = "."
        End If
    End Sub

    ''' <summary>
    ''' Runs every frame: finds the ship, sets it up once, then handles cheats, moving parts and
    ''' cleanup. An exception is logged and ends that tick, so one failing step skips the rest of
    ''' that frame.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles MyClass.Tick
        Try
            ' The ship comes from the player's last vehicle, so it stays tracked after the player
            ' gets out. The plate decides whether setup is still needed, and AttachShip writes
            ' SHIPREDY only after every part is attached.
            If Game.Player.Character.LastVehicle.Model = CV16LNHash Then
                player = Game.Player.Character
                liaoning = Game.Player.Character.LastVehicle
                If Not liaoning.NumberPlate = "SHIPREDY" Then
                    AttachShip()
                End If
            End If
            ' liaoning keeps the last ship found, so everything below still runs after the player
            ' has moved to another vehicle.
            If Not (liaoning = Nothing) Then
                If sinking Then
                    ' The force is applied again every frame while sinking is True, so the ship
                    ' keeps going down until the flag is toggled off.
                    liaoning.ApplyForce(New Vector3(0, 0, -0.265F), Vector3.Zero, ForceType.MaxForceRot)
                End If
                ' Forces a fresh setup even when the plate already carries the marker.
                If Helper.Cheating("ATLN") Then
                    AttachShip()
                End If
                If Helper.Cheating("SINKLN") Then
                    sinking = Not sinking
                    If sinking Then
                        UI.Notify("Sinking Now...")
                    Else
                        UI.Notify("Stop Sinking Now...")
                    End If
                End If
                ' Puts the player straight into the ship's driver seat.
                If Helper.Cheating("WARPLN") Then
                    player.Task.WarpIntoVehicle(liaoning, VehicleSeat.Driver)
                End If
                'elevators
                If World.GetDistance(liaoning.GetBoneCoord("mod_col_3"), player.Position) <= 15 Or _
                World.GetDistance(liaoning.GetBoneCoord("mod_col_1"), player.Position) <= 15 Then
                    ' The front elevator responds within 15 units of bone mod_col_3 or mod_col_1.
                    ' Each step moves 0.02 and calls Wait(1), so a full trip takes 550 steps (11 /
                    ' 0.02) spread over many frames, and the rest of this tick waits until it
                    ' ends.
                    If Game.IsControlJustPressed(0, GTA.Control.VehicleHeadlight) Then
                        ' A value other than exactly 0 or -11 matches neither case, and the press
                        ' is then ignored.
                        Select Case ele_front_Z
                            Case 0
                                If Not ele_front_prop = Nothing Then
                                    Do Until ele_front_Z <= -11
                                        ele_front_Z -= 0.02
                                        Helper.AttachTo(ele_front_prop, liaoning, liaoning.GetBoneIndex("mod_col_1"), New Vector3(0, 0, ele_front_Z), Vector3.Zero)
                                        Wait(1)
                                    Loop
                                End If
                                ' Summed 0.02 steps in Single do not land exactly on -11, so the
                                ' value is snapped; without it Case -11 would never match. The
                                ' value is set even when the prop is missing, so the toggle state
                                ' still flips.
                                ele_front_Z = -11
                            Case -11
                                If Not ele_front_prop = Nothing Then
                                    Do Until ele_front_Z >= 0
                                        ele_front_Z += 0.02
                                        Helper.AttachTo(ele_front_prop, liaoning, liaoning.GetBoneIndex("mod_col_1"), New Vector3(0, 0, ele_front_Z), Vector3.Zero)
                                        Wait(1)
                                    Loop
                                End If
                                ele_front_Z = 0
                        End Select
                    End If
                End If
                ' The rear elevator mirrors the front one on bones mod_col_4 and mod_col_2, with
                ' the same range, step size and end values.
                If World.GetDistance(liaoning.GetBoneCoord("mod_col_4"), player.Position) <= 15 Or _
                World.GetDistance(liaoning.GetBoneCoord("mod_col_2"), player.Position) <= 15 Then
                    If Game.IsControlJustPressed(0, GTA.Control.VehicleHeadlight) Then
                        Select Case ele_rear_Z
                            Case 0
                                If Not ele_rear_prop = Nothing Then
                                    Do Until ele_rear_Z <= -11
                                        ele_rear_Z -= 0.02
                                        Helper.AttachTo(ele_rear_prop, liaoning, liaoning.GetBoneIndex("mod_col_2"), New Vector3(0, 0, ele_rear_Z), Vector3.Zero)
                                        Wait(1)
                                    Loop
                                End If
                                ele_rear_Z = -11
                            Case -11
                                If Not ele_rear_prop = Nothing Then
                                    Do Until ele_rear_Z >= 0
                                        ele_rear_Z += 0.02
                                        Helper.AttachTo(ele_rear_prop, liaoning, liaoning.GetBoneIndex("mod_col_2"), New Vector3(0, 0, ele_rear_Z), Vector3.Zero)
                                        Wait(1)
                                    Loop
                                End If
                                ele_rear_Z = 0
                        End Select
                    End If
                End If
                'guide plates
                If World.GetDistance(liaoning.GetBoneCoord("mod_col_5"), player.Position) <= 10 Then
                    ' The help text must be drawn again every frame, so it shows only while the
                    ' player stays within 10 units of bone mod_col_5.
                    Helper.DisplayHelpTextThisFrame(helpGP, -1)
                    ' The headlight control also drives both elevators. A player within range of
                    ' several parts moves each of them in turn on one press.
                    If Game.IsControlJustPressed(0, GTA.Control.VehicleHeadlight) Then
                        Select Case plate_left_Z
                            Case 0
                                If Not plate_left_prop = Nothing Then
                                    ' Each step is 0.1, so raising takes 28 frames. The X
                                    ' rotation is plate_left_Z * -20, which gives about -56
                                    ' degrees at 2.8. The loop ends half a step short of 2.8, as
                                    ' the summed steps fall just under 2.8 and one more would end
                                    ' at 2.9.
                                    Do Until plate_left_Z >= 2.75
                                        plate_left_Z += 0.1
                                        Helper.AttachTo(plate_left_prop, liaoning, liaoning.GetBoneIndex("mod_col_5"), Vector3.Zero, New Vector3(plate_left_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                ' Snapped to exactly 2.8F so that Case 2.8F matches on the next
                                ' press; the loop stops near 2.8 but not on that exact Single
                                ' value.
                                plate_left_Z = 2.8F
                            Case 2.8F
                                If Not plate_left_prop = Nothing Then
                                    ' Lowering steps down by 0.1 until the value is at or below
                                    ' 0.1. The stored value is then set to 0 so that Case 0
                                    ' matches next time.
                                    Do Until plate_left_Z <= 0.1
                                        plate_left_Z -= 0.1
                                        Helper.AttachTo(plate_left_prop, liaoning, liaoning.GetBoneIndex("mod_col_5"), Vector3.Zero, New Vector3(plate_left_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                plate_left_Z = 0
                        End Select
                    End If
                End If
                ' The right plate repeats the left plate's logic on bone misc_a, with the same
                ' range, steps and end values.
                If World.GetDistance(liaoning.GetBoneCoord("misc_a"), player.Position) <= 10 Then
                    Helper.DisplayHelpTextThisFrame(helpGP, -1)
                    If Game.IsControlJustPressed(0, GTA.Control.VehicleHeadlight) Then
                        Select Case plate_right_Z
                            Case 0
                                If Not plate_right_prop = Nothing Then
                                    Do Until plate_right_Z >= 2.75
                                        plate_right_Z += 0.1
                                        Helper.AttachTo(plate_right_prop, liaoning, liaoning.GetBoneIndex("misc_a"), Vector3.Zero, New Vector3(plate_right_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                plate_right_Z = 2.8F
                            Case 2.8F
                                If Not plate_right_prop = Nothing Then
                                    Do Until plate_right_Z <= 0.1
                                        plate_right_Z -= 0.1
                                        Helper.AttachTo(plate_right_prop, liaoning, liaoning.GetBoneIndex("misc_a"), Vector3.Zero, New Vector3(plate_right_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                plate_right_Z = 0
                        End Select
                    End If
                End If

                ' The rear plate repeats the same logic on bone misc_b.
                If World.GetDistance(liaoning.GetBoneCoord("misc_b"), player.Position) <= 10 Then
                    Helper.DisplayHelpTextThisFrame(helpGP, -1)
                    If Game.IsControlJustPressed(0, GTA.Control.VehicleHeadlight) Then
                        Select Case plate_rear_Z
                            Case 0
                                If Not plate_rear_prop = Nothing Then
                                    Do Until plate_rear_Z >= 2.75
                                        plate_rear_Z += 0.1
                                        Helper.AttachTo(plate_rear_prop, liaoning, liaoning.GetBoneIndex("misc_b"), Vector3.Zero, New Vector3(plate_rear_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                plate_rear_Z = 2.8F
                            Case 2.8F
                                If Not plate_rear_prop = Nothing Then
                                    Do Until plate_rear_Z <= 0.1
                                        plate_rear_Z -= 0.1
                                        Helper.AttachTo(plate_rear_prop, liaoning, liaoning.GetBoneIndex("misc_b"), Vector3.Zero, New Vector3(plate_rear_Z * -20, 0, 0))
                                        Wait(1)
                                    Loop
                                End If
                                plate_rear_Z = 0
                        End Select
                    End If
                End If

                ' Cleanup pass: any part no longer attached to the ship is deleted on each tick.
                ' The field keeps its reference, and the next AttachShip deletes and recreates
                ' every part.
                If Not extra = Nothing Then
                    If Not extra.IsAttachedTo(liaoning) Then
                        extra.Delete()
                    End If
                End If

                If Not ele_front_prop = Nothing Then
                    If Not ele_front_prop.IsAttachedTo(liaoning) Then
                        ele_front_prop.Delete()
                    End If
                End If
                If Not ele_rear_prop = Nothing Then
                    If Not ele_rear_prop.IsAttachedTo(liaoning) Then
                        ele_rear_prop.Delete()
                    End If
                End If

                If Not plate_left_prop = Nothing Then
                    If Not plate_left_prop.IsAttachedTo(liaoning) Then
                        plate_left_prop.Delete()
                    End If
                End If
                If Not plate_right_prop = Nothing Then
                    If Not plate_right_prop.IsAttachedTo(liaoning) Then
                        plate_right_prop.Delete()
                    End If
                End If
                If Not plate_rear_prop = Nothing Then
                    If Not plate_rear_prop.IsAttachedTo(liaoning) Then
                        plate_rear_prop.Delete()
                    End If
                End If

                ' The garage door props live in shared GarageDoors fields but are created by
                ' AttachShip, so they get the same cleanup here.
                If Not GarageDoors.grg_doorf_prop = Nothing Then
                    If Not GarageDoors.grg_doorf_prop.IsAttachedTo(liaoning) Then
                        GarageDoors.grg_doorf_prop.Delete()
                    End If
                End If
                If Not GarageDoors.grg_doorr_prop = Nothing Then
                    If Not GarageDoors.grg_doorr_prop.IsAttachedTo(liaoning) Then
                        GarageDoors.grg_doorr_prop.Delete()
                    End If
                End If

                If Not slow_down_prop = Nothing Then
                    If Not slow_down_prop.IsAttachedTo(liaoning) Then
                        slow_down_prop.Delete()
                    End If
                End If

            End If
        Catch ex As Exception
            ' The message and stack trace go to Logger, and later ticks still run.
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    Public Sub OnKeyDown(o As Object, e As KeyEventArgs) Handles MyClass.KeyDown
        Try
            'testing only

        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Builds the parts in a fixed order: companion vehicle, two elevators, three guide plates, two
    ''' garage doors, the slow down prop, then the companion vehicle again. Each old instance is
    ''' deleted first, so repeated calls do not pile up props. Each new one is created at the ship's
    ''' position and attached to its bone. The plate marker is written last, so a failure partway
    ''' leaves it unset and OnTick calls this again on a later tick.
    ''' </summary>
    Public Sub AttachShip()
        Try

            ' Two seconds pass before anything spawns; because OnTick calls this method, that tick
            ' waits too.
            Wait(2000)
            If Not extra = Nothing Then
                extra.Delete()
            End If
            ' The companion vehicle takes the ship's colours, is made invincible and is attached
            ' to the chassis bone with no offset.
            extra = World.CreateVehicle(New Model("cv16lnextra"), liaoning.Position)
            extra.PrimaryColor = liaoning.PrimaryColor
            extra.SecondaryColor = liaoning.SecondaryColor
            extra.EngineRunning = True

            extra.IsInvincible = True
            Helper.AttachTo(extra, liaoning, liaoning.GetBoneIndex("chassis"), Vector3.Zero, Vector3.Zero)
            Wait(500)
            If Not ele_front_prop = Nothing Then
                ele_front_prop.Delete()
            End If
            ele_front_prop = World.CreateProp(ele_front, liaoning.Position, True, False)

            Helper.AttachTo(ele_front_prop, liaoning, liaoning.GetBoneIndex("mod_col_1"), Vector3.Zero, Vector3.Zero)
            ' A new part starts at rest, so its stored height does too.
            ele_front_Z = 0
            Wait(500)

            If Not ele_rear_prop = Nothing Then
                ele_rear_prop.Delete()
            End If
            ele_rear_prop = World.CreateProp(ele_rear, liaoning.Position, True, False)

            Helper.AttachTo(ele_rear_prop, liaoning, liaoning.GetBoneIndex("mod_col_2"), Vector3.Zero, Vector3.Zero)
            ele_rear_Z = 0
            Wait(500)

            'guide plates

            If Not plate_left_prop = Nothing Then
                plate_left_prop.Delete()
            End If
            plate_left_prop = World.CreateProp(gde_plate_left, liaoning.Position, True, False)

            Helper.AttachTo(plate_left_prop, liaoning, liaoning.GetBoneIndex("mod_col_5"), Vector3.Zero, Vector3.Zero)
            plate_left_Z = 0
            Wait(500)

            If Not plate_right_prop = Nothing Then
                plate_right_prop.Delete()
            End If
            plate_right_prop = World.CreateProp(gde_plate_right, liaoning.Position, True, False)

            Helper.AttachTo(plate_right_prop, liaoning, liaoning.GetBoneIndex("misc_a"), Vector3.Zero, Vector3.Zero)
            plate_right_Z = 0
            Wait(500)

            If Not plate_rear_prop = Nothing Then
                plate_rear_prop.Delete()
            End If
            plate_rear_prop = World.CreateProp(gde_plate_rear, liaoning.Position, True, False)

            Helper.AttachTo(plate_rear_prop, liaoning, liaoning.GetBoneIndex("misc_b"), Vector3.Zero, Vector3.Zero)
            plate_rear_Z = 0
            Wait(500)

            'garage doors

            If Not GarageDoors.grg_doorf_prop = Nothing Then
                GarageDoors.grg_doorf_prop.Delete()
            End If
            GarageDoors.grg_doorf_prop = World.CreateProp(GarageDoors.grg_door_f, liaoning.Position, True, False)

            ' Garage doors sit -20 on Y from bones mod_col_3 and mod_col_4, and their stored
            ' heights in GarageDoors are reset to 0.
            Helper.AttachTo(GarageDoors.grg_doorf_prop, liaoning, liaoning.GetBoneIndex("mod_col_3"), New Vector3(0, -20, 0), Vector3.Zero)
            GarageDoors.grg_doorf_Z = 0
            Wait(500)

            If Not GarageDoors.grg_doorr_prop = Nothing Then
                GarageDoors.grg_doorr_prop.Delete()
            End If
            GarageDoors.grg_doorr_prop = World.CreateProp(GarageDoors.grg_door_r, liaoning.Position, True, False)

            Helper.AttachTo(GarageDoors.grg_doorr_prop, liaoning, liaoning.GetBoneIndex("mod_col_4"), New Vector3(0, -20, 0), Vector3.Zero)
            GarageDoors.grg_doorr_Z = 0
            Wait(500)

            If Not slow_down_prop = Nothing Then
                slow_down_prop.Delete()
            End If
            slow_down_prop = World.CreateProp(slow_down, liaoning.Position, True, False)

            ' The slow down prop sits on bone misc_p with no offset and has no movement state.
            Helper.AttachTo(slow_down_prop, liaoning, liaoning.GetBoneIndex("misc_p"), Vector3.Zero, Vector3.Zero)
            Wait(500)

            ' The companion vehicle is deleted and created again with the same settings, so the
            ' one left after setup is created after all the props.
            If Not extra = Nothing Then
                extra.Delete()
            End If
            extra = World.CreateVehicle(New Model("cv16lnextra"), liaoning.Position)
            extra.PrimaryColor = liaoning.PrimaryColor
            extra.SecondaryColor = liaoning.SecondaryColor
            extra.EngineRunning = True

            extra.IsInvincible = True
            Helper.AttachTo(extra, liaoning, liaoning.GetBoneIndex("chassis"), Vector3.Zero, Vector3.Zero)

            ' These are called only after every part above exists.
            AttachLN.spawnDefault()
            AttachXtra.spawnDefault()

            ' OnTick checks this marker; once it is set, automatic setup stops until the plate
            ' changes.
            liaoning.NumberPlate = "SHIPREDY"
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try

    End Sub

    ''' <summary>
    ''' Deletes the companion vehicle and this class's props, then changes the plate so that OnTick
    ''' finds no marker and sets the ship up again. The garage door props are not deleted here.
    ''' </summary>
    Public Sub OnAbort() Handles MyClass.Aborted

        If Not extra = Nothing Then
            extra.Delete()
        End If

        If Not ele_front_prop = Nothing Then
            ele_front_prop.Delete()
        End If
        If Not ele_rear_prop = Nothing Then
            ele_rear_prop.Delete()
        End If

        If Not plate_left_prop = Nothing Then
            plate_left_prop.Delete()
        End If
        If Not plate_right_prop = Nothing Then
            plate_right_prop.Delete()
        End If
        If Not plate_rear_prop = Nothing Then
            plate_rear_prop.Delete()
        End If

        If Not slow_down_prop = Nothing Then
            slow_down_prop.Delete()
        End If

        If Not liaoning = Nothing Then
            liaoning.NumberPlate = "REFRESHH"
        End If

    End Sub
End Class

''' <summary>
''' Runs a looped smoke effect on the ship's exhaust bone. It starts once per live ship and is
''' resized each frame from the ship's speed.
''' </summary>
Public Class Funnels
    Inherits Script

    ''' <summary>
    ''' True once the effect has started. It stops a second start and tells RemoveFunnels there is
    ''' something to remove.
    ''' </summary>
    Private bVehicledInit As Boolean = False
    ''' <summary>
    ''' One shared effect object on the core particle asset serves the whole script.
    ''' </summary>
    Public Shared exhaust As New LoopedPTFX("core", "ent_amb_smoke_foundry_white")

    Public Sub New()
    End Sub

    Private Sub RunFrame(sender As Object, e As EventArgs) Handles MyClass.Tick
        Try
            If Not CV16LN.liaoning = Nothing Then
                If CV16LN.liaoning.IsAlive Then

                    If Not bVehicledInit Then
                        ' Start is called four times on the same effect object at the exhaust bone
                        ' with scale 3. Each call is followed by a native call on its handle with
                        ' 3000.0.
                        For i As Integer = 0 To 3
                            If Not exhaust.IsLoaded Then exhaust.Load()
                            exhaust.Start(CV16LN.liaoning, Vector3.Zero, 3, Vector3.Zero, CV16LN.liaoning.GetBoneIndex("exhaust"))
                            Native.Function.Call(CType(&HDCB194B85EF7B541UL, Hash), exhaust.Handle, 3000.0)
                        Next
                        bVehicledInit = True
                    End If

                    exhaust.Colour = Color.White
                    exhaust.Alpha = 0.86F
                    ' Scale grows with speed and is capped at 4: speed 50 gives 3.5, and speed 150
                    ' would give 4.5 but is clamped to 4.0.
                    Dim tmpSize As Single = 3.0 + (CV16LN.liaoning.Speed / 100)
                    If tmpSize >= 4.0 Then
                        tmpSize = 4.0F
                    End If
                    exhaust.Scale = tmpSize

                    ' The Z offset rises 0.6 per unit of speed, so speed 10 gives 6, and the
                    ' ship's rotation is passed as the rotation.
                    exhaust.SetOffsets(New Vector3(0, 0, CV16LN.liaoning.Speed * 0.6), CV16LN.liaoning.Rotation)

                Else
                    ' A dead ship has its effect removed, and the flag reset lets the effect start
                    ' again once a live ship is present.
                    RemoveFunnels()
                End If
            End If
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Acts only once the effect has started, so repeated calls while the ship stays dead do
    ''' nothing after the first.
    ''' </summary>
    Private Sub RemoveFunnels()
        If bVehicledInit Then
            exhaust.Remove()
            bVehicledInit = False
        End If

    End Sub

    ''' <summary>
    ''' Removes the effect when the script stops, using the same guard as RemoveFunnels.
    ''' </summary>
    Public Sub OnAbort() Handles MyClass.Aborted
        RemoveFunnels()
    End Sub
End Class
