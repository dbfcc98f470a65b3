' Keeps the calculated attributes of block references in the active drawing up to date by reacting
' to AutoCAD events. Database events queue the IDs of added or modified block references that pass
' CylaTro.isValidBlockName; an attribute reference queues its owning block instead, and erased
' objects leave the queues. When a command ends, CommandEnded passes the added queue and then the
' rest of the modified queue to CylaTro.updateDBObjColl and empties both. The AcadDoc property
' moves the watched document and database together and resets the queues on a drawing change. No
' event arrives until BlockCalcAttLoad assigns the WithEvents fields, which Initialize does after
' the licence check and connection succeed.
Imports System.IO
Imports System.Reflection
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.EditorInput

Public Class CylaTroLoad
  Private Const AutoLoad As Boolean = True
  ''' <summary>
  ''' Starts True and becomes False only through the licence check in Initialize; while False,
  ''' Initialize neither connects nor hooks events, and it ends by throwing.
  ''' </summary>
  Private Shared pIsRegistered As Boolean = True

  ''' <summary>
  ''' Assigning a WithEvents field moves its Handles subscriptions to the new object, so replacing
  ''' these fields rewires every handler below to the newly tracked drawing.
  ''' </summary>
  Private Shared WithEvents pAcadDocColl As DocumentCollection = Nothing
  Private Shared WithEvents pAcadDoc As Document = Nothing
  Private Shared WithEvents pAcadDocDatabase As Database = Nothing
  ''' <summary>
  ''' Block name patterns, kept upper-cased by the BlockNameFilterArr setter; {"*"} is used whenever
  ''' a missing or empty list is assigned.
  ''' </summary>
  Private Shared pBlockNameFilterArr As String() = New String() {"*"}
  ''' <summary>
  ''' Event objects are classified by comparing their runtime type name with these names, so only
  ''' the exact types match and subclasses do not.
  ''' </summary>
  Private Shared pTypeName_BlockRef As String = GetType(Autodesk.AutoCAD.DatabaseServices.BlockReference).Name
  Private Shared pTypeName_AttRef As String = GetType(Autodesk.AutoCAD.DatabaseServices.AttributeReference).Name
  ''' <summary>
  ''' IDs queued since the last command ended; ObjectAdded fills it, CommandEnded or a change of
  ''' drawing empties it.
  ''' </summary>
  Private Shared pObjectIDs_Added As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
  Private Shared pObjectIDs_Modified As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
  Private Shared pObjectIDs_Erased As New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection

  Private Shared Property AcadDoc() As Document
    Get
      Return pAcadDoc
    End Get
    Set(ByVal value As Document)
      ' The queues are reset when either document is Nothing or the name or file name differs, so
      ' IDs from one drawing never reach another; activating the same drawing again keeps pending
      ' IDs.
      If pAcadDoc Is Nothing OrElse value Is Nothing OrElse pAcadDoc.Name <> value.Name OrElse pAcadDoc.Database.Filename <> value.Database.Filename Then
        pObjectIDs_Added.Clear() : pObjectIDs_Added = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        pObjectIDs_Modified.Clear() : pObjectIDs_Modified = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
        pObjectIDs_Erased.Clear() : pObjectIDs_Erased = New Autodesk.AutoCAD.DatabaseServices.ObjectIdCollection
      Else
        'Doc Korrekt!
      End If
      pAcadDoc = value
      ' The database field follows the document so the database handlers move together with the
      ' CommandEnded handler.
      If pAcadDoc Is Nothing Then
        pAcadDocDatabase = Nothing
      Else
        pAcadDocDatabase = pAcadDoc.Database
      End If
    End Set
  End Property

  ''' <summary>
  ''' Assigns only when the activated drawing differs by name or file name. If reading those
  ''' properties throws, a plain assignment is tried; if that also fails, tracking stops and a
  ''' message asks for a restart.
  ''' </summary>
  Private Shared Sub pAcadDocColl_DocumentActivated(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs) Handles pAcadDocColl.DocumentActivated
    Dim pDocNew As Document = e.Document
    If AcadDoc Is Nothing Then
      AcadDoc = pDocNew
    Else
      If pDocNew Is Nothing Then
        AcadDoc = Nothing
      Else
        Try
          If AcadDoc.Name <> pDocNew.Name OrElse AcadDoc.Database.Filename <> pDocNew.Database.Filename Then AcadDoc = pDocNew
        Catch ex As Exception
          Try
            AcadDoc = pDocNew
          Catch ex2 As Exception
            AcadDoc = Nothing
            Call TORTERIOTools.TORTERIOMessaging.MessageAdd("Error setting current document, please restart AutoCAD", "TORTERIO.CylaTroLoad.pAcadDocColl_DocumentActivated", ex2, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, True, Nothing)
          End Try
        End Try
      End If
    End If
  End Sub

  ''' <summary>
  ''' Stops tracking only when the closing document matches the tracked one by name and file name;
  ''' exceptions are swallowed while the document is torn down.
  ''' </summary>
  Private Shared Sub pAcadDocColl_DocumentToBeDestroyed(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs) Handles pAcadDocColl.DocumentToBeDestroyed
    Try
      If pAcadDoc IsNot Nothing Then
        If e.Document IsNot Nothing Then
          If pAcadDoc.Name = e.Document.Name AndAlso pAcadDoc.Database.Filename = e.Document.Database.Filename Then AcadDoc = Nothing
        End If
      End If
    Catch ex As Exception
    End Try
  End Sub

  Private Shared Sub ObjectAdded(ByVal sender As Object, ByVal e As ObjectEventArgs) Handles pAcadDocDatabase.ObjectAppended
    ' Events raised while CylaTro is updating are ignored, so the add-in's own attribute writes
    ' do not queue the blocks again.
    If CylaTro.isActive Then Exit Sub
    ' The check is on the event object's own ID; an attribute reference queues its owner, so the
    ' owner is checked again before it is added.
    If pObjectIDs_Added.Contains(e.DBObject.ObjectId) Then Exit Sub
    Dim pObjTypeName As String = e.DBObject.GetType.Name

    ' Objects that are already erased when appended are not queued.
    If Not e.DBObject.IsErased Then
      ' Updates work on block references, so an attribute reference queues its owner, and without
      ' the block name check applied to block references.
      If pObjTypeName = pTypeName_AttRef Then
        If Not pObjectIDs_Added.Contains(e.DBObject.OwnerId) Then pObjectIDs_Added.Add(e.DBObject.OwnerId)
      ElseIf pObjTypeName = pTypeName_BlockRef Then
        Dim pBlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = e.DBObject
        Dim pBlkRefName As String = pBlkRef.Name
        ' The name is upper-cased to match the upper-cased patterns stored by the filter property.
        If CylaTro.isValidBlockName(pBlkRefName.ToUpper) Then pObjectIDs_Added.Add(e.DBObject.ObjectId)
      End If
    End If
  End Sub

  ''' <summary>
  ''' Same classification as ObjectAdded, but erased objects are not filtered out here.
  ''' </summary>
  Private Shared Sub ObjectModified(ByVal sender As Object, ByVal e As ObjectEventArgs) Handles pAcadDocDatabase.ObjectModified
    If CylaTro.isActive Then Exit Sub
    If pObjectIDs_Modified.Contains(e.DBObject.ObjectId) Then Exit Sub
    Dim pObjTypeName As String = e.DBObject.GetType.Name

    If pObjTypeName = pTypeName_AttRef Then
      If Not pObjectIDs_Modified.Contains(e.DBObject.OwnerId) Then pObjectIDs_Modified.Add(e.DBObject.OwnerId)
    ElseIf pObjTypeName = pTypeName_BlockRef Then
      ' If reading the block reference or its name throws, the ID is queued anyway, so the change
      ' is updated rather than lost.
      Try
        Dim pBlkRef As Autodesk.AutoCAD.DatabaseServices.BlockReference = e.DBObject
        Dim pBlkRefName As String = pBlkRef.Name
        If CylaTro.isValidBlockName(pBlkRefName.ToUpper) Then pObjectIDs_Modified.Add(e.DBObject.ObjectId)
      Catch ex As Exception
        pObjectIDs_Modified.Add(e.DBObject.ObjectId)
      End Try
    End If
  End Sub

  ''' <summary>
  ''' Removes IDs erased during the command so CommandEnded does not pass erased objects to the
  ''' update.
  ''' </summary>
  Private Shared Sub ObjectErased(ByVal sender As Object, ByVal e As ObjectErasedEventArgs) Handles pAcadDocDatabase.ObjectErased
    If CylaTro.isActive Then Exit Sub
    Dim pID As ObjectId = e.DBObject.ObjectId
    If pObjectIDs_Added.Contains(pID) Then pObjectIDs_Added.Remove(pID)
    If pObjectIDs_Modified.Contains(pID) Then pObjectIDs_Modified.Remove(pID)

  End Sub

  Private Shared Sub CommandEnded(ByVal sender As Object, ByVal e As CommandEventArgs) Handles pAcadDoc.CommandEnded
    If CylaTro.isActive Then Exit Sub
    ' AUDIT discards the pending queues without updating.
    If e.GlobalCommandName.ToUpper = "AUDIT" Then
      pObjectIDs_Added.Clear()
      pObjectIDs_Modified.Clear()
    ElseIf e.GlobalCommandName.ToUpper Like "*SAVE*" Then
      Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("CylaTro: no update while save is active, commandname = '" & e.GlobalCommandName & "'.", True, False, True)
    Else
      ' QUIT also leaves the queues untouched.
      If e.GlobalCommandName.ToUpper <> "QUIT" Then
        ' The message counter is read before updating; a higher value afterwards means the updates
        ' logged something.
        Dim pMsgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

        If pObjectIDs_Added.Count > 0 Then
          Call CylaTro.updateDBObjColl(pAcadDoc, pObjectIDs_Added, False)

          ' IDs already updated in the added pass are removed from the modified queue, so an
          ' object created and edited in one command is updated once. Example: added {A, B},
          ' modified {B, C} means the second pass updates only C.
          For Each pID As Autodesk.AutoCAD.DatabaseServices.ObjectId In pObjectIDs_Added
            If pObjectIDs_Modified.Contains(pID) Then pObjectIDs_Modified.Remove(pID)
          Next
          pObjectIDs_Added.Clear()
        End If

        If pObjectIDs_Modified.Count > 0 Then
          Call CylaTro.updateDBObjColl(pAcadDoc, pObjectIDs_Modified, False)
          pObjectIDs_Modified.Clear()
        End If
        ' Only a summary goes to the command line. The details stay in the message list, shown
        ' by TORTERIO_MessagesShow.
        If pMsgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
          Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Error during update of attributes (TORTERIO.CylaTroLoad.CommandEnded)", True, False, True)
        End If
      End If
    End If
    ' This queue is emptied at the end of every command, whichever branch ran.
    pObjectIDs_Erased.Clear()
  End Sub

  ''' <summary>
  ''' The setter turns Nothing or an empty array into {"*"}. Otherwise it joins the entries,
  ''' upper-cases them and splits on commas, so an entry holding commas becomes several: {"ab*",
  ''' "c,d"} gives {"AB*", "C", "D"}. Every assignment saves the comma-joined list to the settings.
  ''' </summary>
  Friend Shared Property BlockNameFilterArr() As String()
    Get
      Return pBlockNameFilterArr
    End Get
    Set(ByVal value As String())
      If value Is Nothing Then
        pBlockNameFilterArr = New String() {"*"}
      Else
        If value.Length = 0 Then
          pBlockNameFilterArr = New String() {"*"}
        Else
          pBlockNameFilterArr = Join(value, ",").ToUpper.Split(","c)
        End If
      End If

      My.Settings.BlockNameFilter = Join(pBlockNameFilterArr, ",")
      My.Settings.Save()
    End Set
  End Property

  Friend Shared ReadOnly Property BlockNameFilterStr() As String
    Get
      Return Join(pBlockNameFilterArr, ",")
    End Get
  End Property

  ''' <summary>
  ''' Runs when removing every '*' from the stored filter leaves nothing, for example when it is
  ''' empty or "*". Then the current user domain decides between two fixed prefixes and "*". A
  ''' stored filter may use ';' or ',' as separators. Each branch goes through the setter, so the
  ''' settings are written back at startup.
  ''' </summary>
  Friend Shared Sub BlockNameFilterInitialize()
    If My.Settings.BlockNameFilter.Replace("*", "") = "" Then
      If Environment.GetEnvironmentVariable("USERDOMAIN") Like "*TELNETO*" Then
        BlockNameFilterArr = New String() {"SYMB_POT_HK*", "SYMB_POT_KOORD*"}
      Else
        BlockNameFilterArr = New String() {"*"}
      End If
    Else
      BlockNameFilterArr = My.Settings.BlockNameFilter.Replace(";", ",").Split(","c)
    End If
  End Sub

  ''' <summary>
  ''' AutoCAD calls Initialize when the assembly loads and Terminate when it unloads.
  ''' </summary>
  Public Class BlockCalcAttInitialize
    Implements Autodesk.AutoCAD.Runtime.IExtensionApplication

    Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
      ' Baseline for the error checks below: only messages logged after this point count.
      Dim pMessageLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)
      ' The assembly file's last write time is passed to the licence check as yyyyMMdd.
      Dim FileToReg As New IO.FileInfo(Assembly.GetExecutingAssembly.Location)

      If pIsRegistered Then
        ' The licence is checked only when the assembly runs from a folder named
        ' TORTERIO_BlockCalcAtt or one below it. Elsewhere pIsRegistered keeps its initial True.
        If (My.Application.Info.DirectoryPath & "\").ToUpper.Replace("/", "\").Contains("\TORTERIO_BLOCKCALCATT\") Then
          pIsRegistered = RegUpdate.Registration.Registration.TORTERIO_isregistered("TORTERIO_BlockCalcAtt", "5012", My.Application.Info.Version.Major.ToString, FileToReg.LastWriteTime.ToString("yyyyMMdd"), False, False, "", False)

        End If
      End If

      If pIsRegistered Then
        If False = TORTERIOAcadConn.TORTERIOAcConn.AcConnect Then
          Call TORTERIOTools.TORTERIOMessaging.MessageAdd("Could not initialize TORTERIO.BlockCalcAtt", "TORTERIO.CylaTroLoad.BlockCalcAttInitialize.Initialize", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        Else
          Dim pAssemblyFullName As String = System.Reflection.Assembly.GetExecutingAssembly.Location.Replace("/", "\")
          ' Three path levels are removed, a "/" read as "\". For example C:\Apps\Tool\bin\x.dll gives
          ' C:\Apps\Tool\bin, then C:\Apps\Tool, then C:\Apps, stored as "C:\Apps\".
          Dim pAssemblyPath As String = Left(pAssemblyFullName, pAssemblyFullName.LastIndexOf("\"))
          Dim pAppPath As String = Left(pAssemblyPath, pAssemblyPath.LastIndexOf("\"))
          Dim pISHappsPath As String = Left(pAppPath, pAppPath.LastIndexOf("\"))
          My.Settings.TORTERIOAcadAppsPath = pISHappsPath & "\"
          ' The filter is loaded before the events are hooked, so the first event checks names
          ' against the stored filter.
          BlockNameFilterInitialize()

          ' Events are hooked only when nothing failed since the baseline.
          If Not TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMessageLastID) Then
            Call BlockCalcAttCommands.BlockCalcAttLoad()
          End If
        End If
      Else
        Call TORTERIOTools.TORTERIOMessaging.MessageAdd("Fehler bei Registrierung der TORTERIO_BlockCalcAtt - Lizenz" & vbNewLine & "Bitte kontaktieren Sie TORTERIO-Solutions GmbH (hotline@vendor.example)", "Lizenzprüfung TORTERIO_BlockCalcAtt", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
      End If

      ' Any error logged since the baseline is shown and then thrown, so loading fails; the text
      ' depends on whether the licence check failed.
      If TORTERIOTools.TORTERIOMessaging.MessagesErrOccured(pMessageLastID) Then
        Call TORTERIOTools.TORTERIOMessaging.MessagesShow(pMessageLastID, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        If pIsRegistered = False Then
          Throw New System.Exception("Fehler bei Registrierung der TORTERIO_BlockCalcAtt - Lizenz")
        Else
          Throw New System.Exception("Fehler bei Initialisieren von TORTERIO_BlockCalcAtt")
        End If
      End If
    End Sub

    Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
      'equivalent zu Try...
      On Error Resume Next
      Call TORTERIOBlockCalcLISP.VLObjExit()
      AcadDoc = Nothing
      pAcadDocColl = Nothing
      On Error GoTo 0
    End Sub
  End Class

  Public Class BlockCalcAttCommands
    <Autodesk.AutoCAD.Runtime.CommandMethod("BlockCalcAttLoad")> Public Shared Sub BlockCalcAttLoad()
      ' Assigning the collection hooks the activation and close events; assigning AcadDoc hooks
      ' the command and database events of the current drawing. Running the command again on the
      ' same drawing keeps the pending queues.
      pAcadDocColl = TORTERIOAcConn.AcadDocCOLL
      AcadDoc = TORTERIOAcConn.AcadDocument_Current
      Call TORTERIOAcConn.AcSendMessage("TORTERIO_BlockCalcAtt loaded", True, False, True)
    End Sub

    ''' <summary>
    ''' Updates every block reference in a selection from getSelectionSet_ByBlockNames with "*"
    ''' patterns, without using the event queues. It does nothing when no drawing is tracked or
    ''' while CylaTro is updating.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_BlockCalcAtt_Update", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)> Public Shared Sub TORTERIO_BlockCalcAtt_Update()
      Dim pAcadDoc_Current As Document = CylaTroLoad.pAcadDoc
      If pAcadDoc_Current Is Nothing Then Exit Sub
      If CylaTro.isActive Then Exit Sub
      Call TORTERIOAcConn.AcSendMessage("Starting TORTERIO_BlockCalcAtt_Update", True, False, True)
      Dim pMsgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

      Dim pSS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(pAcadDoc_Current.Editor(), "*", "*", True, False, "")
      If pSS IsNot Nothing Then
        If pSS.GetObjectIds.Length > 0 Then
          ' Copies the selected IDs into an ObjectIdCollection, the type updateDBObjColl takes.
          Dim pIDColl As New ObjectIdCollection
          For Each pID As ObjectId In pSS.GetObjectIds
            pIDColl.Add(pID)
          Next
          Call CylaTro.updateDBObjColl(pAcadDoc_Current, pIDColl, False)
        End If
      End If
      If pMsgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
        Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Error during update of attributes (TORTERIO.CylaTroLoad.TORTERIO_BlockCalcAtt_Update)", True, False, True)
      End If
      Call TORTERIOAcConn.AcSendMessage("Finished TORTERIO_BlockCalcAtt_Update", True, False, True)
    End Sub

    ''' <summary>
    ''' Uses the same selection as the update command, but passes it with "BlockCalcAttError" to
    ''' CylaTro.markDoubleMasters and reports the count it returns.
    ''' </summary>
    <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_BlockCalcAtt_FindDuplicateIDs", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)> Public Shared Sub TORTERIO_BlockCalcAtt_FindDuplicateIDs()
      Dim pAcadDoc_Current As Document = CylaTroLoad.pAcadDoc
      If pAcadDoc_Current Is Nothing Then Exit Sub
      If CylaTro.isActive Then Exit Sub
      Call TORTERIOAcConn.AcSendMessage("Starting TORTERIO_BlockCalcAtt_FindDuplicateIDs", True, False, True)
      Dim pMsgDoubletsFound As Integer = 0
      Dim pMsgLastID As Long = TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All)

      Dim pSS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(pAcadDoc_Current.Editor(), "*", "*", True, False, "")
      If pSS IsNot Nothing Then
        If pSS.GetObjectIds.Length > 0 Then
          Dim pIDColl As New ObjectIdCollection
          For Each pID As ObjectId In pSS.GetObjectIds
            pIDColl.Add(pID)
          Next
          pMsgDoubletsFound = CylaTro.markDoubleMasters(pAcadDoc_Current, pIDColl, "BlockCalcAttError")
        End If
      End If
      If pMsgLastID < TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIOTools.TORTERIOMessaging.MsgTypes.All) Then
        Call TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Error during update of attributes (TORTERIO.CylaTroLoad.TORTERIO_BlockCalcAtt_Update)", True, False, True)
      End If

      If pMsgDoubletsFound > 0 Then
        Call TORTERIOAcConn.AcSendMessage(pMsgDoubletsFound.ToString & " ID-Duplicates found!", True, False, True)
      Else
        Call TORTERIOAcConn.AcSendMessage("Finished TORTERIO_BlockCalcAtt_FindDuplicateIDs (0 duplicates found).", True, False, True)
      End If

    End Sub

    <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_BlockCalcAtt_SetBlocknameFilter", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)> Public Shared Sub TORTERIO_BlockCalcAtt_SetBlocknameFilter()

      Dim pPSO As New PromptStringOptions("Bitte Blocknamenfilter eingeben, Wildchar sind zulässig, Mehrfachangaben bitte mit ';' (Strichpunkt) getrennt: ")
      pPSO.AllowSpaces = True
      pPSO.DefaultValue = My.Settings.BlockNameFilter
      ' Pressing Enter returns the stored filter only when one exists; otherwise a blank answer
      ' arrives.
      pPSO.UseDefaultValue = Not String.IsNullOrEmpty(My.Settings.BlockNameFilter)
      Dim pPR As PromptResult = TORTERIOAcConn.AcadDocEditor_Current.GetString(pPSO)

      If pPR Is Nothing Then Exit Sub
      ' A cancelled or failed prompt leaves the filter unchanged.
      If pPR.Status <> PromptStatus.OK Then Exit Sub

      Dim pFilterStr As String = pPR.StringResult.Trim

      If pFilterStr.Length > 0 Then
        ' The property upper-cases the entries and stores them. Both ';' and ',' separate entries.
        BlockNameFilterArr = pFilterStr.Replace(";", ",").Split(","c)
      ElseIf pFilterStr.Length <= 0 Then
        ' Reached only when the answer is blank or only spaces; the filter becomes "*", and the
        ' setter saves it.
        BlockNameFilterArr = New String() {"*"}
      End If
    End Sub

    <Autodesk.AutoCAD.Runtime.CommandMethod("TORTERIO_MessagesShow", CommandFlags.UsePickSet Or CommandFlags.Session Or CommandFlags.Interruptible Or CommandFlags.NoBlockEditor)> Public Shared Sub TORTERIO_MessagesShow()
      ' Shows the message list that the update commands and CommandEnded summarise on the command
      ' line.
      Call TORTERIOTools.TORTERIOMessaging.MessagesShow(-1, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
    End Sub

  End Class
End Class
