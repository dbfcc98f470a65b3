' Evaluates AutoLISP text in a drawing and returns the result as a .NET value. The first class
' keeps one Visual LISP object in pVL, which is created on the first call and reused until
' VLObjExit clears it, so the next call connects again. The second class calls
' TORTERIOAcadLisp.LispEval instead and unwraps what comes back, so callers get a single value
' rather than a buffer or one-item array.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.ApplicationServices.Application
Imports Autodesk.AutoCAD.ApplicationServices

Public Class TORTERIOBlockCalcLISP
    Private Shared pVL As Object ''VLObject
    Public Shared Function EvalThroughLisp(ByRef AcadDoc As Document, ByVal LispString As String, Optional ByVal ReturnErrorMessage As Boolean = False) As Object
        Dim ReturnValue As Object = ""
        Dim AcadDocCOM As Autodesk.AutoCAD.Interop.AcadDocument = Nothing
        Dim tmpLispString As Object
        Try
            ' The interface object is requested only when none is cached; a version text starting
            ' with 15 asks for the older program ID.
            If pVL Is Nothing Then
                AcadDocCOM = TORTERIOAcadConn.AcadVersionSpecific.getAcadDocCOM(AcadDoc, False)
                If AcadApplication.Version Like "15*" Then
                    pVL = AcadDocCOM.Application.GetInterfaceObject("VL.Application.1")
                Else
                    pVL = AcadDocCOM.Application.GetInterfaceObject("VL.Application.16")
                End If
            End If
            ' read parses the text into an expression, which eval then evaluates.
            tmpLispString = pVL.ActiveDocument.Functions.Item("read").funcall(LispString)
            tmpLispString = pVL.ActiveDocument.Functions.Item("eval").funcall(tmpLispString)
            ReturnValue = tmpLispString
        Catch ex As Exception
            ' Errors are not thrown. With ReturnErrorMessage the caller gets this text as the
            ' result and can only recognise a failure by its prefix; without it, "".
            If ReturnErrorMessage Then ReturnValue = "EvalThroughLisp(0) Fehlermeldung: " & Err.Description
        Finally
            tmpLispString = Nothing
        End Try
        Return ReturnValue
    End Function
    Public Shared Sub VLObjExit()
        If pVL IsNot Nothing Then
            pVL = Nothing
        End If
    End Sub
End Class

Public Class TORTERIOBlockCalcLISP2
    Public Shared Function EvalThroughLisp(ByRef AcadDoc As Document, ByVal LispString As String, Optional ByVal ReturnErrorMessage As Boolean = False) As Object
        Dim tmpLispString As Object = TORTERIOAcadConn.TORTERIOAcadLisp.LispEval(LispString, "")
        ' A ResultBuffer is reduced to the value of its first entry and a one-element array to
        ' that element; longer arrays and other values pass through unchanged.
        If tmpLispString.GetType().Equals(GetType(ResultBuffer)) Then
            Dim tmpResultBuffer As ResultBuffer = tmpLispString
            Dim tmpTypedValue As TypedValue = tmpResultBuffer(0)
            tmpLispString = tmpTypedValue.Value
        ElseIf IsArray(tmpLispString) Then
            If CType(tmpLispString, Array).Length = 1 Then
                tmpLispString = tmpLispString(0)
            End If
        End If
        Return tmpLispString
    End Function
End Class
