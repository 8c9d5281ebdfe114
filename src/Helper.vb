Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' The natives that the scripts share: cheat strings, attaching, help text and models.
''' </summary>
Public Class Helper

    ''' <summary>
    ''' True on the frame in which the player has just typed this cheat string.
    ''' </summary>
    Public Shared Function Cheating(code As String) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.HAS_CHEAT_STRING_JUST_BEEN_ENTERED, Game.GenerateHash(code))
    End Function

    Public Shared Sub AttachTo(entity As Entity, target As Entity, boneIndex As Integer, position As Vector3, rotation As Vector3)
        Native.Function.Call(Hash.ATTACH_ENTITY_TO_ENTITY, entity.Handle, target.Handle, boneIndex, position.X, position.Y, position.Z, rotation.X, rotation.Y, rotation.Z, False, False, False, False, 2, True)
    End Sub

    ''' <summary>
    ''' The ~INPUT_...~ and ~n~ tokens stay in the text for the game to draw.
    ''' </summary>
    Public Shared Sub DisplayHelpTextThisFrame(text As String, duration As Integer)
        Native.Function.Call(Hash.BEGIN_TEXT_COMMAND_DISPLAY_HELP, "STRING")
        Native.Function.Call(Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME, text)
        Native.Function.Call(Hash.END_TEXT_COMMAND_DISPLAY_HELP, 0, False, True, duration)
    End Sub

    ''' <summary>
    ''' The offset at which a parked aircraft sits above its slot bone: AttachLN's height for its
    ''' model.
    ''' </summary>
    Public Shared Function GetNewZ(vehicle As Vehicle) As Vector3
        Dim height As Single = 0
        Select Case vehicle.Model
            Case "j31b"
                height = AttachLN.j31b
            Case "j20"
                height = AttachLN.j20
            Case "j31"
                height = AttachLN.j31
            Case "j15a"
                height = AttachLN.j15a
            Case "haitun"
                height = AttachLN.haitun
            Case "mh65c"
                height = AttachLN.mh65c
        End Select
        Return New Vector3(0, 0, height)
    End Function

    Public Shared Function DoesModelExist(vehicleModel As Model) As Boolean
        Return Native.Function.Call(Of Boolean)(Hash.IS_MODEL_IN_CDIMAGE, vehicleModel.Hash)
    End Function
End Class
