Imports System.Globalization
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.CBox
Imports TORTERIO.GeomKernel
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>
''' The tests share one Transaction, Ta, through every helper, so objects created by one import stay
''' visible to later lookups in the same document.
''' </summary>
Public Class ISHIFC2DTests
    Private Shared ReadOnly PlugIn As String = GetType(AcScriptObjects_ISHIFC2D).Assembly.Location
    ''' <summary>
    ''' model.ifc must sit in the same folder as the plug-in assembly.
    ''' </summary>
    Private Shared ReadOnly Model As String = Path.Combine(Path.GetDirectoryName(PlugIn), "model.ifc")
    Private Shared ReadOnly Ta As New Transaction

    <Fact>
    Public Sub CommandIsRefusedByTheLicenceServerInTheUsersLanguage()
        ' The output is captured so that the messages from both cultures end up in one string and
        ' can be checked in order.
        Dim saved = Console.Out, output As New StringWriter
        Console.SetOut(output)
        ' English runs first, then German, and the StartsWith check below expects the two messages
        ' in exactly that order.
        For Each culture In {"en-US", "de-DE"}
            CultureInfo.CurrentUICulture = New CultureInfo(culture)
            Acad.Main({PlugIn, "ISHIFC2D"})
        Next
        ' This call is made after the loop, while the UI culture is still de-DE, and it is refused
        ' like the command runs.
        Dim result = New AcScriptObjects_ISHIFC2D().executeFunction(Nothing)
        ' The culture is reset so that later tests do not inherit de-DE.
        CultureInfo.CurrentUICulture = CultureInfo.InvariantCulture
        Console.SetOut(saved)
        Assert.False(result)
        Assert.StartsWith(vbLf & "Module not activated (CBox_Advanced/TORTERIOCBox)." & vbLf & vbLf & "Modul nicht aktiviert (CBox_Advanced/TORTERIOCBox)." & vbLf, output.ToString)
    End Sub

    <Fact>
    Public Sub KernelAreaAndAnnotationPoint()
        Dim l = ReadIFC.ReadIFC2D(Model, Nothing)(IFCHelper.ElementType.Space)(0).Polygons(0)
        Dim reversed As New TORTERIOPointList
        ' The segment start points are reversed, and the first point is appended to close the
        ' ring.
        reversed.AddRange(l.Segments.Select(Function(s) s.StartPoint).Reverse)
        reversed.Add(reversed(0))
        ' Both windings give 300. The L runs from 10,0 to 30,10 and from 10,10 to 20,20, so its
        ' area is 20*10 + 10*10 = 300.
        Assert.Equal({300.0, 300.0}, {l.area, New TORTERIOPolygon(reversed).area})
        ' The L (x from 10) lies farthest from its edges on its diagonal, 20 - 10 * Sqrt(2) from the outer edges.
        TORTERIOMath.Tolerance = 0.01
        ' Tolerance is a shared static value and stays at 0.01 after this test, so the 0.02 range
        ' allows for that step.
        Dim p = TORTERIOMath.GetPolygonAnnpoint(l, Nothing)
        Assert.InRange(Math.Max(Math.Abs(p.x - 15.858), Math.Abs(p.y - 5.858)), 0, 0.02)
        ' An empty polygon has no annotation point.
        Assert.Null(TORTERIOMath.GetPolygonAnnpoint(New TORTERIOPolygon(New TORTERIOPointList), Nothing))
    End Sub

    ' A drawing holding the named symbol blocks, each with one attribute definition.
    Private Shared Function Drawing(ParamArray blockNames As String()) As Document
        Dim doc As New Document
        For Each name In blockNames
            Dim block As New BlockTableRecord With {.Name = name}
            CType(Ta.GetObject(doc.Database.BlockTableId, OpenMode.ForWrite), BlockTable).Add(block)
            ' Each block gets a single NR attribute definition. Its reference later shows as
            ' NR=/0.
            block.AppendEntity(New AttributeDefinition With {.Tag = "NR", .TextString = "template"})
        Next
        Return doc
    End Function

    ' Reads and draws as executeFunction does, behind its licence check.
    Private Shared Function Import(file As String, doc As Document, Optional roomBlockName As String = "AR_RA_RAUMBLOCK") As List(Of Entity)
        Dim f As New AcScriptObjects_ISHIFC2D With {.RoomBlockName = roomBlockName}
        Dim elements = ReadIFC.ReadIFC2D(file, Nothing)
        If elements IsNot Nothing Then
            For Each e In elements.Values.SelectMany(Function(list) list)
                ' Draw2DElements is private, so it is invoked by reflection with the document, the
                ' shared transaction and one element.
                f.GetType.GetMethod("Draw2DElements", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(f, {doc, Ta, e})
            Next
        End If
        ' This returns all of model space, including entities from earlier imports into the same
        ' document.
        Return TORTERIOAcTools.getModelSpace(Ta, doc.Database, OpenMode.ForRead).Entities
    End Function

    ' A polyline as layer and vertices, a block reference as name, layer, position and attributes.
    Private Shared Function Show(e As Entity, Optional at As Point3d = Nothing) As String
        ' The default at is the origin. Coordinates are shifted by at and rounded to two decimals,
        ' so 115.858 becomes 115.86.
        Dim xy = Function(x As Double, y As Double) String.Format(CultureInfo.InvariantCulture, " {0:0.##},{1:0.##}", x + at.X, y + at.Y)
        If TypeOf e Is Polyline Then Return e.Layer & String.Concat(CType(e, Polyline).Vertices.Select(Function(v) xy(v.X, v.Y)))
        ' Any entity that is not a Polyline is cast to a block reference.
        Dim r = CType(e, BlockReference)
        Return r.Name & " " & r.Layer & xy(r.Position.X, r.Position.Y) & String.Concat(r.AttributeCollection.Select(
            Function(id) CType(Ta.GetObject(id, OpenMode.ForRead), AttributeReference)).Select(Function(a) " " & a.Tag & "=" & a.TextString & "/" & a.Layer))
    End Function

    <Fact>
    Public Sub ImportDrawsOutlinesAndBlocksWhereTheFilePlacesThem()
        Dim doc = Drawing("AR_RA_RAUMBLOCK", "AR_OT_TEXT-LINKS", "AR_OF_TEXT-LINKS")
        Const att = "/AR--IFCA-T-------0--"
        ' The room block sits at the kernel's annotation point plus the storey origin: 15.86 + 100
        ' = 115.86 and 5.86 + 50 = 55.86.
        Assert.Equal({"ARRARAID-G-------0-- 110,50 130,50 130,60 120,60 120,70 110,70",
                      "AR_RA_RAUMBLOCK ARRAEINF-B-------0-- 115.86,55.86 NR=/0 Reference=R01" & att & " GrossFloorArea=300" & att,
                      "ARRARAID-X-------0-- 125,52 126,52 126,53 125,53",
                      "AROTOEFF-G-------0-- 130,55 131,55 131,56 130,56",
                      "AR_OT_TEXT-LINKS AROTEINF-B-------0-- 130.5,55.5 NR=/0 FireRating=EI30" & att,
                      "Wand_1wall IFCWALL 100,80 IsExternal=T" & att}, Import(Model, doc).Select(Function(e) Show(e)))
        Dim layers = CType(Ta.GetObject(doc.Database.LayerTableId, OpenMode.ForRead), LayerTable)
        Assert.True(CType(Ta.GetObject(layers(att.Substring(1)), OpenMode.ForRead), LayerTableRecord).IsFrozen)
        ' A second import reuses the wall's block and places it where the file has the wall, as the first did.
        Dim blocks = CType(Ta.GetObject(doc.Database.BlockTableId, OpenMode.ForRead), BlockTable)
        ' The wall block holds a single polyline in block coordinates. Show shifts it by each
        ' reference's position.
        Dim wall = CType(Ta.GetObject(blocks("Wand_1wall"), OpenMode.ForRead), BlockTableRecord).Entities.Single
        ' Two references are found because the second import adds to the model space the first
        ' import filled.
        Assert.Equal({"Wand_1 100,80 100,84 99.8,84 99.8,80", "Wand_1 100,80 100,84 99.8,84 99.8,80"},
                     Import(Model, doc).OfType(Of BlockReference).Where(Function(r) r.Name = "Wand_1wall").Select(Function(r) Show(wall, r.Position)))
        ' Given a path as the room block name, the test expects the room block, at index 1, to use
        ' the drawing's Raumstempel block.
        Assert.StartsWith("Raumstempel ", Show(Import(Model, Drawing("Raumstempel"), "C:\Vorlagen\Raumstempel.dwg")(1)))
        Assert.Empty(Import(PlugIn, Drawing()))
    End Sub

    <Fact>
    Public Sub ReaderRules()
        Dim space = ReadIFC.ReadIFC2D(Model, {"GrossFloorArea"})(IFCHelper.ElementType.Space).Single
        ' A name with doubled quotes behind a comment; the storey's origin, and the outline relative to it.
        Assert.Equal("Raum 'A'", space.Friendlyname)
        ' The outline's start point 10,0 plus the storey origin 100,50 gives 110,50, which is
        ' where the import draws it.
        Assert.Equal({100, 50, 10, 0}, {space.StoreyXOffset, space.StoreyYOffset, space.Polygons(0).Segments(0).StartPoint.x, space.Polygons(0).Segments(0).StartPoint.y})
        Assert.Equal({"Reference"}, space.Properties.Keys)
    End Sub
End Class
