Imports System.Globalization
Imports TORTERIO.GeomKernel

Namespace Global.TORTERIO.TORTERIOTools
    Public Class IFCHelper
        Public Enum ElementType
            Door
            Window
            Space
            Other
        End Enum
    End Class

    ''' <summary>One element of an IFC file in plan, its polygons relative to its storey's origin.</summary>
    Public Class TorterioIfcElement
        Public ElementType As IFCHelper.ElementType
        Public IFCID, IFCTypename, Friendlyname As String
        Public StoreyXOffset, StoreyYOffset As Double
        Public ReadOnly Polygons As New List(Of TORTERIOPolygon)
        Public ReadOnly Properties As New Dictionary(Of String, String)
    End Class

    ''' <summary>Reads an IFC file (ISO 10303-21 text) as 2D outlines and properties.</summary>
    Public Class ReadIFC
        ''' <summary>An instance or a typed value: its type as written and its attributes, each a String
        ''' (string or enumeration), Double, Integer (a reference), List(Of Object), Instance or Nothing ($, *).</summary>
        Private Class Instance
            Public Type As String
            Public Args As List(Of Object)
        End Class

        Private ReadOnly Src As String
        Private Pos As Integer
        Private ReadOnly Instances As New Dictionary(Of Integer, Instance)

        ''' <summary>
        ''' The elements of the file, grouped by type: every instance whose Representation is an
        ''' IFCPRODUCTDEFINITIONSHAPE, with the plan outlines of its 'Body' and the single values of its
        ''' property sets but for unwantedProperties (Nothing keeps all). Nothing for a file that is
        ''' not ISO 10303-21 text.
        ''' </summary>
        Public Shared Function ReadIFC2D(fileName As String, unwantedProperties As IEnumerable(Of String)) As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            Dim text = IO.File.ReadAllText(fileName)
            If Not text.TrimStart.StartsWith("ISO-10303-21;") Then Return Nothing
            Return New ReadIFC(text).Elements(If(unwantedProperties, {}))
        End Function

        Private Sub New(text As String)
            Src = text
            Pos = text.IndexOf("DATA;") + 5
            Do
                Skip()
                If Src(Pos) <> "#"c Then Exit Sub
                Dim id = CInt(Value())
                Skip()
                Pos += 1
                Instances(id) = CType(Value(), Instance)
                Skip()
                Pos += 1
            Loop
        End Sub

        Private Sub Skip()
            Do
                If Char.IsWhiteSpace(Src(Pos)) Then
                    Pos += 1
                ElseIf String.CompareOrdinal(Src, Pos, "/*", 0, 2) = 0 Then
                    Pos = Src.IndexOf("*/", Pos) + 2
                Else
                    Exit Sub
                End If
            Loop
        End Sub

        Private Function Value() As Object
            Skip()
            Dim start = Pos
            Select Case Src(Pos)
                Case "'"c
                    Dim s As New Text.StringBuilder
                    Do
                        Pos += 1
                        If Src(Pos) = "'"c Then
                            Pos += 1
                            If Src(Pos) <> "'"c Then Return s.ToString
                        End If
                        s.Append(Src(Pos))
                    Loop
                Case "("c
                    Dim list As New List(Of Object)
                    Pos += 1
                    Skip()
                    If Src(Pos) = ")"c Then Pos += 1 : Return list
                    Do
                        list.Add(Value())
                        Skip()
                        Pos += 1
                        If Src(Pos - 1) = ")"c Then Return list
                    Loop
                Case "$"c, "*"c
                    Pos += 1
                    Return Nothing
            End Select
            ' A reference, an enumeration, a number or a typed value's name: a run of word characters.
            Do
                Pos += 1
            Loop While Char.IsLetterOrDigit(Src(Pos)) OrElse "_.+-".Contains(Src(Pos))
            Dim word = Src.Substring(start, Pos - start)
            If word(0) = "#"c Then Return CInt(word.Substring(1))
            If word(0) = "."c Then Return word.Trim("."c)
            If Char.IsLetter(word(0)) Then Return New Instance With {.Type = word, .Args = CType(Value(), List(Of Object))}
            Return Double.Parse(word, CultureInfo.InvariantCulture)
        End Function

        Private Function Inst(ref As Object) As Instance
            Return If(ref Is Nothing, Nothing, Instances(CInt(ref)))
        End Function

        Private Function Elements(unwanted As IEnumerable(Of String)) As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            Dim storeyOf = (From r In Instances.Values Where r.Type = "IFCRELCONTAINEDINSPATIALSTRUCTURE" OrElse r.Type = "IFCRELAGGREGATES"
                            Let agg = r.Type = "IFCRELAGGREGATES", whole = Inst(r.Args(If(agg, 4, 5)))
                            Where whole.Type = "IFCBUILDINGSTOREY"
                            From part In CType(r.Args(If(agg, 5, 4)), List(Of Object))
                            Select id = CInt(part), whole).ToLookup(Function(p) p.id, Function(p) p.whole)
            Dim setsOf = (From r In Instances.Values Where r.Type = "IFCRELDEFINESBYPROPERTIES"
                          From part In CType(r.Args(4), List(Of Object))
                          Select id = CInt(part), pset = Inst(r.Args(5))).ToLookup(Function(p) p.id, Function(p) p.pset)
            Dim result As New Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            For Each pair In Instances
                Dim e = pair.Value
                If e.Args.Count < 7 OrElse Not TypeOf e.Args(6) Is Integer OrElse Inst(e.Args(6)).Type <> "IFCPRODUCTDEFINITIONSHAPE" Then Continue For
                Dim element As New TorterioIfcElement With {.IFCID = e.Args(0), .IFCTypename = e.Type, .Friendlyname = If(e.Args(2), "")}
                Select Case e.Type
                    Case "IFCDOOR", "IFCDOORSTANDARDCASE"
                        element.ElementType = IFCHelper.ElementType.Door
                    Case "IFCWINDOW", "IFCWINDOWSTANDARDCASE"
                        element.ElementType = IFCHelper.ElementType.Window
                    Case "IFCSPACE"
                        element.ElementType = IFCHelper.ElementType.Space
                    Case Else
                        element.ElementType = IFCHelper.ElementType.Other
                End Select
                For Each storey In storeyOf(pair.Key).Take(1)
                    Dim origin = Placement(storey.Args(5))
                    element.StoreyXOffset = origin(0)
                    element.StoreyYOffset = origin(1)
                Next
                Dim place = Placement(e.Args(5))
                place(0) -= element.StoreyXOffset
                place(1) -= element.StoreyYOffset
                For Each rep In CType(Inst(e.Args(6)).Args(2), List(Of Object)).Select(AddressOf Inst).Where(Function(r) CStr(r.Args(1)) = "Body")
                    For Each item In CType(rep.Args(3), List(Of Object))
                        AddItem(Inst(item), place, element.Polygons)
                    Next
                Next
                For Each pset In setsOf(pair.Key).Where(Function(s) s.Type = "IFCPROPERTYSET")
                    For Each prop In CType(pset.Args(4), List(Of Object)).Select(AddressOf Inst)
                        If prop.Type <> "IFCPROPERTYSINGLEVALUE" OrElse unwanted.Contains(CStr(prop.Args(0))) Then Continue For
                        Dim nominal = prop.Args(2)
                        If TypeOf nominal Is Instance Then nominal = CType(nominal, Instance).Args(0)
                        element.Properties(CStr(prop.Args(0))) = Convert.ToString(nominal, CultureInfo.InvariantCulture)
                    Next
                Next
                If Not result.ContainsKey(element.ElementType) Then result(element.ElementType) = New List(Of TorterioIfcElement)
                result(element.ElementType).Add(element)
            Next
            Return result
        End Function

        ''' <summary>Adds the plan outlines of one 'Body' item, placed by t.</summary>
        Private Sub AddItem(item As Instance, t As Double(), polygons As List(Of TORTERIOPolygon))
            Select Case item.Type
                Case "IFCEXTRUDEDAREASOLID"
                    Dim profile = Inst(item.Args(0))
                    t = Compose(t, Axis(item.Args(1)))
                    Select Case profile.Type
                        Case "IFCRECTANGLEPROFILEDEF"
                            Dim x = CDbl(profile.Args(3)) / 2, y = CDbl(profile.Args(4)) / 2
                            polygons.Add(Ring(Compose(t, Axis(profile.Args(2))), {-x, -y, x, -y, x, y, -x, y}))
                        Case "IFCCIRCLEPROFILEDEF"
                            Dim r = CDbl(profile.Args(3))
                            Dim circle = Ring(Compose(t, Axis(profile.Args(2))), {r, 0, -r, 0})
                            circle.Segments.ForEach(Sub(s) s.Bulge = 1)
                            polygons.Add(circle)
                        Case "IFCARBITRARYCLOSEDPROFILEDEF", "IFCARBITRARYPROFILEDEFWITHVOIDS"
                            Dim curves As New List(Of Object) From {profile.Args(2)}
                            If profile.Args.Count > 3 Then curves.AddRange(CType(profile.Args(3), List(Of Object)))
                            For Each curve In curves
                                polygons.Add(Ring(t, CType(Inst(curve).Args(0), List(Of Object)).SelectMany(Function(p) Coordinates(p).Take(2)).ToArray))
                            Next
                    End Select
                Case "IFCMAPPEDITEM"
                    Dim map = Inst(item.Args(0))
                    t = Compose(Compose(t, Axis(item.Args(1))), Axis(map.Args(0)))
                    For Each mapped In CType(Inst(map.Args(1)).Args(3), List(Of Object))
                        AddItem(Inst(mapped), t, polygons)
                    Next
                Case "IFCBOOLEANCLIPPINGRESULT", "IFCBOOLEANRESULT"
                    AddItem(Inst(item.Args(1)), t, polygons)
            End Select
        End Sub

        ' A plan transform is {x, y, cos, sin}: a turn by the angle, then a shift to (x, y).

        ''' <summary>An IFCLOCALPLACEMENT with the placements it is relative to.</summary>
        Private Function Placement(ref As Object) As Double()
            Dim p = Inst(ref)
            Return If(p Is Nothing, Axis(Nothing), Compose(Placement(p.Args(0)), Axis(p.Args(1))))
        End Function

        ''' <summary>An axis placement's or a transformation operator's origin and the turn of its x axis.</summary>
        Private Function Axis(ref As Object) As Double()
            Dim a = Inst(ref)
            If a Is Nothing Then Return {0.0, 0.0, 1.0, 0.0}
            Dim op = a.Type.StartsWith("IFCCARTESIANTRANSFORMATIONOPERATOR")
            Dim origin = Coordinates(a.Args(If(op, 2, 0)))
            Dim d = If(Coordinates(a.Args(If(op, 0, If(a.Type = "IFCAXIS2PLACEMENT3D", 2, 1)))), {1.0, 0.0})
            Dim length = Math.Sqrt(d(0) ^ 2 + d(1) ^ 2)
            Return {origin(0), origin(1), d(0) / length, d(1) / length}
        End Function

        Private Function Coordinates(ref As Object) As Double()
            Dim c = Inst(ref)
            Return If(c Is Nothing, Nothing, CType(c.Args(0), List(Of Object)).Select(Function(v) CDbl(v)).ToArray)
        End Function

        ''' <summary>inner's transform followed by outer's.</summary>
        Private Shared Function Compose(outer As Double(), inner As Double()) As Double()
            Dim p = Apply(outer, inner(0), inner(1))
            Return {p.x, p.y, outer(2) * inner(2) - outer(3) * inner(3), outer(3) * inner(2) + outer(2) * inner(3)}
        End Function

        Private Shared Function Apply(t As Double(), x As Double, y As Double) As TORTERIOPoint
            Return New TORTERIOPoint(t(0) + x * t(2) - y * t(3), t(1) + x * t(3) + y * t(2))
        End Function

        ''' <summary>The closed ring through the points {x1, y1, x2, y2, ...} placed by t; a last point
        ''' that repeats the first closes it.</summary>
        Private Shared Function Ring(t As Double(), xy As Double()) As TORTERIOPolygon
            Dim points As New TORTERIOPointList
            For i = 0 To xy.Length - 2 Step 2
                points.Add(Apply(t, xy(i), xy(i + 1)))
            Next
            If xy(0) <> xy(xy.Length - 2) OrElse xy(1) <> xy(xy.Length - 1) Then points.Add(points(0))
            Return New TORTERIOPolygon(points)
        End Function
    End Class
End Namespace
