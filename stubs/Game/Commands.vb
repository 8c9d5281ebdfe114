' Stand-in for the game: the player's actions, a line each, on a game with a cv16ln whose driver
' seat the player sits in, and the scripts folder loaded through the script host stand-in. The
' tests send the same lines.
Imports System.IO
Imports System.Text
Imports GTA
Imports GTA.Math
Imports ScriptHost

''' <summary>
''' Construction resets GameState, creates a cv16ln at the origin, seats the player in its driver
''' seat and loads the scripts folder beside the assembly. Run splits a line into words, with an
''' empty line running one frame, and dispatches on the first word. Except for quit, an unknown
''' command or a missing vehicle model, it then returns the notifications and help texts gathered so
''' far and clears both lists. Part maps a place to what is attached at a bone of the carrier or,
''' after "hangar ", of the vehicle on its chassis bone; Found throws where Part finds nothing.
''' </summary>
Public Class Commands
    Public ReadOnly Host As New Host()
    Public ReadOnly Ship As Vehicle

    Public Sub New(language As Language)
        Environment.CurrentDirectory = Path.GetDirectoryName(GetType(Commands).Assembly.Location)
        GameState.Reset()
        GameState.Language = language
        Ship = World.CreateVehicle("cv16ln", Vector3.Zero)
        Ship.PrimaryColor = VehicleColor.MetallicDarkSilver
        Ship.SecondaryColor = VehicleColor.MetallicSilver
        GameState.Player.Task.WarpIntoVehicle(Ship, VehicleSeat.Driver)
        Host.Load("scripts")
    End Sub

    ''' <summary>
    ''' Carries out one line and returns what it printed, with the notifications and the distinct
    ''' help texts that its frames showed; Nothing for quit.
    ''' </summary>
    Public Function Run(line As String) As String
        Dim words As String() = line.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
        Dim player As Ped = GameState.Player
        Dim output As New StringBuilder()
        Select Case If(words.Length = 0, "frames", words(0))
            Case "frames"
                Host.RunFrames(If(words.Length > 1, CInt(words(1)), 1))
            Case "goto"
                Dim place As Vector3 = If(words(1) = "hangar", Part("chassis"), Ship).GetBoneCoord(words.Last())
                If player.CurrentVehicle = Ship Then player.Task.LeaveVehicle(Ship, True)
                If player.IsInVehicle() Then player.CurrentVehicle.Position = place Else player.Position = place
            Case "vehicle"
                Dim vehicle As Vehicle = World.CreateVehicle(words(1), player.Position)
                If vehicle Is Nothing Then Return "The game has no model " & words(1) & "." & Environment.NewLine
                player.Task.WarpIntoVehicle(vehicle, VehicleSeat.Driver)
            Case "leave"
                player.Task.LeaveVehicle(player.CurrentVehicle, True)
            Case "press"
                Host.Press(CInt(words(1)))
            Case "cheat"
                Host.TypeCheat(words(1))
            Case "speed"
                Ship.Speed = CSng(words(1))
            Case "wreck"
                Found(words).Health = 0
            Case "detach"
                Found(words).Detach()
            Case "state"
                State(output)
            Case "abort"
                Host.Abort()
            Case "quit"
                Return Nothing
            Case Else
                Return "Unknown command: " & line & Environment.NewLine
        End Select
        For Each message As String In GameState.Notifications
            output.AppendLine("notification: " & message)
        Next
        For Each text As String In GameState.HelpTexts
            output.AppendLine("help text: " & text)
        Next
        GameState.Notifications.Clear()
        GameState.HelpTexts.Clear()
        Return output.ToString()
    End Function

    ''' <summary>
    ''' The carrier ("ship"), or what is attached to a bone of it ("BONE") or of its hangar deck
    ''' ("hangar BONE"), the vehicle on its chassis bone; Nothing if nothing is.
    ''' </summary>
    Public Function Part(place As String) As Entity
        If place = "ship" Then Return Ship
        Dim deck As Entity = Ship
        If place.StartsWith("hangar ") Then deck = Part("chassis")
        Return GameState.AttachedAt(deck, place.Split(" "c).Last())
    End Function

    Private Function Found(words As String()) As Entity
        Dim place As String = String.Join(" ", words.Skip(1))
        Dim entity As Entity = Part(place)
        If entity Is Nothing Then Throw New ArgumentException("nothing is attached to " & place)
        Return entity
    End Function

    Private Sub State(output As StringBuilder)
        Dim player As Ped = GameState.Player
        For Each entity As Entity In GameState.Entities
            output.Append("#" & entity.Handle & " " & entity.Info.Name)
            If entity.AttachedTo Is Nothing Then
                output.Append(" at " & entity.Position.ToString())
            Else
                output.Append(" on #" & entity.AttachedTo.Handle & " " & entity.AttachedTo.Info.Bones(entity.AttachBone) &
                              " offset " & entity.AttachOffset.ToString() & " rotation " & entity.AttachRotation.ToString())
            End If
            Dim vehicle As Vehicle = TryCast(entity, Vehicle)
            If vehicle IsNot Nothing Then
                output.Append(" colours " & vehicle.PrimaryColor.ToString() & "/" & vehicle.SecondaryColor.ToString() & " plate " & vehicle.NumberPlate & If(vehicle.LockStatus = VehicleLockStatus.Unlocked, "", " locked"))
            End If
            output.AppendLine(If(entity.IsAlive, " alive", " dead") & If(entity.IsPersistent, " persistent", ""))
        Next
        If player.IsInVehicle() Then
            output.AppendLine("player: in #" & player.CurrentVehicle.Handle & " " & player.CurrentVehicle.Info.Name)
        Else
            output.AppendLine("player: on foot at " & player.Position.ToString())
        End If
        For Each pair As KeyValuePair(Of Integer, Effect) In GameState.Effects
            Dim effect As Effect = pair.Value
            output.AppendLine("effect #" & pair.Key & " " & effect.Asset & "/" & effect.Name & " on #" & effect.Entity.Handle & " " &
                              effect.Entity.Info.Bones(effect.Bone) & " scale " & effect.Scale & " colour " & effect.Colour.ToString() &
                              " alpha " & effect.Alpha & " offset " & effect.Offset.ToString() & " far clip " & effect.FarClip)
        Next
    End Sub
End Class
