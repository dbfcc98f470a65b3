' Stand-in for AutoCAD (a CAD host, not rebuilt): Visual LISP as its COM object offers it. Its LISP is
' plain: integers, reals, strings and + - * / on numbers, nested; anything else raises an error.
Namespace VL

  Public Class VLApplication
    Public ReadOnly Property ActiveDocument As New VLDocument
  End Class

  Public Class VLDocument
    Public ReadOnly Property Functions As New VLFunctions
  End Class

  Public Class VLFunctions
    Public Function Item(ByVal Name As String) As VLFunction
      Return New VLFunction(Name.ToUpper)
    End Function
  End Class

  Friend Class LispSymbol
    Public ReadOnly Name As String
    Friend Sub New(ByVal Name As String)
      Me.Name = Name
    End Sub
  End Class

  Public Class VLFunction
    Private ReadOnly pName As String
    Friend Sub New(ByVal Name As String)
      pName = Name
    End Sub

    Public Function funcall(ByVal Argument As Object) As Object
      Select Case pName
        Case "READ"
          Dim Pos As Integer = 0
          Return Read(CStr(Argument), Pos)
        Case "EVAL"
          Return Eval(Argument)
        ' Only READ and EVAL answer here and other names throw, whereas Visual LISP calls any
        ' function defined under the name.
        Case Else
          Throw New InvalidOperationException("no function definition: " & pName)
      End Select
    End Function

    ''' <summary>
    ''' The first expression of Text: a list, a string, an integer, a real or a symbol.
    ''' </summary>
    Private Shared Function Read(ByVal Text As String, ByRef Pos As Integer) As Object
      While Pos < Text.Length AndAlso Char.IsWhiteSpace(Text(Pos))
        Pos += 1
      End While
      If Pos >= Text.Length Then Throw New InvalidOperationException("malformed list on input")
      Select Case Text(Pos)
        Case "("c
          Pos += 1
          Dim Items As New List(Of Object)
          Do
            While Pos < Text.Length AndAlso Char.IsWhiteSpace(Text(Pos))
              Pos += 1
            End While
            If Pos >= Text.Length Then Throw New InvalidOperationException("malformed list on input")
            If Text(Pos) = ")"c Then Pos += 1 : Return Items
            Items.Add(Read(Text, Pos))
          Loop
        Case ")"c
          Throw New InvalidOperationException("extra right paren on input")
        Case """"c
          ' The string ends at the next quote and backslash escapes stay as typed, unlike in
          ' AutoLISP's reader.
          Dim Ende As Integer = Text.IndexOf(""""c, Pos + 1)
          If Ende < 0 Then Throw New InvalidOperationException("malformed string on input")
          Dim Str As String = Text.Substring(Pos + 1, Ende - Pos - 1)
          Pos = Ende + 1
          Return Str
      End Select
      Dim Start As Integer = Pos
      While Pos < Text.Length AndAlso Not Char.IsWhiteSpace(Text(Pos)) AndAlso "()""".IndexOf(Text(Pos)) < 0
        Pos += 1
      End While
      Dim Token As String = Text.Substring(Start, Pos - Start)
      Dim IntValue As Integer, RealValue As Double
      If Integer.TryParse(Token, Globalization.NumberStyles.AllowLeadingSign, Globalization.CultureInfo.InvariantCulture, IntValue) Then Return IntValue
      If Double.TryParse(Token, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, RealValue) Then Return RealValue
      Return New LispSymbol(Token.ToUpper)
    End Function

    Private Shared Function Eval(ByVal Expr As Object) As Object
      If TypeOf Expr Is Integer OrElse TypeOf Expr Is Double OrElse TypeOf Expr Is String Then Return Expr
      ' An unbound symbol throws here, while AutoLISP evaluates it to nil.
      If TypeOf Expr Is LispSymbol Then Throw New InvalidOperationException("unbound symbol: " & CType(Expr, LispSymbol).Name)
      Dim Items As List(Of Object) = CType(Expr, List(Of Object))
      If Items.Count = 0 OrElse Not TypeOf Items(0) Is LispSymbol Then Throw New InvalidOperationException("bad function")
      Dim Op As String = CType(Items(0), LispSymbol).Name
      If "+-*/".IndexOf(Op) < 0 OrElse Op.Length <> 1 Then Throw New InvalidOperationException("no function definition: " & Op)
      Dim Args As List(Of Object) = Items.Skip(1).Select(Function(a) Eval(a)).ToList
      For Each Arg As Object In Args
        If Not (TypeOf Arg Is Integer OrElse TypeOf Arg Is Double) Then Throw New InvalidOperationException("bad argument type: numberp: " & Arg.ToString)
      Next
      If Args.Count = 0 Then Return If(Op = "*", 1, 0)
      ' Integers stay integers (division truncates) until a real takes part.
      Dim IsInteger As Boolean = Args.TrueForAll(Function(a) TypeOf a Is Integer)
      Dim Acc As Double = CDbl(Args(0))
      If Args.Count = 1 AndAlso Op = "-" Then Acc = -Acc
      For i As Integer = 1 To Args.Count - 1
        Dim Value As Double = CDbl(Args(i))
        Select Case Op
          Case "+" : Acc += Value
          Case "-" : Acc -= Value
          Case "*" : Acc *= Value
          Case "/"
            If Value = 0 Then Throw New InvalidOperationException("divide by zero")
            Acc /= Value
            If IsInteger Then Acc = Math.Truncate(Acc)
        End Select
      Next
      ' An integer result outside 32 bits makes CInt throw here, while AutoLISP integers wrap
      ' around.
      If IsInteger Then Return CInt(Acc)
      Return Acc
    End Function
  End Class

End Namespace
