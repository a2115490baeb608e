Namespace Toolbox
''' <summary>
''' Message boxes captioned Title. While locked, messages are held and Release shows them in one box.
''' </summary>
Public Class MessageBoxX
    Public Shared Title As String
    Private Shared held As List(Of String)

    Public Shared Sub Lock(hold As Boolean)
        held = If(hold, New List(Of String), Nothing)
    End Sub

    Public Shared Sub Show(text As String, b1 As Boolean, b2 As Boolean, b3 As Boolean)
        If held IsNot Nothing Then
            held.Add(text)
        Else
            MessageBox.Show(text, Title)
        End If
    End Sub

    ''' <summary>Shows the held messages under text, if there are any, and ends the hold.</summary>
    Public Shared Sub Release(text As String)
        If held IsNot Nothing AndAlso held.Count > 0 Then
            MessageBox.Show(text & Environment.NewLine & Environment.NewLine & String.Join(Environment.NewLine, held), Title)
        End If
        held = Nothing
    End Sub
End Class
End Namespace
