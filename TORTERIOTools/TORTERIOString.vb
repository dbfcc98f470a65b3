Public Class TORTERIOString

       ''' <summary>
       ''' Field Index (0-based) of Text split at Separator, "" when there is no such field.
       ''' </summary>
       Public Shared Function TORTERIO_StringPart(ByVal Text As String, ByVal Index As Integer, ByVal Separator As String) As String
              Dim parts As String() = Split(Text, Separator)
              If Index >= 0 AndAlso Index < parts.Length Then Return parts(Index)
              Return ""
       End Function

       ''' <summary>
       ''' How often Character occurs in Text.
       ''' </summary>
       Public Shared Function TORTERIO_CharCount(ByVal Text As String, ByVal Character As Char) As Integer
              If Text Is Nothing Then Return 0
              Return Text.Count(Function(c) c = Character)
       End Function

End Class
