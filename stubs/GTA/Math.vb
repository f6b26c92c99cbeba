' Stand-in for the game's scripting API: GTA.Math, with only the members that src/ calls.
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

        Public Function DistanceTo(position As Vector3) As Single
            Dim dx = X - position.X, dy = Y - position.Y, dz = Z - position.Z
            Return CSng(System.Math.Sqrt(dx * dx + dy * dy + dz * dz))
        End Function

        ''' <summary>Exact equality, as Select Case over the platform fields needs.</summary>
        Public Shared Operator =(left As Vector3, right As Vector3) As Boolean
            Return left.X = right.X AndAlso left.Y = right.Y AndAlso left.Z = right.Z
        End Operator

        Public Shared Operator <>(left As Vector3, right As Vector3) As Boolean
            Return Not left = right
        End Operator
    End Structure
End Namespace
