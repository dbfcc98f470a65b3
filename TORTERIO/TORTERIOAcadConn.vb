Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools

Namespace TORTERIOAcadConn

  ''' <summary>
  ''' Helpers over the AutoCAD database: open objects, read and write attributes, select blocks,
  ''' create layers and insert blocks.
  ''' </summary>
  Public Class TORTERIOAcTools

    Public Shared Function getObjectByObjectID(ByRef TrAct As Transaction, ByVal ObjID As ObjectId, ByVal OpenMode As OpenMode) As DBObject
      Return TrAct.GetObject(ObjID, OpenMode)
    End Function

    ''' <summary>
    ''' Handle is the hexadecimal handle text, e.g. "2A".
    ''' </summary>
    Public Shared Function getObjectByHandle(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal Handle As String, ByVal OpenMode As OpenMode) As DBObject
      Return TrAct.GetObject(AcadDocDB.GetObjectId(False, New Handle(Convert.ToInt64(Handle, 16)), 0), OpenMode)
    End Function

    Public Shared Function getModelSpaceID(ByRef AcadDocDB As Database) As ObjectId
      Return SymbolUtilityServices.GetBlockModelSpaceId(AcadDocDB)
    End Function

    Public Shared Function getModelSpace(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal OpenMode As OpenMode) As BlockTableRecord
      Return TrAct.GetObject(getModelSpaceID(AcadDocDB), OpenMode)
    End Function

    ''' <summary>
    ''' The attribute whose tag equals TagString ignoring case, Nothing when there is none.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, ByVal OpenMode As OpenMode) As AttributeReference
      For Each AttID As ObjectId In AttColl
        If AttID.IsValid AndAlso Not AttID.IsErased Then
          Dim AttRef As AttributeReference = TrAct.GetObject(AttID, OpenMode)
          If String.Equals(AttRef.Tag, TagString, StringComparison.OrdinalIgnoreCase) Then Return AttRef
        End If
      Next
      Return Nothing
    End Function

    ''' <summary>
    ''' The attribute's text, "" when there is no such attribute.
    ''' </summary>
    Public Shared Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String) As String
      Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForRead)
      If AttRef Is Nothing Then Return ""
      Return AttRef.TextString
    End Function

    ''' <summary>
    ''' True when the attribute exists and holds NewValue afterwards, False when it is missing. No
    ''' caller shows a use of the two flags; they change nothing.
    ''' </summary>
    Public Shared Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, ByVal NewValue As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean) As Boolean
      Dim AttRef As AttributeReference = BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForWrite)
      If AttRef Is Nothing Then Return False
      If AttRef.TextString <> NewValue Then AttRef.TextString = NewValue
      Return True
    End Function

    ''' <summary>
    ''' The name of the block definition. No caller shows a use of the flag; it changes nothing.
    ''' </summary>
    Public Shared Function getBlockName(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal Flag As Boolean) As String
      Dim BlTblRec As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
      Return BlTblRec.Name
    End Function

    ''' <summary>
    ''' Block references whose names and layers match the comma-separated wildcards, in model space
    ''' only when asked. With SelectManual the user picks with the prompt, else the whole drawing is
    ''' taken. Nothing when nothing is selected or the pick is cancelled.
    ''' </summary>
    Public Shared Function getSelectionSet_ByBlockNames(ByRef AcadEditor As Editor, ByVal BlockNames As String, ByVal LayerNames As String, ByVal ModelSpaceOnly As Boolean, ByVal SelectManual As Boolean, ByVal Prompt As String) As SelectionSet
      Dim Filter As New List(Of TypedValue) From {New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.BlockName, BlockNames), New TypedValue(DxfCode.LayerName, LayerNames)}
      If ModelSpaceOnly Then Filter.Add(New TypedValue(DxfCode.LayoutName, "Model"))
      Dim Result As PromptSelectionResult
      If SelectManual Then
        Dim Options As New PromptSelectionOptions
        Options.MessageForAdding = Prompt
        Result = AcadEditor.GetSelection(Options, New SelectionFilter(Filter.ToArray))
      Else
        Result = AcadEditor.SelectAll(New SelectionFilter(Filter.ToArray))
      End If
      If Result.Status <> PromptStatus.OK Then Return Nothing
      Return Result.Value
    End Function

    ''' <summary>
    ''' The layer's ID; a missing layer is created with the colour ColorIndex. No caller shows a use
    ''' of the other values; they change nothing.
    ''' </summary>
    Public Shared Function createLayer(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal LayerName As String, ByVal ColorIndex As Short,
                                       ByVal Value1 As Integer, ByVal Value2 As Double, ByVal Value3 As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Value4 As Short) As ObjectId
      Dim LayTbl As LayerTable = TrAct.GetObject(AcadDocDB.LayerTableId, OpenMode.ForRead)
      If LayTbl.Has(LayerName) Then Return LayTbl(LayerName)
      Dim LayTblRec As New LayerTableRecord
      LayTblRec.Name = LayerName
      LayTblRec.Color = Autodesk.AutoCAD.Colors.Color.FromColorIndex(Autodesk.AutoCAD.Colors.ColorMethod.ByAci, ColorIndex)
      LayTbl.UpgradeOpen()
      Dim LayID As ObjectId = LayTbl.Add(LayTblRec)
      TrAct.AddNewlyCreatedDBObject(LayTblRec, True)
      Return LayID
    End Function

    Public Shared Function getTextPositionPoint(ByRef Text As DBText) As Point3d
      Return Text.Position
    End Function

    Public Shared Sub getObjectExtents(ByRef Ent As Entity, ByRef MinPoint As Point3d, ByRef MaxPoint As Point3d)
      Dim Ext As Extents3d = Ent.GeometricExtents
      MinPoint = Ext.MinPoint
      MaxPoint = Ext.MaxPoint
    End Sub

    ''' <summary>
    ''' Inserts the block definition named by the file's base name, with its attributes, into Space.
    ''' When the drawing has no such definition, a message of MsgType is added and ObjectId.Null
    ''' returned. No caller shows a use of the flag; it changes nothing.
    ''' </summary>
    Public Shared Function BlockRefInsert(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByRef Space As BlockTableRecord, ByVal FileName As String, ByVal Position As Point3d,
                                          ByVal LayerID As ObjectId, ByVal Scale As Scale3d, ByVal Rotation As Double, ByVal Flag As Boolean, ByVal MsgType As TORTERIOMessaging.MsgTypes) As ObjectId
      Dim BlName As String = IO.Path.GetFileNameWithoutExtension(FileName)
      Dim BlTbl As BlockTable = TrAct.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)
      If Not BlTbl.Has(BlName) Then
        TORTERIOMessaging.MessageAdd("Block definition '" & BlName & "' not found in the drawing", "TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefInsert", Nothing, MsgType, False, Nothing)
        Return ObjectId.Null
      End If
      Dim BlDef As BlockTableRecord = TrAct.GetObject(BlTbl(BlName), OpenMode.ForRead)
      Dim BlRef As New BlockReference(Position, BlDef.ObjectId)
      BlRef.LayerId = LayerID
      BlRef.ScaleFactors = Scale
      BlRef.Rotation = Rotation
      Space.UpgradeOpen()
      Dim BlRefID As ObjectId = Space.AppendEntity(BlRef)
      TrAct.AddNewlyCreatedDBObject(BlRef, True)
      For Each EntID As ObjectId In BlDef
        Dim AttDef As AttributeDefinition = TryCast(TrAct.GetObject(EntID, OpenMode.ForRead), AttributeDefinition)
        If AttDef IsNot Nothing AndAlso Not AttDef.Constant Then
          Dim AttRef As New AttributeReference
          AttRef.SetAttributeFromBlock(AttDef, BlRef.BlockTransform)
          BlRef.AttributeCollection.AppendAttribute(AttRef)
          TrAct.AddNewlyCreatedDBObject(AttRef, True)
        End If
      Next
      Return BlRefID
    End Function

  End Class

  ''' <summary>
  ''' The connection to the running AutoCAD and its current drawing.
  ''' </summary>
  Public Class TORTERIOAcConn

    Public Shared Function AcConnect() As Boolean
      Try
        Return AcadDocCOLL IsNot Nothing
      Catch ex As Exception
        TORTERIOMessaging.MessageAdd("No connection to AutoCAD", "TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcConnect", ex, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
        Return False
      End Try
    End Function

    Public Shared ReadOnly Property AcadDocCOLL() As DocumentCollection
      Get
        Return Application.DocumentManager
      End Get
    End Property

    Public Shared ReadOnly Property AcadDocument_Current() As Document
      Get
        Return AcadDocCOLL.MdiActiveDocument
      End Get
    End Property

    Public Shared ReadOnly Property AcadDocEditor_Current() As Editor
      Get
        Return AcadDocument_Current.Editor
      End Get
    End Property

    ''' <summary>
    ''' Writes the message on a new line of the current command line. No caller shows a use of the
    ''' three flags; they change nothing.
    ''' </summary>
    Public Shared Sub AcSendMessage(ByVal Message As String, ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Flag3 As Boolean)
      AcadDocEditor_Current.WriteMessage(vbLf & Message)
    End Sub

  End Class

  ''' <summary>
  ''' AutoLISP through Visual LISP in the active drawing.
  ''' </summary>
  Public Class TORTERIOAcadLisp

    ''' <summary>
    ''' The result of the expression, ErrorValue when it cannot be read or evaluated.
    ''' </summary>
    Public Shared Function LispEval(ByVal Expression As String, ByVal ErrorValue As Object) As Object
      Try
        Dim VL As Object = AcadVersionSpecific.getAcadDocCOM(TORTERIOAcConn.AcadDocument_Current, False).Application.GetInterfaceObject("VL.Application.16")
        Return VL.ActiveDocument.Functions.Item("eval").funcall(VL.ActiveDocument.Functions.Item("read").funcall(Expression))
      Catch ex As Exception
        Return ErrorValue
      End Try
    End Function

  End Class

  Public Class AcadVersionSpecific

    ''' <summary>
    ''' The drawing's COM object. No caller shows a use of the flag; it changes nothing.
    ''' </summary>
    Public Shared Function getAcadDocCOM(ByRef AcadDoc As Document, ByVal Flag As Boolean) As Autodesk.AutoCAD.Interop.AcadDocument
      Return AcadDoc.AcadDocument
    End Function

  End Class

End Namespace
