Imports GTA
Imports GTA.Math

''' <summary>
''' This script opens and closes the two garage doors that CV16LN attaches, and deletes them on
''' abort.
''' </summary>
Public Class GarageDoors
    Inherits Script

    Public Shared grg_door_f As Model = "garagedoorf"
    Public Shared grg_door_r As Model = "garagedoorr"

    Public Shared grg_doorf_prop As Prop
    Public Shared grg_doorr_prop As Prop

    ''' <summary>
    ''' An open door stands this high above its closed place. The step is 1/16, exact in binary, so
    ''' the moves end exactly at 0 and at DoorOpenZ.
    ''' </summary>
    Const DoorOpenZ As Single = 8
    Const DoorStep As Single = 0.0625F

    Public Shared grg_doorf_Z As Single = 0
    Public Shared grg_doorr_Z As Single = 0

    Public Sub OnTick(o As Object, e As EventArgs) Handles MyClass.Tick
        Try
            If Not CV16LN.liaoning = Nothing Then
                grg_doorf_Z = UseDoor(grg_doorf_prop, "mod_col_3", "mod_col_1", grg_doorf_Z)
                grg_doorr_Z = UseDoor(grg_doorr_prop, "mod_col_4", "mod_col_2", grg_doorr_Z)
            End If
        Catch ex As Exception
            Logger.Log(ex.Message & " " & ex.StackTrace)
        End Try
    End Sub

    ''' <summary>
    ''' Within 15 of the door's bone or of its elevator's, as for CV16LN's elevators, the help text
    ''' shows, and the grenade control opens a closed door or closes an open one, a step each frame.
    ''' Returns the door's new height.
    ''' </summary>
    Private Function UseDoor(door As Prop, bone As String, elevatorBone As String, z As Single) As Single
        If World.GetDistance(CV16LN.liaoning.GetBoneCoord(bone), CV16LN.player.Position) > 15 And _
        World.GetDistance(CV16LN.liaoning.GetBoneCoord(elevatorBone), CV16LN.player.Position) > 15 Then
            Return z
        End If
        Helper.DisplayHelpTextThisFrame(CV16LN.helpEle, -1)
        If Not Game.IsControlJustPressed(0, Control.ThrowGrenade) Then
            Return z
        End If
        Dim target As Single = If(z = 0, DoorOpenZ, 0)
        Dim stepZ As Single = If(z = 0, DoorStep, -DoorStep)
        If Not door = Nothing Then
            Do Until z = target
                z += stepZ
                Helper.AttachTo(door, CV16LN.liaoning, CV16LN.liaoning.GetBoneIndex(bone), New Vector3(0, -20, z), Vector3.Zero)
                Wait(1)
            Loop
        End If
        Return target
    End Function

    Public Sub OnAbort() Handles MyClass.Aborted
        If Not grg_doorf_prop = Nothing Then
            grg_doorf_prop.Delete()
        End If
        If Not grg_doorr_prop = Nothing Then
            grg_doorr_prop.Delete()
        End If
    End Sub
End Class
