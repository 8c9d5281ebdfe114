' Lets the player park aircraft on fixed attachment points of a ship entity and take them back,
' and fills those points with default aircraft on request. Each of the nine slots pairs a Vehicle
' field with a String field that holds either the sentinel "Empty" or the name shown in prompts.
' The prompt logic reads only the string, so every attach or detach updates both fields together.
' OnTick copies the player and ship from CV16LN on each tick, frees slots whose vehicle has died,
' and then, when the player is near a slot bone and presses the duck control, calls AttachVehicle
' or DetachVehicle. spawnDefault is shared and depends on Ship having been assigned by an earlier
' tick; OnAbort deletes whatever vehicles the slot fields still reference.
Imports GTA
Imports GTA.Math
Imports GTA.Native
Imports Control = GTA.Control
Imports System
Imports System.Media
Imports System.Windows.Forms
Imports ZENDEVIA.Utility.Bass
Imports ZENDEVIA.Helper
Imports GTA.Native.Function
Imports GTA.Native.Hash

''' <summary>
''' Script subclass whose Tick and Aborted handlers drive attaching and detaching; all slot state is
''' Shared, so spawnDefault can be called without an instance.
''' </summary>
Public Class AttachLN
    Inherits Script

    ''' <summary>
    ''' Refreshed from CV16LN.player at the start of every tick, so it may be Nothing before the
    ''' first tick has run.
    ''' </summary>
    Public Shared PlayerChar As Ped
    ''' <summary>
    ''' Refreshed from CV16LN.liaoning on each tick; bone names such as "misc_f" are looked up on
    ''' this entity for both distances and attachment.
    ''' </summary>
    Public Shared Ship As Vehicle

    ''' <summary>
    ''' Plane models allowed to use the plane slots (f, g, h, i, j, m, n); the strings become Model
    ''' values through the library's string conversion, so Contains compares models, not text.
    ''' </summary>
    Public Shared AllowPlane As New List(Of Model) From {"j31b", "j20", "j31", "j15a"}
    ''' <summary>
    ''' Helicopter models allowed to use the two helicopter slots, misc_k and misc_o.
    ''' </summary>
    Public Shared AllowHeli As New List(Of Model) From {"haitun", "mh65c"}
    ''' <summary>
    ''' Per-model vertical offsets, in game units above the slot bone, that spawnDefault passes as
    ''' the Z of the attach position; for example, a j15a on misc_h sits 2.2 above that bone.
    ''' </summary>
    Public Shared j31b As Single = 1.6, j20 As Single = 2.3, j31 As Single = 1.9, j15a As Single = 2.2, haitun As Single = 1.15, mh65c As Single = 0.9

    ''' <summary>
    ''' One vehicle field per slot, named after the ship bone it attaches to; Nothing means no
    ''' vehicle is tracked for that slot.
    ''' </summary>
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
    ''' Display state per slot: "Empty" means the slot is free and can take an aircraft, any other
    ''' value is the name shown in the release prompt.
    ''' </summary>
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
    ''' Read once when the class is first used; spawnDefault reads one 0/1 switch per slot from the
    ''' VEHICLELOADERLN section of this file.
    ''' </summary>
    Private Shared Config As ScriptSettings = ScriptSettings.Load("scripts\TELDAZA-CV16LN.ini")

    Private AllowClass As New List(Of VehicleClass) From {
        VehicleClass.Planes,
        VehicleClass.Helicopters
    }

    ''' <summary>
    ''' Takes the player's current vehicle into the caller's slot field through ByRef, stops it,
    ''' keeps it from being cleaned up, locks it, makes the player leave it, and then attaches it to
    ''' the named bone with the given offset and rotation.
    ''' </summary>
    Public Sub AttachVehicle(ByVal Bone As String, ByRef Veh As Vehicle, ByRef pos As Vector3, ByRef rot As Vector3)
        Veh = AttachLN.PlayerChar.CurrentVehicle
        Veh.EngineRunning = False
        Veh.IsPersistent = True
        Veh.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
        If AttachLN.PlayerChar.IsInVehicle() Then AttachLN.PlayerChar.Task.LeaveVehicle(AttachLN.PlayerChar.LastVehicle, True)
        ' Pauses this script for four seconds so the exit task can run before the vehicle is
        ' attached; no other tick work happens during the wait.
        Script.Wait(4000)
        ' Attaching last means the slot field is already set, so the caller can read the vehicle's
        ' FriendlyName straight afterwards.
        Helper.AttachTo(Veh, Ship, Ship.GetBoneIndex(Bone), pos, rot)
    End Sub
    ''' <summary>
    ''' Same sequence as the overload above, but the offset comes from Helper.GetNewZ for this
    ''' vehicle and the rotation is zero; this is the overload OnTick uses.
    ''' </summary>
    Public Sub AttachVehicle(ByVal Bone As String, ByRef Veh As Vehicle)
        Veh = AttachLN.PlayerChar.CurrentVehicle
        Veh.EngineRunning = False
        Veh.IsPersistent = True
        Veh.LockStatus = VehicleLockStatus.CannotBeTriedToEnter
        If AttachLN.PlayerChar.IsInVehicle() Then AttachLN.PlayerChar.Task.LeaveVehicle(AttachLN.PlayerChar.LastVehicle, True)
        Script.Wait(4000)
        Helper.AttachTo(Veh, Ship, Ship.GetBoneIndex(Bone), Helper.GetNewZ(Veh), Vector3.Zero)
    End Sub
    ''' <summary>
    ''' Reverses AttachVehicle: frees the vehicle from the ship, optionally sends the player to its
    ''' driver seat, lets the game clean it up again, unlocks it and clears the caller's slot field.
    ''' </summary>
    Public Sub DetachVehicle(ByRef Veh As Vehicle, Optional enterVeh As Boolean = True)
        Veh.Detach()
        ' The enter task is given 5000 ms; dead vehicles are passed with enterVeh False so the
        ' player is not sent to them.
        If enterVeh = True Then AttachLN.PlayerChar.Task.EnterVehicle(Veh, VehicleSeat.Driver, 5000)
        Veh.IsPersistent = False
        Veh.LockStatus = VehicleLockStatus.Unlocked
        ' Clearing the field through ByRef means OnAbort and the dead-vehicle checks no longer
        ' track this vehicle, so a released aircraft is not deleted when the script stops.
        Veh = Nothing
    End Sub

    ''' <summary>
    ''' Runs on every script tick; the whole body is inside Try, so one failing call skips the rest
    ''' of that tick and is logged.
    ''' </summary>
    Public Sub OnTick(o As Object, e As EventArgs) Handles MyBase.Tick
        Try
            ' Both references are copied on each tick, so a change in CV16LN is picked up on the
            ' next tick.
            AttachLN.PlayerChar = CV16LN.player
            AttachLN.Ship = CV16LN.liaoning
            ' Everything below runs only while the carrier exists.
            If AttachLN.Ship <> Nothing Then
                ' A tracked vehicle that has died is detached only while it is still attached to
                ' the ship, and its slot is marked "Empty" so a new aircraft can be parked there;
                ' a dead vehicle that is not attached stays tracked.
                If misc_fV <> Nothing AndAlso misc_fV.IsDead Then
                    If misc_fV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_fV, False)
                        misc_f = "Empty"
                    End If
                End If

                If misc_gV <> Nothing AndAlso misc_gV.IsDead Then
                    If misc_gV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_gV, False)
                        misc_g = "Empty"
                    End If
                End If

                If misc_hV <> Nothing AndAlso misc_hV.IsDead Then
                    If misc_hV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_hV, False)
                        misc_h = "Empty"
                    End If
                End If

                If misc_iV <> Nothing AndAlso misc_iV.IsDead Then
                    If misc_iV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_iV, False)
                        misc_i = "Empty"
                    End If
                End If

                If misc_jV <> Nothing AndAlso misc_jV.IsDead Then
                    If misc_jV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_jV, False)
                        misc_j = "Empty"
                    End If
                End If

                If misc_kV <> Nothing AndAlso misc_kV.IsDead Then
                    If misc_kV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_kV, False)
                        misc_k = "Empty"
                    End If
                End If

                If misc_mV <> Nothing AndAlso misc_mV.IsDead Then
                    If misc_mV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_mV, False)
                        misc_m = "Empty"
                    End If
                End If

                If misc_nV <> Nothing AndAlso misc_nV.IsDead Then
                    If misc_nV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_nV, False)
                        misc_n = "Empty"
                    End If
                End If

                If misc_oV <> Nothing AndAlso misc_oV.IsDead Then
                    If misc_oV.IsAttachedTo(Ship) Then
                        DetachVehicle(misc_oV, False)
                        misc_o = "Empty"
                    End If
                End If

                ' Parking branch: within each ElseIf chain only the first free slot within 6 units
                ' gets the prompt, so with misc_f and misc_g both free and in range, misc_f is the
                ' one offered.
                If PlayerChar.IsInVehicle Then
                    ' The plane chain skips misc_k and misc_o, which belong to helicopters, and a
                    ' model outside both lists gets no parking prompt.
                    If AllowPlane.Contains(PlayerChar.LastVehicle.Model) Then
                        ' The help text is built by joining the two prefix strings around "{0}"
                        ' and then filling it with the vehicle's name; -1 is passed as the display
                        ' argument.
                        If World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_f"), PlayerChar.Position) <= 6 AndAlso misc_f = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_f", misc_fV)
                                misc_f = misc_fV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_g"), PlayerChar.Position) <= 6 AndAlso misc_g = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_g", misc_gV)
                                misc_g = misc_gV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_h"), PlayerChar.Position) <= 6 AndAlso misc_h = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_h", misc_hV)
                                misc_h = misc_hV.FriendlyName
                            End If

                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_i"), PlayerChar.Position) <= 6 AndAlso misc_i = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_i", misc_iV)
                                misc_i = misc_iV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_j"), PlayerChar.Position) <= 6 AndAlso misc_j = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_j", misc_jV)
                                misc_j = misc_jV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_m"), PlayerChar.Position) <= 6 AndAlso misc_m = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_m", misc_mV)
                                misc_m = misc_mV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_n"), PlayerChar.Position) <= 6 AndAlso misc_n = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_n", misc_nV)
                                misc_n = misc_nV.FriendlyName
                            End If
                        End If
                    End If

                    ' Separate If, not ElseIf, from the plane check; a model has to appear in
                    ' AllowHeli to be offered misc_k or misc_o.
                    If AllowHeli.Contains(PlayerChar.LastVehicle.Model) Then
                        If World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_k"), PlayerChar.Position) <= 6 AndAlso misc_k = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_k", misc_kV)
                                misc_k = misc_kV.FriendlyName
                            End If
                        ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_o"), PlayerChar.Position) <= 6 AndAlso misc_o = "Empty" Then
                            DisplayHelpTextThisFrame(String.Format(CV16LN.helpHK & "{0}" & CV16LN.helpFS, PlayerChar.CurrentVehicle.FriendlyName), -1)
                            If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                                AttachVehicle("misc_o", misc_oV)
                                misc_o = misc_oV.FriendlyName
                            End If
                        End If
                    End If
                End If

                ' Release branch, only on foot: the first occupied slot within 6 units in the
                ' order f, g, h, i, j, k, m, n, o is offered, and pressing the control detaches it
                ' and sends the player to its driver seat.
                If PlayerChar.IsInVehicle = False Then
                    ' Occupancy is judged by the string, not the vehicle field, so a slot filled
                    ' by spawnDefault can be released even though the player never parked it.
                    If World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_f"), PlayerChar.Position) <= 6 AndAlso misc_f <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_f), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_fV)
                            misc_f = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_g"), PlayerChar.Position) <= 6 AndAlso misc_g <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_g), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_gV)
                            misc_g = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_h"), PlayerChar.Position) <= 6 AndAlso misc_h <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_h), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_hV)
                            misc_h = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_i"), PlayerChar.Position) <= 6 AndAlso misc_i <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_i), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_iV)
                            misc_i = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_j"), PlayerChar.Position) <= 6 AndAlso misc_j <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_j), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_jV)
                            misc_j = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_k"), PlayerChar.Position) <= 6 AndAlso misc_k <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_k), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_kV)
                            misc_k = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_m"), PlayerChar.Position) <= 6 AndAlso misc_m <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_m), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_mV)
                            misc_m = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_n"), PlayerChar.Position) <= 6 AndAlso misc_n <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_n), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_nV)
                            misc_n = "Empty"
                        End If
                    ElseIf World.GetDistance(CV16LN.liaoning.GetBoneCoord("misc_o"), PlayerChar.Position) <= 6 AndAlso misc_o <> "Empty" Then
                        DisplayHelpTextThisFrame(String.Format(CV16LN.helpUH & "{0}" & CV16LN.helpFS, misc_o), -1)
                        If Game.IsControlJustPressed(0, Control.VehicleDuck) Then
                            DetachVehicle(misc_oV)
                            misc_o = "Empty"
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' Logs message and stack trace instead of rethrowing, so the script keeps ticking
            ' after an error.
            Logger.Log($"{ex.Message} {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' Fills each slot that the ini enables with a fresh default aircraft, replacing any vehicle
    ''' already tracked there; one Try covers all slots, so an exception in one slot stops the ones
    ''' after it.
    ''' </summary>
    Public Shared Sub spawnDefault()
        Try
            ' A missing key counts as 1, so every slot is filled unless its key is set to
            ' something else.
            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_F", 1) = 1 Then
                Script.Wait(500)
                ' The colon-joined statements all belong to the single-line If, so the field and
                ' the string are reset only when a vehicle was being tracked.
                If misc_fV <> Nothing Then misc_fV.Delete() : misc_fV = Nothing : misc_f = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    ' The vehicle is created at the ship's origin and then moved by the attach
                    ' onto the bone, raised by the model's offset.
                    misc_fV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_fV, Ship, Ship.GetBoneIndex("misc_f"), New Vector3(0, 0, j31b), Vector3.Zero)
                    ' The slot string takes the game's text entry for the model, so prompts show
                    ' that label, not FriendlyName as parking does.
                    misc_f = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_G", 1) = 1 Then
                Script.Wait(500)
                If misc_gV <> Nothing Then misc_gV.Delete() : misc_gV = Nothing : misc_g = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_gV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_gV, Ship, Ship.GetBoneIndex("misc_g"), New Vector3(0, 0, j31b), Vector3.Zero)
                    misc_g = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_H", 1) = 1 Then
                Script.Wait(500)
                If misc_hV <> Nothing Then misc_hV.Delete() : misc_hV = Nothing : misc_h = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_hV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_hV, Ship, Ship.GetBoneIndex("misc_h"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_h = Game.GetGXTEntry("j15a")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_I", 1) = 1 Then
                Script.Wait(500)
                If misc_iV <> Nothing Then misc_iV.Delete() : misc_iV = Nothing : misc_i = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_iV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_iV, Ship, Ship.GetBoneIndex("misc_i"), New Vector3(0, 0, AttachLN.j15a), Vector3.Zero)
                    misc_i = Game.GetGXTEntry("j15a")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_J", 1) = 1 Then
                Script.Wait(500)
                If misc_jV <> Nothing Then misc_jV.Delete() : misc_jV = Nothing : misc_j = "Empty"
                If Helper.DoesModelExist("j15a") Then
                    misc_jV = World.CreateVehicle("j15a", Ship.Position)
                    Helper.AttachTo(misc_jV, Ship, Ship.GetBoneIndex("misc_j"), New Vector3(0, 0, j15a), Vector3.Zero)
                    misc_j = Game.GetGXTEntry("j15a")
                End If
            End If

            ' misc_k and misc_o get the mh65c helicopter with the 0.9 offset; the other seven
            ' slots get j31b or j15a.
            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_K", 1) = 1 Then
                Script.Wait(500)
                If misc_kV <> Nothing Then misc_kV.Delete() : misc_kV = Nothing : misc_k = "Empty"
                If Helper.DoesModelExist("mh65c") Then
                    misc_kV = World.CreateVehicle("mh65c", Ship.Position)
                    Helper.AttachTo(misc_kV, Ship, Ship.GetBoneIndex("misc_k"), New Vector3(0, 0, mh65c), Vector3.Zero)
                    misc_k = Game.GetGXTEntry("mh65c")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_M", 1) = 1 Then
                Script.Wait(500)
                If misc_mV <> Nothing Then misc_mV.Delete() : misc_mV = Nothing : misc_m = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_mV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_mV, Ship, Ship.GetBoneIndex("misc_m"), New Vector3(0, 0, j31b), Vector3.Zero)
                    misc_m = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_N", 1) = 1 Then
                Script.Wait(500)
                If misc_nV <> Nothing Then misc_nV.Delete() : misc_nV = Nothing : misc_n = "Empty"
                If Helper.DoesModelExist("j31b") Then
                    misc_nV = World.CreateVehicle("j31b", Ship.Position)
                    Helper.AttachTo(misc_nV, Ship, Ship.GetBoneIndex("misc_n"), New Vector3(0, 0, j31b), Vector3.Zero)
                    misc_n = Game.GetGXTEntry("j31b")
                End If
            End If

            If Config.GetValue(Of Int32)("VEHICLELOADERLN", "MISC_O", 1) = 1 Then
                Script.Wait(500)
                If misc_oV <> Nothing Then misc_oV.Delete() : misc_oV = Nothing : misc_o = "Empty"
                If Helper.DoesModelExist("mh65c") Then
                    misc_oV = World.CreateVehicle("mh65c", Ship.Position)
                    Helper.AttachTo(misc_oV, Ship, Ship.GetBoneIndex("misc_o"), New Vector3(0, 0, mh65c), Vector3.Zero)
                    misc_o = Game.GetGXTEntry("mh65c")
                End If
            End If

        Catch ex As Exception
            ' A failure here is logged, and any slots filled before it stay attached.
            Logger.Log($"{ex.Message} {ex.StackTrace}")
        End Try
    End Sub

    ''' <summary>
    ''' On script abort, every vehicle still tracked in a slot field is deleted, whether it is
    ''' attached or not; the slot strings are left as they are.
    ''' </summary>
    Public Sub OnAbort() Handles MyBase.Aborted
        If misc_fV <> Nothing Then misc_fV.Delete()
        If misc_gV <> Nothing Then misc_gV.Delete()
        If misc_hV <> Nothing Then misc_hV.Delete()
        If misc_iV <> Nothing Then misc_iV.Delete()
        If misc_jV <> Nothing Then misc_jV.Delete()
        If misc_kV <> Nothing Then misc_kV.Delete()
        If misc_mV <> Nothing Then misc_mV.Delete()
        If misc_nV <> Nothing Then misc_nV.Delete()
        If misc_oV <> Nothing Then misc_oV.Delete()
    End Sub
End Class
