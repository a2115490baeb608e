' Stand-in for the CAD host (AutoCAD), written for this project: not the host's own code.
' The stand-in's drawing file: plain XML kept under the drawing's .dwg name (the real DWG format
' is neither read nor written).
Imports System.Globalization
Imports System.IO
Imports System.Xml.Linq
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

Partial Public Class Database

    ''' <summary>Throws when the file is missing or is not a stand-in drawing file.</summary>
    Public Sub ReadDwgFile(fileName As String, mode As FileShare, allowCPConversion As Boolean, password As String)
        Dim root = XDocument.Load(fileName).Root
        If root.Name.LocalName <> "Drawing" Then Throw New InvalidDataException(fileName & ": not a drawing file")
        _Filename = Path.GetFullPath(fileName)
        _OriginalFileVersion = CType([Enum].Parse(GetType(DwgVersion), If(root.@version, "AC1032")), DwgVersion)
        Reset(root.Descendants().Select(Function(e) H(e)).DefaultIfEmpty(0).Max() + 1)
        For Each e In root.<Layer>
            AddLayer(e.@name, e.@locked = "true", H(e))
        Next
        For Each e In root.<Block>
            AddBlock(e.@name, e.@layout, CInt(If(e.@tab, "0")), H(e))
        Next
        Dim leaders As New List(Of Tuple(Of MLeader, XElement))
        For Each e In root.<Block>
            Dim b = BlockNamed(e.@name)
            If e.@dynamicOf IsNot Nothing Then b.dynamicOf = BlockNamed(e.@dynamicOf)
            For Each x In e.Elements()
                Dim ent = ReadEntity(x)
                b.entities.Add(ent)
                ent.owner = b
                AddObject(ent, H(x))
                If TypeOf ent Is BlockReference Then
                    For Each a In DirectCast(ent, BlockReference).attributes
                        a.owner = b
                        AddObject(a, a.handleValue)
                    Next
                ElseIf TypeOf ent Is MLeader Then
                    leaders.Add(Tuple.Create(DirectCast(ent, MLeader), x))
                End If
            Next
        Next
        ' Leader texts name their attribute definitions by handle.
        For Each l In leaders
            For Each a In l.Item2.<Attribute>
                l.Item1.blockTexts(DirectCast(objects(Convert.ToInt64(a.@def, 16)), AttributeDefinition)) = a.@text
            Next
        Next
    End Sub

    Private Shared Function H(e As XElement) As Long
        Return If(e.@handle Is Nothing, 0, Convert.ToInt64(e.@handle, 16))
    End Function

    Private Function BlockNamed(name As String) As BlockTableRecord
        Return DirectCast(blocks(name).Obj, BlockTableRecord)
    End Function

    ''' <summary>A layer that entities name but the file does not declare is added.</summary>
    Private Function LayerNamed(name As String) As String
        If Not layers.records.ContainsKey(name) Then AddLayer(name, False, 0)
        Return name
    End Function

    Private Shared Function Point(e As XElement, dflt As Point3d) As Point3d
        Dim n = Function(s As String, d As Double) If(s Is Nothing, d, Double.Parse(s, CultureInfo.InvariantCulture))
        Return New Point3d(n(e.@x, dflt.X), n(e.@y, dflt.Y), n(e.@z, dflt.Z))
    End Function

    Private Function ReadEntity(x As XElement) As Entity
        Dim ent As Entity
        Select Case x.Name.LocalName
            Case "Insert"
                Dim r As New BlockReference With {.block = BlockNamed(x.@block), .Position = Point(x, Nothing)}
                For Each a In x.<Attribute>
                    Dim ar As New AttributeReference With {.Tag = a.@tag, .Position = Point(a, r.Position), .handleValue = H(a)}
                    ReadText(ar, a, If(x.@layer, "0"))
                    r.attributes.Add(ar)
                Next
                For Each p In x.<Property>
                    Dim units = CType([Enum].Parse(GetType(DynamicBlockReferencePropertyUnitsType), p.@units), DynamicBlockReferencePropertyUnitsType)
                    Dim conv = Function(s As String) As Object
                                   If units = DynamicBlockReferencePropertyUnitsType.NoUnits Then Return s
                                   Return Double.Parse(s, CultureInfo.InvariantCulture)
                               End Function
                    Dim allowed = If(p.@allowed, "").Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(conv).ToArray()
                    r.properties.Add(New DynamicBlockReferenceProperty(p.@name, units, conv(p.@value), allowed))
                Next
                ent = r
            Case "AttDef"
                Dim d As New AttributeDefinition With {.Tag = x.@tag, .Prompt = x.@prompt, .Constant = x.@constant = "true", .Position = Point(x, Nothing)}
                ReadText(d, x, "0")
                ent = d
            Case "MLeader"
                ent = New MLeader With {.content = BlockNamed(x.@block)}
            Case Else
                Throw New InvalidDataException("unknown element " & x.Name.LocalName)
        End Select
        ent.layer = LayerNamed(If(x.@layer, "0"))
        Return ent
    End Function

    ''' <summary>A field code is evaluated as the text; otherwise the text is taken as it is.</summary>
    Private Sub ReadText(t As DBText, x As XElement, defaultLayer As String)
        t.layer = LayerNamed(If(x.@layer, defaultLayer))
        t.isMText = x.@mtext = "true"
        t.holder.raw = If(x.@text, "")
        If x.@field IsNot Nothing Then
            Dim f As New Field(x.@field) With {.db = Me}
            f.Evaluate()
            t.holder.fieldObj = f
        End If
    End Sub

    ''' <summary>Writes the drawing in the stand-in's format, erased objects left out.</summary>
    Public Sub SaveAs(fileName As String, bakAndRename As Boolean, version As DwgVersion, security As SecurityParameters)
        ' The bakAndRename and security arguments are ignored here, so no .bak copy of the old
        ' file is kept and nothing is encrypted or signed, as the host would do when asked;
        ' version is only written into an attribute and does not change the format of the file.
        Dim root = <Drawing version=<%= version.ToString() %>/>
        For Each l In layers.records.Values
            root.Add(<Layer handle=<%= l.Handle.ToString() %> name=<%= l.Name %> locked=<%= If(l.IsLocked, "true", Nothing) %>/>)
        Next
        For Each b In blocks.records.Where(Function(r) Not r.erased)
            Dim e = <Block handle=<%= b.Handle.ToString() %> name=<%= b.Name %> layout=<%= b.layout?.LayoutName %>
                        tab=<%= If(b.IsLayout, b.layout.TabOrder.ToString(), Nothing) %> dynamicOf=<%= b.dynamicOf?.Name %>/>
            For Each ent In b.entities.Where(Function(n) Not n.erased)
                e.Add(WriteEntity(ent))
            Next
            root.Add(e)
        Next
        root.Save(fileName)
        _Filename = Path.GetFullPath(fileName)
    End Sub

    Private Shared Function Num(d As Double) As String
        Return d.ToString("R", CultureInfo.InvariantCulture)
    End Function

    Private Shared Function WriteEntity(ent As Entity) As XElement
        Dim x As XElement
        If TypeOf ent Is BlockReference Then
            Dim r = DirectCast(ent, BlockReference)
            x = <Insert handle=<%= r.Handle.ToString() %> block=<%= r.Name %>/>
            For Each a In r.attributes.Where(Function(n) Not n.erased)
                x.Add(WriteText(<Attribute handle=<%= a.Handle.ToString() %> tag=<%= a.Tag %>/>, a))
            Next
            For Each p In r.properties
                Dim str = Function(v As Object) If(TypeOf v Is Double, Num(CDbl(v)), v.ToString())
                x.Add(<Property name=<%= p.PropertyName %> units=<%= p.UnitsType.ToString() %> value=<%= str(p.Value) %>
                          allowed=<%= If(p.GetAllowedValues().Length = 0, Nothing, String.Join(";", p.GetAllowedValues().Select(str))) %>/>)
            Next
            WritePoint(x, r.Position)
        ElseIf TypeOf ent Is AttributeDefinition Then
            Dim d = DirectCast(ent, AttributeDefinition)
            x = WriteText(<AttDef handle=<%= d.Handle.ToString() %> tag=<%= d.Tag %> prompt=<%= d.Prompt %>
                              constant=<%= If(d.Constant, "true", Nothing) %>/>, d)
        Else
            Dim m = DirectCast(ent, MLeader)
            x = <MLeader handle=<%= m.Handle.ToString() %> block=<%= m.content.Name %>>
                    <%= From kv In m.blockTexts Select <Attribute def=<%= kv.Key.Handle.ToString() %> text=<%= kv.Value %>/> %>
                </MLeader>
        End If
        x.SetAttributeValue("layer", ent.layer)
        Return x
    End Function

    Private Shared Function WriteText(x As XElement, t As DBText) As XElement
        x.SetAttributeValue("text", t.holder.Contents)
        If t.holder.fieldObj IsNot Nothing AndAlso t.holder.fieldObj.code.Contains("%<") Then x.SetAttributeValue("field", t.holder.fieldObj.code)
        If t.isMText Then x.SetAttributeValue("mtext", "true")
        WritePoint(x, t.Position)
        Return x
    End Function

    Private Shared Sub WritePoint(x As XElement, p As Point3d)
        x.SetAttributeValue("x", Num(p.X))
        x.SetAttributeValue("y", Num(p.Y))
        x.SetAttributeValue("z", Num(p.Z))
    End Sub

End Class

End Namespace
