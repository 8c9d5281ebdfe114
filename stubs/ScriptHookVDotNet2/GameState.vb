' Stand-in for the game behind the script host: its models (with their bones and text entries), the
' entities in its world, the player, the game clock, this frame's control and cheat string, the help
' texts and notifications shown, and the looped particle effects.
Imports GTA
Imports GTA.Math

Namespace ScriptHost
    Public Class ModelInfo
        Public Name As String
        Public ReadOnly Bones As New List(Of String) From {"chassis"}
        Public ReadOnly Offsets As New List(Of Vector3) From {Vector3.Zero}
    End Class

    Public Class Effect
        Public Asset As String
        Public Name As String
        Public Entity As Entity
        Public Bone As Integer
        Public Offset As Vector3
        Public Scale As Single
        Public Colour As Vector3
        Public Alpha As Single
        Public FarClip As Single
    End Class

    Public NotInheritable Class GameState
        Public Shared ReadOnly Models As New Dictionary(Of Integer, ModelInfo)
        Public Shared ReadOnly TextEntries As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        Public Shared ReadOnly Entities As New List(Of Entity)
        Public Shared ReadOnly Effects As New Dictionary(Of Integer, Effect)
        Public Shared ReadOnly LoadedAssets As New HashSet(Of String)
        Public Shared ReadOnly HelpTexts As New List(Of String)
        Public Shared ReadOnly Notifications As New List(Of String)
        Public Shared Player As Ped
        Public Shared Language As Language
        Public Shared Time As Integer
        Public Shared Control As Integer
        Public Shared Cheat As String
        Friend Shared HelpText As String
        Friend Shared NextAsset As String
        Private Shared lastHandle As Integer

        ''' <summary>
        ''' A new game: the models it has, an empty world with the player on foot at the origin.
        ''' </summary>
        Public Shared Sub Reset()
            Models.Clear()
            TextEntries.Clear()
            Entities.Clear()
            Effects.Clear()
            LoadedAssets.Clear()
            HelpTexts.Clear()
            Notifications.Clear()
            Language = Language.American
            Time = 0
            Control = -1
            Cheat = Nothing
            ' The bones of the carrier and of its hangar deck stand on a grid 20 apart, so that no
            ' two of them are within 15 of each other, and none within 15 of the carrier's origin.
            AddModel("cv16ln", Nothing, "mod_col_1 mod_col_2 mod_col_3 mod_col_4 mod_col_5 misc_a misc_b misc_c misc_d misc_e misc_f misc_g misc_h misc_i misc_j misc_k misc_l misc_m misc_n misc_o misc_p exhaust", 4, 20)
            AddModel("cv16lnextra", Nothing, "misc_a misc_b misc_c misc_d misc_e misc_f misc_g misc_h misc_i misc_j misc_k misc_m misc_n misc_o", 28, 9)
            For Each name As String In {"elevatorf", "elevatorr", "guideplate", "garagedoorf", "garagedoorr", "stt_prop_track_slowdown_t2", "player_zero"}
                AddModel(name, Nothing, "", 0, 0)
            Next
            AddModel("j31b", "J-31B", "", 0, 0)
            AddModel("j20", "J-20", "", 0, 0)
            AddModel("j31", "J-31", "", 0, 0)
            AddModel("j15a", "J-15A", "", 0, 0)
            AddModel("haitun", "Haitun", "", 0, 0)
            AddModel("mh65c", "MH-65C", "", 0, 0)
            Player = New Ped(Models(Game.GenerateHash("player_zero")), Vector3.Zero)
        End Sub

        Private Shared Sub AddModel(name As String, textEntry As String, bones As String, firstCell As Integer, height As Single)
            Dim info As New ModelInfo With {.Name = name}
            For Each bone As String In bones.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
                info.Bones.Add(bone)
                info.Offsets.Add(New Vector3((firstCell Mod 4) * 20 - 30, (firstCell \ 4) * 20, height))
                firstCell += 1
            Next
            Models(Game.GenerateHash(name)) = info
            If textEntry IsNot Nothing Then TextEntries(name) = textEntry
        End Sub

        Friend Shared Function Add(entity As Entity) As Integer
            Entities.Add(entity)
            lastHandle += 1
            Return lastHandle
        End Function

        Public Shared Function Find(handle As Integer) As Entity
            Return Entities.Find(Function(entity) entity.Handle = handle)
        End Function

        Friend Shared Function AddEffect(effect As Effect) As Integer
            lastHandle += 1
            Effects.Add(lastHandle, effect)
            Return lastHandle
        End Function

        ''' <summary>
        ''' A handle that no effect has any more gives one outside the game, so that setting it does
        ''' nothing, as in the game.
        ''' </summary>
        Friend Shared Function FindEffect(handle As Integer) As Effect
            Dim effect As Effect = Nothing
            If Effects.TryGetValue(handle, effect) Then Return effect
            Return New Effect()
        End Function

        ''' <summary>
        ''' The entity attached to that bone of parent, or Nothing.
        ''' </summary>
        Public Shared Function AttachedAt(parent As Entity, bone As String) As Entity
            Return Entities.Find(Function(entity) entity.IsAttachedTo(parent) AndAlso entity.AttachBone = parent.GetBoneIndex(bone))
        End Function
    End Class
End Namespace
