Imports System.Drawing

Imports GTA
Imports GTA.Math
Imports GTA.Native

''' <summary>
''' A looped particle effect of a named asset on an entity's bone. Funnels uses it for the smoke.
''' </summary>
Public Class LoopedPTFX
    Public ReadOnly Asset As String
    Public ReadOnly Effect As String
    ''' <summary>
    ''' The running effect, or -1 when none runs.
    ''' </summary>
    Public Handle As Integer = -1

    Public Sub New(asset As String, effect As String)
        Me.Asset = asset
        Me.Effect = effect
    End Sub

    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return Native.Function.Call(Of Boolean)(Hash.HAS_NAMED_PTFX_ASSET_LOADED, Asset)
        End Get
    End Property

    Public Sub Load()
        Native.Function.Call(Hash.REQUEST_NAMED_PTFX_ASSET, Asset)
    End Sub

    ''' <summary>
    ''' A running effect is removed first, so only one runs at a time.
    ''' </summary>
    Public Sub Start(entity As Entity, offset As Vector3, scale As Single, rotation As Vector3, boneIndex As Integer)
        Remove()
        Native.Function.Call(Hash.USE_PARTICLE_FX_ASSET, Asset)
        Handle = Native.Function.Call(Of Integer)(Hash.START_PARTICLE_FX_LOOPED_ON_ENTITY_BONE, Effect, entity.Handle, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z, boneIndex, scale, False, False, False)
    End Sub

    Public WriteOnly Property Colour As Color
        Set(value As Color)
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_COLOUR, Handle, value.R / 255.0F, value.G / 255.0F, value.B / 255.0F, False)
        End Set
    End Property

    Public WriteOnly Property Alpha As Single
        Set(value As Single)
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_ALPHA, Handle, value)
        End Set
    End Property

    Public WriteOnly Property Scale As Single
        Set(value As Single)
            Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_SCALE, Handle, value)
        End Set
    End Property

    Public Sub SetOffsets(offset As Vector3, rotation As Vector3)
        Native.Function.Call(Hash.SET_PARTICLE_FX_LOOPED_OFFSETS, Handle, offset.X, offset.Y, offset.Z, rotation.X, rotation.Y, rotation.Z)
    End Sub

    Public Sub Remove()
        If Handle = -1 Then Return
        Native.Function.Call(Hash.REMOVE_PARTICLE_FX, Handle, False)
        Handle = -1
    End Sub
End Class
