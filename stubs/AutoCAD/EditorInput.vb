' Stand-in for AutoCAD (a CAD host, not rebuilt): the command line. Prompts print their message and
' read the next input line; selections are typed as handles or taken from the whole drawing.
Imports System.Text.RegularExpressions
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices

Namespace Autodesk.AutoCAD.EditorInput

  Public Enum PromptStatus
    [Error] = -5001
    Cancel = -5002
    OK = 5100
  End Enum

  Public Class PromptStringOptions
    Public Property Message As String
    Public Property AllowSpaces As Boolean
    Public Property DefaultValue As String = ""
    Public Property UseDefaultValue As Boolean
    Public Sub New(ByVal Message As String)
      Me.Message = Message
    End Sub
  End Class

  Public Class PromptResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property StringResult As String
    Friend Sub New(ByVal Status As PromptStatus, ByVal StringResult As String)
      Me.Status = Status
      Me.StringResult = StringResult
    End Sub
  End Class

  Public Class PromptSelectionOptions
    Public Property MessageForAdding As String = "Select objects: "
  End Class

  Public Class SelectionSet
    Private ReadOnly pIds As ObjectId()
    Friend Sub New(ByVal Ids As ObjectId())
      pIds = Ids
    End Sub
    Public Function GetObjectIds() As ObjectId()
      Return pIds
    End Function
  End Class

  Public Class PromptSelectionResult
    Public ReadOnly Property Status As PromptStatus
    Public ReadOnly Property Value As SelectionSet
    Friend Sub New(ByVal Ids As List(Of ObjectId), ByVal NoneStatus As PromptStatus)
      If Ids.Count = 0 Then Status = NoneStatus Else Status = PromptStatus.OK : Value = New SelectionSet(Ids.ToArray)
    End Sub
  End Class

  ''' <summary>
  ''' DXF 0 (type), 2 (block name), 8 (layer) and 410 (layout), each a comma-separated list of
  ''' wildcards; an entity must match every entry.
  ''' </summary>
  Public Class SelectionFilter
    Private ReadOnly pValues As TypedValue()
    Public Sub New(ByVal Values As TypedValue())
      pValues = Values
    End Sub

    Friend Function Matches(ByVal Ent As Entity) As Boolean
      For Each Tv As TypedValue In pValues
        Dim Text As String
        Select Case Tv.TypeCode
          Case DxfCode.Start : Text = Ent.DxfName
          Case DxfCode.BlockName
            If Not TypeOf Ent Is BlockReference Then Return False
            Text = CType(Ent, BlockReference).Name
          Case DxfCode.LayerName : Text = Ent.Layer
          Case DxfCode.LayoutName : Text = "Model"
          Case Else : Throw New ArgumentException("eInvalidInput: DXF " & Tv.TypeCode)
        End Select
        If Not WcMatch(Text, CStr(Tv.Value)) Then Return False
      Next
      Return True
    End Function

    ''' <summary>
    ''' AutoCAD's wildcards, ignoring case: * any run, ? any character, # a digit, @ a letter, . any
    ''' other character, [..] one of (with [~..] none of), ` escapes, and ~ in front negates a pattern.
    ''' </summary>
    Friend Shared Function WcMatch(ByVal Text As String, ByVal Patterns As String) As Boolean
      For Each Pattern As String In Patterns.Split(","c)
        Dim Negate As Boolean = Pattern.StartsWith("~")
        If Negate Then Pattern = Pattern.Substring(1)
        Dim Rx As New Text.StringBuilder("^")
        Dim i As Integer = 0
        While i < Pattern.Length
          Dim c As Char = Pattern(i)
          Select Case c
            Case "*"c : Rx.Append(".*")
            Case "?"c : Rx.Append(".")
            Case "#"c : Rx.Append("[0-9]")
            Case "@"c : Rx.Append("[A-Za-z]")
            Case "."c : Rx.Append("[^A-Za-z0-9]")
            Case "`"c
              i += 1
              If i < Pattern.Length Then Rx.Append(Regex.Escape(Pattern(i)))
            Case "["c
              Dim j As Integer = Pattern.IndexOf("]"c, i + 1)
              If j < 0 Then
                Rx.Append("\[")
              Else
                Dim Chars As String = Pattern.Substring(i + 1, j - i - 1).Replace("\", "\\")
                If Chars.StartsWith("~") Then Chars = "^" & Chars.Substring(1)
                Rx.Append("[" & Chars & "]")
                i = j
              End If
            Case Else : Rx.Append(Regex.Escape(c))
          End Select
          i += 1
        End While
        If Regex.IsMatch(Text, Rx.ToString & "$", RegexOptions.IgnoreCase) <> Negate Then Return True
      Next
      Return False
    End Function
  End Class

  Public Class Editor
    Private ReadOnly pDocument As Document
    Friend Sub New(ByVal Doc As Document)
      pDocument = Doc
    End Sub

    Public Sub WriteMessage(ByVal Message As String)
      Console.Write(Message)
    End Sub

    ''' <summary>
    ''' Enter gives the default when UseDefaultValue is set; without AllowSpaces a space ends the
    ''' answer; end of input cancels.
    ''' </summary>
    Public Function GetString(ByVal Options As PromptStringOptions) As PromptResult
      Console.Write(vbLf & Options.Message & If(Options.UseDefaultValue, "<" & Options.DefaultValue & "> ", ""))
      Dim Answer As String = Host.ReadInput()
      If Answer Is Nothing Then Return New PromptResult(PromptStatus.Cancel, "")
      If Not Options.AllowSpaces Then Answer = Answer.Trim.Split(" "c)(0)
      If Answer.Length = 0 AndAlso Options.UseDefaultValue Then Answer = Options.DefaultValue
      Return New PromptResult(PromptStatus.OK, Answer)
    End Function

    ''' <summary>
    ''' Reads a line of handles; those of model-space entities that pass the filter are selected.
    ''' None selected: Error; end of input: Cancel.
    ''' </summary>
    Public Function GetSelection(ByVal Options As PromptSelectionOptions, ByVal Filter As SelectionFilter) As PromptSelectionResult
      Console.Write(vbLf & Options.MessageForAdding)
      Dim Answer As String = Host.ReadInput()
      If Answer Is Nothing Then Return New PromptSelectionResult(New List(Of ObjectId), PromptStatus.Cancel)
      Dim Picked As New List(Of ObjectId)
      For Each Ent As Entity In ModelSpaceEntities()
        If Answer.Split(" "c, ","c).Contains(Ent.Handle.ToString, StringComparer.OrdinalIgnoreCase) AndAlso Filter.Matches(Ent) Then Picked.Add(Ent.ObjectId)
      Next
      Return New PromptSelectionResult(Picked, PromptStatus.Error)
    End Function

    Public Function SelectAll(ByVal Filter As SelectionFilter) As PromptSelectionResult
      Return New PromptSelectionResult(ModelSpaceEntities.Where(Function(e) Filter.Matches(e)).Select(Function(e) e.ObjectId).ToList, PromptStatus.Error)
    End Function

    ''' <summary>
    ''' The entities drawn in the drawing, in the order they were added, erased ones left out.
    ''' </summary>
    Friend Function ModelSpaceEntities() As List(Of Entity)
      Dim Db As Database = pDocument.Database
      Return CType(SymbolUtilityServices.GetBlockModelSpaceId(Db).pObj, BlockTableRecord).Select(Function(id) CType(id.pObj, Entity)).Where(Function(e) Not e.IsErased).ToList
    End Function
  End Class

End Namespace
