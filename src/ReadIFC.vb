Imports System.Globalization
Imports System.Text.RegularExpressions
Imports TORTERIO.GeomKernel

Namespace Global.TORTERIO.TORTERIOTools
    Public Class IFCHelper
        ''' <summary>
        ''' Elements files every product that is not recognised as a door, window or space under
        ''' Other.
        ''' </summary>
        Public Enum ElementType
            Door
            Window
            Space
            Other
        End Enum
    End Class

    ' An element in plan, its polygons relative to its storey's origin.
    Public Class TorterioIfcElement
        Public ElementType As IFCHelper.ElementType
        Public IFCID, IFCTypename, Friendlyname As String
        ''' <summary>
        ''' The x and y of the containing storey's placement origin. They stay 0 for an element that
        ''' no storey relation names.
        ''' </summary>
        Public StoreyXOffset, StoreyYOffset As Double
        Public ReadOnly Polygons As New List(Of TORTERIOPolygon)
        ''' <summary>
        ''' Maps property name to value text, taken from the element's property sets. A later set's
        ''' value replaces an earlier one with the same name.
        ''' </summary>
        Public ReadOnly Properties As New Dictionary(Of String, String)
    End Class

    ' Reads an IFC file (ISO 10303-21 text) as 2D outlines and properties.
    Public Class ReadIFC
        ' An instance or typed value; an attribute is a String (also an enumeration), Double, Integer
        ' (a reference), List(Of Object), Instance or Nothing ($, *).
        Private Class Instance
            ''' <summary>
            ''' The type name as written in the file, e.g. IFCWALL, or IFCLABEL for a typed value.
            ''' Args is the parenthesised list after it.
            ''' </summary>
            Public Type As String
            Public Args As List(Of Object)
        End Class

        ''' <summary>
        ''' The DATA section's tokens. Pos is the next token Value reads; it starts at 2 to skip the
        ''' tokens DATA and ;.
        ''' </summary>
        Private ReadOnly Tokens As List(Of String)
        Private Pos As Integer = 2
        ''' <summary>
        ''' Every instance keyed by its #id. Because lookup waits until the whole section is read, a
        ''' reference may point to an instance defined later.
        ''' </summary>
        Private ReadOnly Instances As New Dictionary(Of Integer, Instance)

        ' The products, grouped by type; Nothing for a file that is not ISO 10303-21 text.
        Public Shared Function ReadIFC2D(fileName As String, unwantedProperties As IEnumerable(Of String)) As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            Dim text = IO.File.ReadAllText(fileName)
            ' Whitespace before the header is allowed; any other start gives Nothing without
            ' parsing.
            If Not text.TrimStart.StartsWith("ISO-10303-21;") Then Return Nothing
            Return New ReadIFC(text).Elements(If(unwantedProperties, {}))
        End Function

        ' Reads the DATA section, #id=TYPE(...);, from its tokens: strings, comments (left out), words
        ' (references, enumerations, numbers, names) and punctuation.
        Private Sub New(text As String)
            ' The alternatives are tried in order: a quoted string with '' as an escaped quote, a
            ' comment, a word made of #, letters, digits, _, ., + and -, and a single punctuation
            ' sign. For example, #7=IFCLABEL('it''s'); gives #7, =, IFCLABEL, (, 'it''s', ), ;.
            Tokens = (From m In Regex.Matches(text.Substring(text.IndexOf("DATA;")), "'(?:[^']|'')*'|/\*[\s\S]*?\*/|[#\w.+-]+|[(),=;$*]").Cast(Of Match)
                      Where Not m.Value.StartsWith("/*") Select m.Value).ToList
            ' Each entry is #id, =, a typed instance and ;. The two Pos += 1 steps skip the = and
            ' the ;.
            Do While Tokens(Pos) <> "ENDSEC"
                Dim id = CInt(Value())
                Pos += 1
                Instances(id) = Value()
                Pos += 1
            Loop
        End Sub

        Private Function Value() As Object
            ' Pos moves past the token before dispatch, so a list or a typed instance recurses on
            ' the tokens that follow it.
            Dim token = Tokens(Pos)
            Pos += 1
            Select Case token(0)
                Case "'"c
                    ' Strips the outer quotes and halves doubled ones, so 'it''s' becomes it's.
                    Return token.Substring(1, token.Length - 2).Replace("''", "'")
                Case "$"c, "*"c
                    Return Nothing
                Case "#"c
                    ' A reference stays an Integer id until Inst resolves it.
                    Return CInt(token.Substring(1))
                Case "."c
                    ' Enumerations and booleans lose their dots, so .T. becomes T.
                    Return token.Trim("."c)
                Case "("c
                    Dim list As New List(Of Object)
                    Do Until Tokens(Pos) = ")"
                        ' Commas are skipped, so () gives an empty List. The loop stops on ), and
                        ' the next line steps past it.
                        If Tokens(Pos) = "," Then Pos += 1 Else list.Add(Value())
                    Loop
                    Pos += 1
                    Return list
            End Select
            ' A word that begins with a letter is a type name, and the next token opens its
            ' argument list, as in IFCLENGTHMEASURE(2.5) nested inside a list.
            If Char.IsLetter(token(0)) Then Return New Instance With {.Type = token, .Args = Value()}
            ' Anything else is read as a Double with the invariant culture, so 2.5 parses the same
            ' whatever the UI language.
            Return Double.Parse(token, CultureInfo.InvariantCulture)
        End Function

        Private Function Inst(ref As Object) As Instance
            Return If(ref Is Nothing, Nothing, Instances(ref))
        End Function

        Private Function Elements(unwanted As IEnumerable(Of String)) As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            ' Maps a part's id to the storeys that hold it. Containment relations list parts at 4
            ' and the storey at 5; aggregation relations have the whole at 4 and parts at 5.
            ' Relations whose whole is not a storey are dropped.
            Dim storeyOf = (From r In Instances.Values Where r.Type = "IFCRELCONTAINEDINSPATIALSTRUCTURE" OrElse r.Type = "IFCRELAGGREGATES"
                            Let agg = r.Type = "IFCRELAGGREGATES", whole = Inst(r.Args(If(agg, 4, 5)))
                            Where whole.Type = "IFCBUILDINGSTOREY"
                            From part In CType(r.Args(If(agg, 5, 4)), List(Of Object))
                            Select id = CInt(part), whole).ToLookup(Function(p) p.id, Function(p) p.whole)
            ' Maps an object's id to its property definitions; the related objects are at 4 and
            ' the definition is at 5.
            Dim setsOf = (From r In Instances.Values Where r.Type = "IFCRELDEFINESBYPROPERTIES"
                          From part In CType(r.Args(4), List(Of Object))
                          Select id = CInt(part), pset = Inst(r.Args(5))).ToLookup(Function(p) p.id, Function(p) p.pset)
            Dim result As New Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement))
            For Each pair In Instances
                Dim e = pair.Value
                ' A product is an instance whose seventh argument refers to an
                ' IFCPRODUCTDEFINITIONSHAPE. OrElse keeps Inst from being called on anything but
                ' an Integer.
                If e.Args.Count < 7 OrElse Not TypeOf e.Args(6) Is Integer OrElse Inst(e.Args(6)).Type <> "IFCPRODUCTDEFINITIONSHAPE" Then Continue For
                ' Arguments 0 and 2 hold the id and the name; a missing name ($) gives an empty
                ' string.
                Dim element As New TorterioIfcElement With {.IFCID = e.Args(0), .IFCTypename = e.Type, .Friendlyname = If(e.Args(2), "")}
                ' Only IFCDOOR(STANDARDCASE) and IFCWINDOW(STANDARDCASE) are products named so.
                element.ElementType = If(e.Type.StartsWith("IFCDOOR"), IFCHelper.ElementType.Door, If(e.Type.StartsWith("IFCWINDOW"), IFCHelper.ElementType.Window,
                    If(e.Type = "IFCSPACE", IFCHelper.ElementType.Space, IFCHelper.ElementType.Other)))
                ' Only the first storey counts when several relations list the same part.
                For Each storey In storeyOf(pair.Key).Take(1)
                    ' Argument 5 is the storey's placement, resolved through all its parent
                    ' placements.
                    Dim origin = Placement(storey.Args(5))
                    element.StoreyXOffset = origin(0)
                    element.StoreyYOffset = origin(1)
                Next
                Dim place = Placement(e.Args(5))
                ' Only the storey's origin is subtracted. A storey at (100, 50) and an element
                ' placed at (103, 52) give (3, 2), and any turn of the storey stays in the
                ' element's transform.
                place(0) -= element.StoreyXOffset
                place(1) -= element.StoreyYOffset
                ' The shape's representations are at argument 2, and each one has its identifier
                ' at 1 and its items at 3. Only Body representations give outlines.
                For Each rep In Inst(e.Args(6)).Args(2)
                    If Inst(rep).Args(1) <> "Body" Then Continue For
                    For Each item In Inst(rep).Args(3)
                        AddItem(Inst(item), place, element.Polygons)
                    Next
                Next
                ' Other property definitions, such as quantity sets, are skipped.
                For Each pset In setsOf(pair.Key).Where(Function(s) s.Type = "IFCPROPERTYSET")
                    For Each prop In CType(pset.Args(4), List(Of Object)).Select(AddressOf Inst)
                        If prop.Type <> "IFCPROPERTYSINGLEVALUE" OrElse unwanted.Contains(prop.Args(0)) Then Continue For
                        Dim nominal = prop.Args(2)
                        ' A typed value such as IFCLABEL('Oak') is unwrapped to Oak.
                        ' Convert.ToString then writes 2.5 as "2.5" and turns a missing value ($)
                        ' into an empty string.
                        If TypeOf nominal Is Instance Then nominal = CType(nominal, Instance).Args(0)
                        element.Properties(prop.Args(0)) = Convert.ToString(nominal, CultureInfo.InvariantCulture)
                    Next
                Next
                ' Only element types that actually occur get a list, so callers must check for the
                ' key.
                If Not result.ContainsKey(element.ElementType) Then result(element.ElementType) = New List(Of TorterioIfcElement)
                result(element.ElementType).Add(element)
            Next
            Return result
        End Function

        ' Adds the plan outlines of a 'Body' item, placed by t.
        Private Sub AddItem(item As Instance, t As Double(), polygons As List(Of TORTERIOPolygon))
            ' Items of any other type add nothing.
            Select Case item.Type
                Case "IFCEXTRUDEDAREASOLID"
                    ' The extrusion's direction and depth are not read, so the outline is the
                    ' profile itself, placed by argument 1.
                    Dim profile = Inst(item.Args(0))
                    t = Compose(t, Axis(item.Args(1)))
                    Select Case profile.Type
                        Case "IFCRECTANGLEPROFILEDEF"
                            ' The rectangle is centred on its profile position: XDim 1.0 and YDim
                            ' 0.2 give corners at ±0.5, ±0.1.
                            Dim x = profile.Args(3) / 2, y = profile.Args(4) / 2
                            polygons.Add(Ring(Compose(t, Axis(profile.Args(2))), {-x, -y, x, -y, x, y, -x, y}))
                        Case "IFCCIRCLEPROFILEDEF"
                            Dim r = CDbl(profile.Args(3))
                            ' Two points at (r, 0) and (-r, 0), closed to three, give two sides;
                            ' bulge 1 turns each side into a half circle.
                            Dim circle = Ring(Compose(t, Axis(profile.Args(2))), {r, 0, -r, 0})
                            circle.Segments.ForEach(Sub(s) s.Bulge = 1)
                            polygons.Add(circle)
                        Case "IFCARBITRARYCLOSEDPROFILEDEF", "IFCARBITRARYPROFILEDEFWITHVOIDS"
                            ' The outer curve and each inner curve of a profile with voids become
                            ' separate rings, all added alike. Their points come from each curve's
                            ' first argument with z dropped.
                            Dim curves As New List(Of Object) From {profile.Args(2)}
                            If profile.Args.Count > 3 Then curves.AddRange(profile.Args(3))
                            For Each curve In curves
                                polygons.Add(Ring(t, CType(Inst(curve).Args(0), List(Of Object)).SelectMany(Function(p) Coordinates(p).Take(2)).ToArray))
                            Next
                    End Select
                Case "IFCMAPPEDITEM"
                    Dim map = Inst(item.Args(0))
                    ' The item's target (argument 1) and the map's origin (argument 0) are
                    ' composed onto t. The mapped representation's items are added without a Body
                    ' check.
                    t = Compose(Compose(t, Axis(item.Args(1))), Axis(map.Args(0)))
                    For Each mapped In Inst(map.Args(1)).Args(3)
                        AddItem(Inst(mapped), t, polygons)
                    Next
                Case "IFCBOOLEANCLIPPINGRESULT", "IFCBOOLEANRESULT"
                    ' Only the first operand is outlined; the operand that is cut or clipped away
                    ' is not read.
                    AddItem(Inst(item.Args(1)), t, polygons)
            End Select
        End Sub

        ' A plan transform is {x, y, cos, sin}: a turn, then a shift to (x, y).

        ' An IFCLOCALPLACEMENT after the placements it is relative to.
        Private Function Placement(ref As Object) As Double()
            Dim p = Inst(ref)
            ' Parent placements are composed first, so a chain such as element, storey and
            ' building is applied from the outermost inward. A missing parent gives the identity.
            Return If(p Is Nothing, Axis(Nothing), Compose(Placement(p.Args(0)), Axis(p.Args(1))))
        End Function

        ' An axis placement's or transformation operator's origin and x axis, taken as turned in plan.
        Private Function Axis(ref As Object) As Double()
            Dim a = Inst(ref)
            If a Is Nothing Then Return {0.0, 0.0, 1.0, 0.0}
            ' A transformation operator has its x axis at 0 and its origin at 2. An axis placement
            ' has its origin at 0 and its reference direction at 2 in 3D or at 1 in 2D.
            Dim op = a.Type.StartsWith("IFCCARTESIANTRANSFORMATIONOPERATOR")
            Dim origin = Coordinates(a.Args(If(op, 2, 0)))
            ' A missing direction means the x axis.
            Dim d = If(Coordinates(a.Args(If(op, 0, If(a.Type = "IFCAXIS2PLACEMENT3D", 2, 1)))), {1.0, 0.0})
            Dim length = Math.Sqrt(d(0) ^ 2 + d(1) ^ 2)
            ' Normalising keeps the transform a pure turn: a direction of (0, 2) gives cos 0 and
            ' sin 1, a quarter turn. An operator's scale is not used.
            Return {origin(0), origin(1), d(0) / length, d(1) / length}
        End Function

        Private Function Coordinates(ref As Object) As Double()
            Dim c = Inst(ref)
            Return If(c Is Nothing, Nothing, CType(c.Args(0), List(Of Object)).Select(Function(v) CDbl(v)).ToArray)
        End Function

        ' inner's transform, then outer's.
        Private Shared Function Compose(outer As Double(), inner As Double()) As Double()
            Dim p = Apply(outer, inner(0), inner(1))
            ' The angles add by the sine and cosine sum rules. For example, outer {10, 0, 0, 1}
            ' and inner {1, 0, 1, 0} give {10, 1, 0, 1}.
            Return {p.x, p.y, outer(2) * inner(2) - outer(3) * inner(3), outer(3) * inner(2) + outer(2) * inner(3)}
        End Function

        Private Shared Function Apply(t As Double(), x As Double, y As Double) As TORTERIOPoint
            ' Turns (x, y) by the angle whose cosine and sine are t(2) and t(3), then shifts it by
            ' t(0), t(1).
            Return New TORTERIOPoint(t(0) + x * t(2) - y * t(3), t(1) + x * t(3) + y * t(2))
        End Function

        ' The ring through {x1, y1, x2, y2, ...} placed by t, closed unless its last point is its first.
        Private Shared Function Ring(t As Double(), xy As Double()) As TORTERIOPolygon
            Dim points As New TORTERIOPointList
            For i = 0 To xy.Length - 2 Step 2
                points.Add(Apply(t, xy(i), xy(i + 1)))
            Next
            ' The test compares the input's first and last pairs before placement. A rectangle's 4
            ' corners thus become 5 points, which TORTERIOPolygon turns into 4 sides.
            If xy(0) <> xy(xy.Length - 2) OrElse xy(1) <> xy(xy.Length - 1) Then points.Add(points(0))
            Return New TORTERIOPolygon(points)
        End Function
    End Class
End Namespace
