Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports System.Globalization
Imports acApp = Autodesk.AutoCAD.ApplicationServices

Namespace Toolbox
''' <summary>
''' The active drawing, transactions and opening drawings.
''' </summary>
Public Class Commons1
    Private Shared _activated As Boolean

    Public Shared Sub Activate(pass As String)
        If pass = ResourceStrings.ActivationKey() Then _activated = True
    End Sub

    ''' <summary>Starts a transaction on db, or on the active drawing's database when db is Nothing.</summary>
    Public Shared Function NewTrans(db As Database) As Transaction
        If db Is Nothing Then db = ThisDatabase()
        Return db.TransactionManager.StartTransaction()
    End Function

    Public Shared Function ThisDocument() As acApp.Document
        Return acApp.Application.DocumentManager.MdiActiveDocument
    End Function

    Public Shared Function ThisEditor() As Editor
        Return ThisDocument()?.Editor
    End Function

    Public Shared Function ThisDatabase() As Database
        Return ThisDocument()?.Database
    End Function

    ''' <summary>
    ''' A drawing open in the editor gives its document's database and sets doc to that document.
    ''' Any other drawing is read from its file into a new database, and doc is Nothing.
    ''' </summary>
    Public Shared Function OpenDwgAsHiddenDatabase(dwgPath As String, ByRef doc As acApp.Document) As Database
        Dim fullPath As String = IO.Path.GetFullPath(dwgPath)
        For Each d As acApp.Document In acApp.Application.DocumentManager
            If String.Equals(IO.Path.GetFullPath(d.Name), fullPath, StringComparison.OrdinalIgnoreCase) Then
                doc = d
                Return d.Database
            End If
        Next
        doc = Nothing
        Dim db As New Database(False, True)
        db.ReadDwgFile(dwgPath, IO.FileShare.ReadWrite, True, "")
        Return db
    End Function
End Class

Public Class Commons2
    Public Shared Sub Activate(pass As String)
        Commons1.Activate(pass)
    End Sub

    ''' <summary>
    ''' The object with the given hex handle, opened for read through the drawing's transaction;
    ''' Nothing when the drawing has no such object or it is erased.
    ''' </summary>
    Public Shared Function Handent(hexHandle As String, dwg As AcadDrawing) As DBObject
        Dim id As ObjectId = dwg.Database.GetObjectId(False, New Handle(Convert.ToInt64(hexHandle, 16)), 0)
        If id = ObjectId.Null OrElse id.IsErased Then Return Nothing
        Return dwg.Transaction.GetObject(id, OpenMode.ForRead)
    End Function
End Class

''' <summary>
''' Lengths in inches, as decimals or as feet and inches.
''' </summary>
Public Class Commons4
    ''' <summary>
    ''' Reads a decimal number (current culture) or a feet-inch length such as 10'-3 1/2", 3 1/2"
    ''' or 5'. Returns inches; isvalid tells whether the text was read, and 0 is returned if not.
    ''' </summary>
    Public Shared Function ValX(text As String, ByRef isvalid As Boolean) As Double
        isvalid = False
        If String.IsNullOrWhiteSpace(text) Then Return 0
        Dim result As Double
        If Double.TryParse(text, NumberStyles.Float, CultureInfo.CurrentCulture, result) Then
            isvalid = True
            Return result
        End If
        Try
            Dim s As String = text.Trim()
            Dim sign As Integer = 1
            If s.StartsWith("-") Then
                sign = -1
                s = s.Substring(1)
            End If
            Dim feetMark As Integer = s.IndexOf("'"c)
            If feetMark >= 0 Then
                result = Double.Parse(s.Substring(0, feetMark), CultureInfo.InvariantCulture) * 12
                s = s.Substring(feetMark + 1).TrimStart("-"c, " "c)
            End If
            For Each part As String In s.TrimEnd(""""c).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
                Dim slash As Integer = part.IndexOf("/"c)
                If slash >= 0 Then
                    result += Double.Parse(part.Substring(0, slash), CultureInfo.InvariantCulture) / Double.Parse(part.Substring(slash + 1), CultureInfo.InvariantCulture)
                Else
                    result += Double.Parse(part, CultureInfo.InvariantCulture)
                End If
            Next
            isvalid = True
            Return sign * result
        Catch
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes a length in inches as feet and inches, e.g. 123.5 as 10'-3 1/2", with the fraction
    ''' rounded to 1/denominator. showFeet False writes inches only (123 1/2"); showZeroInches
    ''' writes 5'-0" rather than 5'; reduceFraction writes 1/2 rather than 8/16; suppressZeroFeet
    ''' writes 6" rather than 0'-6".
    ''' </summary>
    Public Shared Function LengthToArchitecture(length As Double, showFeet As Boolean, showZeroInches As Boolean,
                                                denominator As Integer, reduceFraction As Boolean, suppressZeroFeet As Boolean) As String
        Dim units As Long = CLng(Math.Round(Math.Abs(length) * denominator))
        Dim feet As Long = 0
        If showFeet Then
            feet = units \ (12L * denominator)
            units -= feet * 12 * denominator
        End If
        Dim inches As Long = units \ denominator
        Dim num As Long = units Mod denominator
        Dim den As Long = denominator
        If reduceFraction AndAlso num > 0 Then
            Dim a As Long = num, b As Long = den
            While b <> 0
                Dim r As Long = a Mod b
                a = b
                b = r
            End While
            num \= a
            den \= a
        End If
        Dim result As String = If(length < 0 AndAlso (feet > 0 OrElse units > 0), "-", "")
        Dim writeFeet As Boolean = showFeet AndAlso Not (suppressZeroFeet AndAlso feet = 0)
        If writeFeet Then result &= feet.ToString() & "'"
        If units = 0 AndAlso writeFeet AndAlso Not showZeroInches Then Return result
        If writeFeet Then result &= "-"
        result &= inches.ToString()
        If num > 0 Then result &= " " & num.ToString() & "/" & den.ToString()
        Return result & """"
    End Function
End Class
End Namespace
