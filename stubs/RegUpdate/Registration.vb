' Stand-in for the maker's licence check, which cannot be had here: it always refuses.
Namespace Registration
  Public Class Registration
    Public Shared Function TORTERIO_isregistered(ByVal ProductName As String, ByVal ProductID As String, ByVal MajorVersion As String, ByVal FileDate As String,
                                                 ByVal Flag1 As Boolean, ByVal Flag2 As Boolean, ByVal Text As String, ByVal Flag3 As Boolean) As Boolean
      Return False
    End Function
  End Class
End Namespace
