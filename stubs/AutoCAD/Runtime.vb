' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
Namespace Autodesk.AutoCAD.Runtime

<AttributeUsage(AttributeTargets.Method)>
Public NotInheritable Class CommandMethodAttribute
    Inherits Attribute
    Public ReadOnly Property GlobalName As String
    Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
        Me.GlobalName = globalName
    End Sub
End Class

Public Enum CommandFlags
    Modal = 0
End Enum

Public Class RXClass
    Public ReadOnly Property DxfName As String
    Friend Sub New(dxfName As String)
        Me.DxfName = dxfName
    End Sub
End Class

End Namespace
