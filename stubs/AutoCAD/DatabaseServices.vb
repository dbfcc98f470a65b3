' Stand-in for AutoCAD (a CAD host, not rebuilt): the drawing database, with only the members that
' the add-in and this host use. Objects live in memory; a transaction hands out the live object and
' undoes nothing.
Imports Autodesk.AutoCAD.Colors
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.DatabaseServices

  Public Enum OpenMode
    ForRead = 0
    ForWrite = 1
  End Enum

  Public Enum LineWeight
    ByLayer = -1
  End Enum

  Public Enum DxfCode
    Start = 0
    BlockName = 2
    LayerName = 8
    LayoutName = 410
  End Enum

  Public Structure Handle
    Public ReadOnly Value As Long
    Public Sub New(ByVal Value As Long)
      Me.Value = Value
    End Sub
    Public Overrides Function ToString() As String
      Return Value.ToString("X")
    End Function
  End Structure

  Public Class RXClass
    Public ReadOnly DxfName As String
    Friend Sub New(ByVal DxfName As String)
      Me.DxfName = DxfName
    End Sub
  End Class

  Public Structure ObjectId
    Friend ReadOnly pObj As DBObject
    Public Shared ReadOnly Null As ObjectId = Nothing
    Friend Sub New(ByVal Obj As DBObject)
      pObj = Obj
    End Sub
    ' An ID stays valid while its drawing is open.
    Public ReadOnly Property IsValid As Boolean
      Get
        Return pObj IsNot Nothing AndAlso Not pObj.Database.pDisposed
      End Get
    End Property
    Public ReadOnly Property IsNull As Boolean
      Get
        Return pObj Is Nothing
      End Get
    End Property
    Public ReadOnly Property IsErased As Boolean
      Get
        Return pObj IsNot Nothing AndAlso pObj.IsErased
      End Get
    End Property
    Public ReadOnly Property ObjectClass As RXClass
      Get
        ' Each call makes a new RXClass that holds only the DXF name; AutoCAD keeps one shared
        ' RXClass per class, so comparing by reference works there but not here.
        Return New RXClass(pObj.DxfName)
      End Get
    End Property
    Public ReadOnly Property Handle As Handle
      Get
        If pObj Is Nothing Then Return New Handle(0)
        Return pObj.Handle
      End Get
    End Property
    Public Shared Operator =(ByVal A As ObjectId, ByVal B As ObjectId) As Boolean
      Return A.pObj Is B.pObj
    End Operator
    Public Shared Operator <>(ByVal A As ObjectId, ByVal B As ObjectId) As Boolean
      Return A.pObj IsNot B.pObj
    End Operator
    Public Overrides Function Equals(ByVal Obj As Object) As Boolean
      Return TypeOf Obj Is ObjectId AndAlso CType(Obj, ObjectId) = Me
    End Function
    Public Overrides Function GetHashCode() As Integer
      Return Handle.Value.GetHashCode
    End Function
  End Structure

  Public Class ObjectIdCollection
    Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
  End Class

  Public Class DBObjectCollection
    Inherits System.Collections.ObjectModel.Collection(Of DBObject)
  End Class

  Public Delegate Sub ObjectEventHandler(ByVal sender As Object, ByVal e As ObjectEventArgs)
  Public Delegate Sub ObjectErasedEventHandler(ByVal sender As Object, ByVal e As ObjectErasedEventArgs)

  Public Class ObjectEventArgs
    Inherits EventArgs
    Public ReadOnly DBObject As DBObject
    Friend Sub New(ByVal Obj As DBObject)
      DBObject = Obj
    End Sub
  End Class

  Public Class ObjectErasedEventArgs
    Inherits ObjectEventArgs
    ''' <summary>
    ''' Always True here; AutoCAD also raises ObjectErased with False when an object is unerased.
    ''' </summary>
    Public ReadOnly Erased As Boolean = True
    Friend Sub New(ByVal Obj As DBObject)
      MyBase.New(Obj)
    End Sub
  End Class

  Public MustInherit Class DBObject
    Friend pDatabase As Database
    Friend pHandle As Long
    Friend pOwnerId As ObjectId
    Private pErased As Boolean

    Friend MustOverride ReadOnly Property DxfName As String

    Public ReadOnly Property ObjectId As ObjectId
      Get
        If pDatabase Is Nothing Then Return ObjectId.Null
        Return New ObjectId(Me)
      End Get
    End Property
    Public ReadOnly Property OwnerId As ObjectId
      Get
        Return pOwnerId
      End Get
    End Property
    Public ReadOnly Property Handle As Handle
      Get
        Return New Handle(pHandle)
      End Get
    End Property
    Public ReadOnly Property Database As Database
      Get
        Return pDatabase
      End Get
    End Property
    Public ReadOnly Property IsErased As Boolean
      Get
        Return pErased
      End Get
    End Property
    Public ReadOnly Property IsAProxy As Boolean
      Get
        ' Always False here; AutoCAD gives True for proxies of objects whose class is not loaded.
        Return False
      End Get
    End Property
    ''' <summary>
    ''' Does nothing here; in AutoCAD it switches an object opened ForRead to ForWrite. GetObject
    ''' here ignores the mode, so any object can be written either way.
    ''' </summary>
    Public Sub UpgradeOpen()
    End Sub
    Public Sub [Erase]()
      pErased = True
      If pDatabase IsNot Nothing Then pDatabase.OnErased(Me)
    End Sub
    ''' <summary>
    ''' Tells the database that a resident object changed.
    ''' </summary>
    Protected Sub Changed()
      If pDatabase IsNot Nothing Then pDatabase.OnModified(Me)
    End Sub
  End Class

  Public MustInherit Class Entity
    Inherits DBObject
    Friend pLayerId As ObjectId

    Public Property LayerId As ObjectId
      Get
        Return pLayerId
      End Get
      Set(ByVal value As ObjectId)
        pLayerId = value
        Changed()
      End Set
    End Property
    Public ReadOnly Property Layer As String
      Get
        If pLayerId.IsNull Then Return "0"
        Return CType(pLayerId.pObj, LayerTableRecord).Name
      End Get
    End Property
    ' The owning block (model space for the entities drawn in the drawing).
    Public ReadOnly Property BlockId As ObjectId
      Get
        Return pOwnerId
      End Get
    End Property
    ''' <summary>
    ''' Color, Linetype, LineWeight and LinetypeScale are fixed ByLayer defaults without setters
    ''' here; AutoCAD returns and sets each entity's own values.
    ''' </summary>
    Public ReadOnly Property Color As Color
      Get
        Return Color.FromColorIndex(ColorMethod.ByLayer, 256)
      End Get
    End Property
    Public ReadOnly Property Linetype As String
      Get
        Return "ByLayer"
      End Get
    End Property
    Public ReadOnly Property LineWeight As LineWeight
      Get
        Return LineWeight.ByLayer
      End Get
    End Property
    Public ReadOnly Property LinetypeScale As Double
      Get
        Return 1.0
      End Get
    End Property
    Friend MustOverride Function Points() As Point3d()
    ''' <summary>
    ''' The box spans only the points from Points, so a text gets a point-sized box and a block
    ''' reference ignores its block's contents; AutoCAD measures the drawn geometry.
    ''' </summary>
    Public ReadOnly Property GeometricExtents As Extents3d
      Get
        Dim P As Point3d() = Points()
        Return New Extents3d(New Point3d(P.Min(Function(q) q.X), P.Min(Function(q) q.Y), P.Min(Function(q) q.Z)),
                             New Point3d(P.Max(Function(q) q.X), P.Max(Function(q) q.Y), P.Max(Function(q) q.Z)))
      End Get
    End Property
    Public Sub Draw()
    End Sub
  End Class

  Public Class DBText
    Inherits Entity
    Private pTextString As String = ""
    Public Property Position As Point3d
    Public Property Rotation As Double
    Public Property Height As Double = 2.5
    Public Property TextStyleName As String = "Standard"
    Public Property TextString As String
      Get
        Return pTextString
      End Get
      Set(ByVal value As String)
        pTextString = value
        Changed()
      End Set
    End Property
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "TEXT"
      End Get
    End Property
    Friend Overrides Function Points() As Point3d()
      Return {Position}
    End Function
  End Class

  Public Class AttributeDefinition
    Inherits DBText
    Public Property Tag As String = ""
    Public Property Constant As Boolean
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "ATTDEF"
      End Get
    End Property
  End Class

  Public Class AttributeReference
    Inherits DBText
    Public Property Tag As String = ""
    Public Sub SetAttributeFromBlock(ByVal Definition As AttributeDefinition, ByVal BlockTransform As Matrix3d)
      Tag = Definition.Tag
      TextString = Definition.TextString
      Position = Definition.Position.TransformBy(BlockTransform)
      Rotation = Definition.Rotation + BlockTransform.Rotation
      Height = Definition.Height * BlockTransform.Scale.Y
    End Sub
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "ATTRIB"
      End Get
    End Property
  End Class

  Public Class AttributeCollection
    Inherits System.Collections.ObjectModel.Collection(Of ObjectId)
    Private ReadOnly pOwner As BlockReference
    Friend Sub New(ByVal Owner As BlockReference)
      pOwner = Owner
    End Sub
    ' The block reference must be in the drawing already.
    Public Function AppendAttribute(ByVal Attribute As AttributeReference) As ObjectId
      Attribute.pLayerId = pOwner.pLayerId
      Add(pOwner.Database.AddObject(Attribute, pOwner.ObjectId))
      Return Attribute.ObjectId
    End Function
  End Class

  Public Class BlockReference
    Inherits Entity
    Private ReadOnly pBlockTableRecord As ObjectId
    Private pScaleFactors As New Scale3d(1, 1, 1)
    Public ReadOnly Property AttributeCollection As AttributeCollection
    Public Property Position As Point3d
    Public Property Rotation As Double

    Public Sub New(ByVal Position As Point3d, ByVal BlockTableRecord As ObjectId)
      Me.Position = Position
      pBlockTableRecord = BlockTableRecord
      AttributeCollection = New AttributeCollection(Me)
    End Sub
    Public ReadOnly Property BlockTableRecord As ObjectId
      Get
        Return pBlockTableRecord
      End Get
    End Property
    Public ReadOnly Property Name As String
      Get
        Return CType(pBlockTableRecord.pObj, BlockTableRecord).Name
      End Get
    End Property
    Public Property ScaleFactors As Scale3d
      Get
        Return pScaleFactors
      End Get
      Set(ByVal value As Scale3d)
        pScaleFactors = value
        Changed()
      End Set
    End Property
    Public ReadOnly Property BlockTransform As Matrix3d
      Get
        Return New Matrix3d(Position, pScaleFactors, Rotation)
      End Get
    End Property
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "INSERT"
      End Get
    End Property
    Friend Overrides Function Points() As Point3d()
      Return AttributeCollection.Select(Function(a) CType(a.pObj, Entity).Points(0)).Concat({Position}).ToArray
    End Function
  End Class

  Public Class Line
    Inherits Entity
    Public Property StartPoint As Point3d
    Public Property EndPoint As Point3d
    Public Sub New(ByVal StartPoint As Point3d, ByVal EndPoint As Point3d)
      Me.StartPoint = StartPoint
      Me.EndPoint = EndPoint
    End Sub
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "LINE"
      End Get
    End Property
    Friend Overrides Function Points() As Point3d()
      Return {StartPoint, EndPoint}
    End Function
  End Class

  Public MustInherit Class SymbolTableRecord
    Inherits DBObject
    Public Property Name As String = ""
  End Class

  Public Class LayerTableRecord
    Inherits SymbolTableRecord
    Public Property Color As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "LAYER"
      End Get
    End Property
  End Class

  Public Class BlockTableRecord
    Inherits SymbolTableRecord
    Implements IEnumerable(Of ObjectId)
    Private ReadOnly pEntities As New List(Of ObjectId)

    ''' <summary>
    ''' Only a record named *Model_Space is a layout here, so *Paper_Space blocks count as
    ''' anonymous; AutoCAD treats paper space blocks as layouts too.
    ''' </summary>
    Public ReadOnly Property IsLayout As Boolean
      Get
        Return Name.ToUpper = "*MODEL_SPACE"
      End Get
    End Property
    Public ReadOnly Property IsAnonymous As Boolean
      Get
        Return Name.StartsWith("*") AndAlso Not IsLayout
      End Get
    End Property
    ''' <summary>
    ''' Both properties are always False here, so no block record is treated as coming from an
    ''' external drawing.
    ''' </summary>
    Public ReadOnly Property IsFromExternalReference As Boolean
      Get
        Return False
      End Get
    End Property
    Public ReadOnly Property IsFromOverlayReference As Boolean
      Get
        Return False
      End Get
    End Property
    ' The record must be in the drawing already.
    Public Function AppendEntity(ByVal Ent As Entity) As ObjectId
      If Ent.pLayerId.IsNull Then Ent.pLayerId = pDatabase.Clayer
      pEntities.Add(pDatabase.AddObject(Ent, ObjectId))
      Return Ent.ObjectId
    End Function
    ''' <summary>
    ''' Both arguments are ignored: scanning every object finds only direct, non-erased references
    ''' to this record, while AutoCAD with DirectOnly False also returns references nested inside
    ''' other blocks.
    ''' </summary>
    Public Function GetBlockReferenceIds(ByVal DirectOnly As Boolean, ByVal ForceValidity As Boolean) As ObjectIdCollection
      Dim Ids As New ObjectIdCollection
      For Each Obj As DBObject In pDatabase.pObjects.Values
        If TypeOf Obj Is BlockReference AndAlso Not Obj.IsErased AndAlso CType(Obj, BlockReference).BlockTableRecord = ObjectId Then Ids.Add(Obj.ObjectId)
      Next
      Return Ids
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
      Return pEntities.GetEnumerator
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "BLOCK_RECORD"
      End Get
    End Property
  End Class

  Public MustInherit Class SymbolTable
    Inherits DBObject
    Implements IEnumerable(Of ObjectId)
    Private ReadOnly pRecords As New List(Of ObjectId)

    ''' <summary>
    ''' The record of that name, compared ignoring case as in AutoCAD; Null when there is none.
    ''' </summary>
    Private Function Find(ByVal Name As String) As ObjectId
      Return pRecords.Find(Function(r) String.Equals(CType(r.pObj, SymbolTableRecord).Name, Name, StringComparison.OrdinalIgnoreCase))
    End Function
    Public Function Has(ByVal Name As String) As Boolean
      Return Not Find(Name).IsNull
    End Function
    Default Public ReadOnly Property Item(ByVal Name As String) As ObjectId
      Get
        ' Failures throw ArgumentException here; AutoCAD throws its Runtime.Exception with
        ' ErrorStatus eKeyNotFound, or eDuplicateRecordName for Add.
        If Not Has(Name) Then Throw New ArgumentException("eKeyNotFound: " & Name)
        Return Find(Name)
      End Get
    End Property
    Public Function Add(ByVal Record As SymbolTableRecord) As ObjectId
      If Has(Record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & Record.Name)
      pRecords.Add(pDatabase.AddObject(Record, ObjectId))
      Return Record.ObjectId
    End Function
    Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
      Return pRecords.GetEnumerator
    End Function
    Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
      Return GetEnumerator()
    End Function
    Friend Overrides ReadOnly Property DxfName As String
      Get
        Return "TABLE"
      End Get
    End Property
  End Class

  Public Class BlockTable
    Inherits SymbolTable
  End Class

  Public Class LayerTable
    Inherits SymbolTable
  End Class

  Public Class Database
    Friend ReadOnly pObjects As New Dictionary(Of Long, DBObject)
    Private pNextHandle As Long = &H10
    Friend pDisposed As Boolean
    Friend ReadOnly pModelSpaceId As ObjectId
    Public ReadOnly Property Filename As String
    Public ReadOnly Property BlockTableId As ObjectId
    Public ReadOnly Property LayerTableId As ObjectId
    Public Property Clayer As ObjectId
    Public ReadOnly Property TransactionManager As New TransactionManager

    Public Event ObjectAppended As ObjectEventHandler
    Public Event ObjectModified As ObjectEventHandler
    Public Event ObjectErased As ObjectErasedEventHandler

    ''' <summary>
    ''' An empty drawing: model space and layer 0.
    ''' </summary>
    Friend Sub New(ByVal Filename As String)
      Me.Filename = Filename
      BlockTableId = AddObject(New BlockTable, ObjectId.Null)
      LayerTableId = AddObject(New LayerTable, ObjectId.Null)
      Clayer = CType(LayerTableId.pObj, LayerTable).Add(New LayerTableRecord With {.Name = "0"})
      pModelSpaceId = CType(BlockTableId.pObj, BlockTable).Add(New BlockTableRecord With {.Name = "*Model_Space"})
    End Sub

    Friend Function AddObject(ByVal Obj As DBObject, ByVal OwnerId As ObjectId) As ObjectId
      Obj.pDatabase = Me
      Obj.pHandle = pNextHandle
      Obj.pOwnerId = OwnerId
      pObjects.Add(pNextHandle, Obj)
      pNextHandle += 1
      RaiseEvent ObjectAppended(Me, New ObjectEventArgs(Obj))
      Return Obj.ObjectId
    End Function
    Friend Sub OnModified(ByVal Obj As DBObject)
      RaiseEvent ObjectModified(Me, New ObjectEventArgs(Obj))
    End Sub
    Friend Sub OnErased(ByVal Obj As DBObject)
      RaiseEvent ObjectErased(Me, New ObjectErasedEventArgs(Obj))
    End Sub

    ''' <summary>
    ''' CreateIfNotFound and Identifier are ignored; an unknown handle throws ArgumentException here
    ''' rather than AutoCAD's Runtime.Exception with eUnknownHandle.
    ''' </summary>
    Public Function GetObjectId(ByVal CreateIfNotFound As Boolean, ByVal ObjHandle As Handle, ByVal Identifier As Integer) As ObjectId
      If Not pObjects.ContainsKey(ObjHandle.Value) Then Throw New ArgumentException("eUnknownHandle: " & ObjHandle.ToString)
      Return pObjects(ObjHandle.Value).ObjectId
    End Function
  End Class

  Public NotInheritable Class SymbolUtilityServices
    Public Shared Function GetBlockModelSpaceId(ByVal Db As Database) As ObjectId
      Return Db.pModelSpaceId
    End Function
  End Class

  Public Class Transaction
    Implements IDisposable
    Public Function GetObject(ByVal Id As ObjectId, ByVal Mode As OpenMode) As DBObject
      Return GetObject(Id, Mode, False, False)
    End Function
    ''' <summary>
    ''' Mode and ForceOpenOnLockedLayer are ignored and the live object is returned; AutoCAD honours
    ''' the mode and throws Runtime.Exception, not InvalidOperationException.
    ''' </summary>
    Public Function GetObject(ByVal Id As ObjectId, ByVal Mode As OpenMode, ByVal OpenErased As Boolean, ByVal ForceOpenOnLockedLayer As Boolean) As DBObject
      If Not Id.IsValid Then Throw New InvalidOperationException("eNullObjectId")
      If Id.IsErased AndAlso Not OpenErased Then Throw New InvalidOperationException("eWasErased")
      Return Id.pObj
    End Function
    Public Sub AddNewlyCreatedDBObject(ByVal Obj As DBObject, ByVal Add As Boolean)
    End Sub
    Public Sub Commit()
    End Sub
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class TransactionManager
    Public Function StartTransaction() As Transaction
      Return New Transaction
    End Function
  End Class

  Public Structure TypedValue
    Public ReadOnly TypeCode As Short
    Public ReadOnly Value As Object
    Public Sub New(ByVal TypeCode As Integer, ByVal Value As Object)
      Me.TypeCode = CShort(TypeCode)
      Me.Value = Value
    End Sub
  End Structure

  Public Class ResultBuffer
    Private ReadOnly pValues As TypedValue()
    Public Sub New(ByVal ParamArray Values As TypedValue())
      pValues = Values
    End Sub
    Default Public ReadOnly Property Item(ByVal Index As Integer) As TypedValue
      Get
        Return pValues(Index)
      End Get
    End Property
  End Class

End Namespace
