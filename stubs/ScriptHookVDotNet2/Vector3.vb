' Stand-in for the script host's GTA.Math.Vector3: a point, offset or rotation in the game world.
Imports System.Globalization

Namespace GTA.Math
    Public Structure Vector3
        Public X As Single
        Public Y As Single
        Public Z As Single

        Public Sub New(x As Single, y As Single, z As Single)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub

        Public Shared ReadOnly Property Zero As Vector3
            Get
                Return New Vector3(0, 0, 0)
            End Get
        End Property

        Public Shared Operator +(left As Vector3, right As Vector3) As Vector3
            Return New Vector3(left.X + right.X, left.Y + right.Y, left.Z + right.Z)
        End Operator

        ''' <summary>
        ''' Prints "(x, y, z)" to two decimals, which the tests compare against, whereas the script
        ''' host's Vector3 prints values labelled X:, Y: and Z:.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return String.Format(CultureInfo.InvariantCulture, "({0:0.##}, {1:0.##}, {2:0.##})", X, Y, Z)
        End Function
    End Structure
End Namespace
