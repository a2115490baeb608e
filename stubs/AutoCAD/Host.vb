' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
' The host's part: mono AutoCAD.exe DRAWING PLUGIN.dll opens the drawing, loads the plug-in and
' runs the commands read from standard input (QSAVE saves, QUIT or the end of input ends).
Imports System.Reflection
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices

Public Module Host
    Sub Main(args As String())
        Application.DocumentManager.Open(args(0))
        Dim commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)
        For Each t In Assembly.LoadFrom(args(1)).GetTypes()
            For Each m In t.GetMethods(BindingFlags.Public Or BindingFlags.Static)
                Dim a = m.GetCustomAttribute(Of CommandMethodAttribute)()
                If a IsNot Nothing Then commands(a.GlobalName) = m
            Next
        Next
        Console.WriteLine("Commands: " & String.Join(" ", commands.Keys))
        Do
            Console.Write("Command: ")
            Dim line = Console.ReadLine()
            If line Is Nothing OrElse line.Trim().ToUpper() = "QUIT" Then Exit Do
            line = line.Trim()
            Dim cmd As MethodInfo = Nothing
            If line = "" Then
                Continue Do
            ElseIf line.ToUpper() = "QSAVE" Then
                Dim doc = Application.DocumentManager.MdiActiveDocument
                doc.Database.SaveAs(doc.Name, True, doc.Database.OriginalFileVersion, doc.Database.SecurityParameters)
                Console.WriteLine("Saved " & doc.Name)
            ElseIf commands.TryGetValue(line, cmd) Then
                Try
                    cmd.Invoke(Nothing, Nothing)
                Catch ex As TargetInvocationException
                    Console.WriteLine("Error in " & line & ": " & ex.InnerException.ToString())
                End Try
                Console.WriteLine()
            Else
                Console.WriteLine("Unknown command: " & line)
            End If
        Loop
    End Sub
End Module

End Namespace
