Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn
Imports Xunit

''' <summary>
''' The add-in's public calls, made by a caller inside the host.
''' </summary>
Public Class PublicCallTests

  ''' <summary>
  ''' Returns the master and slave handles through ByRef. Both blocks are PUMP blocks with the key
  ''' P-1. The master's DN is then set to 65 outside a command, so the slave still holds 50 and each
  ''' test starts with one difference still pending.
  ''' </summary>
  Private Shared Function Pumps(ByRef Master As String, ByRef Slave As String) As AcadSession
    Dim S As New AcadSession
    S.Enter("BLOCK PUMP TORTERIO_IDTAG KKS DN")
    Master = S.Insert("PUMP", "0,0", "KKS|M|", "P-1", "50")
    Slave = S.Insert("PUMP", "9,0", "KKS|S|", "P-1")
    ' Changed outside a command: nothing is synced until a command ends.
    S.Att(Master, "DN").TextString = "65"
    Return S
  End Function

  <Fact> Public Sub UpdateAll_PickedMastersPush()
    Dim Master As String = "", Slave As String = ""
    Using S As AcadSession = Pumps(Master, Slave)
      Console.SetIn(New IO.StringReader(Master))
      CylaTro.updateAll(S.Doc, True, True, False)
      Assert.Contains("Select blocks for update: ", S.Output)
      Assert.Equal("65", S.Att(Slave, "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' When the slave alone is picked, it keeps 50; in updateAll a picked slave does not pull from
  ''' its master.
  ''' </summary>
  <Fact> Public Sub UpdateAll_PickedSlavesDoNotPull()
    Dim Master As String = "", Slave As String = ""
    Using S As AcadSession = Pumps(Master, Slave)
      Console.SetIn(New IO.StringReader(Slave))
      CylaTro.updateAll(S.Doc, True, True, False)
      Assert.Equal("50", S.Att(Slave, "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' Unlike updateAll, updateDBObjColl makes a slave in the collection pull its master's value, 65.
  ''' </summary>
  <Fact> Public Sub UpdateDBObjColl_SlavesPull()
    Dim Master As String = "", Slave As String = ""
    Using S As AcadSession = Pumps(Master, Slave)
      CylaTro.updateDBObjColl(S.Doc, New DBObjectCollection From {S.Block(Slave)}, False)
      Assert.Equal("65", S.Att(Slave, "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' Both extra slaves start with key X and are then rekeyed through the API. "  P-1 " matches P-1
  ''' once trimmed and receives 65, but "p-1" matches no master and its DN stays "", so the key
  ''' comparison minds case.
  ''' </summary>
  <Fact> Public Sub Partners_MatchByTrimmedKeyMindingCase()
    Dim Master As String = "", Slave As String = ""
    Using S As AcadSession = Pumps(Master, Slave)
      Dim Spaced As String = S.Insert("PUMP", "0,9", "KKS|S|", "X")
      Dim Lower As String = S.Insert("PUMP", "9,9", "KKS|S|", "X")
      S.Att(Spaced, "KKS").TextString = "  P-1 "
      S.Att(Lower, "KKS").TextString = "p-1"
      CylaTro.updateDBObjColl(S.Doc, S.Ids(Spaced, Lower), False)
      Assert.Equal("65", S.Att(Spaced, "DN").TextString)
      Assert.Equal("", S.Att(Lower, "DN").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' ab1 and AB1 form one group, since case is ignored, and the slave keyed AB1 is not counted. The
  ''' two masters without a key value form a second group, and ZZ stands alone. The count is 4, the
  ''' masters in the two groups, and one line is drawn on layer "ERR" for each group.
  ''' </summary>
  <Fact> Public Sub DuplicateMasters_GroupIgnoringCaseAndEmptyKeysTogether()
    Using S As New AcadSession
      S.Enter("BLOCK M TORTERIO_IDTAG KEY")
      Dim Ids As ObjectIdCollection = S.Ids(S.Insert("M", "0,0", "KEY|M|", "ab1"), S.Insert("M", "0,5", "KEY|M|", "AB1"), S.Insert("M", "0,9", "KEY|S|", "AB1"),
                                            S.Insert("M", "9,0", "KEY|M|"), S.Insert("M", "9,5", "KEY|M|"), S.Insert("M", "9,9", "KEY|M|", "ZZ"))
      Assert.Equal(4, CylaTro.markDoubleMasters(S.Doc, Ids, "ERR"))
      Dim Lines As String() = S.Enter("LIST").Split(vbLf(0)).Where(Function(l) l.Contains("LINE  layer ERR")).ToArray
      ' The lines are sorted before the comparison, so the result does not depend on the order in
      ' which they were drawn.
      Assert.Equal({"from 0,0,0 to 0,5,0", "from 9,0,0 to 9,5,0"}, Lines.Select(Function(l) l.Substring(l.IndexOf("from"))).OrderBy(Function(l) l))
    End Using
  End Sub

  ''' <summary>
  ''' Defines the block TAG with seven attributes. Inserts fill them in this order: NUMMER,
  ''' PLANTCODE, PLANTMEMBER, BAUHAUPTGRUPPE_ELVONIA01, BHG_MAINGROUP, TAG_STANDARD_ELVONIA and
  ''' TAG_NUMMER_NORM.
  ''' </summary>
  Private Const OmvBlock As String = "BLOCK TAG NUMMER PLANTCODE PLANTMEMBER BAUHAUPTGRUPPE_ELVONIA01 BHG_MAINGROUP TAG_STANDARD_ELVONIA TAG_NUMMER_NORM"

  ''' <summary>
  ''' With standard "0", NUMMER "12AB345X" becomes "LC345X", the group LC followed by 345X. The norm
  ''' is then "AB", "K", "123" and "LC345X" joined together, which gives ABK123LC345X.
  ''' </summary>
  <Fact> Public Sub UpdateAll_OmvTagNumbers()
    Using S As New AcadSession
      S.Enter(OmvBlock)
      Dim Tag As String = S.Insert("TAG", "0,0", "12AB345X", "AB123", "M1", "LC", "K", "0", "-")
      CylaTro.updateAll(S.Doc, True, False, True)
      Assert.Equal("LC345X", S.Att(Tag, "NUMMER").TextString)
      Assert.Equal("ABK123LC345X", S.Att(Tag, "TAG_NUMMER_NORM").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' With standard "1", NUMMER "4711" becomes "123LC4711", the plant digits followed by LC and
  ''' 4711, and the norm becomes ABK123LC4711. With plant code AB1, NUMMER is left as it was and the
  ''' norm field receives the missing-input text.
  ''' </summary>
  <Fact> Public Sub OmvTagNumbers_StandardOneOrMissingInput()
    Using S As New AcadSession
      S.Enter(OmvBlock)
      Dim Std1 As String = S.Insert("TAG", "0,0", "4711", "AB123", "M1", "LC", "K", "1", "-")
      Dim Missing As String = S.Insert("TAG", "0,9", "12AB345X", "AB1", "M1", "LC", "K", "0", "-")
      CylaTro.updateDBObjColl(S.Doc, S.Ids(Std1, Missing), True)
      Assert.Equal("123LC4711", S.Att(Std1, "NUMMER").TextString)
      Assert.Equal("ABK123LC4711", S.Att(Std1, "TAG_NUMMER_NORM").TextString)
      Assert.Equal("12AB345X", S.Att(Missing, "NUMMER").TextString)
      Assert.Equal("not evaluated, missing input", S.Att(Missing, "TAG_NUMMER_NORM").TextString)
    End Using
  End Sub

  ''' <summary>
  ''' "DN50-AB123" is split into DN50, AB and 123. NAME is emptied and both TXT fields become "-".
  ''' The second pipe, whose first attribute holds DN80, ends up exactly like the first. The
  ''' reducer's "50/40" is split into 50, "/" and 40.
  ''' </summary>
  <Fact> Public Sub OmvPipeLabels_AreSplit()
    Using S As New AcadSession
      S.Enter("BLOCK OMV_WF1F01 NENNWEITE_OMV01 ANLAGENKENNZAHL_OMV03 LEITUNGSNUMMER_OMV04 NAME TXT_OMV02 TXT_OMV05",
              "BLOCK OMV_6Q2C23 END_1_NOM_DIA TXT END_2_NOM_DIA")
      Dim Pipe As String = S.Insert("OMV_WF1F01", "0,0", "DN50-AB123", "DN50-AB123", "x", "Text", "x", "x")
      ' Only ANLAGENKENNZAHL and LEITUNGSNUMMER hold the combined text.
      Dim Pipe2 As String = S.Insert("OMV_WF1F01", "9,0", "DN80", "DN50-AB123", "DN50-AB123", "Text", "x", "x")
      Dim Reducer As String = S.Insert("OMV_6Q2C23", "0,9", "50/40", "x", "50/40")
      CylaTro.updateDBObjColl(S.Doc, S.Ids(Pipe, Pipe2, Reducer), True)
      For Each P As String In {Pipe, Pipe2}
        Assert.Equal({"DN50", "AB", "123", "", "-", "-"}, {"NENNWEITE_OMV01", "ANLAGENKENNZAHL_OMV03", "LEITUNGSNUMMER_OMV04", "NAME", "TXT_OMV02", "TXT_OMV05"}.Select(Function(t) S.Att(P, t).TextString))
      Next
      Assert.Equal({"50", "/", "40"}, {"END_1_NOM_DIA", "TXT", "END_2_NOM_DIA"}.Select(Function(t) S.Att(Reducer, t).TextString))
    End Using
  End Sub

  ''' <summary>
  ''' With a single title block in model space, both lookups find it and PLANTCODE can be read
  ''' through the attribute reference. With two title blocks, the ID is null and the attribute
  ''' lookup returns Nothing.
  ''' </summary>
  <Fact> Public Sub TitleBlock_OnlyASingleOneInModelSpace()
    Using S As New AcadSession
      S.Enter("BLOCK SK-EDMS_ELVONIA-PK_STANDARD_A1 PLANTCODE")
      Dim Sk As String = S.Insert("SK-EDMS_ELVONIA-PK_STANDARD_A1", "0,0", "AB123")
      Dim Tr As Transaction = S.Doc.TransactionManager.StartTransaction
      Assert.Equal(S.Block(Sk).ObjectId, OMVspecific.getSkBlockRefID(Tr, S.Doc.Database))
      Assert.Equal("AB123", TORTERIOAcTools.BlockRefGetAttValue(Tr, OMVspecific.getSkAttributes(Tr, S.Doc.Database), "PLANTCODE"))
    End Using
    Using S As New AcadSession
      S.Enter("BLOCK SK-EDMS_ELVONIA-PK_STANDARD_A1 PLANTCODE")
      S.Insert("SK-EDMS_ELVONIA-PK_STANDARD_A1", "0,0", "AB123")
      S.Insert("SK-EDMS_ELVONIA-PK_STANDARD_A1", "9,0", "AB123")
      Dim Tr As Transaction = S.Doc.TransactionManager.StartTransaction
      Assert.True(OMVspecific.getSkBlockRefID(Tr, S.Doc.Database).IsNull)
      Assert.Null(OMVspecific.getSkAttributes(Tr, S.Doc.Database))
    End Using
  End Sub

  <Fact> Public Sub Formulas_AreComputedThroughLisp()
    Using S As New AcadSession
      ' The BLOCK line is split at spaces, so the tag holds $SPACE$ in place of each space. The
      ' Lisp part, (* 3.25 2), gives 6.5, which the trailing format 0.00 turns into 6.50 after the
      ' prefix L=.
      Const Formula As String = "L=|(*$SPACE$$ATT;A;WERT2;0.00$$SPACE$2)|0.00|"
      S.Enter("BLOCK CALC A " & Formula)
      Dim Calc As String = S.Insert("CALC", "0,0", "2,5")
      S.Att(Calc, "A").TextString = "3.25"
      ' A's value is changed to 3.25 first, and only then is the single block recalculated, so the
      ' result uses 3.25 rather than the inserted 2,5.
      TORTERIOBlockCalcFormulas.AttribAktualisierungEinzel(S.Doc, S.Doc.TransactionManager.StartTransaction, S.Block(Calc))
      Assert.Equal("L=6.50", S.Att(Calc, Formula).TextString)
    End Using
  End Sub

  <Fact> Public Sub Formulas_PlaceholdersOfAttributesAndBlock()
    Using S As New AcadSession
      ' With A = "D=2.5" inserted at X 12.5, each tag's expected result is listed in the same
      ' order in the assertion below.
      Dim Tags As String() = {"T=$ATT;A;WERT$", "V=$ATT;A;WERT2;0.00$", "X=$ATT;A;X;0.0$", "N=$BL;NAME$", "U=$FOO;BAR$", "M=$ATT;NOPE;WERT$", "F=|(+$SPACE$1$SPACE$2)|0.0|", "E=$SPACE$|(foo)|0.00|"}
      S.Enter("BLOCK PART A " & Join(Tags, " "))
      Dim Part As String = S.Insert("PART", "12.5,0", "D=2.5")
      ' The raw value comes back as "D=2,5", while WERT2 formats the number as 2.50. An unknown
      ' placeholder and a missing attribute leave marker texts, and a failing Lisp part still
      ' yields 0.00 after the leading space.
      Assert.Equal({"T=D=2,5", "V=2.50", "X=12.5", "N=PART", "U=(nicht erkannt <>)", "M= Attributname <NOPE> nicht gefunden ", "F=3.0", "E= 0.00"}, Tags.Select(Function(t) S.Att(Part, t).TextString))
    End Using
  End Sub

  <Fact> Public Sub VisualLisp_EvaluatesOrReportsTheError()
    Using S As New AcadSession
      ' The result comes back as a number. With the flag set, an undefined function returns the
      ' error text instead, and after VLObjExit a further evaluation still works.
      Assert.Equal(8.0, TORTERIOBlockCalcLISP.EvalThroughLisp(S.Doc, "(+ 1 (* 2 3.5))"))
      Assert.Equal("EvalThroughLisp(0) Fehlermeldung: no function definition: SQRT", TORTERIOBlockCalcLISP.EvalThroughLisp(S.Doc, "(sqrt 4)", True))
      TORTERIOBlockCalcLISP.VLObjExit()
      Assert.Equal(6, TORTERIOBlockCalcLISP.EvalThroughLisp(S.Doc, "(* 2 3)"))
    End Using
  End Sub

End Class
