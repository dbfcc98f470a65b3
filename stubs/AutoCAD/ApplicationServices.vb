' Stand-in for AutoCAD (a CAD host, not rebuilt): the application, its drawings and their COM side.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Namespace Autodesk.AutoCAD.ApplicationServices

  Public NotInheritable Class Application
    Friend Shared pDocumentManager As DocumentCollection
    Private Shared ReadOnly pAcadApplication As New Interop.AcadApplication

    Public Shared ReadOnly Property DocumentManager As DocumentCollection
      Get
        Return pDocumentManager
      End Get
    End Property
    ' The COM object of the application.
    Public Shared ReadOnly Property AcadApplication As Object
      Get
        Return pAcadApplication
      End Get
    End Property
  End Class

  Public Class DocumentCollectionEventArgs
    Inherits EventArgs
    Public ReadOnly Document As Document
    Friend Sub New(ByVal Doc As Document)
      Document = Doc
    End Sub
  End Class

  Public Class CommandEventArgs
    Inherits EventArgs
    Public ReadOnly GlobalCommandName As String
    Friend Sub New(ByVal GlobalCommandName As String)
      Me.GlobalCommandName = GlobalCommandName
    End Sub
  End Class

  Public Class DocumentCollection
    Friend ReadOnly pDocuments As New List(Of Document)
    Private pActive As Document
    Private pCounter As Integer

    Public Event DocumentActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)
    Public Event DocumentToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

    Public ReadOnly Property MdiActiveDocument As Document
      Get
        Return pActive
      End Get
    End Property

    ''' <summary>
    ''' A new empty drawing, activated.
    ''' </summary>
    Friend Sub Add()
      pCounter += 1
      Dim Doc As New Document("Drawing" & pCounter & ".dwg")
      pDocuments.Add(Doc)
      Activate(Doc)
    End Sub
    Friend Sub Activate(ByVal Doc As Document)
      pActive = Doc
      RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(Doc))
    End Sub
    ''' <summary>
    ''' Closes the drawing; when it was the active one, the one opened before it is activated.
    ''' </summary>
    Friend Sub Close(ByVal Doc As Document)
      RaiseEvent DocumentToBeDestroyed(Me, New DocumentCollectionEventArgs(Doc))
      pDocuments.Remove(Doc)
      Doc.Database.pDisposed = True
      If pActive Is Doc Then
        pActive = Nothing
        If pDocuments.Count > 0 Then Activate(pDocuments(pDocuments.Count - 1))
      End If
    End Sub
  End Class

  Public Class DocumentLock
    Implements IDisposable
    ''' <summary>
    ''' Does nothing here, so LockDocument locks nothing; in AutoCAD, disposing the lock releases
    ''' the document lock.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
  End Class

  Public Class Document
    Public ReadOnly Property Name As String
    Public ReadOnly Property Database As Database
    Public ReadOnly Property Editor As Editor
    Private ReadOnly pAcadDocument As Interop.AcadDocument

    Public Event CommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs)

    Friend Sub New(ByVal Name As String)
      Me.Name = Name
      Database = New Database(Name)
      Editor = New Editor(Me)
      pAcadDocument = New Interop.AcadDocument(Application.AcadApplication)
    End Sub

    Public ReadOnly Property TransactionManager As TransactionManager
      Get
        Return Database.TransactionManager
      End Get
    End Property
    ' The COM object of the drawing.
    Public ReadOnly Property AcadDocument As Object
      Get
        Return pAcadDocument
      End Get
    End Property
    Public Function LockDocument() As DocumentLock
      Return New DocumentLock
    End Function
    Friend Sub OnCommandEnded(ByVal GlobalCommandName As String)
      RaiseEvent CommandEnded(Me, New CommandEventArgs(GlobalCommandName))
    End Sub
  End Class

End Namespace

Namespace Autodesk.AutoCAD.Interop

  Public Class AcadApplication
    Public ReadOnly Property Version As String
      Get
        ' Fixed here, and it does not start with "15"; AutoCAD reports the version of the running
        ' program.
        Return "24.1s (stand-in)"
      End Get
    End Property
    ''' <summary>
    ''' Only Visual LISP ("VL.Application.16", or ".1") is at hand.
    ''' </summary>
    Public Function GetInterfaceObject(ByVal ProgID As String) As Object
      ' Only the Visual LISP ProgIDs succeed here; AutoCAD loads any registered ActiveX server by
      ' its ProgID.
      If ProgID.ToUpper = "VL.APPLICATION.16" OrElse ProgID.ToUpper = "VL.APPLICATION.1" Then Return New VL.VLApplication
      Throw New ArgumentException("Problem in loading application: " & ProgID)
    End Function
  End Class

  Public Class AcadDocument
    Public ReadOnly Property Application As AcadApplication
    Friend Sub New(ByVal App As AcadApplication)
      Application = App
    End Sub
  End Class

End Namespace
