Imports System.Data.SQLite
Imports System.Windows.Forms
Imports TORTERIO.TORTERIOTools
Imports Xunit

''' <summary>
''' Resource strings from a database made here, with an empty .mdb of the same name beside it.
''' </summary>
Public Class ResStringsTests

  ''' <summary>
  ''' Creates a fresh temp folder holding an empty Res.mdb and a Res.SQLITE with one string row and
  ''' two form rows for btnOK. The row with PropName Text and ToolTipIndex -1 gives the button text.
  ''' The row with ToolTipIndex 0 and ToolTipPropName Text gives the tooltip of the first ToolTip
  ''' passed in.
  ''' </summary>
  Private Shared Function ResDatabase() As String
    Dim Folder As String = IO.Path.Combine(IO.Path.GetTempPath, Guid.NewGuid.ToString("N"))
    IO.Directory.CreateDirectory(Folder)
    IO.File.WriteAllText(IO.Path.Combine(Folder, "Res.mdb"), "")
    Dim File As String = IO.Path.Combine(Folder, "Res.SQLITE")
    Using Con As New SQLiteConnection("Data Source=" & File)
      Con.Open()
      Execute(Con, "CREATE TABLE T_ResStrings (ResStrID TEXT, StrEN TEXT, StrDE TEXT)")
      Execute(Con, "CREATE TABLE T_ResStringsForms (FormName TEXT, ControlName TEXT, PropName TEXT, ToolTipIndex INTEGER, ToolTipPropName TEXT, StrEN TEXT, StrDE TEXT)")
      Execute(Con, "INSERT INTO T_ResStrings VALUES (@p0, @p1, @p2)", "MsgHello", "Hello", "Hallo")
      Execute(Con, "INSERT INTO T_ResStringsForms VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", "FrmRes", "btnOK", "Text", -1, "", "Apply", "Übernehmen")
      ' VB strings have no escapes, so "\n" is stored as two characters; the translation test
      ' expects it to come out as a CRLF.
      Execute(Con, "INSERT INTO T_ResStringsForms VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6)", "FrmRes", "btnOK", "", 0, "Text", "Apply\nnow", "Übernehmen\njetzt")
    End Using
    Return File
  End Function

  Private Shared Sub Execute(ByVal Con As SQLiteConnection, ByVal Sql As String, ByVal ParamArray Values As Object())
    Using Cmd As New SQLiteCommand(Sql, Con)
      For i As Integer = 0 To Values.Length - 1
        Cmd.Parameters.AddWithValue("@p" & i, Values(i))
      Next
      Cmd.ExecuteNonQuery()
    End Using
  End Sub

  ''' <summary>
  ''' IDs are looked up ignoring case. An unknown ID is returned unchanged, and after myFinalize
  ''' every ID comes back as itself.
  ''' </summary>
  <Fact> Public Sub SQLite_LoadsTheCultureAndAnswersByID()
    Dim Rs As New TORTERIOResStrings
    Assert.True(Rs.setResDatabase_SQLite(ResDatabase(), "de-DE"))
    Assert.True(Rs.IsInitialized)
    Assert.Equal("Hallo", Rs.getResStr("msghello"))
    Assert.Equal("Not in the table", Rs.getResStr("Not in the table"))
    ' ResStrings is shared, so the Finally block clears it again and other tests never see this
    ' instance.
    CylaTro.ResStrings = Rs
    Try
      Assert.Equal("Hallo", CylaTro.getResStr("MSGHELLO"))
    Finally
      CylaTro.ResStrings = Nothing
    End Try
    Rs.myFinalize()
    Assert.False(Rs.IsInitialized)
    Assert.Equal("MsgHello", Rs.getResStr("MsgHello"))
  End Sub

  ''' <summary>
  ''' The table has no French column, so fr-FR falls back to StrEN and logs a warning. Asking for
  ''' "FR-fr" again returns False, since the culture is compared ignoring case. After myFinalize the
  ''' same culture loads again.
  ''' </summary>
  <Fact> Public Sub SQLite_FallsBackToEnglishAndSkipsARepeat()
    Dim Db As String = ResDatabase()
    Dim Rs As New TORTERIOResStrings
    Dim LastWarning As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Warning)
    Assert.True(Rs.setResDatabase_SQLite(Db, "fr-FR"))
    Assert.True(TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.Warning) > LastWarning)
    Assert.Equal("Hello", Rs.getResStr("MsgHello"))
    Assert.False(Rs.setResDatabase_SQLite(Db, "FR-fr"))
    Rs.myFinalize()
    Assert.True(Rs.setResDatabase_SQLite(Db, "fr-FR"))
  End Sub

  ''' <summary>
  ''' The button sits inside a panel, so the translation has to reach nested controls. The tooltip
  ''' row with index 0 targets Tip.
  ''' </summary>
  <Fact> Public Sub TranslateControls_SetsTextsAndToolTips()
    Dim Rs As New TORTERIOResStrings
    Rs.setResDatabase_SQLite(ResDatabase(), "de-DE")
    Using Frm As New Form, Tip As New ToolTip
      Dim Btn As New Button
      Dim Pnl As New Panel
      Frm.Name = "FrmRes"
      Btn.Name = "btnOK"
      Pnl.Controls.Add(Btn)
      Frm.Controls.Add(Pnl)
      Assert.True(Rs.translateControls(Frm, {Tip}))
      Assert.Equal("Übernehmen", Btn.Text)
      Assert.Equal("Übernehmen" & vbCrLf & "jetzt", Tip.GetToolTip(Btn))
    End Using
  End Sub

  ''' <summary>
  ''' setResDatabase cannot open the .mdb here and logs an error. Given that same .mdb path,
  ''' setResDatabase_SQLite serves the strings from the Res.SQLITE file beside it.
  ''' </summary>
  <Fact> Public Sub Mdb_HasNoProviderHereAndItsSQLiteTwinServes()
    Dim Mdb As String = IO.Path.ChangeExtension(ResDatabase(), "mdb")
    Dim LastID As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
    Assert.False(New TORTERIOResStrings().setResDatabase(Mdb, "de-DE"))
    Assert.True(TORTERIOMessaging.MessagesErrOccured(LastID))
    Dim Rs As New TORTERIOResStrings
    Assert.True(Rs.setResDatabase_SQLite(Mdb, "de-DE"))
    Assert.Equal("Hallo", Rs.getResStr("MsgHello"))
  End Sub

End Class
