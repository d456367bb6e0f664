' Asks the user for an IFC file, reads its elements as 2D outlines and draws each one into model
' space as closed polylines plus a block carrying the element's properties as attributes.
' executeFunction locks the document, opens one transaction, remembers the chosen path in the user
' settings and hands every element to Draw2DElements. The transaction is committed only after a
' file was chosen and no exception reached its Catch. Draw2DElements maps doors, windows and
' spaces onto the layer and block name fields below and places a symbol block at an annotation
' point of the largest outline. Any other element type becomes its own block definition, named
' after the element, with outlines stored relative to an insertion point. Of these fields, only
' the room block name is exposed as an editable property.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Imports System.Collections.Generic
Imports System.Linq

Imports System.Reflection
Imports System.ComponentModel
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.GeomKernel


''' <summary>
''' Script command object hosted by the CBoxBase framework, which supplies the activation check,
''' language code and messaging used below.
''' </summary>
<Serializable> _
Public Class AcScriptObjects_ISHIFC2D
    Inherits TORTERIO.CBox.CBoxBase
    ''' <summary>
    ''' Layer and block names per element kind. For each poly layer, the outline layer is derived by
    ''' replacing "-G--" with "-X--", so "AROTOEFF-G-------0--" becomes "AROTOEFF-X-------0--". The
    ''' poly layer itself holds the main outline.
    ''' </summary>
    Private pRoomPolyLayer As String = "ARRARAID-G-------0--"
    Private pRoomBlockName As String = "AR_RA_RAUMBLOCK"
    Private pRoomLayerName As String = "ARRAEINF-B-------0--"
    Private pRoomVal2Att As String = ""
    Private pWindowPolyLayer As String = "AROFOEFF-G-------0--"
    Private pWindowBlockName As String = "AR_OF_TEXT-LINKS"
    Private pWindowLayerName As String = "AROFEINF-B-------0--"
    Private pWindowVal2Att As String = ""
    Private pDoorPolyLayer As String = "AROTOEFF-G-------0--"
    Private pDoorBlockName As String = "AR_OT_TEXT-LINKS"
    Private pDoorLayerName As String = "AROTEINF-B-------0--"
    Private pDoorVal2Att As String = ""
    ''' <summary>
    ''' Layer for every attribute reference created from IFC properties; Draw2DElements freezes it
    ''' on each call, so those attributes are not displayed.
    ''' </summary>
    Private pIFCAttLayer As String = "AR--IFCA-T-------0--"

    ''' <summary>
    ''' Returns True when the module is active and nothing threw. Cancelling the file dialog also
    ''' returns True, but nothing is committed in that case.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document) As Boolean
        Dim functionOK As Boolean = True

        ' Without activation for this assembly, nothing is opened and only a message is posted.
        If IsActivated(System.Reflection.Assembly.GetExecutingAssembly) Then
            Dim AcadTrans As Autodesk.AutoCAD.DatabaseServices.Transaction = Nothing
            Dim AcadLock As Autodesk.AutoCAD.ApplicationServices.DocumentLock = Nothing
            Try
                'lock document
                AcadLock = AcadDoc.LockDocument()

                AcadTrans = AcadDoc.Database.TransactionManager.StartTransaction

                Dim acblkTblRec As BlockTableRecord
                acblkTblRec = TORTERIOAcTools.getModelSpace(AcadTrans, AcadDoc.Database, OpenMode.ForWrite)

                Dim pIFCFileName As String = ""
                ' The previously chosen file path serves both as the default file name and as the
                ' start directory.
                Dim opnFrm = New System.Windows.Forms.OpenFileDialog With {.Filter = "IFC files (*.ifc)|*.ifc", .FileName = My.Settings.IFCFile2DSelectedPreviously, .InitialDirectory = My.Settings.IFCFile2DSelectedPreviously}
                If opnFrm.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                    pIFCFileName = opnFrm.FileName
                    ' The path is stored and saved only when the dialog is confirmed, so a cancel
                    ' keeps the earlier choice.
                    My.Settings.IFCFile2DSelectedPreviously = pIFCFileName
                    My.Settings.Save()
                Else
                    pIFCFileName = ""
                End If


                Dim lstUnwantedProperties As New List(Of Type)

                If pIFCFileName <> String.Empty Then
                    ' Elements come grouped by element type. A Nothing or empty result simply
                    ' draws nothing, and the empty transaction is still committed.
                    Dim IFCElements As Dictionary(Of IFCHelper.ElementType, List(Of TorterioIfcElement)) = ReadIFC.ReadIFC2D(pIFCFileName, Nothing)
                    If Not IFCElements Is Nothing Then
                        If IFCElements.Count > 0 Then
                            For Each IFCElementType In IFCElements
                                For Each e As TorterioIfcElement In IFCElementType.Value
                                    ' Draw2DElements swallows its own exceptions, so one bad
                                    ' element does not stop the loop, though whatever it added
                                    ' before failing stays in the transaction.
                                    Draw2DElements(AcadDoc, AcadTrans, e)
                                Next
                            Next
                        End If
                    End If

                    If functionOK Then
                        AcadTrans.Commit()
                    End If
                End If
            Catch ex As System.Exception
                ' Messages are German when the language code starts with "DE", English otherwise.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Erstellung der Blockdefinition/Blockeinfügung.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error creating blockdefinítion/inserting block.", ex, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                functionOK = False
            Finally
                ' Disposing a transaction that was not committed aborts it, so an exception here
                ' discards every element drawn so far.
                If AcadTrans IsNot Nothing Then
                    AcadTrans.Dispose()
                    AcadTrans = Nothing
                End If
                If AcadLock IsNot Nothing Then AcadLock.Dispose()
            End Try

        Else

            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName.Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            functionOK = False
        End If

        Return functionOK

    End Function

    ''' <summary>
    ''' Draws a single IFC element into model space inside the caller's transaction and never
    ''' commits. Outline coordinates are shifted by the element's storey offset. Any exception is
    ''' caught and ignored here.
    ''' </summary>
    Private Function Draw2DElements(ByVal acaddoc As Document, ByVal ta As Transaction, ByVal IFCElement As TorterioIfcElement) As Boolean
        Dim r As Boolean
        Try
            Dim outlineLayer As String = ""
            Dim mainLayer As String = ""
            Dim symbolBlockName As String = ""
            Dim lyColName As String = ""
            Dim attname2Value As String = ""

            Dim insertPoint As Point3d
            Dim auto As Boolean = False

            ' Storey offset matrix. With StoreyXOffset 10 and StoreyYOffset 5, a vertex at (2,3)
            ' ends up at (12,8).
            Dim dMatrixSMO As Matrix3d = Matrix3d.Displacement(New Vector3d(IFCElement.StoreyXOffset, IFCElement.StoreyYOffset, 0))

            Dim acblkTrec = TORTERIOAcTools.getModelSpace(ta, acaddoc.Database, OpenMode.ForWrite)
            ' This sets the shared tolerance of TORTERIOMath to 0.01. It stays at that value for
            ' any later code using it.
            TORTERIOMath.Tolerance = 0.01
            Dim attLayerId As ObjectId
            ' Ensures the attribute layer exists with colour 7, then freezes it on every call.
            attLayerId = TORTERIOAcTools.createLayer(ta, acaddoc.Database, pIFCAttLayer, 7, -1, 0, "", True, True, 0)
            Dim attLayer As LayerTableRecord = CType(ta.GetObject(attLayerId, OpenMode.ForWrite), LayerTableRecord)
            attLayer.IsFrozen = True

            ' Door, Window and Space take their configured names. Every other type leaves
            ' mainLayer and symbolBlockName empty and switches to per-element blocks.
            Select Case IFCElement.ElementType
                Case IFCHelper.ElementType.Door
                    outlineLayer = pDoorPolyLayer.Replace("-G--", "-X--")
                    mainLayer = pDoorPolyLayer
                    symbolBlockName = pDoorBlockName
                    lyColName = pDoorLayerName
                    attname2Value = pDoorVal2Att
                Case IFCHelper.ElementType.Window
                    outlineLayer = pWindowPolyLayer.Replace("-G--", "-X--")
                    mainLayer = pWindowPolyLayer
                    symbolBlockName = pWindowBlockName
                    lyColName = pWindowLayerName
                    attname2Value = pWindowVal2Att
                Case IFCHelper.ElementType.Space
                    outlineLayer = pRoomPolyLayer.Replace("-G--", "-X--")
                    mainLayer = pRoomPolyLayer
                    symbolBlockName = pRoomBlockName
                    lyColName = pRoomLayerName
                    attname2Value = pRoomVal2Att
                Case Else
                    ' Layer name from the friendly name: commas and spaces removed, colons and
                    ' equals signs turned into underscores, so "Wall: Basic = 200" becomes
                    ' "Wall_Basic_200".
                    outlineLayer = IFCElement.Friendlyname.Replace(",", "").Replace(" ", "").Replace(":", "_").Replace("=", "_")
                    auto = True
            End Select
            ' Empty only when the friendly name reduces to nothing; in that case the element is
            ' skipped entirely.
            If outlineLayer <> String.Empty Then
                CBoxToolsCAD.createLayer(ta, acaddoc.Database, outlineLayer, True)
                If lyColName <> String.Empty Then
                    CBoxToolsCAD.createLayer(ta, acaddoc.Database, lyColName, True)
                End If
                If mainLayer <> String.Empty Then
                    CBoxToolsCAD.createLayer(ta, acaddoc.Database, mainLayer, True)
                End If

                ' Finds the straight-edged ring with the largest area. It uses only segment start
                ' points, ignoring bulges, and closes each ring by repeating its first point.
                ' Polygons without segments are skipped. If no ring has positive area, maxArea
                ' stays 0.
                Dim biggestPolygon As TORTERIOPolygon = Nothing
                Dim maxArea As Double = 0.0
                For Each poly In IFCElement.Polygons
                    Dim k As New TORTERIOPointList
                    If poly.Segments.Count > 0 Then
                        For ip = 0 To poly.SegmentsCount - 1
                            k.Add(New TORTERIOPoint(poly.Segments(ip).StartPoint.X, poly.Segments(ip).StartPoint.Y))
                        Next
                        k.Add(New TORTERIOPoint(k.Item(0).x, k.Item(0).y))
                        Dim ring As TORTERIOPolygon = New TORTERIOPolygon(k)
                        If ring.area > maxArea Then
                            maxArea = ring.area
                            biggestPolygon = ring
                        End If
                    End If
                Next

                ' Per-element block path. It needs at least one polygon; an auto element without
                ' polygons falls through to the Else loop, which then draws nothing.
                If auto AndAlso IFCElement.Polygons.Count > 0 Then

                    Dim blktb As Autodesk.AutoCAD.DatabaseServices.BlockTable = CType(ta.GetObject(acaddoc.Database.BlockTableId, OpenMode.ForWrite), Autodesk.AutoCAD.DatabaseServices.BlockTable)
                    ' The block name is the cleaned friendly name followed by the IFC id. When a
                    ' block with that name exists, its definition is reused unchanged and only a
                    ' new reference is inserted.
                    Dim blk3dRecName As String = IFCElement.Friendlyname.Replace(",", "").Replace(" ", "").Replace(":", "_").Replace("=", "_") & IFCElement.IFCID
                    ' The insertion point is the first vertex of the first polygon, shifted by
                    ' the storey offset, also for a block that exists already. A new block holds
                    ' the outlines relative to it. This needs at least one segment in Polygons(0).
                    insertPoint = New Point3d(IFCElement.Polygons(0).Segments(0).StartPoint.X + IFCElement.StoreyXOffset, IFCElement.Polygons(0).Segments(0).StartPoint.Y + IFCElement.StoreyYOffset, 0)
                    ' Together with the storey matrix, this places vertices relative to the first
                    ' vertex. For a first vertex of (2,3) and an offset of (10,5), insertion is at
                    ' (12,8), and a vertex at (6,3) becomes (16,8) and then (4,0) inside the
                    ' block.
                    Dim dMatrixPLO As Matrix3d = Matrix3d.Displacement(New Vector3d(insertPoint.X * -1, insertPoint.Y * -1, 0))
                    If Not blktb.Has(blk3dRecName) Then

                        ' The record is added to the block table and the transaction before any
                        ' entity is appended to it.
                        Dim blktblrec As BlockTableRecord = New BlockTableRecord()
                        blktblrec.Name = blk3dRecName
                        blktb.Add(blktblrec)
                        ta.AddNewlyCreatedDBObject(blktblrec, True)

                        For Each poly In IFCElement.Polygons
                            Dim Pline As New Polyline()
                            For ip = 0 To poly.SegmentsCount - 1
                                Dim v As Point2d = New Point2d(poly.Segments(ip).StartPoint.X, poly.Segments(ip).StartPoint.Y)
                                Pline.AddVertexAt(ip, v, poly.Segments(ip).Bulge, 0, 0)
                            Next
                            Pline.Layer = outlineLayer
                            Pline.Closed = True
                            blktblrec.AppendEntity(Pline)
                            ta.AddNewlyCreatedDBObject(Pline, True)
                            ' Transforms are applied after the polyline is appended, storey offset
                            ' first and then the shift to the insertion point.
                            Pline.TransformBy(dMatrixSMO)
                            Pline.TransformBy(dMatrixPLO)
                        Next
                    End If

                    ' The reference goes on a layer named after the IFC type name, created if
                    ' needed.
                    Dim Layer3dId As ObjectId = TORTERIOAcTools.createLayer(ta, acaddoc.Database, IFCElement.IFCTypename, 7, -1, 0, "", True, True, 0)
                    Dim ins3dBlockId = TORTERIOAcTools.BlockRefInsert(ta, acblkTrec, blk3dRecName, insertPoint, Layer3dId, New Scale3d(1, 1, 1), 0, True, TORTERIOMessaging.MsgTypes.Undefined)
                    Dim arefPLO3d As BlockReference = CType(ta.GetObject(ins3dBlockId, OpenMode.ForWrite), BlockReference)

                    ' One attribute per property, appended straight to the reference with no
                    ' matching attribute definition in the block. Each sits at the insertion point
                    ' with height 0.05 on the frozen attribute layer.
                    For Each prop In IFCElement.Properties
                        Dim Attref As New AttributeReference()
                        Attref.Position = arefPLO3d.Position
                        Attref.Tag = prop.Key
                        Attref.TextString = prop.Value
                        Attref.LayerId = attLayerId
                        Attref.Height = 0.05
                        arefPLO3d.AttributeCollection.AppendAttribute(Attref)
                        ta.AddNewlyCreatedDBObject(Attref, True)
                    Next
                Else
                    ' Typed elements: each non-empty polygon becomes a polyline in model space,
                    ' and at most one of them is marked as the main outline.
                    Dim mainPolyDone As Boolean = False
                    For Each poly In IFCElement.Polygons
                        If poly.SegmentsCount = 0 Then Continue For
                        Dim isMainPoly As Boolean = False
                        Dim Pline As New Polyline()
                        Dim pts As New TORTERIOPointList
                        For ip = 0 To poly.SegmentsCount - 1
                            Dim v As Point2d = New Point2d(poly.Segments(ip).StartPoint.X, poly.Segments(ip).StartPoint.Y)
                            pts.Add(New TORTERIOPoint(v.X, v.Y))
                            Pline.AddVertexAt(ip, v, poly.Segments(ip).Bulge, 0, 0)
                        Next
                        pts.Add(New TORTERIOPoint(pts.Item(0).x, pts.Item(0).y))
                        ' Straight-edged copy of this outline; it is only used to find the
                        ' symbol's annotation point.
                        Dim plg As TORTERIOPolygon = New TORTERIOPolygon(pts)
                        ' Only the first polygon whose polyline area reaches the largest ring area
                        ' goes on mainLayer and carries the symbol block. All other polygons go on
                        ' outlineLayer. Without a main layer (mainLayer empty), every outline goes
                        ' on outlineLayer.
                        If Pline.Area >= maxArea AndAlso mainLayer <> String.Empty AndAlso Not mainPolyDone Then
                            Pline.Layer = mainLayer
                            isMainPoly = True
                            mainPolyDone = True
                        Else
                            Pline.Layer = outlineLayer
                        End If
                        Pline.Closed = True
                        ' Only the storey offset applies here, because these polylines sit
                        ' directly in model space.
                        Pline.TransformBy(dMatrixSMO)
                        acblkTrec.AppendEntity(Pline)
                        ta.AddNewlyCreatedDBObject(Pline, True)

                        If isMainPoly AndAlso symbolBlockName <> String.Empty Then
                            ' The annotation point is computed in unshifted IFC coordinates, and
                            ' the symbol is moved by the storey offset further below. A Nothing
                            ' result means no symbol block is inserted.
                            Dim annPoint As TORTERIOPoint = TORTERIOMath.GetPolygonAnnpoint(plg, Nothing)
                            If annPoint IsNot Nothing Then
                                Dim symbolLayerId As ObjectId = CBoxToolsCAD.createLayer(ta, acaddoc.Database, lyColName, False)

                                ' The symbol is inserted at the unshifted annotation point with
                                ' scale 1 and rotation 0 on the layer named by lyColName.
                                Dim symbolBlockId As ObjectId = CBoxToolsCAD.insertBlockRef(symbolBlockName, acblkTrec, New Point3d(annPoint.x, annPoint.y, 0), 0, New Scale3d(1, 1, 1), symbolLayerId, True, False, acaddoc.Database, ta)
                                Dim symbolBlockRef As BlockReference = CType(ta.GetObject(symbolBlockId, OpenMode.ForWrite), BlockReference)
                                ' Clears every attribute value the inserted block already carries
                                ' before the IFC properties are appended.
                                For Each idTmp In symbolBlockRef.AttributeCollection
                                    Dim objID As ObjectId = CType(idTmp, ObjectId)
                                    Dim attref As AttributeReference = CType(ta.GetObject(objID, OpenMode.ForWrite), AttributeReference)
                                    attref.TextString = ""
                                Next

                                ' Property attributes are placed like in the auto path but without
                                ' an explicit height, on the frozen attribute layer.
                                For Each prop In IFCElement.Properties
                                    Dim attref As New AttributeReference()
                                    attref.Position = symbolBlockRef.Position
                                    attref.Tag = prop.Key
                                    attref.TextString = prop.Value
                                    attref.LayerId = attLayerId
                                    symbolBlockRef.AttributeCollection.AppendAttribute(attref)
                                    ta.AddNewlyCreatedDBObject(attref, True)
                                Next
                                ' Shifts the symbol by the same storey offset as its outline
                                ' polylines.
                                symbolBlockRef.TransformBy(dMatrixSMO)
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As System.Exception
        End Try
        Return r
    End Function

    ''' <summary>
    ''' Long description for the command list in the current UI language, ending with a line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sb As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sb = "Importiert eine IFC Datei als 2D Geometrie(Polylinie + Block)(z.B. ÖNorm)"
            sb += vbNewLine
        Else
            sb = "Imports an IFC File as 2D geometetry(Poly + Block)"
            sb += vbNewLine
        End If
        Return sb
    End Function

#Region "Constructors..."
#End Region

#Region "Methods/Properties..."

#Region "IASObject"

    ''' <summary>
    ''' Display name selected by language code; AcScriptItemName_DISPLAY returns the same texts.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "IFC als 2D Geometrie importieren"
            Else
                Return "Import IFC as 2D geometry"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Importiert eine IFC Datei als 2D Geometrie(Polylinie + Block)(z.B. ÖNorm)"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf &
                    "Imports an IFC File to 2D geometetry(Poly + Block)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Group name looked up by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' The command is always offered as enabled.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "IFC als 2D Geometrie importieren"
            Else
                Return "Import IFC as 2D geometry"
            End If
        End Get
    End Property


    ''' <summary>
    ''' Company filter pattern for the module, including a trailing wildcard.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

#End Region

#End Region

#Region "Moduldefinition"
    '       this section should be included in every Module/function, located before the local attributes and constructors

    Private _TORTERIORegAppName As String = "CBox_Advanced"
    ''' <summary>
    ''' Registration name and id reported through TORTERIORegAppName and TORTERIORegAppID.
    ''' </summary>
    Private _TORTERIORegAppID As String = "5930"

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2019-01-25" 'yyyy-MM-dd
        End Get
    End Property


    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2019-01-25" 'yyyy-MM-dd
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName() As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppID() As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property


    ''' <summary>
    ''' Performs no setup and returns True; the Path argument is ignored.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim d As Boolean = False
        Try

            d = True
        Catch ex As Exception
        End Try
        Return d
    End Function


#End Region

#Region "Parameters "

    ''' <summary>
    ''' Changing this property replaces the block inserted for Space elements on later runs; door
    ''' and window block names have no property.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Raum-Blockname")>
    <Description("Name of the roomblock" & vbCrLf &
                 "Name des einzusetzenden Raumblocks")>
    <Category("Function-Details")>
    <Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_DWG_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property RoomBlockName As String
        Get
            Return pRoomBlockName
        End Get
        Set(ByVal Value As String)
            pRoomBlockName = Value
        End Set
    End Property

#End Region

End Class
