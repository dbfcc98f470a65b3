' Finds the one title block reference in model space and rewrites tag-number attributes of a given
' attribute collection from that collection's own values. getSkBlockRefID scans the block table
' for the first definition whose name fits the wildcard pattern. It keeps only that definition's
' direct insertions in model space and accepts a result only when exactly one exists, caching it
' in two shared fields together with the drawing file name. getSkAttributes reads the attributes
' of that reference, and isToUpdate and updateAttributes work on the collection passed in, all
' inside the caller's transaction. Problems are reported through TORTERIOMessaging instead of
' being thrown.
Imports Autodesk.AutoCAD.DatabaseServices
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools

Public Class OMVspecific

#Region "ELVONIA specific fixed strings"
    ''' <summary>
    ''' Compared with Like against the uppercased definition name, so the match ignores case and the
    ''' trailing * accepts any suffix.
    ''' </summary>
    Const pElvoniaSkBlockNameLike As String = "SK-EDMS_ELVONIA-PK_STANDARD*"
    ''' <summary>
    ''' Each tag is enclosed in semicolons so that isToUpdate matches whole tags only: ";PLANTCODE;"
    ''' is found, while a tag PLANT, searched as ";PLANT;", is not.
    ''' </summary>
    Const pElvoniaAttTagString As String = ";TAG_NUMMER_NORM;BHG_MAINGROUP;PLANTCODE;PLANTMEMBER;TAG_STANDARD_ELVONIA;"
    ''' <summary>
    ''' Shared by every caller and every drawing, so before the cached ID is reused it is checked
    ''' against pCachedSkAttributes_DwgName. Only a successful lookup writes these two fields.
    ''' </summary>
    Private Shared pCachedSkBlRefID As ObjectId = ObjectId.Null
    Private Shared pCachedSkAttributes_DwgName As String = ""
#End Region

#Region "ELVONIA specific functions"
    ''' <summary>
    ''' True as soon as one attribute tag is in pElvoniaAttTagString; invalid or erased attribute
    ''' IDs are skipped.
    ''' </summary>
    Friend Shared Function isToUpdate(ByRef TrAct As Transaction, ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection) As Boolean
        Dim ReturnValue As Boolean = False
        Dim tmpAttributeReference As AttributeReference
        If TrAct IsNot Nothing AndAlso AttColl IsNot Nothing AndAlso AttColl.Count > 0 Then
            For Each AttID As ObjectId In AttColl
                If AttID.IsValid AndAlso Not AttID.IsErased Then
                    tmpAttributeReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, AttID, OpenMode.ForRead)
                    If pElvoniaAttTagString.Contains(";" & tmpAttributeReference.Tag.ToUpper & ";") Then
                        ReturnValue = True
                    End If
                End If
                If ReturnValue Then Exit For
            Next
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns Nothing when no single title block is found or when it has no attributes. In that
    ''' case the Finally block logs a message, and after an exception that message follows the one
    ''' from Catch.
    ''' </summary>
    Public Shared Function getSkAttributes(ByRef TrAct As Transaction, ByRef AcadDocDB As Database) As Autodesk.AutoCAD.DatabaseServices.AttributeCollection
        Dim ReturnValue As Autodesk.AutoCAD.DatabaseServices.AttributeCollection = Nothing
        Try
            Dim tmpBRefID As ObjectId = getSkBlockRefID(TrAct, AcadDocDB)
            If tmpBRefID.IsValid Then
                Dim tmpBRef As BlockReference = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tmpBRefID, OpenMode.ForRead)
                If tmpBRef IsNot Nothing AndAlso tmpBRef.AttributeCollection IsNot Nothing AndAlso tmpBRef.AttributeCollection.Count > 0 Then
                    ReturnValue = tmpBRef.AttributeCollection
                End If
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error evaluating TitleBlock in the drawing, values for TAG-Numbers may be wrong",
                                        "TORTERIO.CylaTro.OMVspecific.getSkAttributes", ex, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
        Finally
            If ReturnValue Is Nothing Then
                TORTERIOMessaging.MessageAdd("Unknown error evaluating TitleBlock in the drawing, values for TAG-Numbers may be wrong",
                                        "TORTERIO.CylaTro.OMVspecific.getSkAttributes", Nothing, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
            End If
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns ObjectId.Null unless exactly one qualifying reference exists. A failed lookup leaves
    ''' the cache unchanged, so the full scan runs again on the next call.
    ''' </summary>
    Public Shared Function getSkBlockRefID(ByRef TrAct As Transaction, ByRef AcadDocDB As Database) As ObjectId
        Dim ReturnValue As ObjectId = ObjectId.Null
        Try
            ' AndAlso short-circuits, so ObjectClass is read only for a valid ID. The INSERT check
            ' and the file-name comparison reject a cached ID that no longer belongs to a block
            ' reference or that came from another drawing.
            If pCachedSkBlRefID.IsValid AndAlso pCachedSkBlRefID.ObjectClass.DxfName = "INSERT" AndAlso AcadDocDB.Filename = pCachedSkAttributes_DwgName Then
                ReturnValue = pCachedSkBlRefID
            Else
                ' Opens the block table without erased objects (openErased False) and even on a
                ' locked layer (forceOpenOnLockedLayer True).
                Dim tmpBlockTable As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead, False, True)
                Dim tmpBlockTableRec As BlockTableRecord
                ' Each insertion's owner is compared with this ID, which discards insertions
                ' placed in paper space layouts.
                Dim tmpSystemModell As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.getModelSpaceID(AcadDocDB)
                For Each BTId As ObjectId In tmpBlockTable
                    If BTId.IsValid AndAlso Not BTId.IsErased Then
                        tmpBlockTableRec = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, BTId, OpenMode.ForRead)
                        If tmpBlockTableRec IsNot Nothing AndAlso tmpBlockTableRec.Name.ToUpper Like pElvoniaSkBlockNameLike Then
                            ' directOnly True returns only direct insertions of this definition,
                            ' not references nested inside other blocks.
                            Dim tmpObjIDColl As ObjectIdCollection = tmpBlockTableRec.GetBlockReferenceIds(True, False)
                            Dim tmpObjIDItemCol As New ObjectIdCollection
                            Dim tmpObjIDItem As ObjectId
                            Dim tmpBlockRef As BlockReference
                            If tmpObjIDColl IsNot Nothing AndAlso tmpObjIDColl.Count > 0 Then
                                For Each tmpObjIDItem In tmpObjIDColl
                                    tmpBlockRef = TORTERIOAcadConn.TORTERIOAcTools.getObjectByObjectID(TrAct, tmpObjIDItem, OpenMode.ForRead)
                                    If tmpBlockRef.BlockId = tmpSystemModell Then
                                        tmpObjIDItemCol.Add(tmpObjIDItem)
                                    End If
                                Next
                                ' Only a single model-space insertion is accepted. With none or
                                ' several, a message is logged and the result stays Null.
                                Select Case tmpObjIDItemCol.Count
                                    Case 0
                                        TORTERIOMessaging.MessageAdd("No TitleBlock in the drawing (in ModelSpace) found!",
                                                                "TORTERIO.CylaTro.OMVspecific.getSkBlockRef", Nothing, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
                                    Case 1
                                        ReturnValue = tmpObjIDItemCol(0)
                                        pCachedSkBlRefID = ReturnValue
                                        pCachedSkAttributes_DwgName = AcadDocDB.Filename
                                    Case Is > 1
                                        TORTERIOMessaging.MessageAdd("More than one TitleBlock in the drawing (in ModelSpace)",
                                                                "TORTERIO.CylaTro.OMVspecific.getSkBlockRef", Nothing, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
                                End Select
                            End If
                            ' Leaves the scan after the first matching definition, even when it
                            ' has no insertions, so later definitions matching the pattern are
                            ' never examined.
                            Exit For
                        End If
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error evaluating TitleBlock in the drawing, values for TAG-Numbers may be wrong",
                                        "TORTERIO.CylaTro.OMVspecific.getSkBlockRef", ex, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
        Finally
            ' Also runs after the 0 and >1 cases, so each failed lookup logs this general message
            ' in addition to the specific one.
            If Not ReturnValue.IsValid Then
                TORTERIOMessaging.MessageAdd("Unknown error evaluating TitleBlock in the drawing, values for TAG-Numbers may be wrong",
                                        "TORTERIO.CylaTro.OMVspecific.getSkBlockRef", Nothing, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
            End If
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Returns False when the number cannot be parsed, a required attribute is missing or an
    ''' exception occurs. Otherwise it returns True after writing the rebuilt numbers into AttColl.
    ''' </summary>
    Friend Shared Function updateAttributes(ByRef TrAct As Transaction, ByRef AttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection, ByRef SkAttColl As Autodesk.AutoCAD.DatabaseServices.AttributeCollection) As Boolean
        Dim ReturnValue As Boolean = True
        Try
            Dim tmpBool As Boolean = True
            ' The four number attributes are concatenated, so whichever of them the block carries
            ' supplies the raw number.
            Dim tmpNUMMER As String = BlockRefGetAttValue(TrAct, AttColl, "NUMMER") & BlockRefGetAttValue(TrAct, AttColl, "NUMMER_ELVONIA01") & BlockRefGetAttValue(TrAct, AttColl, "TAG_NUMMER_ELVONIA02") &
                BlockRefGetAttValue(TrAct, AttColl, "PROZESSGROESSENNUMMER_ELVONIA02")
            Dim tmpAnlageNr As String = ""

            tmpBool = tmpNUMMER.Trim.Length > 0
            If tmpBool Then
                tmpBool = False
                Dim tmpNummerRest As String = tmpNUMMER.Trim
                ' Parsing strips leading digits, then leading non-digits, and then needs at least
                ' three digits. Example: "12AB345X" becomes "AB345X", then "345X", which holds
                ' three digits, so tmpNUMMER becomes "345X". "12AB" ends empty and fails.
                While tmpNummerRest.Length > 0
                    If "0123456789".Contains(Left(tmpNummerRest, 1)) Then
                        tmpNummerRest = Mid(tmpNummerRest, 2)
                    Else
                        Exit While
                    End If
                End While
                ' A number made only of digits, such as "12345", would otherwise be stripped to
                ' nothing. It is restored from the original and then kept whole.
                If tmpNummerRest.Trim.Length = 0 Then
                    tmpNummerRest = tmpNUMMER
                End If
                While tmpNummerRest.Length > 0
                    If Not "0123456789".Contains(Left(tmpNummerRest, 1)) Then
                        tmpAnlageNr &= Left(tmpNummerRest, 1).ToUpper
                        tmpNummerRest = Mid(tmpNummerRest, 2)
                    Else
                        Exit While
                    End If
                End While
                Dim tmpFuncCrossCount As Integer = 0
                Dim tmpNummerCount As Integer = 0
                While tmpNummerCount < tmpNummerRest.Length
                    If "0123456789".Contains(Mid(tmpNummerRest, tmpNummerCount + 1, 1)) Then
                        tmpFuncCrossCount += 1
                        tmpNummerCount += 1
                    Else
                        Exit While
                    End If
                End While
                ' Only here does tmpBool turn True again. Fewer than three digits leave it False,
                ' and TAG_NUMMER_NORM then gets the failure text.
                If tmpFuncCrossCount >= 3 Then
                    tmpNUMMER = tmpNummerRest.Trim
                    tmpBool = True
                End If
            End If

            Dim tmpPlantCode As String = ""
            Dim tmpPlantMember As String = ""
            Dim tmpBHGMainGroup_C As String = ""
            Dim tmpBHGMainGroup_DE As String = ""
            Dim tmpTAGStandard As String = ""
            ' Each check runs only while the previous ones passed. PLANTCODE needs at least five
            ' characters because Left(…, 2) and Mid(…, 3, 3) below take characters 1 to 5.
            ' PLANTMEMBER and TAG_STANDARD_ELVONIA are read without a check.
            If tmpBool Then
                tmpPlantCode = BlockRefGetAttValue(TrAct, AttColl, "PLANTCODE").Trim
                tmpBool = tmpPlantCode.Length >= 5
            End If
            If tmpBool Then
                tmpPlantMember = BlockRefGetAttValue(TrAct, AttColl, "PLANTMEMBER").Trim
            End If
            If tmpBool Then
                tmpBHGMainGroup_DE = BlockRefGetAttValue(TrAct, AttColl, "BAUHAUPTGRUPPE_ELVONIA01").Trim
                tmpBool = tmpBHGMainGroup_DE.Length > 0
            End If
            If tmpBool Then
                tmpBHGMainGroup_C = BlockRefGetAttValue(TrAct, AttColl, "BHG_MAINGROUP").Trim
                tmpBool = tmpBHGMainGroup_C.Length > 0
            End If
            If tmpBool Then
                tmpTAGStandard = BlockRefGetAttValue(TrAct, AttColl, "TAG_STANDARD_ELVONIA").Trim
            End If
            If tmpBool Then
                Dim tmpTAGNummerNeuString As String = ""
                ' Val of an empty or non-numeric attribute is 0, so a block without
                ' TAG_STANDARD_ELVONIA is built with standard 0.
                Select Case Val(tmpTAGStandard)
                    Case 0
                        tmpTAGNummerNeuString = tmpBHGMainGroup_DE & tmpNUMMER
                    Case 1
                        tmpTAGNummerNeuString = Mid(tmpPlantCode, 3, 3) & tmpBHGMainGroup_DE & tmpNUMMER
                End Select
                ' The attributes are tried in this order, and the next one is written only when
                ' the previous call returns False; under standard 0
                ' PROZESSGROESSENNUMMER_ELVONIA02 gets only the bare number.
                If tmpTAGNummerNeuString.Length = 0 Then
                    ' Another standard builds no number, so the stored one is kept.
                ElseIf Not TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "NUMMER", tmpTAGNummerNeuString, False, False) Then
                    If Not TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "TAG_NUMMER_ELVONIA02", tmpTAGNummerNeuString, False, True) Then
                        If Not TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "NUMMER_ELVONIA01", tmpTAGNummerNeuString, False, True) Then
                            Select Case Val(tmpTAGStandard)
                                Case 0
                                    TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "PROZESSGROESSENNUMMER_ELVONIA02", tmpNUMMER, False, True)
                                Case 1
                                    TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "PROZESSGROESSENNUMMER_ELVONIA02", tmpTAGNummerNeuString, False, True)
                            End Select
                        End If
                    End If
                End If
                ' Written whatever the standard is. Example: PLANTCODE "AB123", BHG_MAINGROUP "X",
                ' BAUHAUPTGRUPPE_ELVONIA01 "Y" and number "345" give "AB" & "X" & "123" & "Y" &
                ' "345" = "ABX123Y345". Under standard 1 the number written above is "123Y345".
                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "TAG_NUMMER_NORM", Left(tmpPlantCode, 2) & tmpBHGMainGroup_C & Mid(tmpPlantCode, 3, 3) & tmpBHGMainGroup_DE & tmpNUMMER, False, True)
            Else
                ' The failure is made visible in the drawing itself, and the caller sees False.
                TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, AttColl, "TAG_NUMMER_NORM", "not evaluated, missing input", False, False)
                ReturnValue = False
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd("Unknown error updating values for TAG-Numbers",
                                    "TORTERIO.CylaTro.OMVspecific.updateAttributes", ex, TORTERIOMessaging.MsgTypes.Disabled_3, False, Nothing)
            ReturnValue = False
        End Try
        Return ReturnValue
    End Function
#End Region


End Class
