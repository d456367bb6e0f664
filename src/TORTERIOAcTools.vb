Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace Global.TORTERIO.TORTERIOAcadConn
    Public Class TORTERIOAcTools

        ''' <summary>
        ''' Opens the block table for read, then opens model space in the caller's mode; the
        ''' transaction owns the result.
        ''' </summary>
        Public Shared Function getModelSpace(ta As Transaction, db As Database, mode As OpenMode) As BlockTableRecord
            Dim blocks = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Return CType(ta.GetObject(blocks(BlockTableRecord.ModelSpace), mode), BlockTableRecord)
        End Function

        ' The layer's id; a missing layer is made with these properties.
        Public Shared Function createLayer(ta As Transaction, db As Database, name As String, colorIndex As Short, lineWeight As Integer, transparency As Integer, linetype As String, isPlottable As Boolean, isOn As Boolean, isLocked As Boolean) As ObjectId
            ' The table is opened for write even when the layer exists, because Add needs write
            ' access.
            Dim layers = CType(ta.GetObject(db.LayerTableId, OpenMode.ForWrite), LayerTable)
            If layers.Has(name) Then Return layers(name)
            ' isOn becomes IsOff inverted. All these properties apply only to a newly made layer.
            Dim layer As New LayerTableRecord With {.Name = name, .ColorIndex = colorIndex, .LineWeight = lineWeight, .Transparency = transparency,
                .Linetype = linetype, .IsPlottable = isPlottable, .IsOff = Not isOn, .IsLocked = isLocked}
            Dim id = layers.Add(layer)
            ' Registering the record after Add hands it to the transaction.
            ta.AddNewlyCreatedDBObject(layer, True)
            Return id
        End Function

        Public Shared Function BlockRefInsert(ta As Transaction, owner As BlockTableRecord, blockName As String, position As Point3d, layerId As ObjectId, scale As Scale3d, rotation As Double, withAttributes As Boolean, msgType As TORTERIOMessaging.MsgTypes) As ObjectId
            ' Reorders the arguments for insertBlockRef, takes the database from owner, and always
            ' reports a missing block.
            Return TORTERIO.CBox.CBoxToolsCAD.insertBlockRef(blockName, owner, position, rotation, scale, layerId, withAttributes, True, owner.Database, ta, msgType)
        End Function
    End Class
End Namespace
