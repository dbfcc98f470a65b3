' Stand-in for AutoCAD (a CAD host, not rebuilt): the program that starts the add-in.
' mono acad.exe <add-in.dll> opens the empty drawing Drawing1.dwg, loads the add-in as AutoCAD does
' and reads command lines from standard input after "Command: ".
Imports System.IO
Imports System.Reflection
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices

  Public NotInheritable Class Host
    Private Shared ReadOnly pApps As New List(Of IExtensionApplication)
    Private Shared ReadOnly pCommands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function Main(ByVal Args As String()) As Integer
      If Args.Length <> 1 Then
        Console.Error.WriteLine("usage: mono acad.exe <add-in.dll>")
        Return 2
      End If
      ' AutoCAD's program is no .NET assembly: the add-in runs where it sees no entry assembly.
      Dim Domain As AppDomain = AppDomain.CreateDomain("AutoCAD")
      Domain.SetData("AddInPath", Args(0))
      Domain.DoCallBack(AddressOf Run)
      Return 0
    End Function

    Private Shared Sub Run()
      Start(CStr(AppDomain.CurrentDomain.GetData("AddInPath")))
      Do
        Console.Write(vbLf & "Command: ")
        Dim Line As String = ReadInput()
        If Line Is Nothing OrElse Not Execute(Line) Then Exit Do
      Loop
      Quit()
      Console.WriteLine()
    End Sub

    ''' <summary>
    ''' Opens Drawing1.dwg, loads the add-in, calls Initialize of each IExtensionApplication in it and
    ''' registers its commands. A throw fails the load: nothing of the add-in is registered then.
    ''' </summary>
    Public Shared Function Start(ByVal AddInPath As String) As Boolean
      pApps.Clear()
      pCommands.Clear()
      Application.pDocumentManager = New DocumentCollection
      Application.pDocumentManager.Add()
      Try
        Dim Asm As Assembly = Assembly.LoadFrom(AddInPath)
        For Each T As Type In Asm.GetTypes
          If GetType(IExtensionApplication).IsAssignableFrom(T) AndAlso Not T.IsAbstract Then
            Dim App As IExtensionApplication = Activator.CreateInstance(T)
            App.Initialize()
            pApps.Add(App)
          End If
        Next
        For Each T As Type In Asm.GetTypes
          For Each M As MethodInfo In T.GetMethods
            Dim Cmd As CommandMethodAttribute = M.GetCustomAttribute(Of CommandMethodAttribute)()
            If Cmd IsNot Nothing Then pCommands(Cmd.GlobalName) = M
          Next
        Next
        Return True
      Catch ex As System.Exception
        Console.Write(vbLf & "Cannot load assembly. Error details: " & ex.Message)
        Return False
      End Try
    End Function

    ''' <summary>
    ''' Calls Terminate of the add-in and closes the drawings.
    ''' </summary>
    Public Shared Sub Quit()
      For Each App As IExtensionApplication In pApps
        App.Terminate()
      Next
      pApps.Clear()
      For Each Doc As Document In Application.DocumentManager.pDocuments
        Doc.Database.pDisposed = True
      Next
    End Sub

    ''' <summary>
    ''' The next input line, Nothing at its end. While a window of the add-in is open, it is kept
    ''' painted meanwhile.
    ''' </summary>
    Friend Shared Function ReadInput() As String
      Dim Input As TextReader = Console.In
      If Not AppDomain.CurrentDomain.GetAssemblies.Any(Function(a) a.GetName.Name = "System.Windows.Forms") Then Return Echo(Input.ReadLine)
      Dim Reading As Task(Of String) = Task.Run(Function() Input.ReadLine)
      While Not Reading.Wait(20)
        PaintWindows()
      End While
      Return Echo(Reading.Result)
    End Function

    Private Shared Sub PaintWindows()
      If System.Windows.Forms.Application.OpenForms.Count > 0 Then System.Windows.Forms.Application.DoEvents()
    End Sub

    ' Typed lines are shown when they come from a file or a pipe.
    Private Shared Function Echo(ByVal Line As String) As String
      If Line IsNot Nothing AndAlso Console.IsInputRedirected Then Console.Write(Line)
      Return Line
    End Function

    ''' <summary>
    ''' Runs one command line and ends it with CommandEnded; False for QUIT.
    ''' </summary>
    Public Shared Function Execute(ByVal Line As String) As Boolean
      Dim Words As String() = Line.Split(New Char() {" "c, vbTab(0)}, StringSplitOptions.RemoveEmptyEntries)
      If Words.Length = 0 Then Return True
      Dim Name As String = Words(0).ToUpper
      ' QUIT ends at once here, without the prompt to save changed drawings that AutoCAD shows.
      If Name = "QUIT" Then Return False
      Dim Doc As Document = Application.DocumentManager.MdiActiveDocument
      Try
        If pCommands.ContainsKey(Name) Then
          Dim M As MethodInfo = pCommands(Name)
          ' Each call of an instance command gets a new object of its class here, so fields are
          ' not kept between calls; AutoCAD creates one object per document and reuses it.
          M.Invoke(If(M.IsStatic, Nothing, Activator.CreateInstance(M.DeclaringType)), Nothing)
        ElseIf Doc Is Nothing AndAlso Name <> "NEW" Then
          Console.Write(vbLf & "No drawing is open.")
          Return True
        Else
          If Not HostCommand(Doc, Name, Words) Then
            Console.Write(vbLf & "Unknown command """ & Words(0) & """.")
            Return True
          End If
        End If
      Catch ex As TargetInvocationException
        Console.Write(vbLf & "Error: " & ex.InnerException.Message)
      Catch ex As System.Exception
        Console.Write(vbLf & "Error: " & ex.Message)
      End Try
      ' CommandEnded follows a command that threw as well; AutoCAD raises CommandFailed or
      ' CommandCancelled for such a command instead.
      If Doc IsNot Nothing AndAlso Application.DocumentManager.pDocuments.Contains(Doc) Then Doc.OnCommandEnded(Name)
      Return True
    End Function

    Private Shared Function HostCommand(ByVal Doc As Document, ByVal Name As String, ByVal Words As String()) As Boolean
      Dim Db As Database = If(Doc Is Nothing, Nothing, Doc.Database)
      Select Case Name
        Case "BLOCK"
          Dim Btr As New BlockTableRecord With {.Name = Words(1)}
          CType(Db.BlockTableId.pObj, BlockTable).Add(Btr)
          For i As Integer = 2 To Words.Length - 1
            Btr.AppendEntity(New AttributeDefinition With {.Tag = Words(i), .Position = New Point3d(0, 2 - i, 0)})
          Next
        Case "INSERT"
          Dim Btr As BlockTableRecord = CType(Db.BlockTableId.pObj, BlockTable)(Words(1)).pObj
          Dim XY As String() = Words(2).Split(","c)
          Dim Br As New BlockReference(New Point3d(Double.Parse(XY(0), Globalization.CultureInfo.InvariantCulture), Double.Parse(XY(1), Globalization.CultureInfo.InvariantCulture), 0), Btr.ObjectId)
          CType(SymbolUtilityServices.GetBlockModelSpaceId(Db).pObj, BlockTableRecord).AppendEntity(Br)
          Dim k As Integer = 3
          For Each Id As ObjectId In Btr
            If TypeOf Id.pObj Is AttributeDefinition Then
              Dim Ar As New AttributeReference
              Ar.SetAttributeFromBlock(Id.pObj, Br.BlockTransform)
              If k < Words.Length Then Ar.TextString = Words(k)
              k += 1
              Br.AttributeCollection.AppendAttribute(Ar)
            End If
          Next
          Console.Write(vbLf & Br.Handle.ToString)
        Case "ATTEDIT"
          Dim Br As BlockReference = TryCast(FindEntity(Doc, Words(1)), BlockReference)
          If Br Is Nothing Then Throw New ArgumentException(Words(1) & " is no block reference")
          Dim Ar As AttributeReference = Br.AttributeCollection.Select(Function(id) CType(id.pObj, AttributeReference)).FirstOrDefault(Function(a) String.Equals(a.Tag, Words(2), StringComparison.OrdinalIgnoreCase))
          If Ar Is Nothing Then Throw New ArgumentException("No attribute " & Words(2) & " in " & Words(1))
          Ar.TextString = If(Words.Length > 3, Words(3), "")
        Case "ERASE"
          FindEntity(Doc, Words(1)).Erase()
        Case "LIST"
          For Each Ent As Entity In Doc.Editor.ModelSpaceEntities
            Console.Write(vbLf & Ent.Handle.ToString & "  " & Ent.DxfName & "  layer " & Ent.Layer)
            If TypeOf Ent Is BlockReference Then
              Dim Br As BlockReference = Ent
              Console.Write("  block " & Br.Name & "  at " & Br.Position.ToString)
              For Each Id As ObjectId In Br.AttributeCollection
                Console.Write(vbLf & "  " & CType(Id.pObj, AttributeReference).Tag & "=" & CType(Id.pObj, AttributeReference).TextString)
              Next
            ElseIf TypeOf Ent Is Line Then
              Console.Write("  from " & CType(Ent, Line).StartPoint.ToString & " to " & CType(Ent, Line).EndPoint.ToString)
            End If
          Next
        Case "NEW"
          Application.DocumentManager.Add()
        Case "CLOSE"
          Application.DocumentManager.Close(Doc)
        ' AUDIT and QSAVE only print a message here, while AutoCAD checks the drawing's database
        ' and writes the drawing to its file.
        Case "AUDIT"
          Console.Write(vbLf & "Auditing " & Doc.Name & ": this stand-in checks nothing, 0 errors found.")
        Case "QSAVE"
          Console.Write(vbLf & "This stand-in saves nothing: " & Doc.Name & " not saved.")
        Case Else
          Return False
      End Select
      Return True
    End Function

    Private Shared Function FindEntity(ByVal Doc As Document, ByVal HandleText As String) As Entity
      Dim Ent As Entity = Doc.Editor.ModelSpaceEntities.Find(Function(e) String.Equals(e.Handle.ToString, HandleText, StringComparison.OrdinalIgnoreCase))
      If Ent Is Nothing Then Throw New ArgumentException("No entity with handle " & HandleText)
      Return Ent
    End Function

  End Class

End Namespace
