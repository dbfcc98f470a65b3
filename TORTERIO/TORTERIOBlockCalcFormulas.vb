Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOTools.TORTERIOString

Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

''' <summary>
''' Fills attribute text from templates written into each attribute's tag.
''' AttribAktualisierungEinzel takes every attribute of a block reference and hands its tag to
''' GetAutoString. GetAutoString replaces each "$...$" field with a date or time, the user, machine
''' or drawing name, or a property of another attribute or of the block itself; GetAutoString_Attrib
''' and GetAutoString_Block supply those properties, and LeftNext splits the fields. FormelEvalAll
''' then evaluates "|formula|format|" sections through LISP, and the attribute is rewritten only
''' when the result differs. InsertMarkBlock is separate: it places a marker block over a referenced
''' block and scales it to that block's extents.
''' </summary>
Public Class TORTERIOBlockCalcFormulas


    Private Shared Function GetAutoString(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByVal TagString As String, ByVal TextString As String, ByRef BlRef As BlockReference, ByRef Attributes As AttributeCollection) As String
        Dim GsCnt As Integer
        Dim stRc As String = ""
        Dim stAttName As String = ""
        Dim stWert As String = "", stFormat As String = ""
        Dim stGST As String = ""       'Gesamtstring
        Dim Ende As Integer
        GsCnt = 0
        ' GsCnt is the position of the closing "$" of the last pair handled, so each pass searches
        ' only the text after it.
        While InStr(GsCnt + 1, TagString, "$") > 0
            Dim Start As Integer = InStr(GsCnt + 1, TagString, "$") + 1
            ' The closing "$" is searched from Start + 1, so a pair found here always has Ende >
            ' Start.
            Ende = InStr(Start + 1, TagString, "$")
            If Ende > Start Then
                ' im String steht "$x$irgendwas$"..x....DATE,SHORTDATE,LONGDATE,SHORTTIME,LONGTIME....ersetzen
                stGST = Mid(TagString, Start, Ende - Start)
                Select Case stGST.ToUpper
                    Case "DATE"
                        stGST = Format(Date.Now, "yyyy-MM-dd")
                    Case "LONGDATE"
                        stGST = Format(Date.Now, "dddd,  d.MMM yyyy")
                    Case "LONGTIME"
                        stGST = Format(Date.Now, "HH:mm:ss")
                    Case "SHORTDATE"
                        stGST = Format(Date.Now, "yy.M.d")
                    Case "SHORTTIME"
                        stGST = Format(Date.Now, "H:m")
                    Case "USERNAME"
                        stGST = System.Environment.UserName
                    Case "COMPUTERNAME"
                        stGST = System.Environment.MachineName
                    Case "DWGNAME"
                        stGST = AcadDoc.Name
                    Case "SPACE"
                        stGST = " "                 'Leerzeichen -->> imString
                    Case Else

                        ' A field such as "ATT;LAENGE;WERT2;0.00" yields typ "ATT", the name
                        ' "LAENGE", the value "WERT2" and the format "0.00". A block field has no
                        ' name, so "BL;X;0.0" yields typ "BL", the value "X" and the format "0.0".
                        Dim typ As String = LeftNext(stGST) 'ATT oder BL
                        If UCase(typ) = "ATT" Then
                            stAttName = LeftNext(stGST)
                        End If
                        stWert = LeftNext(stGST) 'Wert, teilweise X,Y,Height
                        stFormat = LeftNext(stGST) 'Format
                        Select Case UCase(typ)
                            Case "ATT"
                                stGST = GetAutoString_Attrib(stAttName, stWert, stFormat, TrAct, Attributes)
                            Case "BL"
                                stGST = GetAutoString_Block(stWert, stFormat, TrAct, BlRef)
                            Case Else
                                stGST = "(nicht erkannt <" & stGST & ">)"
                        End Select
                End Select

                ' The literal text before the opening "$" is added in front of the replacement.
                ' For "A$SPACE$B", Start is 3 and Ende is 8, so "A" and " " are added, GsCnt
                ' becomes 8 and the tail "B" is added after the loop.
                stRc = stRc & Mid(TagString, GsCnt + 1, Start - (GsCnt + 1) - 1) & stGST
                GsCnt = Ende
            Else
                ' An unpaired "$" ends the search; the rest is taken from the last pair's end.
                Ende = GsCnt
                GsCnt = Len(TagString) + 1
            End If
        End While
        ' A tag with no complete "$" pair leaves stRc empty, so the attribute keeps its current
        ' text. The same happens when the fields expand to nothing and no text precedes them.
        If stRc = "" Then
            stRc = TextString
        Else
            stRc = stRc & Mid(TagString, Ende + 1)
            ' Formula sections are evaluated only after all "$" fields are expanded, so a formula
            ' can contain values taken from other attributes.
            stRc = FormelEvalAll(AcadDoc, stRc)
        End If
        Return stRc
    End Function
    Private Shared Function GetAutoString_Attrib(ByVal stName As String, ByVal stWert As String, ByVal stFormat As String, ByRef TrAct As Transaction, ByVal Attributes As AttributeCollection) As String
        Dim stRc As String = ""
        Dim sTgName As String
        ' Only the part before "=" takes part in the match, trimmed and uppercased, so " Laenge=5
        ' " searches for "LAENGE".
        If InStr(stName, "=") > 0 Then
            sTgName = Left(stName, InStr(stName, "=") - 1)
        Else
            sTgName = stName
        End If


        sTgName = sTgName.Trim.ToUpper

        Dim Attr As AttributeReference
        Attr = Nothing
        For Each ObjId As ObjectId In Attributes
            If ObjId.IsValid Then
                If Not ObjId.IsErased Then
                    Attr = getObjectByObjectID(TrAct, ObjId, OpenMode.ForRead)
                    ' Attr is reset to Nothing on every mismatch, so after the loop it holds
                    ' either the matching attribute or Nothing. The tag itself is compared without
                    ' trimming.
                    If Attr.Tag.ToUpper = sTgName Then
                        Exit For
                    Else    'Tag kann auch = enthalten
                        If Attr.Tag.Contains("=") Then  'suchbegriff auch spliten
                            If TORTERIO_StringPart(Attr.Tag, 0, "=").ToUpper = sTgName Then
                                Exit For
                            Else
                                Attr = Nothing
                            End If
                        Else
                            Attr = Nothing
                        End If
                    End If
                End If
            End If
        Next

        If Attr Is Nothing Then
            stRc = " Attributname <" & stName & "> nicht gefunden "
        Else
            Dim pos As Point3d = getTextPositionPoint(Attr)

            ' X, Y and Z are the attribute's text position, not the block's insertion point.
            Select Case UCase(stWert)
                Case "X"
                    stRc = Format(pos.X, stFormat)
                Case "Y"
                    stRc = Format(pos.Y, stFormat)
                Case "Z"
                    stRc = Format(pos.Z, stFormat)

                Case "ROT"
                    stRc = Format(Attr.Rotation, stFormat)
                Case "HEIGHT"
                    stRc = Format(Attr.Height, stFormat)

                Case "STYLE"
                    stRc = Format(Attr.TextStyleName, stFormat)

                Case "WERT"
                    ' Points are turned into commas before the string overload of Format is
                    ' applied.
                    stRc = Format(Replace(Attr.TextString, ".", ","), stFormat)
                Case "WERT2"
                    ' Takes the number after "=" when one is present. "L=12.5" with format "0.0"
                    ' becomes "12,5", then "12.5" for Val, then "12.5". Text that does not start
                    ' with a number gives 0.
                    Dim st As String = Replace(Attr.TextString, ".", ",")
                    If InStr(st, "=") > 0 Then
                        st = Trim(Mid(st, InStr(st, "=") + 1))
                    End If
                    Dim d As Double
                    d = Val(st.Replace(",", "."))
                    stRc = Format(d, stFormat)

                Case "NAME"
                    stRc = Format(Attr.Tag, stFormat)
                    '--------------allg. Eigenschaften---------------------------------------------
                Case "LAYER"
                    stRc = Format(Attr.Layer, stFormat)
                Case "COLOR"
                    stRc = Format(Attr.Color, stFormat)
                Case "LINETYPE"
                    stRc = Format(Attr.Linetype, stFormat)
                Case "LINEWEIGHT"
                    stRc = Format(Attr.LineWeight, stFormat)
                Case "LINETYPESCALE"
                    stRc = Format(Attr.LinetypeScale, stFormat)

                Case Else
                    stRc = " Attributwert <" & stWert & "> nicht erkannt "
            End Select
        End If
        Return stRc
    End Function
    Private Shared Function GetAutoString_Block(ByVal stWert As String, ByVal stFormat As String, ByRef TrAct As Transaction, ByRef bl As BlockReference) As String
        Dim stRc As String = ""
        Dim BlPos As Point3d
        BlPos = bl.Position

        ' Block fields work like attribute fields but read the reference itself, such as its
        ' insertion point and its scale factors.
        Select Case StrConv(stWert, VbStrConv.Uppercase)


            Case "X"
                stRc = Format(BlPos.X, stFormat)
            Case "Y"
                stRc = Format(BlPos.Y, stFormat)
            Case "Z"
                stRc = Format(BlPos.Z, stFormat)


            Case "ROT"
                stRc = Format(bl.Rotation, stFormat)

            Case "SCALEX"
                stRc = Format(bl.ScaleFactors.X, stFormat)
            Case "SCALEY"
                stRc = Format(bl.ScaleFactors.Y, stFormat)
            Case "SCALEZ"
                stRc = Format(bl.ScaleFactors.Z, stFormat)

            Case "NAME"
                stRc = Format(bl.Name, stFormat)
            '--------------allg. Eigenschaften---------------------------------------------
            Case "LAYER"
                stRc = Format(bl.Layer, stFormat)
            Case "COLOR"
                stRc = Format(bl.Color, stFormat)
            Case "LINETYPE"
                stRc = Format(bl.Linetype, stFormat)
            Case "LINEWEIGHT"
                stRc = Format(bl.LineWeight, stFormat)
            Case "LINETYPESCALE"
                stRc = Format(bl.LinetypeScale, stFormat)

            Case Else
                stRc = " Blockwert <" & stWert & "> nicht erkannt "
        End Select
        Return stRc
    End Function
    ''' <summary>
    ''' Runs of semicolons are dropped after the cut, so "A;;B" yields "A" and leaves "B". An empty
    ''' field in the middle therefore shifts the later fields forward.
    ''' </summary>
    Private Shared Function LeftNext(ByRef StrIn As String) As String   'Ausschneiden linker Wert bis erstem Semikolon     IN="AAAA;BBBB": OUT="AAAA"  IN="BBBB"
        Dim ro As String
        If InStr(1, StrIn, ";") > 0 Then
            ro = TORTERIO_StringPart(StrIn, 0, ";")
            StrIn = (Mid(StrIn, Len(ro) + 1))
            While Left(StrIn, 1) = ";"
                StrIn = Mid(StrIn, 2)
            End While
        Else
            ro = StrIn
            StrIn = ""
        End If
        Return ro
    End Function



    ''' <summary>
    ''' Numbers are formatted with the invariant culture, so the decimal separator is "." on every
    ''' system: 3.5 with "0.00" gives "3.50".
    ''' </summary>
    Private Shared Function Format(ByVal Val As Double, ByVal FormatStr As String) As String
        Return Val.ToString(FormatStr, Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Strings, colours and dates go through the Visual Basic Format function instead.
    ''' </summary>
    Private Shared Function Format(ByVal Val As String, ByVal FormatStr As String) As String
        Return Strings.Format(Val, FormatStr)
    End Function
    Private Shared Function Format(ByVal Val As Autodesk.AutoCAD.Colors.Color, ByVal FormatStr As String) As String
        Return Strings.Format(Val, FormatStr)
    End Function
    Private Shared Function Format(ByVal Val As DateTime, ByVal FormatStr As String) As String
        Return Strings.Format(Val, FormatStr)
    End Function

    Private Shared Function FormelEvalAll(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal TextString As String) As String
        Dim stRc As String = "", stDummy As String
        stDummy = TextString
        On Error Resume Next
        ' The syntax is "text|formula|format|rest". "L=|(+ 1 2)|0.00|m" keeps "L=", evaluates the
        ' formula, formats the value with "0.00" and appends "m", which gives "L=3.00m" when the
        ' evaluation returns 3. With two "|" or fewer the text is returned unchanged.
        If TORTERIO_CharCount(stDummy, "|") > 2 Then
            While TORTERIO_CharCount(stDummy, "|") > 2
                stRc = stRc & Left(stDummy, InStr(stDummy, "|") - 1)
                stDummy = Mid(stDummy, InStr(stDummy, "|") + 1)

                If InStr(stDummy, "|") > 0 Then
                    'Im Formelteil auch nach Format suchen
                    Dim TxRes As String = FormelEvalSingle(AcadDoc, Left(stDummy, InStr(stDummy, "|") - 1))
                    stDummy = Mid(stDummy, InStr(stDummy, "|") + 1)
                    If InStr(stDummy, "|") > 0 Then
                        ' The format part is used only when a further "|" follows it. Otherwise
                        ' the raw evaluation result is kept and the loop condition is tested
                        ' again.
                        TxRes = Format(Val(TxRes), Left(stDummy, InStr(stDummy, "|") - 1))
                        stDummy = Mid(stDummy, InStr(stDummy, "|") + 1)
                    End If
                    stRc = stRc & TxRes
                End If
            End While
            FormelEvalAll = stRc & stDummy
        Else
            FormelEvalAll = TextString
        End If
        On Error GoTo 0
    End Function
    Private Shared Function FormelEvalSingle(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByVal Formel As String) As String
        ' Commas become points before evaluation, because WERT values carry commas. Commas in the
        ' result become points again, so that Val in FormelEvalAll can read it.
        Return TORTERIOBlockCalcLISP2.EvalThroughLisp(AcadDoc, Replace(Formel, ",", "."), True).ToString.Replace(",", ".")
    End Function


    Public Shared Sub AttribAktualisierungEinzel(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document,
                                                 ByRef TrAct As Transaction, ByRef Ent As Entity)
        Try
            ' GetType.Equals matches BlockReference exactly, so objects of derived types are left
            ' untouched.
            If Ent.ObjectId.IsValid AndAlso Not Ent.ObjectId.IsErased AndAlso
                Ent.GetType.Equals(GetType(BlockReference)) Then
                Dim bl As BlockReference = Ent
                If bl.AttributeCollection IsNot Nothing AndAlso bl.AttributeCollection.Count > 0 Then
                    For Each objID As ObjectId In bl.AttributeCollection
                        If objID.IsValid AndAlso Not objID.IsErased Then
                            Dim Attr As AttributeReference
                            Attr = getObjectByObjectID(TrAct, objID, OpenMode.ForRead)
                            ' Attributes are handled in collection order. An attribute that reads
                            ' another one sees that attribute's new text only if it was updated
                            ' earlier in this loop.
                            Dim akTxt As String = GetAutoString(AcadDoc, TrAct, Attr.Tag, Attr.TextString, bl, bl.AttributeCollection)
                            If Attr.TextString <> akTxt Then
                                ' The attribute is opened for write only when its text actually
                                ' changes, and it is then redrawn.
                                Attr.UpgradeOpen()
                                Attr.TextString = akTxt
                                Attr.Draw()
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Debug.Print appears only in debug builds. An exception stops the remaining
            ' attributes of this block.
            Debug.Print("ERR1:" & ex.Message)
            MessageAdd("Error updating formula attributes", "TORTERIO.TORTERIOBlockCalcFormulas.AttribAktualisierungEinzel", ex, MsgTypes.All, False, Nothing)
        End Try
    End Sub


    ''' <summary>
    ''' Under On Error Resume Next, a handle that cannot be resolved, or that points to something
    ''' other than a block reference, leaves ReferenceBl as Nothing, so nothing is inserted.
    ''' </summary>
    Private Sub InsertMarkBlock(ByRef AcadDoc As Autodesk.AutoCAD.ApplicationServices.Document, ByRef TrAct As Transaction, ByVal ReferenceHandle As String, ByVal MarkBlockName As String, Optional ByVal MarkBlockLayer As String = "")
        On Error Resume Next
        Dim ReferenceBl As BlockReference = getObjectByHandle(TrAct, AcadDoc.Database, ReferenceHandle, OpenMode.ForRead)
        If ReferenceBl IsNot Nothing Then
            Dim BTR As BlockTableRecord = getModelSpace(TrAct, AcadDoc.Database, OpenMode.ForRead)
            ' Only references owned directly by model space get a marker.
            If ReferenceBl.OwnerId.Handle.Value = BTR.ObjectId.Handle.Value Then
                Dim pos As Point3d = ReferenceBl.Position
                Dim insid As ObjectId
                Dim minPt As Point3d
                Dim maxPt As Point3d
                getObjectExtents(ReferenceBl, minPt, maxPt)
                Dim Lay As ObjectId
                If MarkBlockLayer.Trim.Length > 0 Then
                    ' A named layer is created in colour 7 when it is missing; with no layer name
                    ' the current layer is used.
                    Lay = createLayer(TrAct, AcadDoc.Database, MarkBlockLayer, 7, -1, 0, "", True, True, 0)
                Else
                    Lay = AcadDoc.Database.Clayer
                End If
                ' ".dwg" is appended because BlockRefInsert takes the file's base name as the
                ' block definition name.
                insid = BlockRefInsert(TrAct, AcadDoc, BTR, MarkBlockName & ".dwg", pos, Lay, New Scale3d(1, 1, 1), 0, True, MsgTypes.All)
                If insid.IsValid Then
                    ' The marker is scaled by the larger side of the reference's extents, which
                    ' were measured before the insertion. Extents of 10 by 4 give a scale of 10,
                    ' and zero extents leave the scale at 1.
                    Dim Dif As Double = Math.Abs(maxPt.X - minPt.X)
                    If Math.Abs(maxPt.Y - minPt.Y) > Dif Then
                        Dif = Math.Abs(maxPt.Y - minPt.Y)
                    End If
                    If Dif > 0 Then
                        Dim MarkBl As BlockReference = getObjectByObjectID(TrAct, insid, OpenMode.ForWrite)
                        MarkBl.ScaleFactors = New Scale3d(Dif, Dif, Dif)
                    End If
                Else
                    MessageAdd("Error inserting Marker", "TORTERIO.TORTERIOBlockCalcFormulas.InsertMarkBlock", Nothing, MsgTypes.All, False, Nothing)
                End If
            End If
        End If
    End Sub
End Class
