' Loads localized text from a resource database and applies it to message strings and Windows
' Forms controls. setResDatabase reads an Access .mdb through OleDb, and setResDatabase_SQLite
' reads a .SQLITE file next to the named .mdb. Each reads two tables for one culture and falls
' back to the English column when the culture's query fails. Message texts go into pResDS, keyed
' by the uppercased ID, and each control row becomes a ContTransItem in pResControlsColl.
' getResStr looks up messages and returns its input unchanged until a load has succeeded, while
' translateControls finds each named control under a form and sets a property by reflection or a
' tooltip text. A database and culture pair that loaded successfully is remembered, so repeating
' it does no work; myFinalize drops the messages and that memory.
Imports System.Data.SQLite

Public Class TORTERIOResStrings

       ''' <summary>
       ''' One translation row for a control: the form and control it targets, the property or
       ''' tooltip that gets the text, and the text itself. Names are stored in upper case so
       ''' translateControls can compare them with the uppercased form name and property names
       ''' without caring how they were written in the database.
       ''' </summary>
       Private Class ContTransItem
              Public FormName As String = ""
              Public ControlName As String = ""
              Public PropName As String = ""
              ''' <summary>
              ''' A negative value means the text goes to the property named in PropName. Zero or
              ''' more selects that entry of the ToolTips array passed to translateControls.
              ''' </summary>
              Public ToolTipIndex As Integer = -1
              Public ToolTipPropName As String = ""
              Public ResStr As String = ""

              ''' <summary>
              ''' Reads the row by column position, so it depends on the SELECT order used by both
              ''' loaders: form, control, property, tooltip index, tooltip property, text. Row(3)
              ''' must hold a number; CInt on a null cell throws, and the exception leaves the
              ''' constructor into the caller's Try.
              ''' </summary>
              Public Sub New(ByRef Row As DataRow)
                     Me.FormName = UCase(Row(0).ToString)
                     Me.ControlName = UCase(Row(1).ToString)
                     Me.PropName = UCase(Row(2).ToString)
                     Me.ToolTipIndex = CInt(Row(3))
                     Me.ToolTipPropName = UCase(Row(4).ToString)
                     ' The text keeps its case; a null cell becomes an empty string through
                     ' DBNull.ToString.
                     Me.ResStr = Row(5).ToString
              End Sub

       End Class

       ''' <summary>
       ''' Messages table: one row per ID, with one text column per culture, named Str plus a
       ''' culture suffix.
       ''' </summary>
       Private Const ResTableName As String = "T_ResStrings"
       Private Const FieldName_ID As String = "ResStrID"
       Private Const FieldName_CulturePrefix As String = "Str"
       ''' <summary>
       ''' Fallback column, queried when the query for the requested culture's column fails for any
       ''' reason.
       ''' </summary>
       Private Const FieldName_CultureEnglish As String = "StrEN"


       ''' <summary>
       ''' Controls table: one row per translated control property or tooltip, again with one
       ''' Str-prefixed text column per culture.
       ''' </summary>
       Private Const ResTableName2 As String = "T_ResStringsForms"
       Private Const FieldName_FormName As String = "FormName"
       Private Const FieldName_ControlName As String = "ControlName"
       Private Const FieldName_PropName As String = "PropName"
       Private Const FieldName_ToolTipIndex As String = "ToolTipIndex"
       Private Const FieldName_ToolTipPropName As String = "ToolTipPropName"

       ''' <summary>
       ''' Messages from the last load that found rows. Table 0 holds the uppercased ID in column 0,
       ''' which is its primary key, and the culture text in column 1.
       ''' </summary>
       Private pResDS As DataSet = Nothing
       ''' <summary>
       ''' Upper-case database name and culture of the last load that returned True. Both stay empty
       ''' until then, so the first call always loads.
       ''' </summary>
       Private pResDatabaseNameCurrent As String = ""
       Private pResCultureShortNameCurrent As String = ""
       ''' <summary>
       ''' ContTransItem objects for every form in the controls table, or Nothing when no control
       ''' translations are loaded.
       ''' </summary>
       Private pResControlsColl As Collection = Nothing

       ''' <summary>
       ''' Builds the column suffix from the first two characters of the culture name, upper-cased,
       ''' keeping letters only. For example, "de-AT" gives "DE", so the queried column is StrDE,
       ''' and "d" gives just "D".
       ''' </summary>
       Private Shared Function getCultureColumnSuffix(ByVal CultureShortName As String) As String
              Dim suffix As String = ""
              For Each ch As Char In Left(CultureShortName, 2).ToUpper
                     If Char.IsLetter(ch) Then suffix &= ch
              Next
              Return suffix
       End Function

       ''' <summary>
       ''' Loads both tables for CultureShortName from the SQLite form of the resource database.
       ''' Returns True if either the messages or the controls table produced rows in this call.
       ''' ignoreCriticalMessages turns most reported failures into warnings instead of errors.
       ''' Failures inside the load are reported through TORTERIOMessaging rather than thrown.
       ''' </summary>
       Public Function setResDatabase_SQLite(ByVal DBName As String, ByVal CultureShortName As String, Optional ignoreCriticalMessages As Boolean = False) As Boolean
              Dim ReturnOK As Boolean = False
              Dim SQLiteCon As SQLiteConnection = Nothing

              ' The existence check is made on DBName as given, before the .MDB to .SQLITE rename.
              ' The named file must therefore exist even though the SQLite file is the one opened.
              If Not DBName Is Nothing AndAlso DBName.Length > 0 AndAlso My.Computer.FileSystem.FileExists(DBName) Then
                     ' Skips all work when this database and culture are the ones already loaded.
                     ' The comparison ignores case because the remembered values are stored
                     ' upper-cased.
                     If Not (DBName.ToUpper = pResDatabaseNameCurrent AndAlso CultureShortName.ToUpper = pResCultureShortNameCurrent) Then
                            pResControlsColl = Nothing                 'zurücksetzen auf originale kontrollen, wenn db wirklich verändert wird!

                            Try
                                   Dim sDB As String = DBName
                                   ' For example, "Res.mdb" becomes "Res.SQLITE" in the same
                                   ' folder; a name with any other extension is opened as given.
                                   If sDB.ToUpper.EndsWith(".MDB") Then
                                          sDB = Left(sDB, sDB.Length - 4) & ".SQLITE"
                                   End If
                                   ' If the connection string can't be built or the connection
                                   ' can't be created, the outermost catch below reports it.
                                   SQLiteCon = New SQLiteConnection(ISHDBConnTools_SubClass.SQLiteFileToOLEConnectionString(sDB))

                                   Dim da As SQLiteDataAdapter = Nothing


                                   'DB_ResStrings
                                   Try
                                          ' The connection is opened here and reused by the
                                          ' controls query in the next block.
                                          If Not SQLiteCon.State = ConnectionState.Open Then SQLiteCon.Open()

                                          Dim mydataset1 As New DataSet

                                          Try
                                                 ' upper() on the ID makes the key match regardless
                                                 ' of stored case, because getResStr looks up
                                                 ' Str.ToUpper.
                                                 da = New SQLiteDataAdapter("SELECT upper(" & FieldName_ID & ")," & FieldName_CulturePrefix & getCultureColumnSuffix(CultureShortName) & " FROM " & ResTableName, SQLiteCon)
                                                 da.Fill(mydataset1)
                                          Catch ex1st As Exception
                                                 ' Any failure of the culture query, such as a
                                                 ' missing column for that culture, leads to a
                                                 ' warning and a second try with the English column.
                                                 TORTERIOMessaging.MessageAdd("Error getting language-specific data from Resource-Database (messages) for culture '" & CultureShortName & "'" & vbCrLf & "trying english instead", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex1st, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Try
                                                        da = New SQLiteDataAdapter("SELECT upper(" & FieldName_ID & ")," & FieldName_CultureEnglish & " FROM " & ResTableName, SQLiteCon)
                                                        da.Fill(mydataset1)
                                                 Catch ex2nd As Exception
                                                        If ignoreCriticalMessages Then
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (messages) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex2nd, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                        Else
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (messages) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex2nd, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                        End If
                                                 End Try
                                          End Try

                                          ' pResDS is replaced only by a table with at least one
                                          ' row; otherwise previously loaded messages, if any,
                                          ' stay in use.
                                          If Not mydataset1 Is Nothing AndAlso Not mydataset1.Tables Is Nothing AndAlso mydataset1.Tables.Count > 0 AndAlso mydataset1.Tables(0).Rows.Count > 0 Then
                                                 pResDS = mydataset1
                                                 ' The key lets getResStr use Rows.Find. Setting it
                                                 ' throws if two IDs are equal after upper() or an ID
                                                 ' is null. That exception goes to the catch below,
                                                 ' and ReturnOK is not set by this part.
                                                 pResDS.Tables(0).PrimaryKey = New DataColumn() {pResDS.Tables(0).Columns(0)}
                                                 ReturnOK = True
                                          Else
                                                 TORTERIOMessaging.MessageAdd("Resource-Database seems to be empty (messages)", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                          End If

                                          ' The adapter variable is reused for the controls query,
                                          ' so it is disposed and cleared here.
                                          If Not da Is Nothing Then
                                                 da.Dispose()
                                                 da = Nothing
                                          End If

                                   Catch ex As Exception
                                          If ignoreCriticalMessages Then
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (messages) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                          Else
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (messages) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                          End If
                                   End Try


                                   ' Runs even when the messages part failed, so control
                                   ' translations can load without messages and the other way
                                   ' round.
                                   Try
                                          ' Opens the connection again if the messages part never
                                          ' got to open it.
                                          If Not SQLiteCon.State = ConnectionState.Open Then SQLiteCon.Open()

                                          Dim mydataset2 As New DataSet

                                          Try
                                                 ' The column order here must match ContTransItem's
                                                 ' constructor: form, control, property, tooltip
                                                 ' index, tooltip property, then culture text.
                                                 da = New SQLiteDataAdapter("SELECT upper(" & FieldName_FormName & ")," & "upper(" & FieldName_ControlName & ")," & "upper(" & FieldName_PropName & ")," & FieldName_ToolTipIndex & ",upper(" & FieldName_ToolTipPropName & ")," & FieldName_CulturePrefix & getCultureColumnSuffix(CultureShortName) & " FROM " & ResTableName2, SQLiteCon)
                                                 da.Fill(mydataset2)
                                          Catch ex1st As Exception
                                                 TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture '" & CultureShortName & "'" & vbCrLf & "trying english instead", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex1st, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Try
                                                        da = New SQLiteDataAdapter("SELECT upper(" & FieldName_FormName & ")," & "upper(" & FieldName_ControlName & ")," & "upper(" & FieldName_PropName & ")," & FieldName_ToolTipIndex & ",upper(" & FieldName_ToolTipPropName & ")," & FieldName_CultureEnglish & " FROM " & ResTableName2, SQLiteCon)
                                                        da.Fill(mydataset2)
                                                 Catch ex2nd As Exception
                                                        If ignoreCriticalMessages Then
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex2nd, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                        Else
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", ex2nd, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                        End If
                                                 End Try
                                          End Try


                                          ' Without rows, pResControlsColl stays Nothing from the
                                          ' reset above, and translateControls then does nothing.
                                          If Not mydataset2 Is Nothing AndAlso Not mydataset2.Tables Is Nothing AndAlso mydataset2.Tables.Count > 0 AndAlso mydataset2.Tables(0).Rows.Count > 0 Then
                                                 pResControlsColl = New Collection
                                                 ' Each row becomes one item, whatever its form;
                                                 ' translateControls filters by form later. If a row
                                                 ' throws in the constructor, the loop stops,
                                                 ' pResControlsColl keeps the items added so far, and
                                                 ' this part does not set ReturnOK.
                                                 For Each aRow As DataRow In mydataset2.Tables(0).Rows
                                                        pResControlsColl.Add(New ContTransItem(aRow))
                                                 Next
                                                 ReturnOK = True
                                          Else
                                                 If ignoreCriticalMessages Then
                                                        TORTERIOMessaging.MessageAdd("Resource-Database (controls) seems to be empty", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Else
                                                        TORTERIOMessaging.MessageAdd("Resource-Database (controls) seems to be empty", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                 End If
                                          End If

                                          If Not da Is Nothing Then
                                                 da.Dispose()
                                                 da = Nothing
                                          End If


                                          ' Releases the connection on the normal path. The
                                          ' Finally blocks close it when an exception skipped this
                                          ' step.
                                          If Not SQLiteCon Is Nothing Then
                                                 SQLiteCon.Close()
                                                 SQLiteCon.Dispose()
                                                 SQLiteCon = Nothing
                                          End If

                                   Catch ex As Exception
                                          ' Unlike most messages in this method, this one is
                                          ' always logged as an error, whatever
                                          ' ignoreCriticalMessages says.
                                          TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (controls) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                   Finally
                                          If Not SQLiteCon Is Nothing AndAlso SQLiteCon.State = ConnectionState.Open Then SQLiteCon.Close()
                                   End Try


                            Catch ex As Exception
                                   ' Reached by exceptions outside the two inner Try blocks, such
                                   ' as a failure while creating the SQLite connection.
                                   If ignoreCriticalMessages Then
                                          TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                   Else
                                          TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                   End If
                            Finally
                                   ' Closing has its own Try so that a failure here can't disturb
                                   ' the result already held in ReturnOK.
                                   If Not SQLiteCon Is Nothing Then
                                          Try
                                                 If Not SQLiteCon.State = ConnectionState.Closed Then SQLiteCon.Close()
                                          Catch exSQLiteCon As Exception
                                          End Try
                                          SQLiteCon = Nothing
                                   End If
                            End Try
                            ' A successful load is remembered, so the same database and culture are not
                            ' loaded again.
                            If ReturnOK Then
                                   pResDatabaseNameCurrent = DBName.ToUpper
                                   pResCultureShortNameCurrent = CultureShortName.ToUpper
                            End If
                     End If
              ElseIf Not DBName Is Nothing Then
                     ' Reached when DBName is an empty string or names a file that doesn't exist.
                     ' Loaded data and remembered names stay unchanged.
                     If ignoreCriticalMessages Then
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                     Else
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                     End If
              Else
                     ' Reached when DBName is Nothing.
                     If ignoreCriticalMessages Then
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to 'nothing'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                     Else
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to 'nothing'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabase_SQLite", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                     End If
              End If

              ' Also False when the same database and culture were already loaded, because the
              ' skip leaves ReturnOK at its initial False.
              Return ReturnOK

       End Function

       ''' <summary>
       ''' Performs the same two-table load as setResDatabase_SQLite, but from an Access .mdb
       ''' through OleDb, using ucase() instead of upper(). It shares the remembered database and
       ''' culture fields with the SQLite loader, so a pair loaded by either method is skipped by
       ''' both.
       ''' </summary>
       Function setResDatabase(ByVal DBName As String, ByVal CultureShortName As String, Optional ignoreCriticalMessages As Boolean = False) As Boolean
              Dim ReturnOK As Boolean = False
              Dim OleCon As OleDb.OleDbConnection = Nothing

              ' DBName must name an existing file; empty, missing and Nothing names go to the
              ' messages at the end of the method.
              If Not DBName Is Nothing AndAlso DBName.Length > 0 AndAlso My.Computer.FileSystem.FileExists(DBName) Then
                     If Not (DBName.ToUpper = pResDatabaseNameCurrent AndAlso CultureShortName.ToUpper = pResCultureShortNameCurrent) Then
                            pResControlsColl = Nothing                 'zurücksetzen auf originale kontrollen, wenn db wirklich verändert wird!


                            Try
                                   ' The connection is never opened explicitly here.
                                   ' DataAdapter.Fill opens a closed connection for its query and
                                   ' closes it again afterwards.
                                   OleCon = New OleDb.OleDbConnection(ISHDBConnTools_SubClass.MDBFileToOLEConnectionString(DBName))
                                   Dim da As OleDb.OleDbDataAdapter = Nothing


                                   'DB_ResStrings
                                   Try
                                          Dim mydataset1 As New DataSet
                                          Try
                                                 ' Uppercases the ID in the query so that Rows.Find
                                                 ' with Str.ToUpper in getResStr matches regardless
                                                 ' of stored case.
                                                 da = New OleDb.OleDbDataAdapter("SELECT ucase(" & FieldName_ID & ")," & FieldName_CulturePrefix & getCultureColumnSuffix(CultureShortName) & " FROM " & ResTableName, OleCon)
                                                 da.Fill(mydataset1)
                                          Catch ex1st As Exception
                                                 TORTERIOMessaging.MessageAdd("Error getting language-specific data from Resource-Database (messages) for culture '" & CultureShortName & "'" & vbCrLf & "trying english instead", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex1st, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Try
                                                        ' If the English column can't be read either,
                                                        ' mydataset1 has no table and the check below
                                                        ' reports an empty database.
                                                        da = New OleDb.OleDbDataAdapter("SELECT ucase(" & FieldName_ID & ")," & FieldName_CultureEnglish & " FROM " & ResTableName, OleCon)
                                                        da.Fill(mydataset1)
                                                 Catch ex2nd As Exception
                                                        If ignoreCriticalMessages Then
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (messages) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex2nd, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                        Else
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (messages) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex2nd, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                        End If
                                                 End Try
                                          End Try
                                          If Not mydataset1 Is Nothing AndAlso Not mydataset1.Tables Is Nothing AndAlso mydataset1.Tables.Count > 0 AndAlso mydataset1.Tables(0).Rows.Count > 0 Then
                                                 pResDS = mydataset1
                                                 ' Same rule as in the SQLite loader: IDs equal after
                                                 ' ucase(), or a null ID, make this throw into the
                                                 ' catch below.
                                                 pResDS.Tables(0).PrimaryKey = New DataColumn() {pResDS.Tables(0).Columns(0)}
                                                 ReturnOK = True
                                          Else
                                                 If ignoreCriticalMessages Then
                                                        TORTERIOMessaging.MessageAdd("Resource-Database seems to be empty (messages)", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Else
                                                        TORTERIOMessaging.MessageAdd("Resource-Database seems to be empty (messages)", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                 End If
                                          End If
                                          If Not da Is Nothing Then
                                                 da.Dispose()
                                                 da = Nothing
                                          End If
                                   Catch ex As Exception
                                          If ignoreCriticalMessages Then
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (messages) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                          Else
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (messages) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                          End If
                                   End Try

                                   ' This part is independent of the messages part above and runs
                                   ' even when that part failed.
                                   Try
                                          Dim mydataset2 As New DataSet
                                          Try
                                                 ' Column order must match ContTransItem's
                                                 ' constructor, because items read the row by
                                                 ' position.
                                                 da = New OleDb.OleDbDataAdapter("SELECT ucase(" & FieldName_FormName & ")," & "ucase(" & FieldName_ControlName & ")," & "ucase(" & FieldName_PropName & ")," & FieldName_ToolTipIndex & ",ucase(" & FieldName_ToolTipPropName & ")," & FieldName_CulturePrefix & getCultureColumnSuffix(CultureShortName) & " FROM " & ResTableName2, OleCon)
                                                 da.Fill(mydataset2)
                                          Catch ex1st As Exception
                                                 TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture '" & CultureShortName & "'" & vbCrLf & "trying english instead", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex1st, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Try
                                                        da = New OleDb.OleDbDataAdapter("SELECT ucase(" & FieldName_FormName & ")," & "ucase(" & FieldName_ControlName & ")," & "ucase(" & FieldName_PropName & ")," & FieldName_ToolTipIndex & ",ucase(" & FieldName_ToolTipPropName & ")," & FieldName_CultureEnglish & " FROM " & ResTableName2, OleCon)
                                                        da.Fill(mydataset2)
                                                 Catch ex2nd As Exception
                                                        If ignoreCriticalMessages Then
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex2nd, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                        Else
                                                               TORTERIOMessaging.MessageAdd("Error getting language-specific data (controls) from Resource-Database for culture 'en-US'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", ex2nd, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                        End If
                                                 End Try
                                          End Try
                                          ' Without rows, pResControlsColl stays Nothing from the
                                          ' reset above, so translateControls has nothing to
                                          ' apply.
                                          If Not mydataset2 Is Nothing AndAlso Not mydataset2.Tables Is Nothing AndAlso mydataset2.Tables.Count > 0 AndAlso mydataset2.Tables(0).Rows.Count > 0 Then
                                                 pResControlsColl = New Collection
                                                 For Each aRow As DataRow In mydataset2.Tables(0).Rows
                                                        pResControlsColl.Add(New ContTransItem(aRow))
                                                 Next
                                                 ReturnOK = True
                                          Else
                                                 If ignoreCriticalMessages Then
                                                        TORTERIOMessaging.MessageAdd("Resource-Database (controls) seems to be empty", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                                 Else
                                                        TORTERIOMessaging.MessageAdd("Resource-Database (controls) seems to be empty", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                                 End If
                                          End If
                                          If Not da Is Nothing Then
                                                 da.Dispose()
                                                 da = Nothing
                                          End If
                                          ' On this path Fill has already closed the connection;
                                          ' disposing releases it before the Finally check.
                                          If Not OleCon Is Nothing Then
                                                 OleCon.Close()
                                                 OleCon.Dispose()
                                                 OleCon = Nothing
                                          End If
                                   Catch ex As Exception
                                          If ignoreCriticalMessages Then
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (controls) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                          Else
                                                 TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database (controls) '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                          End If
                                   Finally
                                          If Not OleCon Is Nothing AndAlso OleCon.State = ConnectionState.Open Then OleCon.Close()
                                   End Try
                            Catch ex As Exception
                                   If ignoreCriticalMessages Then
                                          TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                   Else
                                          TORTERIOMessaging.MessageAdd("Error connecting to Resource-Database '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                                   End If
                            End Try
                            ' A successful load is remembered, so the same database and culture are not
                            ' loaded again.
                            If ReturnOK Then
                                   pResDatabaseNameCurrent = DBName.ToUpper
                                   pResCultureShortNameCurrent = CultureShortName.ToUpper
                            End If
                     End If
              ElseIf Not DBName Is Nothing Then
                     If ignoreCriticalMessages Then
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                     Else
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to '" & DBName & "'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                     End If
              Else
                     If ignoreCriticalMessages Then
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to 'nothing'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                     Else
                            TORTERIOMessaging.MessageAdd("ResourceDatenbank could not be set to 'nothing'", "TORTERIO.TORTERIOTools.TORTERIOResStrings.setResDatabaseName", Nothing, TORTERIOMessaging.MsgTypes.Error, False, Nothing)
                     End If
              End If

              ' Also False when the same database and culture were already loaded, because that
              ' case skips every step that sets ReturnOK.
              Return ReturnOK

       End Function

       ''' <summary>
       ''' Disposes the messages and clears the remembered database and culture, so the next load
       ''' call reads the database again. pResControlsColl is left as it is, so translateControls
       ''' keeps applying loaded control translations.
       ''' </summary>
       Public Sub myFinalize()
              If Not pResDS Is Nothing Then
                     pResDS.Dispose()
                     pResDS = Nothing
              End If
              pResDatabaseNameCurrent = ""
              pResCultureShortNameCurrent = ""
       End Sub

       Public ReadOnly Property IsInitialized() As Boolean
              Get
                     ' True only when messages are loaded; control translations are not
                     ' considered.
                     Return Not pResDS Is Nothing AndAlso Not pResDS.Tables Is Nothing AndAlso pResDS.Tables.Count > 0 AndAlso pResDS.Tables(0).Rows.Count > 0
              End Get
       End Property

       ''' <summary>
       ''' Translates a message ID into the loaded culture's text. Returns Str itself when nothing
       ''' is loaded, when the ID is unknown or when the lookup throws. For example, "SaveError" is
       ''' looked up as "SAVEERROR"; a found row returns its column 1 text, and a null text cell
       ''' gives an empty string.
       ''' </summary>
       Public Function getResStr(ByVal Str As String) As String
              getResStr = Str

              If IsInitialized Then
                     Try
                            Dim foundRow As DataRow
                            ' A Str of Nothing makes ToUpper throw; the empty Catch then leaves
                            ' the result at Str.
                            foundRow = pResDS.Tables(0).Rows.Find(Str.ToUpper)
                            If Not foundRow Is Nothing Then
                                   getResStr = foundRow.Item(1).ToString
                            End If
                     Catch ex As Exception

                     End Try
              End If
       End Function

       'führt die Übersetzung durch
       Function translateControls(ByRef Control As System.Windows.Forms.ContainerControl, ByRef ToolTips() As System.Windows.Forms.ToolTip) As Boolean
              translateControls = False

              ' Works only when control translations are loaded; otherwise it returns False and
              ' leaves the form untouched.
              If Not Control Is Nothing AndAlso Not Me.pResControlsColl Is Nothing AndAlso Me.pResControlsColl.Count > 0 Then
                     ' The form is matched by its Name property, upper-cased to compare with the
                     ' stored FormName.
                     Dim formname As String = Control.Name.ToUpper
                     ' Layout stays suspended while properties change, and the Finally resumes it
                     ' even if an item throws.
                     Control.SuspendLayout()
                     Try
                            ' Scans every loaded item on each call and acts only on those whose
                            ' FormName matches this form.
                            For Each aRCit As ContTransItem In Me.pResControlsColl
                                   If aRCit.FormName = formname Then
                                          ' Searches the controls below the form depth first, and
                                          ' the first control with a matching name wins. The form
                                          ' itself is never matched, because this call uses the
                                          ' ContainerControl overload.
                                          Dim ctrl As Control = getControlByName(Control, aRCit.ControlName)
                                          If Not ctrl Is Nothing Then
                                                 ' A negative tooltip index means the text goes to a
                                                 ' property of the control itself.
                                                 If aRCit.ToolTipIndex < 0 Then
                                                        ' Property names are compared upper-cased, so a
                                                        ' PropName of "TEXT" matches Text. If no property
                                                        ' matches, the item is skipped without a message.
                                                        Dim props As System.Reflection.PropertyInfo() = ctrl.GetType.GetProperties
                                                        For Each pit As System.Reflection.PropertyInfo In props
                                                               If pit.Name.ToUpper = aRCit.PropName Then
                                                                      ' The property must accept a String. For any other
                                                                      ' type SetValue throws, which ends the loop and
                                                                      ' makes translateControls return False.
                                                                      pit.SetValue(ctrl, aRCit.ResStr, Nothing)
                                                                      Exit For
                                                               End If
                                                        Next
                                                 Else
                                                        If Not ToolTips Is Nothing Then
                                                               ' The index must fall within the ToolTips array;
                                                               ' items for missing tooltips, or for a ToolTips of
                                                               ' Nothing, are skipped silently.
                                                               If ToolTips.GetUpperBound(0) >= aRCit.ToolTipIndex Then
                                                                      ' Only the TEXT tooltip property is applied; items
                                                                      ' with any other ToolTipPropName are ignored.
                                                                      If aRCit.ToolTipPropName = "TEXT" Then
                                                                             ' The two characters \n in the stored text become a
                                                                             ' line break, so "Save\nCtrl+S" shows as two lines.
                                                                             ToolTips(aRCit.ToolTipIndex).SetToolTip(ctrl, aRCit.ResStr.Replace("\n", vbCrLf))
                                                                      End If
                                                               End If
                                                        End If
                                                 End If
                                          Else
                                                 ' A row naming a control that isn't found under this
                                                 ' form logs a warning with the control name and the
                                                 ' form's type, and the loop goes on.
                                                 TORTERIOMessaging.MessageAdd("unknown property " & aRCit.ControlName & " in object " & Control.GetType.ToString, "TORTERIO.TORTERIOTools.TORTERIOResStrings.translateControls", Nothing, TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
                                          End If
                                   End If
                            Next
                            ' Reached only if every item was processed without an exception.
                            translateControls = True
                     Catch ex As Exception
                     Finally
                            Control.ResumeLayout()
                     End Try
              End If
       End Function

       ''' <summary>
       ''' Searches the children of the form, passing each one to the Control overload below, and
       ''' returns the first hit or Nothing. The form's own name is never compared.
       ''' </summary>
       Private Function getControlByName(ByRef ParentControl As System.Windows.Forms.ContainerControl, ByVal ControlName As String) As System.Windows.Forms.Control
              getControlByName = Nothing

              ' ctrl is typed as Control, so this call binds to the Control overload and not back
              ' to this one.
              For Each ctrl As Control In ParentControl.Controls
                     Dim res As Control = getControlByName(ctrl, ControlName)
                     If Not res Is Nothing Then
                            getControlByName = res
                            Exit For
                     End If
              Next
       End Function

       ''' <summary>
       ''' Depth-first search that starts at ParentControl itself. A control is checked before its
       ''' children, children are visited in Controls order, and the first case-insensitive name
       ''' match is returned.
       ''' </summary>
       Private Function getControlByName(ByRef ParentControl As System.Windows.Forms.Control, ByVal ControlName As String) As System.Windows.Forms.Control
              getControlByName = Nothing

              If ParentControl.Name.ToUpper = ControlName.ToUpper Then
                     getControlByName = ParentControl
              ElseIf ParentControl.HasChildren Then
                     For Each ctrl As Control In ParentControl.Controls
                            Dim res As Control = getControlByName(ctrl, ControlName)
                            If Not res Is Nothing Then
                                   getControlByName = res
                                   Exit For
                            End If
                     Next
              End If
       End Function

End Class
