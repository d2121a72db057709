' Stand-in for AutoCAD's .NET API (Autodesk.AutoCAD.DatabaseServices): the drawing database, its tables,
' dictionaries, XData and transactions. AutoCAD itself cannot run here.
Imports System.Reflection
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
    End Enum

    Public Structure Handle
        Friend ReadOnly Value As Long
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
        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId
            End Get
        End Property
        Public ReadOnly Property IsNull As Boolean
            Get
                Return Obj Is Nothing
            End Get
        End Property
        Public ReadOnly Property IsValid As Boolean
            Get
                Return Obj IsNot Nothing AndAlso Not Obj.IsErased
            End Get
        End Property
    End Structure

    Public Class ObjectIdCollection
        Inherits Collection(Of ObjectId)
    End Class

    Public Class DBObjectCollection
        Inherits Collection(Of DBObject)
        Public Shadows Sub Remove(obj As DBObject)
            MyBase.Remove(obj)
        End Sub
    End Class

    Public MustInherit Class DBObject
        Implements IDisposable

        Friend Db As Database
        Friend Owner As DBObject
        Friend HandleValue As Long
        Friend Erased As Boolean
        Friend ExtDict As DBDictionary
        Public Property XData As ResultBuffer

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(Db Is Nothing OrElse Erased, ObjectId.Null, New ObjectId(Me))
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return If(Owner Is Nothing, ObjectId.Null, Owner.ObjectId)
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(HandleValue)
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return Erased
            End Get
        End Property

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return If(ExtDict Is Nothing, ObjectId.Null, ExtDict.ObjectId)
            End Get
        End Property

        Public Sub CreateExtensionDictionary()
            If ExtDict IsNot Nothing Then Return
            ExtDict = New DBDictionary
            Db.Add(ExtDict, Me)
        End Sub

        ''' <summary>Opens for write in the newest open transaction, which keeps the old state.</summary>
        Public Sub UpgradeOpen()
            Db?.TransactionManager.TopTransaction?.Opened(Me)
        End Sub

        ''' <summary>
        ''' Dispose does nothing here, whereas in AutoCAD it closes an opened object or deletes one
        ''' that is in no database.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

        ''' <summary>A copy of every field, lists copied too; the copy is in no database.</summary>
        Friend Function CopyState() As DBObject
            Dim c = DirectCast(MemberwiseClone(), DBObject)
            For Each f In StateFields(c.GetType)
                Dim l = TryCast(f.GetValue(c), IList)
                If l IsNot Nothing AndAlso Not TypeOf l Is Array Then f.SetValue(c, Activator.CreateInstance(l.GetType, l))
            Next
            Return c
        End Function

        Friend Sub RestoreState(saved As DBObject)
            For Each f In StateFields(Me.GetType)
                f.SetValue(Me, f.GetValue(saved))
            Next
        End Sub

        Private Shared Iterator Function StateFields(t As Type) As IEnumerable(Of FieldInfo)
            While t IsNot Nothing
                For Each f In t.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly)
                    If Not f.IsInitOnly Then Yield f
                Next
                t = t.BaseType
            End While
        End Function
    End Class

    Public Class Database
        Private ReadOnly objects As New Dictionary(Of Long, DBObject)
        Private nextHandle As Long = 1
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property BlockTableId As ObjectId
        Public ReadOnly Property LayerTableId As ObjectId
        Public ReadOnly Property LinetypeTableId As ObjectId

        Public Sub New()
            TransactionManager = New TransactionManager(Me)
            Dim lt As New LinetypeTable
            Add(lt, Nothing) : LinetypeTableId = lt.ObjectId
            For Each n In {"ByBlock", "ByLayer", "Continuous"}
                lt.Add(New LinetypeTableRecord With {.Name = n})
            Next
            Dim layers As New LayerTable
            Add(layers, Nothing) : LayerTableId = layers.ObjectId
            layers.Add(New LayerTableRecord With {.Name = "0"})
            Dim blocks As New BlockTable
            Add(blocks, Nothing) : BlockTableId = blocks.ObjectId
            ' Only model space is created here; AutoCAD's default database also holds paper space,
            ' so a lookup of *Paper_Space throws here.
            blocks.Add(New BlockTableRecord With {.Name = BlockTableRecord.ModelSpace})
        End Sub

        Friend Sub Add(obj As DBObject, owner As DBObject)
            obj.Db = Me : obj.Owner = owner : obj.Erased = False
            obj.HandleValue = nextHandle : nextHandle += 1
            objects(obj.HandleValue) = obj
        End Sub

        Friend Sub Remove(obj As DBObject)
            objects.Remove(obj.HandleValue)
            obj.Erased = True
        End Sub

        ''' <summary>
        ''' createIfNotFound and identifier are ignored here, so an unknown handle always throws,
        ''' whereas in AutoCAD createIfNotFound set to True gives a new id for that handle.
        ''' </summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            Dim obj As DBObject = Nothing
            If objects.TryGetValue(objHandle.Value, obj) Then Return obj.ObjectId
            Throw New ArgumentException("eUnknownHandle " & objHandle.ToString)
        End Function

        Friend ReadOnly Property ModelSpaceRecord As BlockTableRecord
            Get
                Return DirectCast(DirectCast(BlockTableId.Obj, BlockTable)(BlockTableRecord.ModelSpace).Obj, BlockTableRecord)
            End Get
        End Property

        Friend Function LayerIdOf(name As String) As ObjectId
            Dim layers = DirectCast(LayerTableId.Obj, LayerTable)
            Return If(layers.Has(name), layers(name), ObjectId.Null)
        End Function
    End Class

    Public Class TransactionManager
        Private ReadOnly db As Database
        Friend ReadOnly Open As New List(Of Transaction)
        Friend Sub New(db As Database)
            Me.db = db
        End Sub
        Public Function StartTransaction() As Transaction
            Dim t = New Transaction(Me)
            Open.Add(t)
            Return t
        End Function
        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return Open.LastOrDefault
            End Get
        End Property
    End Class

    ''' <summary>Dispose without Commit undoes it: new objects go, objects opened for write get their old state.</summary>
    Public Class Transaction
        Implements IDisposable
        Private ReadOnly manager As TransactionManager
        Private ReadOnly saved As New Dictionary(Of DBObject, DBObject)
        Private ReadOnly added As New List(Of DBObject)
        Private ended As Boolean

        Friend Sub New(manager As TransactionManager)
            Me.manager = manager
        End Sub

        Friend Sub Opened(obj As DBObject)
            If Not ended AndAlso Not saved.ContainsKey(obj) AndAlso Not added.Contains(obj) Then saved(obj) = obj.CopyState
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            If Not id.IsValid Then Throw New InvalidOperationException("eWasErased")
            If mode = OpenMode.ForWrite Then Opened(id.Obj)
            Return id.Obj
        End Function

        Public Sub AddNewlyCreatedDBObject(obj As DBObject, add As Boolean)
            If add Then added.Add(obj)
        End Sub

        Public Sub Commit()
            saved.Clear() : added.Clear()
            [End]()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If ended Then Return
            For Each obj In added
                obj.Db?.Remove(obj)
            Next
            For Each kv In saved
                kv.Key.RestoreState(kv.Value)
            Next
            [End]()
        End Sub

        Private Sub [End]()
            ended = True
            manager.Open.Remove(Me)
        End Sub
    End Class

    ''' <summary>A table of named records, enumerated as their ids.</summary>
    Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)
        Friend Records As New List(Of SymbolTableRecord)

        Public Function Has(name As String) As Boolean
            Return Records.Any(Function(r) String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim r = Records.FirstOrDefault(Function(x) String.Equals(x.Name, name, StringComparison.OrdinalIgnoreCase))
                ' A missing name throws a KeyNotFoundException here, whereas AutoCAD throws its
                ' own runtime exception with eKeyNotFound, so a handler for that one does not
                ' catch this.
                If r Is Nothing Then Throw New KeyNotFoundException("eKeyNotFound " & name)
                Return r.ObjectId
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            Records.Add(record)
            Db.Add(record, Me)
            Return record.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Records.Select(Function(r) r.ObjectId).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Public Property Name As String
    End Class

    Public Class BlockTable
        Inherits SymbolTable
    End Class

    Public Class LayerTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Public Property IsFrozen As Boolean
        Public Property IsOff As Boolean
        Public Property IsLocked As Boolean
        Public Property IsPlottable As Boolean = True
        Public Property Color As Colors.Color = Colors.Color.FromColorIndex(Colors.ColorMethod.ByAci, 7)
        Public Property LineWeight As LineWeight = LineWeight.ByLineWeightDefault
        Private ltId As ObjectId
        ''' <summary>Continuous unless set.</summary>
        Public Property LinetypeObjectId As ObjectId
            Get
                Return If(ltId.IsNull AndAlso Db IsNot Nothing, DirectCast(Db.LinetypeTableId.Obj, LinetypeTable)("Continuous"), ltId)
            End Get
            Set(value As ObjectId)
                ltId = value
            End Set
        End Property
    End Class

    ''' <summary>Model space or a block definition: an ordered list of entities.</summary>
    Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)
        Public Const ModelSpace As String = "*Model_Space"
        Friend Entities As New List(Of Entity)

        Public Function AppendEntity(ent As Entity) As ObjectId
            Entities.Add(ent)
            Db.Add(ent, Me)
            ' An entity that is already in a database is appended again here with a new handle,
            ' whereas AutoCAD refuses it with eAlreadyInDb.
            Return ent.ObjectId
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return Entities.Where(Function(e) Not e.IsErased).Select(Function(e) e.ObjectId).ToList.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class DBDictionary
        Inherits DBObject
        Friend Entries As New Dictionary(Of String, DBObject)(StringComparer.OrdinalIgnoreCase)

        Public Function Contains(name As String) As Boolean
            Return Entries.ContainsKey(name)
        End Function

        Public Function GetAt(name As String) As ObjectId
            Return Entries(name).ObjectId
        End Function

        Public Function SetAt(name As String, obj As DBObject) As ObjectId
            Entries(name) = obj
            Db.Add(obj, Me)
            Return obj.ObjectId
        End Function
    End Class

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    Public Class ResultBuffer
        Private ReadOnly values As TypedValue()
        Public Sub New(ParamArray values As TypedValue())
            Me.values = values
        End Sub
        Public Function AsArray() As TypedValue()
            Return values
        End Function
    End Class

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByLayer = -1
        LineWeight025 = 25
        LineWeight050 = 50
    End Enum

    Namespace Filters
        ''' <summary>A clip boundary, its points in the block's own coordinates.</summary>
        Public Class SpatialFilterDefinition
            Private ReadOnly points As Point2dCollection
            Public Sub New(points As Point2dCollection)
                Me.points = points
            End Sub
            Public Function GetPoints() As Point2dCollection
                Return points
            End Function
        End Class

        Public Class SpatialFilter
            Inherits DBObject
            Public Property Definition As SpatialFilterDefinition
        End Class
    End Namespace
End Namespace
