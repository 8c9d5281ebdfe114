' Stand-in for the script host's GTA.Native: Function.Call with the hashes of the natives that the
' project calls. Those natives act on the game held in ScriptHost.GameState; any other does nothing.
Imports GTA.Math
Imports ScriptHost

Namespace GTA.Native
    Public Enum Hash As ULong
        ATTACH_ENTITY_TO_ENTITY = &H6B9BBD38AB0796DFUL
        HAS_CHEAT_STRING_JUST_BEEN_ENTERED = &H557E43C447E700A8UL
        BEGIN_TEXT_COMMAND_DISPLAY_HELP = &H8509B634FBE7DA11UL
        ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME = &H6C188BE134E074AAUL
        END_TEXT_COMMAND_DISPLAY_HELP = &H238FFE5C7B0498A6UL
        IS_MODEL_IN_CDIMAGE = &H35B9E0803292B641UL
        REQUEST_NAMED_PTFX_ASSET = &HB80D8756B4668AB6UL
        HAS_NAMED_PTFX_ASSET_LOADED = &H8702416E512EC454UL
        USE_PARTICLE_FX_ASSET = &H6C38AF3693A69A91UL
        START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE = &HC6EB449E33977F0BUL
        SET_PARTICLE_FX_LOOPED_COLOUR = &H7F8F65877F88783BUL
        SET_PARTICLE_FX_LOOPED_ALPHA = &H726845132380142EUL
        SET_PARTICLE_FX_LOOPED_SCALE = &HB44250AAA456492DUL
        SET_PARTICLE_FX_LOOPED_OFFSETS = &HF7DDEBEC43483C43UL
        SET_PARTICLE_FX_LOOPED_FAR_CLIP_DIST = &HDCB194B85EF7B541UL
        REMOVE_PARTICLE_FX = &HC401503DFE8D53CFUL
    End Enum

    ''' <summary>
    ''' Only Integer, Single, Double, Boolean and String convert here, whereas the script host's
    ''' InputArgument also converts other types, such as entities and models.
    ''' </summary>
    Public Class InputArgument
        Friend ReadOnly Value As Object

        Private Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Shared Widening Operator CType(value As Integer) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Single) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Double) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As Boolean) As InputArgument
            Return New InputArgument(value)
        End Operator

        Public Shared Widening Operator CType(value As String) As InputArgument
            Return New InputArgument(value)
        End Operator
    End Class

    Public NotInheritable Class [Function]
        Public Shared Sub [Call](hash As Hash, ParamArray arguments As InputArgument())
            Invoke(hash, arguments)
        End Sub

        Public Shared Function [Call](Of T)(hash As Hash, ParamArray arguments As InputArgument()) As T
            Return CType(Invoke(hash, arguments), T)
        End Function

        Private Shared Function Invoke(native As Hash, arguments As InputArgument()) As Object
            Dim args As Object() = Array.ConvertAll(arguments, Function(argument) argument.Value)
            Select Case native
                Case Hash.HAS_CHEAT_STRING_JUST_BEEN_ENTERED
                    Return GameState.Cheat IsNot Nothing AndAlso Game.GenerateHash(GameState.Cheat) = CInt(args(0))
                Case Hash.ATTACH_ENTITY_TO_ENTITY
                    Dim entity As Entity = GameState.Find(CInt(args(0)))
                    If entity Is Nothing Then Return Nothing
                    entity.AttachedTo = GameState.Find(CInt(args(1)))
                    entity.AttachBone = CInt(args(2))
                    entity.AttachOffset = New Vector3(CSng(args(3)), CSng(args(4)), CSng(args(5)))
                    entity.AttachRotation = New Vector3(CSng(args(6)), CSng(args(7)), CSng(args(8)))
                Case Hash.BEGIN_TEXT_COMMAND_DISPLAY_HELP
                    GameState.HelpText = ""
                Case Hash.ADD_TEXT_COMPONENT_SUBSTRING_PLAYER_NAME
                    GameState.HelpText &= CStr(args(0))
                Case Hash.END_TEXT_COMMAND_DISPLAY_HELP
                    If Not GameState.HelpTexts.Contains(GameState.HelpText) Then GameState.HelpTexts.Add(GameState.HelpText)
                Case Hash.IS_MODEL_IN_CDIMAGE
                    Return GameState.Models.ContainsKey(CInt(args(0)))
                Case Hash.REQUEST_NAMED_PTFX_ASSET
                    ' The asset counts as loaded at once here, whereas in the game a request loads
                    ' over later frames.
                    GameState.LoadedAssets.Add(CStr(args(0)))
                Case Hash.HAS_NAMED_PTFX_ASSET_LOADED
                    Return GameState.LoadedAssets.Contains(CStr(args(0)))
                Case Hash.USE_PARTICLE_FX_ASSET
                    GameState.NextAsset = CStr(args(0))
                Case Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE
                    ' The rotation arguments 5 to 7 and the axis flags after the scale are ignored
                    ' here, whereas the game applies them to the effect.
                    Dim effect As New Effect With {.Asset = GameState.NextAsset, .Name = CStr(args(0)), .Entity = GameState.Find(CInt(args(1))),
                        .Offset = New Vector3(CSng(args(2)), CSng(args(3)), CSng(args(4))), .Bone = CInt(args(8)), .Scale = CSng(args(9))}
                    Return GameState.AddEffect(effect)
                Case Hash.SET_PARTICLE_FX_LOOPED_COLOUR
                    GameState.FindEffect(CInt(args(0))).Colour = New Vector3(CSng(args(1)), CSng(args(2)), CSng(args(3)))
                Case Hash.SET_PARTICLE_FX_LOOPED_ALPHA
                    GameState.FindEffect(CInt(args(0))).Alpha = CSng(args(1))
                Case Hash.SET_PARTICLE_FX_LOOPED_SCALE
                    GameState.FindEffect(CInt(args(0))).Scale = CSng(args(1))
                Case Hash.SET_PARTICLE_FX_LOOPED_OFFSETS
                    GameState.FindEffect(CInt(args(0))).Offset = New Vector3(CSng(args(1)), CSng(args(2)), CSng(args(3)))
                Case Hash.SET_PARTICLE_FX_LOOPED_FAR_CLIP_DIST
                    GameState.FindEffect(CInt(args(0))).FarClip = CSng(args(1))
                Case Hash.REMOVE_PARTICLE_FX
                    GameState.Effects.Remove(CInt(args(0)))
            End Select
            Return Nothing
        End Function
    End Class
End Namespace
