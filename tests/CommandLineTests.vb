Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>
''' The add-in as a user meets it at the command line of the host.
''' </summary>
Public Class CommandLineTests

  ''' <summary>
  ''' Creates a session and defines the blocks PUMP and PUMPTAG, each with the attributes
  ''' TORTERIO_IDTAG, KKS and DN in that order. The tests pass the values to Insert in the same
  ''' order, so "KKS|M|PUMPTAG", "P-1", "50" fill TORTERIO_IDTAG, KKS and DN. Values left out leave
  ''' their attributes empty, which is why an unsynced slave reads "".
  ''' </summary>
  Private Shared Function Pumps() As AcadSession
    Dim S As New AcadSession
    S.Enter("BLOCK PUMP TORTERIO_IDTAG KKS DN", "BLOCK PUMPTAG TORTERIO_IDTAG KKS DN")
    Return S
  End Function

  ''' <summary>
  ''' The add-in announces itself on load and stores a folder path in its settings. The test expects
  ''' that path to be the add-in's location with its last three segments cut off and a trailing "\"
  ''' added.
  ''' </summary>
  <Fact> Public Sub Load_ConnectsAndStoresTheAppsPath()
    Using S As New AcadSession
      Assert.True(S.Loaded)
      Assert.Contains("TORTERIO_BlockCalcAtt loaded", S.Output)
      ' Three levels above the add-in, written with "\".
      Dim Dll As String = GetType(CylaTro).Assembly.Location.Replace("/", "\")
      ' Each pass cuts at the last "\". For example "\a\b\c\d\TORTERIO.dll" becomes "\a\b\c\d",
      ' then "\a\b\c", then "\a\b", so the expected setting is "\a\b\".
      For i As Integer = 1 To 3
        Dll = Dll.Substring(0, Dll.LastIndexOf("\"))
      Next
      ' Settings is an Object, so the property read on the next line is late-bound. The settings
      ' instance is reached by reflection through the shared Default property, so the test needs
      ' no access to the add-in's My namespace.
      Dim Settings As Object = GetType(CylaTro).Assembly.GetType("TORTERIO.My.MySettings").GetProperty("Default").GetValue(Nothing)
      Assert.Equal(Dll & "\", Settings.TORTERIOAcadAppsPath)
    End Using
  End Sub

  <Fact> Public Sub Load_InALicenceFolderShowsTheRefusalAndFails()
    ' A GUID-named temp folder keeps repeated runs from colliding, and the Delete at the end
    ' removes it again.
    Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
    Dim Bin As String = IO.Path.Combine(Folder, "TORTERIO_BlockCalcAtt")
    IO.Directory.CreateDirectory(Bin)
    For Each F As String In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory)
      IO.File.Copy(F, IO.Path.Combine(Bin, IO.Path.GetFileName(F)))
    Next
    ' Both paths are wrapped in quotes so that a temp path containing spaces still reaches the
    ' host as two arguments.
    Dim Psi As New ProcessStartInfo("mono", """" & IO.Path.Combine(Bin, "acad.exe") & """ """ & IO.Path.Combine(Bin, "TORTERIO.dll") & """")
    Psi.UseShellExecute = False
    Psi.RedirectStandardInput = True
    Psi.RedirectStandardOutput = True
    Using P As Process = Process.Start(Psi)
      P.StandardInput.WriteLine("TORTERIO_BlockCalcAtt_Update")
      ' Closing input gives the host end-of-input after its single command line.
      P.StandardInput.Close()
      ' Output is read to the end before WaitForExit, so a full output pipe cannot block the child
      ' while the test waits for it.
      Dim Output As String = P.StandardOutput.ReadToEnd
      P.WaitForExit()
      Assert.Contains("Cannot load assembly. Error details: Fehler bei Registrierung der TORTERIO_BlockCalcAtt - Lizenz", Output)
      Assert.Contains("Unknown command ""TORTERIO_BlockCalcAtt_Update""", Output)
    End Using
    IO.Directory.Delete(Folder, True)
  End Sub

  ''' <summary>
  ''' Terminate unhooks the add-in, and the BlockCalcAttLoad command hooks it to the drawing again.
  ''' The proof is that the slave inserted afterwards picks up the master's DN of 50.
  ''' </summary>
  <Fact> Public Sub LoadCommand_HooksTheDrawingAgain()
    Using S As AcadSession = Pumps()
      Call New CylaTroLoad.BlockCalcAttInitialize().Terminate()
      Assert.Contains("TORTERIO_BlockCalcAtt loaded", S.Enter("BlockCalcAttLoad"))
      S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-1", "50")
      Assert.Equal("50", S.Att(S.Insert("PUMPTAG", "9,0", "KKS|S|", "P-1"), "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' Inserting the slave after its master fills the slave's DN from the master. A later ATTEDIT of
  ''' the master pushes 65 to the slave, while each block's TORTERIO_IDTAG keeps its own value.
  ''' </summary>
  <Fact> Public Sub AfterEachCommand_SlavePullsAndMasterPushesButKeepsIDs()
    Using S As AcadSession = Pumps()
      Dim Master As String = S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-101", "50")
      Dim Slave As String = S.Insert("PUMPTAG", "20,0", "KKS|S|", "P-101")
      Assert.Equal("50", S.Att(Slave, "DN").TextString)
      S.Enter("ATTEDIT " & Master & " DN 65")
      Assert.Equal("65", S.Att(Slave, "DN").TextString)
      Assert.Equal("KKS|S|", S.Att(Slave, "TORTERIO_IDTAG").TextString)
      Assert.Equal("KKS|M|PUMPTAG", S.Att(Master, "TORTERIO_IDTAG").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' Checks what happens to an API change made outside any command. AUDIT discards the pending 65,
  ''' so LIST has nothing to push. QSAVE prints its notice and syncs nothing but keeps the pending
  ''' 80, which the following LIST then delivers.
  ''' </summary>
  <Fact> Public Sub AfterEachCommand_AuditDropsTheQueueAndSaveOnlyWaits()
    Using S As AcadSession = Pumps()
      Dim Master As String = S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-1", "50")
      Dim Slave As String = S.Insert("PUMPTAG", "20,0", "KKS|S|", "P-1")
      ' Changed outside a command: queued until the next command ends.
      S.Att(Master, "DN").TextString = "65"
      S.Enter("AUDIT", "LIST")
      Assert.Equal("50", S.Att(Slave, "DN").TextString)
      S.Att(Master, "DN").TextString = "80"
      Assert.Contains("CylaTro: no update while save is active, commandname = 'QSAVE'.", S.Enter("QSAVE"))
      Assert.Equal("50", S.Att(Slave, "DN").TextString)
      S.Enter("LIST")
      Assert.Equal("80", S.Att(Slave, "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' NEW makes a second drawing active and CLOSE returns to Drawing1. Syncing works in both, so
  ''' tracking moves with the active document.
  ''' </summary>
  <Fact> Public Sub AfterEachCommand_TrackingFollowsTheActiveDrawing()
    Using S As New AcadSession
      S.Enter("NEW", "BLOCK PUMP TORTERIO_IDTAG KKS DN")
      S.Insert("PUMP", "0,0", "KKS|M|", "P-1", "50")
      Assert.Equal("50", S.Att(S.Insert("PUMP", "9,0", "KKS|S|", "P-1"), "DN").TextString)
      S.Enter("CLOSE", "BLOCK VALVE TORTERIO_IDTAG KKS DN")
      Assert.Equal("Drawing1.dwg", S.Doc.Name)
      S.Insert("VALVE", "0,0", "KKS|M|", "V-1", "25")
      Assert.Equal("25", S.Att(S.Insert("VALVE", "9,0", "KKS|S|", "V-1"), "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' With the filter set to "NONE" the inserts are not synced, and setting the filter back to "*"
  ''' does not catch up on them. Only the explicit update command brings the slave to 50. The
  ''' Finally block restores "*" because the filter outlives the session, as the next test shows.
  ''' </summary>
  <Fact> Public Sub UpdateCommand_SyncsAllBlocks()
    Using S As AcadSession = Pumps()
      Try
        S.Enter("TORTERIO_BlockCalcAtt_SetBlocknameFilter", "NONE")
        S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-1", "50")
        Dim Slave As String = S.Insert("PUMPTAG", "20,0", "KKS|S|", "P-1")
        S.Enter("TORTERIO_BlockCalcAtt_SetBlocknameFilter", "*")
        Assert.Equal("", S.Att(Slave, "DN").TextString)
        Assert.Contains("Finished TORTERIO_BlockCalcAtt_Update", S.Enter("TORTERIO_BlockCalcAtt_Update"))
        Assert.Equal("50", S.Att(Slave, "DN").TextString)
      Finally
        S.Enter("TORTERIO_BlockCalcAtt_SetBlocknameFilter", "*")
      End Try
    End Using
  End Sub

  ''' <summary>
  ''' Three masters are inserted and two of them share the key P-1. The message reports 2, and
  ''' exactly one line is drawn on layer BlockCalcAttError between the two insertion points, 0,0 and
  ''' 10,5. P-2, which has no twin, gets no line.
  ''' </summary>
  <Fact> Public Sub FindDuplicateIDs_DrawsRedLinesBetweenMastersWithOneKey()
    Using S As AcadSession = Pumps()
      S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-1", "50")
      S.Insert("PUMP", "10,5", "KKS|M|PUMPTAG", "P-1", "50")
      S.Insert("PUMP", "30,0", "KKS|M|PUMPTAG", "P-2", "50")
      Assert.Contains("2 ID-Duplicates found!", S.Enter("TORTERIO_BlockCalcAtt_FindDuplicateIDs"))
      Dim Lines As String() = S.Enter("LIST").Split(vbLf(0)).Where(Function(l) l.Contains("LINE")).ToArray
      Assert.Equal(1, Lines.Length)
      Assert.EndsWith("LINE  layer BlockCalcAttError  from 0,0,0 to 10,5,0", Lines(0))
    End Using
  End Sub

  ''' <summary>
  ''' The filter "pump*" matches PUMP and PUMPTAG regardless of case but not VALVE, so the VALVE
  ''' slave's DN stays empty. A new session offers the stored filter upper-cased as "&lt;PUMP*&gt;",
  ''' which shows that it persists.
  ''' </summary>
  <Fact> Public Sub SetBlocknameFilter_KeepsOthersAloneAndIsOfferedAgain()
    Try
      Using S As AcadSession = Pumps()
        S.Enter("BLOCK VALVE TORTERIO_IDTAG KKS DN", "TORTERIO_BlockCalcAtt_SetBlocknameFilter", "pump*")
        S.Insert("PUMP", "0,0", "KKS|M|", "P-1", "50")
        Assert.Equal("50", S.Att(S.Insert("PUMPTAG", "9,0", "KKS|S|", "P-1"), "DN").TextString)
        S.Insert("VALVE", "0,9", "KKS|M|", "V-1", "25")
        Assert.Equal("", S.Att(S.Insert("VALVE", "9,9", "KKS|S|", "V-1"), "DN").TextString)
      End Using
      Using S As New AcadSession
        Assert.Contains("<PUMP*>", S.Enter("TORTERIO_BlockCalcAtt_SetBlocknameFilter", ""))
      End Using
    Finally
      ' Resets the filter in a fresh session, so later tests are not left with "pump*" even if an
      ' assertion failed.
      Using S As New AcadSession
        S.Enter("TORTERIO_BlockCalcAtt_SetBlocknameFilter", "*")
      End Using
    End Try
  End Sub

  ''' <summary>
  ''' The message is added before any session exists. The window, found by the name
  ''' TORTERIOMessages, must still list it in its txtMessages control, followed after whitespace by
  ''' the message of the exception it was added with.
  ''' </summary>
  <Fact> Public Sub MessagesShow_OpensTheWindowWithTheMessages()
    Dim Text As String = "Message " & Guid.NewGuid.ToString
    TORTERIOMessaging.MessageAdd(Text, "Tests", New InvalidOperationException("the cause"), TORTERIOMessaging.MsgTypes.Warning, False, Nothing)
    Using S As New AcadSession
      S.Enter("TORTERIO_MessagesShow")
      Dim Frm As Windows.Forms.Form = Windows.Forms.Application.OpenForms("TORTERIOMessages")
      Try
        Assert.Matches(Text & "\s+the cause", Frm.Controls("txtMessages").Text)
      Finally
        Frm.Close()
      End Try
    End Using
  End Sub

  ''' <summary>
  ''' After Terminate nothing is synced, so the slave inserted after its master keeps an empty DN.
  ''' </summary>
  <Fact> Public Sub Terminate_StopsTheUpdates()
    Using S As AcadSession = Pumps()
      Call New CylaTroLoad.BlockCalcAttInitialize().Terminate()
      S.Insert("PUMP", "0,0", "KKS|M|PUMPTAG", "P-1", "50")
      Assert.Equal("", S.Att(S.Insert("PUMPTAG", "9,0", "KKS|S|", "P-1"), "DN").TextString)
    End Using
  End Sub

End Class
