' Stand-in for the CAD program's .NET API (Teigha.Runtime, Teigha.Geometry, Teigha.DatabaseServices):
' an in-memory drawing whose objects have handles and whose transactions keep or put back their
' changes. No geometry engine: extents are held as the drawing gives them.
Imports System.Reflection
Imports Teigha.Geometry

Namespace Teigha.Runtime
    Public Interface IExtensionApplication
        Sub Initialize()
        Sub Terminate()
    End Interface

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        UsePickSet = 1
        Session = 2
    End Enum

    <AttributeUsage(AttributeTargets.Method)>
    Public Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GlobalName As String

        ''' <summary>
        ''' The flags argument is dropped; the real attribute keeps it in its Flags property, so
        ''' nothing here can act on UsePickSet or Session.
        ''' </summary>
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.GlobalName = globalName
        End Sub
    End Class
End Namespace

Namespace Teigha.Geometry
    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub

        ''' <summary>
        ''' Only the displacement is added; the real TransformBy applies the whole matrix, rotation
        ''' and scale included.
        ''' </summary>
        Public Function TransformBy(transform As Matrix3d) As Point3d
            Return New Point3d(X + transform.Displacement.X, Y + transform.Displacement.Y, Z + transform.Displacement.Z)
        End Function
    End Structure

    ''' <summary>A displacement only: all the drawing needs to place attributes.</summary>
    Public Structure Matrix3d
        Friend Displacement As Point3d
    End Structure

    Public Structure Extents3d
        Public ReadOnly Property MinPoint As Point3d
        Public ReadOnly Property MaxPoint As Point3d

        Public Sub New(min As Point3d, max As Point3d)
            MinPoint = min : MaxPoint = max
        End Sub
    End Structure
End Namespace

Namespace Teigha.DatabaseServices
    Public Enum OpenMode
        ForRead
        ForWrite
        ForNotify
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long

        Public Sub New(value As Long)
            Me.Value = value
        End Sub

        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
    End Structure

    Public Structure ObjectId
        Friend ReadOnly Obj As DBObject

        Friend Sub New(obj As DBObject)
            Me.Obj = obj
        End Sub

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property

        ''' <summary>Opens the object outside a transaction, as the host's own code may.</summary>
        Public Function GetObject(mode As OpenMode) As DBObject
            ' The mode is ignored and no transaction records the open, so Abort never puts back
            ' changes made through it; the real call opens through the top transaction.
            Return Obj
        End Function
    End Structure

    Public Class DBObject
        Public Property Database As Database
        Public Property Handle As Handle
        Public Property IsErased As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return New ObjectId(Me)
            End Get
        End Property

        Public Sub [Erase]()
            IsErased = True
        End Sub

        Friend Function Copy() As DBObject
            Return CType(MemberwiseClone(), DBObject)
        End Function

        ''' <summary>Puts back every field as a copy holds it; lists are arrays that are replaced, never changed.</summary>
        Friend Sub CopyFrom(other As DBObject)
            Dim t = Me.GetType()
            Do Until t Is GetType(Object)
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    f.SetValue(Me, f.GetValue(other))
                Next
                t = t.BaseType
            Loop
        End Sub

        ''' <summary>The ids of the objects that are not erased.</summary>
        Friend Shared Function Live(objects As DBObject()) As IEnumerator(Of ObjectId)
            Return objects.Where(Function(o) Not o.IsErased).Select(Function(o) o.ObjectId).GetEnumerator()
        End Function
    End Class

    Public Class DBObjectCollection
        Inherits ObjectModel.Collection(Of DBObject)
    End Class

    Public Class Entity
        Inherits DBObject
        Public Property Layer As String = "0"
        ''' <summary>
        ''' Settable and kept as given here; the real property is read-only and computed from the
        ''' entity's geometry.
        ''' </summary>
        Public Property GeometricExtents As Extents3d
    End Class

    Public Class BlockTableRecord
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Private entities As DBObject() = {}
        Public Property Name As String
        ''' <summary>For an anonymous copy (*U…) of a dynamic block: the named definition.</summary>
        Public Property DynamicBlockTableRecord As ObjectId

        Public Function AppendEntity(entity As Entity) As ObjectId
            entities = entities.Concat({entity}).ToArray()
            Return Database.Add(entity)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Live(entities)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class BlockReference
        Inherits Entity
        Friend Attributes As DBObject() = {}
        Public Property Position As Point3d
        Public Property Rotation As Double
        Public ReadOnly Property BlockTableRecord As ObjectId

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            Me.Position = position
            Me.BlockTableRecord = blockTableRecord
        End Sub

        Private ReadOnly Property Definition As BlockTableRecord
            Get
                Return CType(BlockTableRecord.Obj, BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property Name As String
            Get
                Return Definition.Name
            End Get
        End Property

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return Not Definition.DynamicBlockTableRecord.IsNull
            End Get
        End Property

        Public ReadOnly Property DynamicBlockTableRecord As ObjectId
            Get
                Return If(IsDynamicBlock, Definition.DynamicBlockTableRecord, BlockTableRecord)
            End Get
        End Property

        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                ' Rotation and scale are left out; the real BlockTransform includes them.
                Return New Matrix3d With {.Displacement = Position}
            End Get
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property
    End Class

    Public Class AttributeCollection
        Implements IEnumerable(Of ObjectId)
        Private ReadOnly owner As BlockReference

        Friend Sub New(owner As BlockReference)
            Me.owner = owner
        End Sub

        Public Function AppendAttribute(attribute As AttributeReference) As ObjectId
            owner.Attributes = owner.Attributes.Concat({attribute}).ToArray()
            Return owner.Database.Add(attribute)
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return DBObject.Live(owner.Attributes)
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DBText
        Inherits Entity
        Public Property TextString As String = ""
        Public Property Position As Point3d
        Public Property Height As Double
        Public Property WidthFactor As Double = 1
        Public Property Rotation As Double
        Public Property TextStyleId As ObjectId
    End Class

    Public Class AttributeDefinition
        Inherits DBText
        Public Property Tag As String
    End Class

    Public Class AttributeReference
        Inherits DBText
        Public Property Tag As String

        ''' <summary>Copies the definition and places it through the insert's transform.</summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            Tag = definition.Tag
            TextString = definition.TextString
            Layer = definition.Layer
            Height = definition.Height
            WidthFactor = definition.WidthFactor
            TextStyleId = definition.TextStyleId
            Rotation = definition.Rotation
            Position = definition.Position.TransformBy(blockTransform)
        End Sub
    End Class

    Public Class Database
        Private ReadOnly objects As New Dictionary(Of Long, DBObject)
        Private lastHandle As Long = 0
        Public ReadOnly Property TransactionManager As New TransactionManager
        ''' <summary>The model space.</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId

        Public Sub New()
            CurrentSpaceId = Add(New BlockTableRecord With {.Name = "*Model_Space"})
        End Sub

        ''' <summary>Gives the object the next handle and keeps it.</summary>
        Public Function Add(obj As DBObject) As ObjectId
            lastHandle += 1
            obj.Database = Me
            obj.Handle = New Handle(lastHandle)
            objects(lastHandle) = obj
            Return obj.ObjectId
        End Function

        Friend Sub Remove(obj As DBObject)
            objects.Remove(obj.Handle.Value)
        End Sub

        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            ' createIfNotFound and identifier are ignored, and an unknown handle throws
            ' ArgumentException rather than the runtime exception the real API throws.
            If Not objects.TryGetValue(objHandle.Value, obj) Then Throw New ArgumentException("No object has the handle " & objHandle.ToString())
            Return obj.ObjectId
        End Function
    End Class

    Public Class TransactionManager
        ''' <summary>
        ''' Each transaction here stands alone; the real manager nests them and tracks a top
        ''' transaction.
        ''' </summary>
        Public Function StartTransaction() As Transaction
            Return New Transaction()
        End Function
    End Class

    ''' <summary>
    ''' Remembers what it opened for write and what was added through it: Commit keeps the changes,
    ''' Abort, or Dispose without Commit, puts them back.
    ''' </summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly before As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly added As New List(Of DBObject)

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            ' Erased objects are returned as well, where the real GetObject throws for them unless
            ' asked to open erased ones.
            If mode = OpenMode.ForWrite AndAlso Not before.ContainsKey(id.Obj) Then before(id.Obj) = id.Obj.Copy()
            Return id.Obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then added.Add(obj)
        End Sub

        Public Sub Commit()
            before.Clear()
            added.Clear()
        End Sub

        Public Sub Abort()
            For Each kept In before
                kept.Key.CopyFrom(kept.Value)
            Next
            For Each obj In added
                obj.Database.Remove(obj)
            Next
            Commit()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class
End Namespace
