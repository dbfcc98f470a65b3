''' <summary>
''' Builds OLE DB connection strings from a database file name by plain concatenation; the name is
''' neither quoted nor escaped.
''' </summary>
Public Class ISHDBConnTools_SubClass

       Public Shared Function SQLiteFileToOLEConnectionString(ByVal FileName As String) As String
              Return "Data Source=" & FileName & ";"
       End Function

       Public Shared Function MDBFileToOLEConnectionString(ByVal FileName As String) As String
              Return "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & FileName & ";"
       End Function

End Class
