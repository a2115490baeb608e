' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
Namespace Autodesk.AutoCAD.Geometry

Public Structure Point3d
    Public ReadOnly X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub
    Public Function GetVectorTo(p As Point3d) As Vector3d
        Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
    End Function
    Public Function TransformBy(m As Matrix3d) As Point3d
        Return New Point3d(X + m.Offset.X, Y + m.Offset.Y, Z + m.Offset.Z)
    End Function
End Structure

Public Structure Vector3d
    Public ReadOnly X, Y, Z As Double
    Public Sub New(x As Double, y As Double, z As Double)
        Me.X = x : Me.Y = y : Me.Z = z
    End Sub
End Structure

' Only displacements: the stand-in's block references are neither rotated nor scaled.
Public Structure Matrix3d
    Friend ReadOnly Offset As Vector3d
    Public Shared Function Displacement(v As Vector3d) As Matrix3d
        Return New Matrix3d(v)
    End Function
    Private Sub New(v As Vector3d)
        Offset = v
    End Sub
End Structure

End Namespace
