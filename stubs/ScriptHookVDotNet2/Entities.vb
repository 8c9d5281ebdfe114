' Stand-in for the script host's entity classes (GTA.Entity, Vehicle, Prop, Ped and its Tasks) and
' GTA.Model. Each object here is the game's entity itself: it holds the state that the game keeps
' for it, which the natives and the game stand-in read and change.
Imports GTA.Math
Imports ScriptHost

Namespace GTA
    Public Structure Model
        Public ReadOnly Hash As Integer

        Public Sub New(name As String)
            Hash = Game.GenerateHash(name)
        End Sub

        Public Shared Widening Operator CType(name As String) As Model
            Return New Model(name)
        End Operator

        Public Shared Operator =(left As Model, right As Model) As Boolean
            Return left.Hash = right.Hash
        End Operator

        Public Shared Operator <>(left As Model, right As Model) As Boolean
            Return left.Hash <> right.Hash
        End Operator

        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Model AndAlso CType(obj, Model).Hash = Hash
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return Hash
        End Function
    End Structure

    Public MustInherit Class Entity
        Public ReadOnly Handle As Integer
        Public ReadOnly Info As ModelInfo
        Public Health As Integer = 1000
        Public AttachedTo As Entity
        Public AttachBone As Integer
        Public AttachOffset As Vector3
        Public AttachRotation As Vector3
        Private placed As Vector3

        Protected Sub New(info As ModelInfo, position As Vector3)
            Me.Info = info
            placed = position
            Handle = GameState.Add(Me)
        End Sub

        Public ReadOnly Property Model As Model
            Get
                Return New Model(Info.Name)
            End Get
        End Property

        ''' <summary>
        ''' An attached entity sits at its offset from the bone it is attached to.
        ''' </summary>
        Public Overridable Property Position As Vector3
            Get
                If AttachedTo Is Nothing Then Return placed
                ' Unlike the game, which turns the offset by the orientation of the bone it is
                ' attached to, this stub adds the offset unrotated and ignores AttachRotation.
                Return AttachedTo.BoneCoord(AttachBone) + AttachOffset
            End Get
            Set(value As Vector3)
                placed = value
            End Set
        End Property

        ''' <summary>
        ''' Rotation and Speed only store their values in this stub, while in the game they turn and
        ''' move the entity.
        ''' </summary>
        Public Property Rotation As Vector3
        Public Property Speed As Single
        Public Property IsInvincible As Boolean
        Public Property IsPersistent As Boolean

        Public ReadOnly Property IsAlive As Boolean
            Get
                Return Health > 0
            End Get
        End Property

        Public ReadOnly Property IsDead As Boolean
            Get
                Return Not IsAlive
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                Return GameState.Entities.Contains(Me)
            End Get
        End Property

        Public Function GetBoneIndex(boneName As String) As Integer
            Return Info.Bones.IndexOf(boneName)
        End Function

        Public Function GetBoneCoord(boneName As String) As Vector3
            Return BoneCoord(GetBoneIndex(boneName))
        End Function

        Private Function BoneCoord(index As Integer) As Vector3
            If index < 0 Then Return Position
            ' Bone offsets are added unrotated here, so turning the entity never moves its bones,
            ' unlike the game, where bones turn with it.
            Return Position + Info.Offsets(index)
        End Function

        Public Function IsAttachedTo(entity As Entity) As Boolean
            Return AttachedTo IsNot Nothing AndAlso AttachedTo = entity
        End Function

        Public Sub Detach()
            placed = Position
            AttachedTo = Nothing
        End Sub

        Public Sub Delete()
            GameState.Entities.Remove(Me)
        End Sub

        ''' <summary>
        ''' The stand-in has no physics: a force moves the entity by its direction.
        ''' </summary>
        Public Sub ApplyForce(direction As Vector3, rotation As Vector3, forceType As ForceType)
            placed = placed + direction
        End Sub

        Public Shared Operator =(left As Entity, right As Entity) As Boolean
            If left Is Nothing OrElse right Is Nothing Then Return left Is right
            Return left.Handle = right.Handle
        End Operator

        Public Shared Operator <>(left As Entity, right As Entity) As Boolean
            Return Not left = right
        End Operator
    End Class

    Public Class Vehicle
        Inherits Entity

        Public Property NumberPlate As String
        Public Property PrimaryColor As VehicleColor
        Public Property SecondaryColor As VehicleColor
        Public Property EngineRunning As Boolean
        Public Property LockStatus As VehicleLockStatus = VehicleLockStatus.Unlocked

        Friend Sub New(info As ModelInfo, position As Vector3)
            MyBase.New(info, position)
            ' The plate is the handle written as eight digits, unlike the game, which gives each
            ' vehicle its own plate text.
            NumberPlate = Handle.ToString("00000000")
        End Sub

        Public ReadOnly Property FriendlyName As String
            Get
                ' This stub uses the model name as the text label, while the game looks up the
                ' model's display name, which can differ from its model name.
                Return Game.GetGXTEntry(Info.Name)
            End Get
        End Property
    End Class

    Public Class Prop
        Inherits Entity

        Friend Sub New(info As ModelInfo, position As Vector3)
            MyBase.New(info, position)
        End Sub
    End Class

    Public Class Ped
        Inherits Entity

        Public ReadOnly Property CurrentVehicle As Vehicle
        Public ReadOnly Property LastVehicle As Vehicle
        Public ReadOnly Property Task As Tasks

        Friend Sub New(info As ModelInfo, position As Vector3)
            MyBase.New(info, position)
            Task = New Tasks(Me)
        End Sub

        ''' <summary>
        ''' A ped in a vehicle sits where the vehicle is.
        ''' </summary>
        Public Overrides Property Position As Vector3
            Get
                If CurrentVehicle Is Nothing Then Return MyBase.Position
                Return CurrentVehicle.Position
            End Get
            Set(value As Vector3)
                MyBase.Position = value
            End Set
        End Property

        Public Function IsInVehicle() As Boolean
            Return CurrentVehicle IsNot Nothing
        End Function

        Friend Sub SitIn(vehicle As Vehicle)
            _CurrentVehicle = vehicle
            _LastVehicle = vehicle
        End Sub

        Friend Sub GetOut()
            If CurrentVehicle Is Nothing Then Return
            MyBase.Position = CurrentVehicle.Position
            _CurrentVehicle = Nothing
        End Sub
    End Class

    ''' <summary>
    ''' The stand-in's tasks end at once: the ped is in or out of the vehicle on the same frame.
    ''' </summary>
    Public Class Tasks
        Private ReadOnly ped As Ped

        Friend Sub New(ped As Ped)
            Me.ped = ped
        End Sub

        Public Sub WarpIntoVehicle(vehicle As Vehicle, seat As VehicleSeat)
            ' The seat argument is ignored here, unlike the game, which puts the ped in the seat
            ' asked for.
            ped.SitIn(vehicle)
        End Sub

        Public Sub EnterVehicle(vehicle As Vehicle, seat As VehicleSeat, timeout As Integer)
            ped.SitIn(vehicle)
        End Sub

        Public Sub LeaveVehicle(vehicle As Vehicle, closeDoor As Boolean)
            If ped.CurrentVehicle = vehicle Then ped.GetOut()
        End Sub
    End Class
End Namespace
