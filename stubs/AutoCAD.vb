' Stand-in for AutoCAD: a drawing in memory with what the plug-in and its tests call.
' `acad <plug-in dll> <command>` runs the plug-in's CommandMethod(<command>) in a new drawing.
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Public Module Acad
    Public Sub Main(args As String())
        Application.DocumentManager.MdiActiveDocument = New Document
        For Each m In Reflection.Assembly.LoadFrom(args(0)).GetTypes.SelectMany(Function(t) t.GetMethods)
            Dim c = CType(Attribute.GetCustomAttribute(m, GetType(CommandMethodAttribute)), CommandMethodAttribute)
            If c IsNot Nothing AndAlso c.GlobalName.ToUpper = args(1).ToUpper Then
                m.Invoke(If(m.IsStatic, Nothing, Activator.CreateInstance(m.DeclaringType)), Nothing)
            End If
        Next
    End Sub
End Module

Namespace Autodesk.AutoCAD.Runtime
    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly GlobalName As String
        Public Sub New(globalName As String)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.ApplicationServices
    Public Class Application
        Public Shared ReadOnly DocumentManager As New DocumentCollection
    End Class
    Public Class DocumentCollection
        Public MdiActiveDocument As Document
    End Class
    Public Class Document
        Public ReadOnly Database As New Database
        Public ReadOnly Editor As New EditorInput.Editor
        ''' <summary>
        ''' The lock's Dispose does nothing here, so nothing is locked, unlike AutoCAD, where
        ''' LockDocument locks the document until the lock is disposed.
        ''' </summary>
        Public Function LockDocument() As DocumentLock
            Return New DocumentLock
        End Function
    End Class
    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.EditorInput
    Public Class Editor
        Public Sub WriteMessage(message As String)
            ' Writes to the console, where AutoCAD writes to the command line.
            Console.Write(message)
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
    End Enum

    Public Structure ObjectId
        Friend Obj As DBObject
        Public Shared ReadOnly Null As ObjectId
    End Structure

    Public Class DBObject
        Public Database As Database
        Public ReadOnly ObjectId As New ObjectId With {.Obj = Me}
    End Class

    Public Class Database
        Public ReadOnly TransactionManager As New TransactionManager
        Public ReadOnly BlockTableId, LayerTableId As ObjectId
        Public Sub New()
            Dim blocks As New BlockTable With {.Database = Me}, layers As New LayerTable With {.Database = Me}
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
            layers.Add(New LayerTableRecord With {.Name = "0"})
            BlockTableId = blocks.ObjectId
            LayerTableId = layers.ObjectId
        End Sub
    End Class

    Public Class TransactionManager
        Public Function StartTransaction() As Transaction
            Return New Transaction
        End Function
    End Class

    ' Changes go straight into the drawing.
    Public Class Transaction
        Implements IDisposable
        ''' <summary>
        ''' Returns the object whatever the mode, so an object opened for read can be changed here,
        ''' while AutoCAD throws for that.
        ''' </summary>
        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return id.Obj
        End Function
        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
        End Sub
        Public Sub Commit()
        End Sub
        ''' <summary>
        ''' Disposing without Commit keeps every change in this stub, whereas AutoCAD aborts an
        ''' uncommitted transaction.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class SymbolTableRecord
        Inherits DBObject
        Public Name As String
    End Class

    Public Class SymbolTable
        Inherits DBObject
        Private ReadOnly Records As New Dictionary(Of String, SymbolTableRecord)(StringComparer.OrdinalIgnoreCase)
        Public Function Has(name As String) As Boolean
            Return Records.ContainsKey(name)
        End Function
        Public Function Add(record As SymbolTableRecord) As ObjectId
            If record.Name.IndexOfAny("<>/\"":;?|,=`".ToCharArray) >= 0 Then Throw New ArgumentException("Invalid symbol name: " & record.Name)
            record.Database = Database
            Records.Add(record.Name, record)
            Return record.ObjectId
        End Function
        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Return Records(name).ObjectId
            End Get
        End Property
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Public Const ModelSpace As String = "*Model_Space"
        Public ReadOnly Entities As New List(Of Entity)
        Public Function AppendEntity(entity As Entity) As ObjectId
            entity.Database = Database
            Entities.Add(entity)
            Return entity.ObjectId
        End Function
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public ColorIndex As Short, LineWeight, Transparency As Integer, Linetype As String
        Public IsPlottable, IsOff, IsLocked, IsFrozen As Boolean
    End Class

    Public MustInherit Class Entity
        Inherits DBObject
        Public Layer As String = "0"
        Public WriteOnly Property LayerId As ObjectId
            Set(value As ObjectId)
                Layer = CType(value.Obj, LayerTableRecord).Name
            End Set
        End Property
        Public MustOverride Sub TransformBy(m As Matrix3d)
    End Class

    Public Class Polyline
        Inherits Entity
        Public ReadOnly Vertices As New List(Of Point2d)
        Public Closed As Boolean
        ''' <summary>
        ''' The bulge and both widths are dropped, unlike AutoCAD, which stores them with the
        ''' vertex.
        ''' </summary>
        Public Sub AddVertexAt(index As Integer, point As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            Vertices.Insert(index, point)
        End Sub
        ' The straight ring's area.
        Public ReadOnly Property Area As Double
            Get
                ' Because bulges are not kept, arcs never count here, while AutoCAD's Area
                ' includes arc segments.
                Dim sum As Double = 0.0
                For i = 0 To Vertices.Count - 1
                    Dim p = Vertices(i), q = Vertices((i + 1) Mod Vertices.Count)
                    sum += p.X * q.Y - q.X * p.Y
                Next
                Return Math.Abs(sum / 2)
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            For i = 0 To Vertices.Count - 1
                Vertices(i) = New Point2d(Vertices(i).X + m.Move.X, Vertices(i).Y + m.Move.Y)
            Next
        End Sub
    End Class

    Public Class DBText
        Inherits Entity
        Public Tag, TextString As String
        Public Position As Point3d
        Public Height As Double
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
        End Sub
    End Class

    Public Class AttributeDefinition
        Inherits DBText
    End Class

    Public Class AttributeReference
        Inherits DBText
    End Class

    Public Class AttributeCollection
        Inherits List(Of ObjectId)
        Public Sub AppendAttribute(attribute As AttributeReference)
            Add(attribute.ObjectId)
        End Sub
    End Class

    Public Class BlockReference
        Inherits Entity
        Public Position As Point3d
        Public ReadOnly BlockTableRecord As ObjectId
        Public Rotation As Double
        Public ScaleFactors As Scale3d
        Public ReadOnly AttributeCollection As New AttributeCollection
        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub
        Public ReadOnly Property Name As String
            Get
                Return CType(BlockTableRecord.Obj, BlockTableRecord).Name
            End Get
        End Property
        Public Overrides Sub TransformBy(m As Matrix3d)
            Position = Position.TransformBy(m)
            For Each id In AttributeCollection
                CType(id.Obj, Entity).TransformBy(m)
            Next
        End Sub
    End Class
End Namespace

Namespace Autodesk.AutoCAD.Geometry
    Public Structure Point2d
        Public ReadOnly X, Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x
            Me.Y = y
        End Sub
    End Structure

    Public Structure Point3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return New Point3d(X + m.Move.X, Y + m.Move.Y, Z + m.Move.Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    Public Structure Scale3d
        Public ReadOnly X, Y, Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

    ' Only displacements: the one kind of matrix the plug-in makes.
    Public Structure Matrix3d
        Friend Move As Vector3d
        Public Shared Function Displacement(vector As Vector3d) As Matrix3d
            Return New Matrix3d With {.Move = vector}
        End Function
    End Structure
End Namespace
