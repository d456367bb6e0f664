Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Windows.Forms
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

' The CAD helpers of the CBox functions.
Public Class CBoxToolsCAD

    ' The layer's id; a missing layer is made with create, else gives ObjectId.Null.
    Public Shared Function createLayer(ta As Transaction, db As Database, name As String, create As Boolean) As ObjectId
        ' Delegates with colour 7, lineweight -1, transparency 0, plottable, on and unlocked. That
        ' call returns an existing layer's id untouched, so create never changes a layer that is
        ' already present.
        If create Then Return TORTERIOAcTools.createLayer(ta, db, name, 7, -1, 0, "", True, True, 0)
        ' Without create the table is only read and no layer is added.
        Dim layers = CType(ta.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)
        Return If(layers.Has(name), layers(name), ObjectId.Null)
    End Function

    ' A reference of the named block (for a DWG path, the file's name) appended to owner, with the
    ' block's attribute definitions as attributes when withAttributes; ObjectId.Null if it is missing.
    Public Shared Function insertBlockRef(blockName As String, owner As BlockTableRecord, position As Point3d, rotation As Double, scale As Scale3d, layerId As ObjectId, withAttributes As Boolean, messageIfMissing As Boolean, db As Database, ta As Transaction, Optional msgType As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.Undefined) As ObjectId
        ' Backslashes become slashes before the file name is taken, so C:\blocks\Door.dwg and
        ' blocks/Door.DWG both look up Door. The DWG itself is not read here; only a block already
        ' defined in this drawing can be found.
        If blockName.ToLower.EndsWith(".dwg") Then blockName = IO.Path.GetFileNameWithoutExtension(blockName.Replace("\", "/"))
        Dim blocks = CType(ta.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
        If Not blocks.Has(blockName) Then
            ' The message goes to the command line only, with no message box.
            If messageIfMissing Then TORTERIOMessaging.MessageAdd2("Block " & blockName & " not found.", Nothing, msgType, False, Nothing)
            Return ObjectId.Null
        End If
        Dim definition = CType(ta.GetObject(blocks(blockName), OpenMode.ForRead), BlockTableRecord)
        Dim reference As New BlockReference(position, definition.ObjectId) With {.Rotation = rotation, .ScaleFactors = scale, .LayerId = layerId}
        Dim id = owner.AppendEntity(reference)
        ' The new reference is registered right after AppendEntity so that the transaction owns
        ' it, as each attribute is below.
        ta.AddNewlyCreatedDBObject(reference, True)
        If withAttributes Then
            For Each attdef In definition.Entities.OfType(Of AttributeDefinition)
                ' Each attribute copies its definition's tag, default text, height and layer. Its
                ' position is the definition's offset plus the insertion point, e.g. (0, 2, 0)
                ' inserted at (10, 5, 0) gives (10, 7, 0); rotation and scale are not applied.
                Dim attref As New AttributeReference With {.Tag = attdef.Tag, .TextString = attdef.TextString, .Height = attdef.Height, .Layer = attdef.Layer,
                    .Position = New Point3d(attdef.Position.X + position.X, attdef.Position.Y + position.Y, attdef.Position.Z + position.Z)}
                reference.AttributeCollection.AppendAttribute(attref)
                ta.AddNewlyCreatedDBObject(attref, True)
            Next
        End If
        Return id
    End Function

    Public Class CBoxConstants
        ' German for a German LCID, else English.
        Public Shared Function CBoxGroupName_CADDIV(language As Integer) As String
            ' &H3FF keeps the primary language of an LCID, which is 7 for German, so 1031 (de-DE)
            ' and 2055 (de-CH) both give the German name.
            Return If((language And &H3FF) = 7, "CAD Diverses", "CAD miscellaneous")
        End Function
    End Class

    Public Class CBoxTypeConverters
        ' The property grid's editor for a DWG file's path.
        Public Class FileSelectTypeEditor_DWG_OPEN
            Inherits UITypeEditor

            Public Overrides Function GetEditStyle(context As ITypeDescriptorContext) As UITypeEditorEditStyle
                ' Modal makes the property grid show a button that calls EditValue.
                Return UITypeEditorEditStyle.Modal
            End Function

            Public Overrides Function EditValue(context As ITypeDescriptorContext, provider As IServiceProvider, value As Object) As Object
                ' The current path pre-selects the dialog's file name, and the filter offers only
                ' .dwg files.
                Using dialog As New OpenFileDialog With {.Filter = "DWG files (*.dwg)|*.dwg", .FileName = CStr(value)}
                    If dialog.ShowDialog() = DialogResult.OK Then Return dialog.FileName
                End Using
                ' Cancelling returns the old value, so the property is left as it was.
                Return value
            End Function
        End Class
    End Class
End Class
