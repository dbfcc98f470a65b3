Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The stand-in AutoCAD of stubs/AutoCAD with TORTERIO.dll loaded, in this process: lines are typed
''' as at its command line, and the drawing is read through its API.
''' </summary>
Friend Class AcadSession
  Implements IDisposable
  Private ReadOnly pOut As New IO.StringWriter
  Private ReadOnly pConsoleOut As IO.TextWriter = Console.Out
  Public ReadOnly Loaded As Boolean

  Public Sub New()
    Console.SetOut(pOut)
    Loaded = Host.Start(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TORTERIO.dll"))
  End Sub

  Public ReadOnly Property Output As String
    Get
      Return pOut.ToString
    End Get
  End Property

  Public ReadOnly Property Doc As Document
    Get
      Return Application.DocumentManager.MdiActiveDocument
    End Get
  End Property

  ''' <summary>
  ''' Types the lines, each command followed by the answers to its prompts, and returns what they
  ''' printed.
  ''' </summary>
  Public Function Enter(ByVal ParamArray Lines As String()) As String
    Dim Start As Integer = pOut.GetStringBuilder.Length
    Console.SetIn(New IO.StringReader(String.Join(vbLf, Lines)))
    Dim Line As String = Console.In.ReadLine
    While Line IsNot Nothing
      Host.Execute(Line)
      Line = Console.In.ReadLine
    End While
    Return pOut.ToString.Substring(Start)
  End Function

  ''' <summary>
  ''' INSERT; returns the handle of the new block reference.
  ''' </summary>
  Public Function Insert(ByVal Name As String, ByVal XY As String, ByVal ParamArray Values As String()) As String
    Return Enter(Join({"INSERT", Name, XY}.Concat(Values).ToArray, " ")).Trim
  End Function

  Public Function Block(ByVal Handle As String) As BlockReference
    Dim Id As ObjectId = Doc.Database.GetObjectId(False, New Handle(Convert.ToInt64(Handle, 16)), 0)
    Return Doc.TransactionManager.StartTransaction.GetObject(Id, OpenMode.ForRead)
  End Function

  Public Function Att(ByVal Handle As String, ByVal Tag As String) As AttributeReference
    Dim Tr As Transaction = Doc.TransactionManager.StartTransaction
    Return Block(Handle).AttributeCollection.Select(Function(id) CType(Tr.GetObject(id, OpenMode.ForRead), AttributeReference)).First(Function(a) a.Tag = Tag)
  End Function

  Public Function Ids(ByVal ParamArray HandleTexts As String()) As ObjectIdCollection
    Dim Coll As New ObjectIdCollection
    For Each H As String In HandleTexts
      Coll.Add(Block(H).ObjectId)
    Next
    Return Coll
  End Function

  Public Sub Dispose() Implements IDisposable.Dispose
    Host.Quit()
    Console.SetOut(pConsoleOut)
  End Sub
End Class
