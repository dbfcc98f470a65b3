' Keeps attribute values of linked AutoCAD block references in step. Each linked block has a
' TORTERIO_IDTAG attribute whose text, split at "|", names a key attribute, carries a master or
' slave marker and may name a filter for partner block names. updateAll and both updateDBObjColl
' overloads lock the document, open one transaction, send each block through updateRefAtts and
' commit at the end, so an exception that reaches their Catch skips Commit and the whole batch is
' discarded. updateRefAtts finds blocks whose key value equals this block's and copies same-named
' attributes through copyAttributes, from a master to its partners or from a partner into a slave.
' markDoubleMasters groups masters by key value and draws lines between duplicates, and the OMV
' routines split combined texts in a few named blocks.
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.EditorInput
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports Autodesk.AutoCAD.ApplicationServices

''' <summary>
''' All members are Shared. The only state kept between calls is the translator in ResStrings and
''' the isActive flag.
''' </summary>
Public Class CylaTro

    ''' <summary>
    ''' Tag of the ID attribute, whose text looks like "NR|M|PUMP*": part 0 names the key attribute,
    ''' an M or S between two pipes sets the role, and part 2 filters partner block names.
    ''' copyAttributes never copies this tag, so every block keeps its own key reference and role.
    ''' </summary>
    Private Const RefAttTagStr As String = "TORTERIO_IDTAG"
    ''' <summary>
    ''' Optional translator for messages and prompts. While it is Nothing, getResStr returns its
    ''' input unchanged.
    ''' </summary>
    Private Shared pResStrings As TORTERIOTools.TORTERIOResStrings = Nothing
    ''' <summary>
    ''' Property needed for resource strings
    ''' </summary>
    Public Shared Property ResStrings() As TORTERIOTools.TORTERIOResStrings
        Get
            Return pResStrings
        End Get
        Set(ByVal value As TORTERIOTools.TORTERIOResStrings)
            pResStrings = value
        End Set
    End Property

    ''' <summary>
    ''' Return translated value of the input string if ResStrings is set
    ''' </summary>
    Public Shared Function getResStr(ByVal Str As String) As String
        If Not ResStrings Is Nothing Then Return ResStrings.getResStr(Str) Else Return Str
    End Function

    ''' <summary>
    ''' Set True at the start of every batch and reset in each Finally, so it reads True only while
    ''' a batch holds the document lock and transaction. markDoubleMasters also resets it when its
    ''' arguments are rejected.
    ''' </summary>
    Public Shared isActive As Boolean = False


    ''' <summary>
    ''' Prompts for blocks of any name, optionally in model space only or by manual pick, and pushes
    ''' master values to their partners. MasterToSlaveOnly is True here, so slaves in the selection
    ''' pull nothing; updateRefAtts only re-evaluates their formulas.
    ''' </summary>
    Public Shared Sub updateAll(ByRef AcadDoc As Document, ByVal ModelSpaceOnly As Boolean, ByVal SelectManual As Boolean, ByVal updateOmvTags As Boolean)
        If Not AcadDoc Is Nothing Then
            'get the active selection
            Dim BlRefSSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, "*", "*", ModelSpaceOnly, SelectManual, getResStr("Select blocks for update:") & " ")

            ' A selection of Nothing or with no IDs skips the lock and the transaction entirely.
            If Not BlRefSSet Is Nothing AndAlso BlRefSSet.GetObjectIds().Length > 0 Then
                Dim AcadDocLock As DocumentLock = Nothing
                Dim TrAct As Transaction = Nothing
                Dim Bl As BlockReference
                Dim BlTblRec As BlockTableRecord
                Try
                    isActive = True
                    ' The lock is taken first and the transaction second, and Finally releases
                    ' them in reverse order.
                    AcadDocLock = AcadDoc.LockDocument
                    TrAct = AcadDoc.TransactionManager.StartTransaction

                    For Each oID As ObjectId In BlRefSSet.GetObjectIds
                        If oID.IsValid AndAlso oID.IsErased = False Then
                            Bl = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, oID, OpenMode.ForRead)
                            BlTblRec = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, Bl.BlockTableRecord, OpenMode.ForRead)
                            ' Only ordinary named block inserts are processed. Proxies, layout
                            ' blocks, anonymous definitions and external or overlay references are
                            ' passed over.
                            If Bl.IsAProxy = False AndAlso BlTblRec.IsLayout = False AndAlso BlTblRec.IsAnonymous = False AndAlso _
                                BlTblRec.IsFromExternalReference = False AndAlso BlTblRec.IsFromOverlayReference = False Then
                                updateRefAtts(AcadDoc, TrAct, Bl, True, updateOmvTags)
                            End If
                        End If
                    Next
                    ' Commit is reached only if no exception escaped the loop. Otherwise Dispose
                    ' in Finally aborts every change made in this batch.
                    TrAct.Commit()
                Catch ex As Exception
                    TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error updating referenced attribute-values"), "TORTERIO.CylaTro.updateAll", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Finally
                    If Not TrAct Is Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    If Not AcadDocLock Is Nothing Then
                        AcadDocLock.Dispose()
                        AcadDocLock = Nothing
                    End If
                    isActive = False
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Updates block references that the caller already holds, with MasterToSlaveOnly False, so
    ''' masters push and slaves pull. Every item must be a BlockReference: any other type makes the
    ''' For Each cast throw, the empty Catch swallows it, and nothing is committed. The named-block
    ''' OMV rewrite does not run here; only the OMV step inside updateRefAtts does.
    ''' </summary>
    Public Shared Sub updateDBObjColl(ByRef AcadDoc As Document, ByRef BlRefColl As DBObjectCollection, ByVal updateOmvTags As Boolean)
        If Not AcadDoc Is Nothing AndAlso Not BlRefColl Is Nothing AndAlso BlRefColl.Count > 0 Then
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing

            Try
                isActive = True
                AcadDocLock = AcadDoc.LockDocument
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                For Each Bl As BlockReference In BlRefColl
                    updateRefAtts(AcadDoc, TrAct, Bl, False, updateOmvTags)
                Next
                TrAct.Commit()
            Catch ex As Exception
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If Not AcadDocLock Is Nothing Then
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
                isActive = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Accepts a mix of block and attribute IDs, so editing one attribute updates its whole block.
    ''' With updateOmvTags set, the named-block rewrite runs after the reference update for each
    ''' block.
    ''' </summary>
    Public Shared Sub updateDBObjColl(ByRef AcadDoc As Document, ByRef ObjIDColl As ObjectIdCollection, ByVal updateOmvTags As Boolean)
        If Not AcadDoc Is Nothing AndAlso Not ObjIDColl Is Nothing AndAlso ObjIDColl.Count > 0 Then
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            Dim BlTyp As Type = GetType(BlockReference)
            Dim AttTyp As Type = GetType(AttributeReference)

            Try
                isActive = True
                AcadDocLock = AcadDoc.LockDocument
                TrAct = AcadDoc.TransactionManager.StartTransaction()
                ' Holds the IDs of blocks already processed. A block reached through several of
                ' its attributes, or listed twice, is updated only once.
                Dim Proc As New ObjectIdCollection()
                For Each ID As ObjectId In ObjIDColl
                    ' The DXF-name test filters by class before opening, so other entity types in
                    ' the collection are never opened.
                    If ID.IsValid AndAlso ID.IsErased = False AndAlso Proc.Contains(ID) = False AndAlso _
                        (ID.ObjectClass.DxfName = "ATTRIB" OrElse ID.ObjectClass.DxfName = "INSERT") Then

                        Dim obj As DBObject = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ID, OpenMode.ForRead)
                        ' An attribute is replaced by its owning insert. GetType.Equals is an
                        ' exact type match, so derived types are not treated as these types.
                        If obj.GetType.Equals(AttTyp) Then obj = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, obj.OwnerId, OpenMode.ForRead)
                        If obj.GetType.Equals(BlTyp) AndAlso Proc.Contains(obj.ObjectId) = False Then
                            updateRefAtts(AcadDoc, TrAct, CType(obj, BlockReference), False, updateOmvTags)
                            If updateOmvTags Then updateDBObjectColl_OMVspecific(AcadDoc, TrAct, CType(obj, BlockReference))
                            Proc.Add(obj.ObjectId)
                        End If
                    End If
                Next
                TrAct.Commit()
            Catch ex As Exception
                ' Failures only print to the debug output. Without Commit, Dispose rolls back the
                ' whole batch.
                Diagnostics.Debug.Print("ERR")
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If Not AcadDocLock Is Nothing Then
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
                isActive = False
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Marks master blocks with the same values by drawing error lines between them
    ''' </summary>
    Public Shared Function markDoubleMasters(ByRef AcadDoc As Document, ByRef ObjIDColl As ObjectIdCollection, ByVal LayerName As String) As Integer

        ' Counts blocks, not lines: a group of n masters with the same key adds n. For example,
        ' three masters keyed "P-101" draw two lines and add 3.
        Dim icnt As Integer = 0 'number of erros found
        ' Set before the argument check, so the reset at the end always pairs with it.
        isActive = True

        If Not AcadDoc Is Nothing AndAlso Not ObjIDColl Is Nothing AndAlso ObjIDColl.Count > 0 Then
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing

            Try
                isActive = True
                AcadDocLock = AcadDoc.LockDocument
                TrAct = AcadDoc.TransactionManager.StartTransaction()

                ' Maps each upper-cased, trimmed key value to the IDs of all masters holding it.
                ' Collection keys compare without regard to case, which agrees with the
                ' upper-casing.
                Dim dict As New Microsoft.VisualBasic.Collection
                For Each ID As ObjectId In ObjIDColl
                    If ID.IsValid AndAlso ID.IsErased = False Then
                        ' Every ID must refer to a block reference. Any other object makes this
                        ' assignment throw, the error is reported, and nothing is committed.
                        Dim Bl As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, ID, OpenMode.ForRead)
                        Dim att As AttributeReference = getIDAttRef(TrAct, Bl, OpenMode.ForRead)
                        ' Slaves and blocks without the ID attribute are ignored. Only masters
                        ' take part in the duplicate check.
                        If Not att Is Nothing AndAlso isMaster(att.TextString) Then
                            Dim sAttRef As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(att.TextString, 0, "|").Trim
                            ' Masters whose key attribute is missing or empty all share this
                            ' placeholder key, so several of them are reported as duplicates of
                            ' each other.
                            Dim sAttVal As String = "<LEER>"
                            Dim AttValueToCompare As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, Bl.AttributeCollection, sAttRef, OpenMode.ForRead)
                            If Not AttValueToCompare Is Nothing Then
                                If AttValueToCompare.TextString.Length > 0 Then sAttVal = AttValueToCompare.TextString.ToUpper.Trim
                            End If
                            Dim ListOfIDs As ObjectIdCollection = Nothing
                            If dict.Contains(sAttVal) Then ' Collection has already an entry for sAttVal?
                                ' YES: add BlockID to the collection for the key sAttVal
                                DirectCast(dict(sAttVal), ObjectIdCollection).Add(Bl.ObjectId)
                            Else ' NO: create a new collection forr the key sAttVal
                                ListOfIDs = New ObjectIdCollection
                                ListOfIDs.Add(Bl.ObjectId)
                                dict.Add(Item:=ListOfIDs, Key:=sAttVal)
                            End If
                        Else
                            ' do nothing in case of a slave
                        End If
                    End If
                Next

                ' start analysing the duplicates dictionary
                Dim ErrLayerID As ObjectId = New ObjectId()
                Dim ModSp As BlockTableRecord = Nothing
                For Each List As ObjectIdCollection In dict
                    If List.Count > 1 Then ' handle every IDCollection with more than one Attributevalue but master-status
                        ' ErrLayerID starts as a null ObjectId, so the layer is created, and model
                        ' space opened for write, only when the first duplicate group appears.
                        ' With no duplicates the drawing is not changed.
                        If Not ErrLayerID.IsValid Then ErrLayerID = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, AcadDoc.Database, LayerName, 1S, -1, 0.5, "", False, True, 0S) ' if not already done, create layer for error lines
                        If ModSp Is Nothing Then ModSp = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForWrite) ' if not already done: open modelspace
                        ' draw a line between the blocks to mark them as an error
                        For i As Integer = 1 To List.Count - 1
                            ' Lines fan out from the first collected block to each of the others,
                            ' which gives n-1 lines for n duplicates.
                            drawErrLine(TrAct, ModSp, List.Item(0), List.Item(i), ErrLayerID)
                        Next
                        icnt = icnt + List.Count
                    End If
                Next

                TrAct.Commit()
            Catch ex As Exception
                TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error marking duplicate masters"), "TORTERIO.CylaTro.markDoubleMasters", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Finally
                If Not TrAct Is Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If Not AcadDocLock Is Nothing Then
                    AcadDocLock.Dispose()
                    AcadDocLock = Nothing
                End If
                isActive = False
            End Try
        End If

        ' Returns 0 when the arguments are rejected. If a later step throws, the count gathered so
        ' far is still returned even though no line was committed.
        isActive = False
        Return (icnt)
    End Function
    ''' <summary>
    ''' draw a Line on Errorlayer from the Block 1 to Block 2
    ''' </summary>
    Private Shared Sub drawErrLine(ByRef TrAct As Transaction, ByRef ModSp As BlockTableRecord, ByVal BlRefID1 As ObjectId, ByVal BlRefID2 As ObjectId, ByVal LayID As ObjectId)
        ' The line runs between the two insertion points on the given layer. It must be appended
        ' to model space and registered with the transaction to be kept on Commit. Invalid or
        ' erased IDs are skipped silently.
        If Not TrAct Is Nothing AndAlso Not ModSp Is Nothing Then
            If BlRefID1.IsValid AndAlso BlRefID1.IsErased = False AndAlso BlRefID2.IsValid AndAlso BlRefID2.IsErased = False Then
                Dim bl1 As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BlRefID1, OpenMode.ForRead)
                Dim bl2 As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BlRefID2, OpenMode.ForRead)
                Dim Ln As New Line(bl1.Position, bl2.Position)
                Ln.LayerId = LayID
                ModSp.AppendEntity(Ln)
                TrAct.AddNewlyCreatedDBObject(Ln, True)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Update Attributes for special Blocks
    ''' </summary>
    Private Shared Sub updateDBObjectColl_OMVspecific(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BlRef As BlockReference)
        ' Rewrites attributes of specific block definitions when one combined text was entered
        ' into several fields. The block name is matched upper-cased, and any exception is
        ' swallowed, so values already set stay in the caller's transaction.
        Dim Blname As String = ""
        Try
            If Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then

                Blname = TORTERIOAcadConn.TORTERIOAcTools.getBlockName(TrAct, BlRef, False).ToUpper

                Select Case Blname
                    Case "OMV_WF1F01"
                        Dim NennAttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "NENNWEITE_OMV01", OpenMode.ForRead) '_var03 soll Nennweite
                        Dim AnlAttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "ANLAGENKENNZAHL_OMV03", OpenMode.ForRead) '_var05 soll Anlagenkennzahl
                        Dim LeitAttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "LEITUNGSNUMMER_OMV04", OpenMode.ForRead) '_WF1F01_var07 soll Leitungsnummer
                        ' Runs only when ANLAGENKENNZAHL contains "-" and equals NENNWEITE or
                        ' LEITUNGSNUMMER, i.e. the combined text still sits in more than one
                        ' field. All three attributes must exist.
                        If Not NennAttRef Is Nothing AndAlso Not AnlAttRef Is Nothing AndAlso Not LeitAttRef Is Nothing AndAlso AnlAttRef.TextString.IndexOf("-") >= 0 AndAlso _
                            (NennAttRef.TextString = AnlAttRef.TextString OrElse AnlAttRef.TextString = LeitAttRef.TextString) Then
                            ' The ANLAGENKENNZAHL text is split at "-". The part before it goes to
                            ' NENNWEITE. From the part after it, Left takes 2 characters for
                            ' ANLAGENKENNZAHL and Mid from character 3 takes the rest for
                            ' LEITUNGSNUMMER. For example, "AB123" gives "AB" and "123".
                            Dim attext As String = AnlAttRef.TextString
                            ' For "50-AB123", ablage becomes "50" for NENNWEITE and linie becomes
                            ' "AB123".
                            Dim ablage As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(attext, 0, "-")
                            Dim linie As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(attext, 1, "-")
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "NENNWEITE_OMV01", ablage, False, False) '_WF1F01_var03 soll Nennweite
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "ANLAGENKENNZAHL_OMV03", Left(linie, 2), False, False) '_WF1F01_var05 soll Anlagenkennzahl
                            ' When the remainder has fewer than three characters, LEITUNGSNUMMER
                            ' keeps its old value. That is still the full combined text if it was
                            ' the equal field that triggered the rewrite.
                            If linie.Length >= 3 Then TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "LEITUNGSNUMMER_OMV04", Mid(linie, 3), False, False) '_WF1F01_var07 soll Leitungsnummer
                            ' The name is cleared, and both separator fields get "-", so the split
                            ' parts display joined.
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "NAME", "", False, False) '_WF1F01_var10 soll Leitungsbeschreibung
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT_OMV02", "-", False, False) '_WF1F01_var13 soll Bindestrich
                            TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT_OMV05", "-", False, False) '_WF1F01_var17 soll Bindestrich
                        End If

                    Case "OMV_6Q2C23", "OMV_6Q2C24"
                        Dim Nennw1 As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "END_1_NOM_DIA", OpenMode.ForRead) '_var03
                        Dim FText As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "TXT", OpenMode.ForRead) '_var13 Bindestrich
                        Dim Nennw2 As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, "END_2_NOM_DIA", OpenMode.ForRead) '_var04
                        If Not Nennw1 Is Nothing AndAlso Not FText Is Nothing AndAlso Not Nennw2 Is Nothing Then
                            Dim attext As String = ""
                            ' Triggers when any two of the three texts are equal. The first of
                            ' END_1 and END_2 that contains "/" supplies the combined text.
                            If Nennw1.TextString = FText.TextString OrElse Nennw2.TextString = FText.TextString OrElse Nennw1.TextString = Nennw2.TextString Then
                                If Nennw1.TextString.IndexOf("/") >= 0 Then
                                    attext = Nennw1.TextString
                                ElseIf Nennw2.TextString.IndexOf("/") >= 0 Then
                                    attext = Nennw2.TextString
                                End If
                            End If
                            ' For example, END_1 "100/80" gives END_1 "100", TXT "/" and END_2
                            ' "80". With no "/" in either field, attext stays empty and nothing is
                            ' written.
                            If attext.Length > 0 Then
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "END_1_NOM_DIA", TORTERIOTools.TORTERIOString.TORTERIO_StringPart(attext, 0, "/"), False, False) '_var03
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "TXT", "/", False, False) '_var13 Bindestrich
                                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, "END_2_NOM_DIA", TORTERIOTools.TORTERIOString.TORTERIO_StringPart(attext, 1, "/"), False, False) '_var04
                            End If
                        End If

                    Case Else

                End Select

            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' start the update of referenced attributes values for the given BlockReference in the given Document
    ''' </summary>
    ''' <param name="AcadDoc">the document the block is in</param>
    ''' <param name="TrAct">the transaction object </param>
    ''' <param name="BlRef">the blockreference</param>
    ''' <param name="MasterToSlaveOnly">only updates masters, if true, slaves if false</param>
    Private Shared Function updateRefAtts(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef BlRef As BlockReference, _
                                          ByVal MasterToSlaveOnly As Boolean, ByVal UpdateOmvTags As Boolean) As Boolean
        ' Returns True when at least one block with a matching key value was found and copied to
        ' or from. Whatever else happens, every block passing the name filter has its formulas
        ' recalculated at the end.
        Dim ReturnVal As Boolean = False

        Try
            'check validity
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing AndAlso _
                Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then

                'check if the block is a valid block for this method
                If isValidBlockName(BlRef.Name.ToUpper) Then

                    'update OMV specific blockattributes
                    If UpdateOmvTags Then
                        ' Runs before the key value is read, so any attribute it changes is what
                        ' the lookup and copy below see.
                        If OMVspecific.isToUpdate(TrAct, BlRef.AttributeCollection) Then
                            OMVspecific.updateAttributes(TrAct, BlRef.AttributeCollection, Nothing)
                        End If
                    End If

                    ' The ID text needs at least one "|". Blocks without it skip matching but
                    ' still get the final formula recalculation.
                    Dim BlRefID_AttrRef As AttributeReference = getIDAttRef(TrAct, BlRef, OpenMode.ForRead)
                    If Not BlRefID_AttrRef Is Nothing AndAlso TORTERIOTools.TORTERIOString.TORTERIO_CharCount(BlRefID_AttrRef.TextString, "|") >= 1 Then
                        'check if it is a master
                        Dim IsMaster As Boolean = CylaTro.isMaster(BlRefID_AttrRef.TextString)

                        ' Masters always look for partners. Slaves do so only when
                        ' MasterToSlaveOnly is False, as in both updateDBObjColl overloads.
                        If IsMaster OrElse MasterToSlaveOnly = False Then
                            'get the slaveblocks to update
                            Dim mSlaBlNam As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BlRefID_AttrRef.TextString, 2, "|").Trim
                            ' An empty third part falls back to the loaded block-name filter. For
                            ' example, "NR|M|" searches every block that filter accepts.
                            If mSlaBlNam.Length = 0 Then mSlaBlNam = CylaTroLoad.BlockNameFilterStr
                            Dim mMastID As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BlRefID_AttrRef.TextString, 0, "|").Trim

                            'check the master's relevant bloc-attribute value which is used to match the slave block
                            Dim mBlRefID_MastVal_AttrRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, mMastID, OpenMode.ForRead)
                            ' A master without a key value is never linked, so empty keys cannot
                            ' pair unrelated blocks.
                            If Not mBlRefID_MastVal_AttrRef Is Nothing AndAlso mBlRefID_MastVal_AttrRef.TextString.Length > 0 Then
                                Dim masterAttrValue As String = mBlRefID_MastVal_AttrRef.TextString.Trim

                                ' Searches the whole drawing without prompting for blocks whose
                                ' names match the partner filter. BlRef itself is in this set if
                                ' its own name matches.
                                Dim UpdSSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, mSlaBlNam, "*", False, False, "")
                                If Not UpdSSet Is Nothing AndAlso UpdSSet.GetObjectIds.Length > 0 Then
                                    For Each oID As ObjectId In UpdSSet.GetObjectIds
                                        If oID.IsValid AndAlso oID.IsErased = False Then
                                            Dim bl As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, oID, OpenMode.ForRead)
                                            ' The candidate's key comes from its own ID text, so
                                            ' master and slave may store the shared value under
                                            ' different tags.
                                            Dim sSlaveID As String = getIDAttValue(TrAct, bl)
                                            If sSlaveID.Trim = masterAttrValue Then
                                                ' On the master path the master's formulas run first
                                                ' so partners receive computed values. The copy
                                                ' follows, and then the partner's own formulas.
                                                If IsMaster Then
                                                    ' Update master block
                                                    TORTERIOBlockCalcFormulas.AttribAktualisierungEinzel(AcadDoc, TrAct, CType(BlRef, Entity))

                                                    ' then update the corresponding slave block
                                                    copyAttributes(TrAct, BlRef, bl) 'copy all tags which are also tags in the other block
                                                    TORTERIOBlockCalcFormulas.AttribAktualisierungEinzel(AcadDoc, TrAct, CType(bl, Entity)) 'update slave block formulas
                                                Else
                                                    ' A slave pulls from each matching block in turn.
                                                    ' With several matches, the last one in the
                                                    ' selection set decides the values.
                                                    copyAttributes(TrAct, bl, BlRef)
                                                End If

                                                ReturnVal = True
                                            End If
                                        End If
                                    Next

                                End If
                            End If
                        End If
                    End If
                    ' bring the block to the new state 
                    TORTERIOBlockCalcFormulas.AttribAktualisierungEinzel(AcadDoc, TrAct, CType(BlRef, Entity))
                Else
                    'nothing
                End If
            End If

        Catch ex As Exception
            ' Errors are logged and reported. ReturnVal keeps whatever it had reached before the
            ' failure.
            Diagnostics.Debug.Print("ERR4:" & ex.Message)
            TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error updating referenced Blocks"), "TORTERIO.CylaTro.isSlaveBlock", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
        End Try

        Return ReturnVal

    End Function

    ''' <summary>
    ''' Check correct block-name
    ''' </summary>
    Friend Shared Function isValidBlockName(ByVal BlockName As String) As Boolean
        ' Empty or blank names never pass. A filter array of exactly one "*" accepts every name
        ' without pattern matching; otherwise Like patterns are tried against the upper-cased name
        ' and the first hit wins, e.g. "PUMP_01" passes with "PUMP*".
        Dim ReturnValue As Boolean = False
        Dim sName As String = BlockName.Trim.ToUpper
        If sName.Length > 0 Then
            If CylaTroLoad.BlockNameFilterArr.Length = 1 AndAlso CylaTroLoad.BlockNameFilterArr(0) = "*" Then
                ReturnValue = True
            Else
                For Each BlFilter As String In CylaTroLoad.BlockNameFilterArr
                    If sName Like BlFilter Then
                        ReturnValue = True
                        Exit For
                    End If
                Next
            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Find matching attribute-tags by name and copy value from sourceblock attribtue
    ''' to destination block attribkute
    ''' </summary>
    Private Shared Sub copyAttributes(ByRef TrAct As Transaction, ByRef SourceBlRef As BlockReference, ByRef DestBlRef As BlockReference)
        ' Copies by tag: each source attribute goes to the destination attribute with the same
        ' tag. Tags that the destination lacks are skipped without error.
        If Not TrAct Is Nothing AndAlso Not SourceBlRef Is Nothing AndAlso Not DestBlRef Is Nothing Then
            'is valid Block-Reference
            If Not SourceBlRef.AttributeCollection Is Nothing AndAlso Not DestBlRef.AttributeCollection Is Nothing Then
                'check all attributes (trough attr-collection)
                For Each AID As ObjectId In SourceBlRef.AttributeCollection
                    Dim ArefSrc As AttributeReference
                    ' Each attribute has its own Try, so one failing attribute does not stop the
                    ' rest.
                    Try
                        ArefSrc = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AID, OpenMode.ForRead)
                        ' The tag is upper-cased before comparing, so an ID tag in any letter case
                        ' is excluded.
                        If ArefSrc.Tag.ToUpper <> RefAttTagStr Then 'do not change the ID-Tag!
                            BlockRefSetAttValue(TrAct, DestBlRef.AttributeCollection, ArefSrc.Tag, ArefSrc.TextString)
                        End If
                    Catch ex As Exception
                        Diagnostics.Debug.Print("ERR2:" & ex.Message)
                    End Try
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Set Attribute Value of the referenced Tag in the given AttributeCollection
    ''' </summary>
    Private Shared Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, ByVal NewValue As String) As Boolean
        ' Returns True when the target attribute exists, whether it was changed or already equal.
        ' Returns False when it is missing, the tag is blank, or an error occurred.
        Dim ReturnValue As Boolean = False
        Try
            'get attref
            If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
                Dim BlRefAtt_AttRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForWrite)
                ' Fallback for tags written with "=": "DN=xyz" retries the lookup with "DN".
                If BlRefAtt_AttRef Is Nothing AndAlso TagString.Contains("=") Then BlRefAtt_AttRef = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttColl, Split(TagString, "=")(0), OpenMode.ForWrite)
                'set attribute values

                If Not BlRefAtt_AttRef Is Nothing AndAlso BlRefAtt_AttRef.TextString <> NewValue Then
                    BlRefAtt_AttRef.TextString = NewValue
                    ReturnValue = True
                ElseIf Not BlRefAtt_AttRef Is Nothing Then
                    ReturnValue = True
                End If
            End If
        Catch ex As Exception
            Diagnostics.Debug.Print("ERR3:" & ex.Message)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' get the ID value of a given blockReference as String
    ''' </summary>
    Private Shared Function getIDAttValue(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As String
        ' Returns the raw, untrimmed value of the attribute named in part 0 of the ID text. For
        ' example, ID "NR|S|" with NR = "P-101" gives "P-101". The result is an empty string when
        ' any step fails, and callers trim it.
        Dim ReturnValue As String = ""
        If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing AndAlso Not BlRef.AttributeCollection Is Nothing Then

            Dim BlRefID_AttrRef As AttributeReference = getIDAttRef(TrAct, BlRef, OpenMode.ForRead)
            If Not BlRefID_AttrRef Is Nothing AndAlso TORTERIOTools.TORTERIOString.TORTERIO_CharCount(BlRefID_AttrRef.TextString, "|") >= 1 Then
                Dim mMastID As String = TORTERIOTools.TORTERIOString.TORTERIO_StringPart(BlRefID_AttrRef.TextString, 0, "|").Trim

                'check the master's relevant bloc-attribute value which is used to match the slave block
                Dim mBlRefID_MastVal_AttrRef As AttributeReference = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, mMastID, OpenMode.ForRead)
                If Not mBlRefID_MastVal_AttrRef Is Nothing AndAlso mBlRefID_MastVal_AttrRef.TextString.Length > 0 Then
                    ReturnValue = mBlRefID_MastVal_AttrRef.TextString
                End If
            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' get the Attreference to the IDTag in the given Blockreference
    ''' </summary>
    ''' <param name="TrAct">the transaction</param>
    ''' <param name="BlRef">the blockrefrence</param>
    Private Shared Function getIDAttRef(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, ByVal OpenMode As OpenMode) As AttributeReference
        ' Returns Nothing for erased blocks, blocks without the ID tag, or on error. Errors are
        ' logged only and not shown to the user.
        Dim ReturnValue As AttributeReference = Nothing

        Try
            If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing AndAlso Not BlRef.IsErased AndAlso Not BlRef.AttributeCollection Is Nothing Then
                ReturnValue = TORTERIOAcadConn.TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, RefAttTagStr, OpenMode)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error evaluating ID_Attribute"), "TORTERIO.CylaTro.getIDAttRef", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly, False, Nothing)
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' find if the given blockreference is a master 
    ''' </summary>
    ''' <param name="TrAct">the transacttion</param>
    ''' <param name="BlRef">the blockreference object</param>
    Private Shared Function isMasterBlock(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        ' False when the block has no ID attribute. Errors are logged only.
        Dim ReturnValue As Boolean = False
        Try
            Dim BlRefID_AttrRef As AttributeReference = getIDAttRef(TrAct, BlRef, OpenMode.ForRead)
            If Not BlRefID_AttrRef Is Nothing Then
                ReturnValue = isMaster(BlRefID_AttrRef.TextString)
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error evaluating Master/Slave"), "TORTERIO.CylaTro.isMasterBlock", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly, False, Nothing)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' check if the given ID attribute string marks a master
    ''' </summary>
    Private Shared Function isMaster(ByVal IDAttString As String) As Boolean
        ' Case-insensitive substring test, so the marker must sit between two pipes: "NR|m|PUMP*"
        ' is a master, "NR|M" is not. A text containing both "|M|" and "|S|" counts as master and
        ' slave alike.
        Return IDAttString.ToUpper.IndexOf("|M|") >= 0
    End Function

    ''' <summary>
    ''' find if the given blockreference is a slave 
    ''' </summary>
    ''' <param name="TrAct">the transaction object</param>
    ''' <param name="BlRef">the Blockreference object</param>
    Private Shared Function isSlaveBlock(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        ' Same lookup as isMasterBlock but for the slave marker. A block lacking the ID attribute
        ' is neither master nor slave.
        Dim ReturnValue As Boolean = False

        Try
            Dim BlRefID_AttrRef As AttributeReference = getIDAttRef(TrAct, BlRef, OpenMode.ForRead)
            If Not BlRefID_AttrRef Is Nothing Then
                ReturnValue = isSlave(BlRefID_AttrRef.TextString)
            End If

        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd(getResStr("Error evaluating Master/Slave"), "TORTERIO.CylaTro.isSlaveBlock", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.LogOnly, False, Nothing)
        End Try

        Return ReturnValue
    End Function

    ''' <summary>
    ''' check if the given ID attribute string marks a slave
    ''' </summary>
    Private Shared Function isSlave(ByVal IDAttString As String) As Boolean
        ' Like isMaster, it needs "|S|" with pipes on both sides, compared without regard to case.
        Return IDAttString.ToUpper.IndexOf("|S|") >= 0
    End Function

End Class
