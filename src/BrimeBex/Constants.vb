Namespace BrimeBex
''' <summary>
''' Tags of position entries start with "~#", tags of dynamic properties with ASTERIX "~*"; column
''' headers drop those two characters.
''' </summary>
Public Module Constants
    Public Const ASTERIX As String = "~*"
    Public Const PositionX As String = "~#Position X"
    Public Const PositionY As String = "~#Position Y"
    Public Const PositionZ As String = "~#Position Z"
    Public Const BackSlash As String = "\N"
    Public Const MLineBreakCode As String = "\P"
    Public Const NoValue As String = "####"
    Public Const BlockReferenceDxfName As String = "INSERT"
    Public Const BlockOrientation As String = "Origin"
    Public Const DynPrPrompt As String = "Dynamic property"
    Public Const LayoutTabPrefix As String = "Layout ("
End Module
End Namespace
