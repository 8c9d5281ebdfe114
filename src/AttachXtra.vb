' Lets the player park aircraft on fixed attachment bones of a carrier vehicle and take them back
' off, and can fill those bones with preset aircraft. Fourteen slots each pair a bone name with a
' shared name string and a shared Vehicle field; the string reads "Empty" while the slot is free
' and holds a display name while occupied. OnTick refreshes PlayerChar and Ship from CV16LN each
' frame, frees slots whose aircraft died, then offers an attach or a detach prompt for the nearest
' matching bone. spawnDefault reads Ship.Position, so a tick must have set Ship before it runs,
' and OnAbort deletes whatever vehicles the slots still hold.
Imports GTA
Imports GTA.Math

Public Class AttachXtra
    Inherits Script

    ''' <summary>
    ''' Slot name strings. Each one shares its letter with a bone on Ship and with a Vehicle field
    ''' below, and there is no l slot. OnTick treats the exact text "Empty" as a free slot and any
    ''' other text as occupied, so every code path that frees a slot writes "Empty" back.
    ''' </summary>
    Public Shared misc_a As String = "Empty"
    Public Shared misc_b As String = "Empty"
    Public Shared misc_c As String = "Empty"
    Public Shared misc_d As String = "Empty"
    Public Shared misc_e As String = "Empty"
    Public Shared misc_f As String = "Empty"
    Public Shared misc_g As String = "Empty"
    Public Shared misc_h As String = "Empty"
    Public Shared misc_i As String = "Empty"
    Public Shared misc_j As String = "Empty"
    Public Shared misc_k As String = "Empty"
    Public Shared misc_m As String = "Empty"
    Public Shared misc_n As String = "Empty"
    Public Shared misc_o As String = "Empty"

    ''' <summary>
    ''' Vehicle held in each slot, set through the ByRef parameters of AttachVehicle, cleared by
    ''' DetachVehicle, and replaced by spawnDefault. Keeping it non-Nothing while the matching
    ''' string says "Empty" would let the dead check in OnTick act on a vehicle the prompts no
    ''' longer show.
    ''' </summary>
    Public Shared misc_aV As Vehicle = Nothing
    Public Shared misc_bV As Vehicle = Nothing
    Public Shared misc_cV As Vehicle = Nothing
    Public Shared misc_dV As Vehicle = Nothing
    Public Shared misc_eV As Vehicle = Nothing
    Public Shared misc_fV As Vehicle = Nothing
    Public Shared misc_gV As Vehicle = Nothing
    Public Shared misc_hV As Vehicle = Nothing
    Public Shared misc_iV As Vehicle = Nothing
    Public Shared misc_jV As Vehicle = Nothing
    Public Shared misc_kV As Vehicle = Nothing
    Public Shared misc_mV As Vehicle = Nothing
    Public Shared misc_nV As Vehicle = Nothing
    Public Shared misc_oV As Vehicle = Nothing

    ''' <summary>
    ''' Loaded once when the class is first used. Only spawnDefault reads it, for the spot toggles.
    ''' </summary>
    Shared Config As ScriptSettings = ScriptSettings.Load("scripts\TELDAZA-CV16LN.ini")
    ''' <summary>
    ''' Overwritten at the start of every tick from CV16LN.player and CV16LN.extra. The shared
    ''' spawnDefault reads Ship without refreshing it, so it sees the value from the latest tick, or
    ''' Nothing if no tick has run yet.
    ''' </summary>
    Public Shared PlayerChar As Ped, Ship As Vehicle
    Dim AllowClass As List(Of VehicleClass) = New List(Of VehicleClass) From {VehicleClass.Planes, VehicleClass.Helicopters}

    ''' <summary>
    ''' Takes the player's current vehicle into the caller's slot field and fastens it to the named
    ''' bone at the given offset and rotation. Because Veh is ByRef, the slot field is already set
    ''' when this returns, and the caller then reads its FriendlyName for the slot string.
    ''' </summary>
    Public Sub AttachVehicle(Bone As String, ByRef Veh As Vehicle, ByRef pos As Vector3, ByRef rot As Vector3)
        Veh = PlayerChar.CurrentVehicle
        ' Engine off, persistent so the game does not clean it up while parked, and locked so
        ' nobody can get back in while it rides on the ship.
        Veh.EngineRunning = False
        Veh.IsPersistent = True
        Veh.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
        ' Issued before the wait, so the exit animation plays during the pause. While the player
        ' is still seated, LastVehicle is the vehicle just stored in Veh.
        If PlayerChar.IsInVehicle Then PlayerChar.Task.LeaveVehicle(PlayerChar.LastVehicle, True)
        ' Suspends this script for 4000 ms, so no tick of this script runs until the attach below
        ' has finished. A shorter pause could attach the vehicle while the player is still getting
        ' out.
        Wait(4000)
        ' The bone index is looked up by name on every call, so a bone name missing from Ship's
        ' model gives an index the attach call receives unchecked.
        Helper.AttachTo(Veh, Ship, Ship.GetBoneIndex(Bone), pos, rot)
    End Sub

    ''' <summary>
    ''' Same sequence as the overload above, used by every prompt in OnTick. The offset comes from
    ''' Helper.GetNewZ for this vehicle, with zero rotation.
    ''' </summary>
    Public Sub AttachVehicle(Bone As String, ByRef Veh As Vehicle)
        Veh = PlayerChar.CurrentVehicle
        Veh.EngineRunning = False
        Veh.IsPersistent = True
        Veh.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
        If PlayerChar.IsInVehicle Then PlayerChar.Task.LeaveVehicle(PlayerChar.LastVehicle, True)
        Wait(4000)
        Helper.AttachTo(Veh, Ship, Ship.GetBoneIndex(Bone), Helper.GetNewZ(Veh), Vector3.Zero)

    End Sub

    ''' <summary>
    ''' Reverses an attach: detaches, optionally sends the player to the driver seat, drops
    ''' persistence and unlocks. It then clears the caller's slot field through ByRef, and the
    ''' caller resets the matching string to "Empty" itself.
    ''' </summary>
    Public Sub DetachVehicle(ByRef Veh As Vehicle, Optional enterVeh As Boolean = True)
        Veh.Detach()
        ' The enter task gets a 5000 ms limit. The door is unlocked only after the task is issued,
        ' but both happen in the same call before the task can act, so the player is not blocked
        ' by the lock.
        If enterVeh Then PlayerChar.Task.EnterVehicle(Veh, VehicleSeat.Driver, 5000)
        ' Once no longer persistent, the game may clean the vehicle up like any other, which is
        ' why the slot stops holding it.
        Veh.IsPersistent = False
        Veh.LockStatus = VehicleLockStatus.Unlocked
        Veh = Nothing
    End Sub

    ''' <summary>
    ''' Runs every frame. It first frees any slot whose vehicle was destroyed while attached. Then
    ''' it builds the prompts: in a vehicle it offers to store that vehicle in an empty slot, and on
    ''' foot it offers to release an occupied slot. Any exception is logged and the next frame
    ''' simply tries again.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles MyBase.Tick
        Try

            PlayerChar = CV16LN.player
            Ship = CV16LN.extra

            ' Nothing below runs until CV16LN has a ship, so the bone lookups on Ship and
            ' CV16LN.extra that follow never run against Nothing.
            If Ship = Nothing Then Exit Sub
            ' Frees a slot only when the vehicle is set, dead and still on this ship. enterVeh is
            ' False so the player is not sent into a wreck, and the string goes back to "Empty" so
            ' the bone is offered again.
            If misc_aV <> Nothing AndAlso misc_aV.IsDead AndAlso misc_aV.IsAttachedTo(Ship) Then DetachVehicle(misc_aV, False) : misc_a = "Empty"
            If misc_bV <> Nothing AndAlso misc_bV.IsDead AndAlso misc_bV.IsAttachedTo(Ship) Then DetachVehicle(misc_bV, False) : misc_b = "Empty"
            If misc_cV <> Nothing AndAlso misc_cV.IsDead AndAlso misc_cV.IsAttachedTo(Ship) Then DetachVehicle(misc_cV, False) : misc_c = "Empty"
            If misc_dV <> Nothing AndAlso misc_dV.IsDead AndAlso misc_dV.IsAttachedTo(Ship) Then DetachVehicle(misc_dV, False) : misc_d = "Empty"
            If misc_eV <> Nothing AndAlso misc_eV.IsDead AndAlso misc_eV.IsAttachedTo(Ship) Then DetachVehicle(misc_eV, False) : misc_e = "Empty"
            If misc_fV <> Nothing AndAlso misc_fV.IsDead AndAlso misc_fV.IsAttachedTo(Ship) Then DetachVehicle(misc_fV, False) : misc_f = "Empty"
            If misc_gV <> Nothing AndAlso misc_gV.IsDead AndAlso misc_gV.IsAttachedTo(Ship) Then DetachVehicle(misc_gV, False) : misc_g = "Empty"
            If misc_hV <> Nothing AndAlso misc_hV.IsDead AndAlso misc_hV.IsAttachedTo(Ship) Then DetachVehicle(misc_hV, False) : misc_h = "Empty"
            If misc_iV <> Nothing AndAlso misc_iV.IsDead AndAlso misc_iV.IsAttachedTo(Ship) Then DetachVehicle(misc_iV, False) : misc_i = "Empty"
            If misc_jV <> Nothing AndAlso misc_jV.IsDead AndAlso misc_jV.IsAttachedTo(Ship) Then DetachVehicle(misc_jV, False) : misc_j = "Empty"
            If misc_kV <> Nothing AndAlso misc_kV.IsDead AndAlso misc_kV.IsAttachedTo(Ship) Then DetachVehicle(misc_kV, False) : misc_k = "Empty"
            If misc_mV <> Nothing AndAlso misc_mV.IsDead AndAlso misc_mV.IsAttachedTo(Ship) Then DetachVehicle(misc_mV, False) : misc_m = "Empty"
            If misc_nV <> Nothing AndAlso misc_nV.IsDead AndAlso misc_nV.IsAttachedTo(Ship) Then DetachVehicle(misc_nV, False) : misc_n = "Empty"
            If misc_oV <> Nothing AndAlso misc_oV.IsDead AndAlso misc_oV.IsAttachedTo(Ship) Then DetachVehicle(misc_oV, False) : misc_o = "Empty"
            ' Attach prompts. The plane and helicopter lists pick which bones a vehicle may use,
            ' so fixed-wing slots and rotor slots never mix.
            If PlayerChar.IsInVehicle Then

                ' The model is checked against AttachLN.AllowPlane. Only bones f, g, h, i, j, c, d
                ' and e are offered, in that order.
                If AttachLN.AllowPlane.Contains(PlayerChar.LastVehicle.Model) Then

                    ' Each branch needs the player within 6 units of the bone and the slot free.
                    ' The ElseIf chain means only the first match in the listed order gets a
                    ' prompt each frame. For example, standing 4 units from misc_f and 5 units
                    ' from misc_g, with both free, prompts only for misc_f.
                    If World.GetDistance(CV16LN.extra.GetBoneCoord("misc_f"), PlayerChar.Position) <= 6 AndAlso misc_f = "Empty" Then
                        ' The prompt text is CV16LN.helpHK, then the {0} placeholder, then
                        ' CV16LN.helpFS, with the vehicle's friendly name filled in. The -1 is
                        ' passed through to Helper.DisplayHelpTextThisFrame, and the text has to
                        ' be redrawn every frame to stay visible.
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        ' IsControlJustPressed fires only on the frame the button goes down, so
                        ' holding it does not repeat the attach. The slot string is set after
                        ' AttachVehicle returns, which is 4 seconds later because of its wait.
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_f", misc_fV) : misc_f = misc_fV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_g"), PlayerChar.Position) <= 6 AndAlso misc_g = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_g", misc_gV) : misc_g = misc_gV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_h"), PlayerChar.Position) <= 6 AndAlso misc_h = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_h", misc_hV) : misc_h = misc_hV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_i"), PlayerChar.Position) <= 6 AndAlso misc_i = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_i", misc_iV) : misc_i = misc_iV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_j"), PlayerChar.Position) <= 6 AndAlso misc_j = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_j", misc_jV) : misc_j = misc_jV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_c"), PlayerChar.Position) <= 6 AndAlso misc_c = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_c", misc_cV) : misc_c = misc_cV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_d"), PlayerChar.Position) <= 6 AndAlso misc_d = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_d", misc_dV) : misc_d = misc_dV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_e"), PlayerChar.Position) <= 6 AndAlso misc_e = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_e", misc_eV) : misc_e = misc_eV.FriendlyName
                    End If
                End If

                ' Rotor models listed in AttachLN.AllowHeli get bones k, o, a, b, m and n in that
                ' order. This is a separate If rather than an ElseIf, so a model in both lists
                ' would be checked against both sets.
                If AttachLN.AllowHeli.Contains(PlayerChar.LastVehicle.Model) Then

                    ' The same 6-unit, free-slot rule and first-match order as the plane chain
                    ' above.
                    If World.GetDistance(CV16LN.extra.GetBoneCoord("misc_k"), PlayerChar.Position) <= 6 AndAlso misc_k = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_k", misc_kV) : misc_k = misc_kV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_o"), PlayerChar.Position) <= 6 AndAlso misc_o = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_o", misc_oV) : misc_o = misc_oV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_a"), PlayerChar.Position) <= 6 AndAlso misc_a = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_a", misc_aV) : misc_a = misc_aV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_b"), PlayerChar.Position) <= 6 AndAlso misc_b = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_b", misc_bV) : misc_b = misc_bV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_m"), PlayerChar.Position) <= 6 AndAlso misc_m = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_m", misc_mV) : misc_m = misc_mV.FriendlyName
                    ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_n"), PlayerChar.Position) <= 6 AndAlso misc_n = "Empty" Then
                        Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then AttachVehicle("misc_n", misc_nV) : misc_n = misc_nV.FriendlyName
                    End If

                End If
            End If

            ' Release prompts, shown only on foot. The chain runs f through o and then a through
            ' e, so when two occupied bones are both within 6 units, the earlier one in that order
            ' is offered.
            If PlayerChar.IsInVehicle = False Then

                ' Only a slot whose string is not "Empty" is offered, and the prompt shows the
                ' stored name rather than the vehicle's own current name.
                If World.GetDistance(CV16LN.extra.GetBoneCoord("misc_f"), PlayerChar.Position) <= 6 AndAlso misc_f <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_f), -1)
                    ' Uses the default enterVeh True, so the player is tasked into the driver seat
                    ' of the released vehicle, and the slot is marked free at once.
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_fV) : misc_f = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_g"), PlayerChar.Position) <= 6 AndAlso misc_g <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_g), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_gV) : misc_g = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_h"), PlayerChar.Position) <= 6 AndAlso misc_h <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_h), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_hV) : misc_h = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_i"), PlayerChar.Position) <= 6 AndAlso misc_i <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_i), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_iV) : misc_i = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_j"), PlayerChar.Position) <= 6 AndAlso misc_j <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_j), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_jV) : misc_j = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_k"), PlayerChar.Position) <= 6 AndAlso misc_k <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_k), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_kV) : misc_k = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_m"), PlayerChar.Position) <= 6 AndAlso misc_m <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_m), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_mV) : misc_m = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_n"), PlayerChar.Position) <= 6 AndAlso misc_n <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_n), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_nV) : misc_n = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_o"), PlayerChar.Position) <= 6 AndAlso misc_o <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_o), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_oV) : misc_o = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_a"), PlayerChar.Position) <= 6 AndAlso misc_a <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_a), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_aV) : misc_a = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_b"), PlayerChar.Position) <= 6 AndAlso misc_b <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_b), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_bV) : misc_b = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_c"), PlayerChar.Position) <= 6 AndAlso misc_c <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_c), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_cV) : misc_c = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_d"), PlayerChar.Position) <= 6 AndAlso misc_d <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_d), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_dV) : misc_d = "Empty"
                ElseIf World.GetDistance(CV16LN.extra.GetBoneCoord("misc_e"), PlayerChar.Position) <= 6 AndAlso misc_e <> "Empty" Then
                    Helper.DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_e), -1)
                    If Game.IsControlJustPressed(0, Control.VehicleDuck) Then DetachVehicle(misc_eV) : misc_e = "Empty"
                End If

            End If
        Catch ex As Exception
            ' Logs the message and stack trace. The rest of this frame's checks are skipped, and
            ' the next tick starts over.
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Fills enabled slots with preset models. For each slot whose ini toggle is 1, it deletes
    ''' whatever the slot held, spawns the model at the ship and attaches it to the slot's bone. It
    ''' relies on Ship already holding the ship from a prior tick. All slots share one Try, so an
    ''' exception stops every later slot for this call.
    ''' </summary>
    Public Shared Sub spawnDefault()
        Try
            ' The key is read from the VEHICLELOADERXT section and is 1 when missing, so a slot is
            ' filled unless its key is set to some other integer.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_A", 1) = 1 Then
                ' Each enabled slot pauses the script 500 ms first. With all 14 enabled, that adds
                ' up to about 7 seconds before the last slot is filled.
                Wait(500)
                ' The old vehicle is deleted and the slot reset before the model check. If the
                ' model then turns out to be unavailable, the slot is left free rather than
                ' keeping the previous vehicle.
                If misc_aV IsNot Nothing Then misc_aV.Delete() : misc_aV = Nothing : misc_a = "Empty"
                ' Skips the slot when the model is not available, so the slot stays "Empty" and
                ' can still take a vehicle the player brings.
                If Helper.DoesModelExist("haitun") Then
                    ' The vehicle is created at the ship's origin and then moved onto the bone by
                    ' the attach.
                    misc_aV = World.CreateVehicle("haitun", Ship.Position)
                    ' The only offset is a height from AttachLN, chosen per model, with no
                    ' rotation. Every slot with the same model uses the same height.
                    Helper.AttachTo(misc_aV, Ship, Ship.GetBoneIndex("misc_a"), New Vector3(0, 0, AttachLN.haitun), Vector3.Zero)
                    ' The slot string takes the game's text entry for the model name. Because that
                    ' text is not "Empty", OnTick treats the slot as occupied and shows it in the
                    ' release prompt.
                    misc_a = Game.GetGXTEntry("haitun")
                End If
            End If

            ' Same steps as above for bone misc_b, which also gets the haitun model.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_B", 1) = 1 Then
                Wait(500)
                If misc_bV IsNot Nothing Then misc_bV.Delete() : misc_bV = Nothing : misc_b = "Empty"
                If Helper.DoesModelExist("haitun") Then
                    misc_bV = World.CreateVehicle("haitun", Ship.Position)
                    Helper.AttachTo(misc_bV, Ship, Ship.GetBoneIndex("misc_b"), New Vector3(0, 0, AttachLN.haitun), Vector3.Zero)
                    misc_b = Game.GetGXTEntry("haitun")
                End If
            End If

            ' Bones c through f get j31b. These are the bones OnTick offers to AllowPlane models.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_C", 1) = 1 Then
                Wait(500)
                If misc_cV IsNot Nothing Then misc_cV.Delete() : misc_cV = Nothing : misc_c = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_cV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_cV, Ship, Ship.GetBoneIndex("misc_c"), New Vector3(0, 0, AttachLN.j31b), Vector3.Zero)
                    misc_c = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_D", 1) = 1 Then
                Wait(500)
                If misc_dV IsNot Nothing Then misc_dV.Delete() : misc_dV = Nothing : misc_d = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_dV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_dV, Ship, Ship.GetBoneIndex("misc_d"), New Vector3(0, 0, AttachLN.j31b), Vector3.Zero)
                    misc_d = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_E", 1) = 1 Then
                Wait(500)
                If misc_eV IsNot Nothing Then misc_eV.Delete() : misc_eV = Nothing : misc_e = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_eV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_eV, Ship, Ship.GetBoneIndex("misc_e"), New Vector3(0, 0, AttachLN.j31b), Vector3.Zero)
                    misc_e = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_F", 1) = 1 Then
                Wait(500)
                If misc_fV IsNot Nothing Then misc_fV.Delete() : misc_fV = Nothing : misc_f = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_fV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_fV, Ship, Ship.GetBoneIndex("misc_f"), New Vector3(0, 0, AttachLN.j31b), Vector3.Zero)
                    misc_f = Game.GetGXTEntry("j31b")
                End If
            End If

            ' Bones g through j get j15a with their own height offset, and these are also among
            ' the plane bones in OnTick.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_G", 1) = 1 Then
                Wait(500)
                If misc_gV IsNot Nothing Then misc_gV.Delete() : misc_gV = Nothing : misc_g = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_gV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_gV, Ship, Ship.GetBoneIndex("misc_g"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_g = Game.GetGXTEntry("j15a")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_H", 1) = 1 Then
                Wait(500)
                If misc_hV IsNot Nothing Then misc_hV.Delete() : misc_hV = Nothing : misc_h = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_hV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_hV, Ship, Ship.GetBoneIndex("misc_h"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_h = Game.GetGXTEntry("j15a")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_I", 1) = 1 Then
                Wait(500)
                If misc_iV IsNot Nothing Then misc_iV.Delete() : misc_iV = Nothing : misc_i = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_iV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_iV, Ship, Ship.GetBoneIndex("misc_i"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_i = Game.GetGXTEntry("j15a")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_J", 1) = 1 Then
                Wait(500)
                If misc_jV IsNot Nothing Then misc_jV.Delete() : misc_jV = Nothing : misc_j = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_jV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_jV, Ship, Ship.GetBoneIndex("misc_j"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_j = Game.GetGXTEntry("j15a")
                End If
            End If

            ' Bones k and m get haitun, like a and b. These are helicopter bones in OnTick.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_K", 1) = 1 Then
                Wait(500)
                If misc_kV IsNot Nothing Then misc_kV.Delete() : misc_kV = Nothing : misc_k = "Empty"
                If Helper.DoesModelExist("haitun") Then
                    misc_kV = World.CreateVehicle("haitun", Ship.Position)
                    Helper.AttachTo(misc_kV, Ship, Ship.GetBoneIndex("misc_k"), New Vector3(0, 0, AttachLN.haitun), Vector3.Zero)
                    misc_k = Game.GetGXTEntry("haitun")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_M", 1) = 1 Then
                Wait(500)
                If misc_mV IsNot Nothing Then misc_mV.Delete() : misc_mV = Nothing : misc_m = "Empty"
                If Helper.DoesModelExist("haitun") Then
                    misc_mV = World.CreateVehicle("haitun", Ship.Position)
                    Helper.AttachTo(misc_mV, Ship, Ship.GetBoneIndex("misc_m"), New Vector3(0, 0, AttachLN.haitun), Vector3.Zero)
                    misc_m = Game.GetGXTEntry("haitun")
                End If
            End If

            ' Bones n and o get mh65c, and these are also helicopter bones in OnTick.
            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_N", 1) = 1 Then
                Wait(500)
                If misc_nV IsNot Nothing Then misc_nV.Delete() : misc_nV = Nothing : misc_n = "Empty"
                If Helper.DoesModelExist("mh65c") Then
                    misc_nV = World.CreateVehicle("mh65c", Ship.Position)
                    Helper.AttachTo(misc_nV, Ship, Ship.GetBoneIndex("misc_n"), New Vector3(0, 0, AttachLN.mh65c), Vector3.Zero)
                    misc_n = Game.GetGXTEntry("mh65c")
                End If
            End If

            If Config.GetValue(Of Integer)("VEHICLELOADERXT", "MISC_O", 1) = 1 Then
                Wait(500)
                If misc_oV IsNot Nothing Then misc_oV.Delete() : misc_oV = Nothing : misc_o = "Empty"
                If Helper.DoesModelExist("mh65c") Then
                    misc_oV = World.CreateVehicle("mh65c", Ship.Position)
                    Helper.AttachTo(misc_oV, Ship, Ship.GetBoneIndex("misc_o"), New Vector3(0, 0, AttachLN.mh65c), Vector3.Zero)
                    misc_o = Game.GetGXTEntry("mh65c")
                End If
            End If

        Catch ex As Exception

            ' Logging here does not undo slots already filled earlier in this call.
            Logger.Log(ex.Message & " " & ex.StackTrace)

        End Try

    End Sub

    ''' <summary>
    ''' Runs when the script is aborted and deletes every vehicle still held in a slot, whether the
    ''' player parked it or spawnDefault created it. The slot strings and Vehicle fields keep their
    ''' values.
    ''' </summary>
    Public Sub OnAbort() Handles MyBase.Aborted

        If misc_aV IsNot Nothing Then misc_aV.Delete()
        If misc_bV IsNot Nothing Then misc_bV.Delete()
        If misc_cV IsNot Nothing Then misc_cV.Delete()
        If misc_dV IsNot Nothing Then misc_dV.Delete()
        If misc_eV IsNot Nothing Then misc_eV.Delete()
        If misc_fV IsNot Nothing Then misc_fV.Delete()
        If misc_gV IsNot Nothing Then misc_gV.Delete()
        If misc_hV IsNot Nothing Then misc_hV.Delete()
        If misc_iV IsNot Nothing Then misc_iV.Delete()
        If misc_jV IsNot Nothing Then misc_jV.Delete()
        If misc_kV IsNot Nothing Then misc_kV.Delete()
        If misc_mV IsNot Nothing Then misc_mV.Delete()
        If misc_nV IsNot Nothing Then misc_nV.Delete()
        If misc_oV IsNot Nothing Then misc_oV.Delete()

    End Sub

End Class
