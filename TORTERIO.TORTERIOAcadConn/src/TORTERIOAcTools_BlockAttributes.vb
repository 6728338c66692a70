' Helpers that read and change block references in a BricsCAD drawing through the Teigha database
' API. They check whether a block name exists, find attribute references by tag, wildcard pattern
' or index, read and write attribute text, read and write dynamic block properties, and turn a
' dynamic block reference into a static block definition. Most methods take a Transaction from the
' caller; where it may be Nothing, the method starts its own on the database's transaction manager
' and disposes of it afterwards. The ObjectId lookup overloads open the block reference and pass
' its AttributeCollection to the collection overloads, which the value getters and the setter call
' in turn. Failures become Nothing, an empty string or False, or are logged through
' TORTERIOMessaging.
Imports Teigha
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports BricscadAppServices = Bricscad.ApplicationServices
Imports TORTERIO.TORTERIOTools
Partial Public Class TORTERIOAcTools
    ''' <summary>
    ''' Looks up the name in the database's BlockTable and returns True only when a record with that
    ''' name is found. Any exception is caught and gives False. TrAct may be Nothing; in that case a
    ''' read-only transaction of its own is used and disposed of without a commit.
    ''' </summary>
    Public Shared Function BlockExistsInDatabase(ByRef TrAct As Transaction, ByRef AcadDocDB As Database, ByVal BlockName As String) As Boolean
        Dim BlockExists As Boolean = False
        Dim bTrActInternal As Transaction = Nothing
        Try
            ' The name is uppercased before the lookup, and a trailing ".DWG" is removed. For
            ' example, "Level1.dwg" becomes "LEVEL1", so a file name can be passed in directly.
            Dim tmpBlockName As String = BlockName.ToUpper()

            If tmpBlockName.ToUpper.EndsWith(".DWG") Then
                tmpBlockName = Left(tmpBlockName, tmpBlockName.Length - 4)
            End If

            ' A caller's transaction is reused and left open. Only when none is given is a local
            ' one started on the database's transaction manager.
            If TrAct Is Nothing Then
                bTrActInternal = AcadDocDB.TransactionManager.StartTransaction()
            Else
                bTrActInternal = TrAct
            End If
            ' The block table is opened ForRead only, so nothing is written and the local
            ' transaction needs no commit.
            Dim BlkTable As BlockTable = CType(bTrActInternal.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead), BlockTable)
            If BlkTable.Has(tmpBlockName) Then
                BlockExists = True
            End If

        Catch ex As Exception
        Finally
            ' Only a transaction this method started is disposed of; the caller's transaction
            ' stays open for the caller to commit.
            If TrAct Is Nothing AndAlso Not bTrActInternal Is Nothing Then
                bTrActInternal.Dispose()
                bTrActInternal = Nothing
            End If
        End Try
        ' If the block table cannot be opened or Has throws, the exception is swallowed and the
        ' initial False is returned.
        Return BlockExists
    End Function
    ''' <summary>
    ''' Re-aligns every valid, non-erased attribute of the reference, opening each one ForWrite. The
    ''' return value starts as True and is never changed, so the caller gets True even for Nothing
    ''' input or when steps fail. If TrAct is Nothing, a local transaction is started and then
    ''' committed.
    ''' </summary>
    Public Shared Function BlockRefUpdateAttPositions(ByRef TrAct As Transaction, ByRef BlRef As BlockReference) As Boolean
        Dim res As Boolean = True
        Dim bTransActIntern As Transaction = Nothing
        ' A reference without attributes is skipped entirely, and no transaction is started for
        ' it.
        If Not BlRef Is Nothing AndAlso Not BlRef.AttributeCollection Is Nothing AndAlso BlRef.AttributeCollection.Count > 0 Then
            Try
                If TrAct Is Nothing Then
                    bTransActIntern = BlRef.Database.TransactionManager.StartTransaction
                Else
                    bTransActIntern = TrAct
                End If
                ' The collection holds ObjectIds; erased or invalid entries are skipped before
                ' they are opened.
                For Each ObjID As ObjectId In BlRef.AttributeCollection
                    If ObjID.IsValid AndAlso Not ObjID.IsErased Then
                        Dim AttRef As AttributeReference = bTransActIntern.GetObject(ObjID, OpenMode.ForWrite)
                        AttRef.HorizontalMode = AttRef.HorizontalMode
                        Try
                            'Use built in calculation method in BricsCAD (this will not work with dynamic block attributes, but the bad part is, that Points are moved!
                            AttRef.AdjustAlignment(AttRef.Database)
                        Catch ex As Exception
                            'retry fake AdjustAligment 
                            If AttRef.Rotation = 0.0 Then
                                ' The fallback only runs when the attribute is unrotated and its
                                ' alignment point still equals its position. It then shifts the
                                ' position by half the text extents for the middle modes; every
                                ' other mode only prints a debug line.
                                Dim AttPos As Point3d = AttRef.Position
                                Dim doMove As Boolean = False

                                ' Equal alignment point and position are taken as the case where
                                ' AdjustAlignment has not placed the text, so the position is
                                ' computed here from the geometric extents.
                                If AttRef.AlignmentPoint = AttRef.Position Then
                                    If AttRef.HorizontalMode <> TextHorizontalMode.TextLeft Then
                                        Select Case AttRef.HorizontalMode
                                            Case TextHorizontalMode.TextAlign
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextCenter
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextFit
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextLeft
                                                Debug.Print("TODO")
                                            Case TextHorizontalMode.TextMid
                                                ' Horizontal middle moves the insertion point left
                                                ' by half the text width. For example, Position.X 10
                                                ' with extents from 6 to 10 (width 4) gives X = 8.
                                                Dim xLen As Double = AttRef.GeometricExtents.MaxPoint.X - AttRef.GeometricExtents.MinPoint.X
                                                AttPos = New Point3d(AttPos.X - xLen / 2, AttPos.Y, AttPos.Z)
                                                doMove = True
                                            Case TextHorizontalMode.TextRight
                                                Debug.Print("TODO")
                                        End Select
                                    End If
                                    If AttRef.VerticalMode <> TextVerticalMode.TextBottom Then
                                        Select Case AttRef.VerticalMode
                                            Case TextVerticalMode.TextVerticalMid
                                                ' Vertical middle moves the insertion point down by
                                                ' half the text height. For example, Y 5 with a
                                                ' height of 2 gives Y = 4. Both shifts can apply to
                                                ' the same attribute.
                                                Dim yLen As Double = AttRef.GeometricExtents.MaxPoint.Y - AttRef.GeometricExtents.MinPoint.Y
                                                AttPos = New Point3d(AttPos.X, AttPos.Y - yLen / 2, AttPos.Z)
                                                doMove = True
                                            Case TextVerticalMode.TextBottom
                                                Debug.Print("TODO")
                                            Case TextVerticalMode.TextTop
                                                Debug.Print("TODO")
                                            Case TextVerticalMode.TextBase
                                                Debug.Print("TODO")
                                        End Select
                                    End If
                                    ' The position is written only when one of the middle cases
                                    ' computed a new point, so the other modes keep their
                                    ' position.
                                    If doMove Then
                                        AttRef.Position = AttPos
                                    End If
                                End If
                            End If
                        End Try
                    End If
                Next
            Catch ex As Exception
            Finally
                ' The local transaction is committed in Finally, even after a caught exception in
                ' the loop, so attributes already adjusted are kept. A failed commit is swallowed
                ' before the transaction is disposed of.
                If TrAct Is Nothing AndAlso Not bTransActIntern Is Nothing Then
                    Try
                        bTransActIntern.Commit()
                    Catch ex As Exception

                    End Try
                    bTransActIntern.Dispose()
                    bTransActIntern = Nothing
                End If
            End Try
        End If
        Return res
    End Function
    ''' <summary>
    ''' Requires a caller transaction; none is started here. The reference is opened ForRead and its
    ''' collection is searched by tag. A blank tag, an invalid or erased id, or any exception gives
    ''' Nothing.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByVal BlRefObjID As ObjectId, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        Dim res As AttributeReference = Nothing
        If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased AndAlso TagString.Trim.Length > 0 Then
            Try
                ' Only the block reference itself is opened ForRead; the OpenMode argument is
                ' passed on and applies to the returned attribute reference.
                Dim BlRef As BlockReference = TrAct.GetObject(BlRefObjID, OpenMode.ForRead)
                If Not BlRef.AttributeCollection Is Nothing Then
                    res = TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, TagString, OpenMode)
                End If
            Catch ex As Exception

            End Try
        End If
        Return res
    End Function
    ''' <summary>
    ''' Same as the tag overload, but selects the attribute by its position in the reference's
    ''' AttributeCollection. No blank-tag check applies here.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByVal BlRefObjID As ObjectId, ByVal AttIndex As Integer, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        Dim res As AttributeReference = Nothing
        If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
            Try
                Dim BlRef As BlockReference = TrAct.GetObject(BlRefObjID, OpenMode.ForRead)
                If Not BlRef.AttributeCollection Is Nothing Then
                    res = TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, AttIndex, OpenMode)
                End If
            Catch ex As Exception

            End Try
        End If
        Return res
    End Function
    ''' <summary>
    ''' Returns the first attribute whose trimmed tag equals TagString, ignoring case through
    ''' uppercasing on both sides. For example, " pos " matches the tag "POS". Later attributes with
    ''' the same tag are never reached.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        On Error Resume Next
        Dim result As AttributeReference = Nothing
        Dim CheckTag As String = TagString.Trim.ToUpper
        If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
            For Each obj As Object In AttColl
                ' Entries may be AttributeReference objects or ObjectIds. Only an exact
                ' AttributeReference type is used directly; every other entry is treated as an
                ' ObjectId and opened.
                If obj.GetType.Equals(GetType(AttributeReference)) Then
                    Dim attRef As AttributeReference = obj
                    If Not attRef Is Nothing AndAlso attRef.Tag.Trim.ToUpper = CheckTag Then
                        result = attRef
                        Exit For
                    End If
                Else
                    Dim AttRefObjID As ObjectId = obj
                    If AttRefObjID.IsValid Then
                        ' The two True arguments open the attribute even when it is erased or on a
                        ' locked layer, using the requested OpenMode.
                        Dim attRef As AttributeReference = TrAct.GetObject(AttRefObjID, OpenMode, True, True)
                        If Not attRef Is Nothing AndAlso attRef.Tag.Trim.ToUpper = CheckTag Then
                            result = attRef
                            Exit For
                        End If
                    End If
                End If
            Next
        End If
        Return result
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Like the tag overload, but the tag is matched as a VB Like pattern. Unlike that overload, a
    ''' blank TagString is not rejected here; the collection overload returns Nothing for it.
    ''' </summary>
    Public Shared Function BlockRefGetAttRefLike(ByRef TrAct As Transaction, ByVal BlRefObjID As ObjectId, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        Dim res As AttributeReference = Nothing
        If Not TrAct Is Nothing AndAlso BlRefObjID.IsValid AndAlso Not BlRefObjID.IsErased Then
            Try
                Dim BlRef As BlockReference = TrAct.GetObject(BlRefObjID, OpenMode.ForRead)
                If Not BlRef.AttributeCollection Is Nothing Then
                    res = TORTERIOAcTools.BlockRefGetAttRefLike(TrAct, BlRef.AttributeCollection, TagString, OpenMode)
                End If
            Catch ex As Exception

            End Try
        End If
        Return res
    End Function
    ''' <summary>
    ''' Both the tag and the pattern are uppercased before Like is applied, so letter case does not
    ''' matter. For example, the pattern "POS*" matches "pos_nr", and "ART#" matches "ART5" but not
    ''' "ART12".
    ''' </summary>
    Public Shared Function BlockRefGetAttRefLike(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        On Error Resume Next
        Dim result As AttributeReference = Nothing
        Dim CheckTag As String = TagString.Trim.ToUpper
        If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
            ' Every entry is read as an ObjectId here, unlike the exact-match overload, which also
            ' accepts AttributeReference objects.
            For Each obj As ObjectId In AttColl
                If obj.IsValid Then
                    Dim attRef As AttributeReference = TrAct.GetObject(obj, OpenMode, True, True)
                    If Not attRef Is Nothing AndAlso attRef.Tag.Trim.ToUpper Like CheckTag Then
                        result = attRef
                        Exit For
                    End If
                End If
            Next
        End If
        Return result
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Index-based lookup. It returns Nothing unless AttIndex is below Count; for example, with
    ''' three attributes, index 3 gives Nothing and index 0 gives the first entry.
    ''' </summary>
    Public Shared Function BlockRefGetAttRef(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal AttIndex As Integer, Optional ByVal OpenMode As OpenMode = OpenMode.ForRead) As AttributeReference
        On Error Resume Next
        Dim result As AttributeReference = Nothing
        If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > AttIndex Then
            Dim AttRefObjID As ObjectId = AttColl(AttIndex)
            If AttRefObjID.IsValid Then
                ' Opened with the requested mode, and also when erased or on a locked layer, as in
                ' the tag lookups.
                Dim attRef As AttributeReference = TrAct.GetObject(AttRefObjID, OpenMode, True, True)
                If Not attRef Is Nothing Then
                    result = attRef
                End If
            End If
        End If
        Return result
        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Returns the TextString of the attribute matched exactly by tag, opened ForRead. A missing
    ''' attribute and an empty value both give "".
    ''' </summary>
    Public Shared Function BlockRefGetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String) As String
        On Error Resume Next
        Dim res As String = ""
        If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
            Dim attRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForRead)
            If Not attRef Is Nothing Then
                res = attRef.TextString
            End If
        End If
        Return res

        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Same as BlockRefGetAttValue, but the tag is treated as a Like pattern and the first matching
    ''' attribute supplies the text.
    ''' </summary>
    Public Shared Function BlockRefGetAttValueLike(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String) As String
        On Error Resume Next
        Dim res As String = ""
        If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
            Dim attRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRefLike(TrAct, AttColl, TagString, OpenMode.ForRead)
            If Not attRef Is Nothing Then
                res = attRef.TextString
            End If
        End If
        Return res

        On Error GoTo 0
    End Function
    ''' <summary>
    ''' Writes NewValue into the attribute matched by tag, opened ForWrite. Returns True when the
    ''' attribute exists, whether or not its text changed. Returns False when no attribute matches
    ''' or an exception occurs.
    ''' </summary>
    Public Shared Function BlockRefSetAttValue(ByRef TrAct As Transaction, ByRef AttColl As AttributeCollection, ByVal TagString As String, ByVal NewValue As String, Optional recalcPosition As Boolean = False, Optional ByVal doRedraw As Boolean = False) As Boolean
        Dim result As Boolean = False
        Try
            If Not TrAct Is Nothing AndAlso Not AttColl Is Nothing AndAlso AttColl.Count > 0 AndAlso TagString.Trim.Length > 0 Then
                Dim attRef As AttributeReference = TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttColl, TagString, OpenMode.ForWrite)
                ' The text is written only when it differs from NewValue, so an equal value leaves
                ' the attribute untouched but still counts as success.
                If Not attRef Is Nothing AndAlso attRef.TextString <> NewValue Then
                    attRef.TextString = NewValue.ToUpper
                    ' Re-positioning is skipped for a blank NewValue, since blank text would give
                    ' no usable extents.
                    If recalcPosition AndAlso NewValue.Trim.Length > 0 Then
                        Dim minPoint As Geometry.Point3d
                        Dim maxPoint As Geometry.Point3d
                        TORTERIOAcTools.getObjectExtents(attRef, minPoint, maxPoint)
                        Dim deltaX As Double = maxPoint.X - minPoint.X
                        Dim deltaY As Double = maxPoint.Y - minPoint.Y
                        ' The alignment is read through the attribute's COM object. Only the three
                        ' middle alignments move the position; all other cases leave it unchanged.
                        Select Case CType(attRef.AcadObject, BricscadDb.AcadAttributeReference).Alignment
                            Case BricscadDb.AcAlignment.acAlignmentAligned
                            Case BricscadDb.AcAlignment.acAlignmentBottomCenter
                            Case BricscadDb.AcAlignment.acAlignmentBottomLeft
                            Case BricscadDb.AcAlignment.acAlignmentBottomRight
                            Case BricscadDb.AcAlignment.acAlignmentCenter
                            Case BricscadDb.AcAlignment.acAlignmentFit
                            Case BricscadDb.AcAlignment.acAlignmentLeft
                            Case BricscadDb.AcAlignment.acAlignmentMiddle
                                ' The text is centred on its alignment point. For example,
                                ' alignment point (100, 50) with extents 20 wide and 4 high gives
                                ' the position (90, 48).
                                attRef.Position = New Point3d(attRef.AlignmentPoint.X - deltaX / 2, attRef.AlignmentPoint.Y - deltaY / 2, attRef.AlignmentPoint.Z)
                            Case BricscadDb.AcAlignment.acAlignmentMiddleCenter
                                attRef.Position = New Point3d(attRef.AlignmentPoint.X - deltaX / 2, attRef.AlignmentPoint.Y - deltaY / 2, attRef.AlignmentPoint.Z)
                            Case BricscadDb.AcAlignment.acAlignmentMiddleLeft
                                ' Middle-left centres only vertically. With the same numbers, the
                                ' position becomes (100, 48).
                                attRef.Position = New Point3d(attRef.AlignmentPoint.X, attRef.AlignmentPoint.Y - deltaY / 2, attRef.AlignmentPoint.Z)
                            Case BricscadDb.AcAlignment.acAlignmentMiddleRight
                            Case BricscadDb.AcAlignment.acAlignmentRight
                            Case BricscadDb.AcAlignment.acAlignmentTopCenter
                            Case BricscadDb.AcAlignment.acAlignmentTopLeft
                            Case BricscadDb.AcAlignment.acAlignmentTopRight

                        End Select
                    End If
                    attRef.TextString = NewValue
                    If doRedraw Then
                        ' Draw is only called on request, so callers updating many attributes can
                        ' skip the per-attribute redraw.
                        attRef.Draw()
                    End If
                    result = True
                ElseIf Not attRef Is Nothing Then
                    result = True
                End If
            End If
        Catch ex As Exception
            result = False
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Finds the first dynamic property whose uppercased name equals PropName (not trimmed here)
    ''' and sets it unless it is read-only. Returns True when a writable match exists, even if the
    ''' value was already equal. A read-only match ends the search with False. Errors are logged
    ''' through the messaging helper.
    ''' </summary>
    Public Shared Function BlockRefSetDynamicPropValue(ByRef BlRef As BlockReference, ByVal PropName As String, ByVal PropValue As Object, Optional ByVal createTransAction As Boolean = False) As Boolean
        Dim result As Boolean = False
        Dim bTransActIntern As Transaction = Nothing
        Try
            Dim CheckName As String = PropName.ToUpper
            Dim dynPropColl As DynamicBlockReferencePropertyCollection

            dynPropColl = BlRef.DynamicBlockReferencePropertyCollection
            If Not dynPropColl Is Nothing AndAlso dynPropColl.Count > 0 Then
                Dim DynBlRef As BlockReference = BlRef
                ' With createTransAction, the reference is reopened for write in its own
                ' transaction, which is committed after the loop. If it cannot be reopened, the
                ' given reference is used without a transaction of its own.
                If createTransAction Then
                    Try
                        bTransActIntern = BlRef.Database.TransactionManager.StartTransaction
                        DynBlRef = CType(bTransActIntern.GetObject(BlRef.ObjectId, OpenMode.ForWrite), BlockReference)
                    Catch exInner As Exception
                        If Not bTransActIntern Is Nothing Then
                            bTransActIntern.Dispose()
                            bTransActIntern = Nothing
                        End If
                    End Try
                End If
                ' The collection is read again from DynBlRef, so the changes go to the reopened
                ' reference whenever the internal transaction succeeded.
                dynPropColl = DynBlRef.DynamicBlockReferencePropertyCollection


                For Each DynProp As DynamicBlockReferenceProperty In dynPropColl
                    If DynProp.PropertyName.ToUpper = CheckName Then
                        If Not DynProp.ReadOnly Then
                            ' Values are compared by their ToString text, so 5 and "5" count as
                            ' equal and nothing is written.
                            If Not (DynProp.Value).ToString = PropValue.ToString Then
                                ' If the current value is numeric, PropValue is converted with
                                ' Val, which reads the leading number only. For example, "12.5mm"
                                ' becomes 12.5. Otherwise PropValue is assigned unchanged.
                                If IsNumeric(DynProp.Value) Then
                                    DynProp.Value = Val(PropValue)
                                Else
                                    DynProp.Value = PropValue
                                End If
                            End If
                            result = True
                        End If
                        Exit For
                    End If
                Next
                ' After the commit the variable is set to Nothing, so Finally does not dispose of
                ' it a second time. If an exception occurs before this point, Finally disposes of
                ' the transaction without a commit.
                If bTransActIntern IsNot Nothing Then
                    bTransActIntern.Commit()
                    bTransActIntern.Dispose()
                    bTransActIntern = Nothing
                End If
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Setzen der Dynamischen Blockeigenschaft '" & PropName & "'", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
        Finally
            If bTransActIntern IsNot Nothing Then
                bTransActIntern.Dispose()
                bTransActIntern = Nothing
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the value of the first dynamic property whose trimmed, uppercased name equals
    ''' PropName, or Nothing when no name matches or an error occurs.
    ''' </summary>
    Public Shared Function BlockRefGetDynamicPropValue(ByRef BlRef As BlockReference, ByVal PropName As String) As Object
        Dim result As Object = Nothing
        Try
            Dim CheckName As String = PropName.ToUpper.Trim
            Dim dynPropColl As DynamicBlockReferencePropertyCollection = BlRef.DynamicBlockReferencePropertyCollection
            If Not dynPropColl Is Nothing AndAlso dynPropColl.Count > 0 Then
                For Each DynProp As DynamicBlockReferenceProperty In dynPropColl
                    ' Every property name visited is written to the debug output, which shows the
                    ' names available on the reference.
                    Debug.Print(DynProp.PropertyName)
                    If DynProp.PropertyName.ToUpper.Trim = CheckName Then
                        result = (DynProp.Value)
                        Exit For
                    End If
                Next
            End If
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Lesen der Dynamischen Blockeigenschaft '" & PropName & "'", ex, TORTERIOMessaging.MsgTypes.Err, False, Nothing)
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns False when a step fails; the failure is reported through the message log. The conversion
    ''' runs before the transaction starts, so it is not undone if a later step fails.
    ''' </summary>
    Public Shared Function BlockDefConvertToStatic(ByRef AcadDocDB As Database, ByRef BlRef As BlockReference, ByVal NewBlockName As String) As Boolean
        Dim result As Boolean = True
        Dim bTransActIntern As Transaction = Nothing
        Try
            ' ConvertToStaticBlock gives the reference a new static definition named NewBlockName.
            ' The transaction opened next looks up that record by name.
            BlRef.ConvertToStaticBlock(NewBlockName)
            bTransActIntern = AcadDocDB.TransactionManager.StartTransaction
            Dim BlockTableRecID As ObjectId = TORTERIOAcTools.BlockRecTableID(bTransActIntern, AcadDocDB, NewBlockName, False)

            ' Every entity in the new definition whose Visible flag is false is erased. Only
            ' visible geometry remains, and the change applies to each reference of that
            ' definition.
            Dim BlockTableRecord As BlockTableRecord = bTransActIntern.GetObject(BlockTableRecID, OpenMode.ForWrite)
            Using BlkTblRecEnum As BlockTableRecordEnumerator = BlockTableRecord.GetEnumerator()
                While BlkTblRecEnum.MoveNext()
                    Dim TmpObjID As ObjectId = BlkTblRecEnum.Current
                    Dim TmpObj As Entity = bTransActIntern.GetObject(TmpObjID, OpenMode.ForWrite)
                    If Not TmpObj.Visible Then
                        TmpObj.Erase(True)
                    End If
                End While
            End Using
            bTransActIntern.Commit()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & NewBlockName & "')", ex, TORTERIOMessaging.MsgTypes.ErrLog, False, Nothing)
            result = False
        Finally
            If bTransActIntern IsNot Nothing Then
                bTransActIntern.Dispose()
                bTransActIntern = Nothing
            End If
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Everything runs in one internal transaction. On any exception it is disposed without commit,
    ''' which discards the erasures and the removal of the original reference, and False is returned.
    ''' </summary>
    Public Shared Function BlockDefConvertToStatic(ByRef AcadDocDB As Database, ByRef BlRefID As ObjectId, ByVal NewBlockName As String, ByVal deleteOriginalBlRef As Boolean) As Boolean
        Dim result As Boolean = True
        Dim bTransActIntern As Transaction = Nothing
        Try
            bTransActIntern = AcadDocDB.TransactionManager.StartTransaction
            ' The reference is opened ForRead; ConvertToStaticBlock runs on it within this
            ' transaction.
            Dim blRef As BlockReference = bTransActIntern.GetObject(BlRefID, OpenMode.ForRead)
            blRef.ConvertToStaticBlock(NewBlockName)
            Dim BlockTableRecID As ObjectId = TORTERIOAcTools.BlockRecTableID(bTransActIntern, AcadDocDB, NewBlockName, False)

            Dim BlockTableRecord As BlockTableRecord = bTransActIntern.GetObject(BlockTableRecID, OpenMode.ForWrite)
            Using BlkTblRecEnum As BlockTableRecordEnumerator = BlockTableRecord.GetEnumerator()
                While BlkTblRecEnum.MoveNext()
                    Dim TmpObjID As ObjectId = BlkTblRecEnum.Current
                    Dim TmpObj As Entity = bTransActIntern.GetObject(TmpObjID, OpenMode.ForWrite)
                    If Not TmpObj.Visible Then
                        TmpObj.Erase(True)
                    End If
                End While
            End Using
            ' UpgradeOpen switches the reference from ForRead to ForWrite, which Erase requires.
            If deleteOriginalBlRef Then
                blRef.UpgradeOpen()
                blRef.Erase()
            End If
            bTransActIntern.Commit()
        Catch ex As Exception
            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Konvertierung dynamischem Block zu statischem Block ('" & NewBlockName & "')", ex, TORTERIOMessaging.MsgTypes.ErrLog, False, Nothing)
            result = False
        Finally
            If bTransActIntern IsNot Nothing Then
                bTransActIntern.Dispose()
                bTransActIntern = Nothing
            End If
        End Try
        Return result
    End Function
End Class
