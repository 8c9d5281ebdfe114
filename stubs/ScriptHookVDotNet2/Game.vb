' Stand-in for the script host's GTA.Game, Player, UI and World, and the enums that the scripts
' use (with the game's numbers). They read and change the game held in ScriptHost.GameState.
Imports GTA.Math
Imports ScriptHost

Namespace GTA
    Public NotInheritable Class Game
        Public Shared ReadOnly Property Player As New Player()

        Public Shared ReadOnly Property Language As Language
            Get
                Return GameState.Language
            End Get
        End Property

        Public Shared Function IsControlJustPressed(index As Integer, control As Control) As Boolean
            Return GameState.Control = control
        End Function

        ''' <summary>
        ''' The text entry of that label; a missing entry reads "NULL", as in the game.
        ''' </summary>
        Public Shared Function GetGXTEntry(entry As String) As String
            Dim text As String = Nothing
            If GameState.TextEntries.TryGetValue(entry, text) Then Return text
            Return "NULL"
        End Function

        ''' <summary>
        ''' The game's hash of a name (Jenkins' one-at-a-time hash of its lower case).
        ''' </summary>
        Public Shared Function GenerateHash(input As String) As Integer
            Dim hash As UInteger = 0
            For Each character As Char In input.ToLowerInvariant()
                hash += CUInt(AscW(character))
                hash += hash << 10
                hash = hash Xor (hash >> 6)
            Next
            hash += hash << 3
            hash = hash Xor (hash >> 11)
            hash += hash << 15
            Return CInt(hash)
        End Function
    End Class

    Public Class Player
        Public ReadOnly Property Character As Ped
            Get
                Return GameState.Player
            End Get
        End Property
    End Class

    Public NotInheritable Class UI
        Public Shared Sub Notify(message As String)
            GameState.Notifications.Add(message)
        End Sub
    End Class

    Public NotInheritable Class World
        Public Shared Function GetDistance(origin As Vector3, destination As Vector3) As Single
            Dim x As Single = destination.X - origin.X, y As Single = destination.Y - origin.Y, z As Single = destination.Z - origin.Z
            Return CSng(System.Math.Sqrt(x * x + y * y + z * z))
        End Function

        ''' <summary>
        ''' Nothing when the game lacks the model, as in the game.
        ''' </summary>
        Public Shared Function CreateVehicle(model As Model, position As Vector3) As Vehicle
            If Not GameState.Models.ContainsKey(model.Hash) Then Return Nothing
            Return New Vehicle(GameState.Models(model.Hash), position)
        End Function

        Public Shared Function CreateProp(model As Model, position As Vector3, dynamic As Boolean, placeOnGround As Boolean) As Prop
            If Not GameState.Models.ContainsKey(model.Hash) Then Return Nothing
            Return New Prop(GameState.Models(model.Hash), position)
        End Function
    End Class

    Public Enum Control
        ThrowGrenade = 58
        VehicleDuck = 73
        VehicleHeadlight = 74
    End Enum

    Public Enum Language
        American = 0
        Chinese = 9
    End Enum

    Public Enum VehicleClass
        Helicopters = 15
        Planes = 16
    End Enum

    Public Enum VehicleSeat
        Driver = -1
    End Enum

    Public Enum VehicleLockStatus
        Unlocked = 1
        CannotBeTriedToEnter = 10
    End Enum

    Public Enum VehicleColor
        MetallicBlack = 0
        MetallicDarkSilver = 3
        MetallicSilver = 4
    End Enum

    Public Enum ForceType
        MaxForceRot = 1
    End Enum
End Namespace
