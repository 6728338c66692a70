' Keeps a surface's data on a named block definition in the drawing and on that definition's
' single model-space insert. getDgmBlRefID finds, replaces or creates the definition and the
' insert, and caches their ids in pDgmBlockDefID and pDgmBlockRefID and the insert's transform in
' pDgmBlockRefTransform. The save methods write Xrecords into the definition's extension
' dictionary, so getDgmBlRefID or createDgmBlockDef must have set pDgmBlockDefID first. setPoints
' stores input points with radii and then triggers an update. The grid savers flatten a 2D point
' array and record its size in the properties Xrecord and in pArrLenX/pArrLenY. readDgmPoints
' returns the stored points and radii.
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Bricscad.ApplicationServices.Application
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports System.Text.RegularExpressions
Imports Bricscad.EditorInput

Partial Public Class TORTERIODgmRaster

#Region "DECLARATIONS"

    '--------------------> NAME OF CUSTOM XRECORDS FOR PROPERTIES
    '--------------------> NAME OF CUSTOM XRECORD HOLDING DGM POINTS
    '--------------------> NAME OF CUSTOM XRECORD HOLDING DGM POINTS-RADII
    '--------------------> NAME OF CUSTOM XRECORD HOLDING DGM GRID POINTS

#End Region

#Region "PRIVATE DGM DECLARATIONS"
    'Rows and Columns (Y & X Length)
#End Region

    ''' <summary>
    ''' Returns the insert id and caches its BlockTransform. A valid cached insert is returned at
    ''' once unless replaceIfExisting is set. Otherwise both cached ids are cleared and rebuilt from
    ''' the block table. When createIfMissing is False, no insert is looked up or created, so the
    ''' result is Null even if an existing definition id was adopted into pDgmBlockDefID. Exceptions
    ''' are reported and swallowed, and the method returns whatever pDgmBlockRefID held when the
    ''' exception occurred.
    ''' </summary>
    Private Function getDgmBlRefID(ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                            ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                            ByVal createIfMissing As Boolean, _
                            ByVal replaceIfExisting As Boolean) As ObjectId
        ' Fast path: reading the transform here keeps pDgmBlockRefTransform in step with the
        ' insert even when nothing is rebuilt.
        If (pDgmBlockRefID.IsValid AndAlso Not pDgmBlockRefID.IsErased AndAlso Not replaceIfExisting) Then
            Dim tBlRef As BlockReference = CType(TrAct.GetObject(pDgmBlockRefID, OpenMode.ForRead), BlockReference)
            pDgmBlockRefTransform = tBlRef.BlockTransform
            Return pDgmBlockRefID
        End If

        If Not pDgmBlockRefID.IsValid OrElse pDgmBlockRefID.IsErased OrElse replaceIfExisting Then
            Try
                'Get base-point of module, which is contained in a Block-Definition
                'LET US FIND THE BASE POINT.....ooooOOOOOOooooo
                pDgmBlockDefID = Teigha.DatabaseServices.ObjectId.Null
                ' Clearing both ids first means every later step starts from Null, so a failure or
                ' a missing block leaves Null rather than a stale id.
                pDgmBlockRefID = Teigha.DatabaseServices.ObjectId.Null
                ' The block name from getDgmBlockName is the only key tying this object to its
                ' definition in the drawing.
                Dim pBlockName As String = getDgmBlockName()
                Dim bt As Teigha.DatabaseServices.BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead), BlockTable)
                If bt.Has(pBlockName) Then
                    If replaceIfExisting = True Then
                        Dim br_exist As BlockTableRecord = CType(TrAct.GetObject(bt(pBlockName), OpenMode.ForWrite), BlockTableRecord)

                        'Delete all existing block-references for this DGM-block definition:
                        Dim mArrId As Teigha.DatabaseServices.ObjectId
                        ' Each insert of the old definition is erased before the definition
                        ' itself. pDgmBlockDefID stays Null afterwards, so the next step builds a
                        ' fresh definition when createIfMissing is set.
                        For Each mArrId In br_exist.GetBlockReferenceIds(True, True)
                            If mArrId.IsValid AndAlso Not mArrId.IsErased Then
                                Dim brRef_exist As Teigha.DatabaseServices.DBObject = TrAct.GetObject(mArrId, Teigha.DatabaseServices.OpenMode.ForWrite)
                                brRef_exist.Erase()
                            End If
                        Next
                        br_exist.Erase()

                    Else
                        'It's the first time that we load dgmextdata with chosen XRefDwg
                        pDgmBlockDefID = bt.Item(pBlockName)
                    End If
                End If
                'Maybe the block definition is missing... then create a new one, else return the ObjectID and proceed
                If (Not pDgmBlockDefID.IsValid OrElse pDgmBlockDefID.IsErased) AndAlso createIfMissing = True Then
                    ' createDgmBlockDef also assigns pDgmBlockDefID itself and returns Null on
                    ' failure, so the validity check below covers both outcomes.
                    pDgmBlockDefID = createDgmBlockDef(AcadDocDB, TrAct, pBlockName)
                End If

                'Maybe the block reference/insert is missing.. then create a new one, else return the ObjectID and proceed
                Dim br As BlockTableRecord = Nothing
                Dim pBlRef As BlockReference

                If (pDgmBlockDefID.IsValid AndAlso Not pDgmBlockDefID.IsErased) AndAlso createIfMissing = True Then
                    ' The definition is only read for its insert ids here. Its ObjectId is reused
                    ' when a new insert has to be created.
                    br = TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite)
                    Dim AOId_BLREFS As ObjectIdCollection = br.GetBlockReferenceIds(True, True)
                    ' With exactly one insert, that id is taken without a validity check. The
                    ' check at the end of the block then decides whether a new insert is created.
                    If Not AOId_BLREFS Is Nothing AndAlso AOId_BLREFS.Count = 1 Then
                        'In AOId_BLOCKREF haben wir einmal
                        pDgmBlockRefID = AOId_BLREFS.Item(0)
                    ElseIf Not AOId_BLREFS Is Nothing AndAlso AOId_BLREFS.Count >= 1 Then
                        Dim LastId As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null
                        Dim ItmCtrValid As Integer = 0
                        Dim AcId As Teigha.DatabaseServices.ObjectId
                        ' Counts the valid, non-erased inserts and keeps the first valid one. For
                        ' example, with ids [erased, A, B], LastId becomes A and ItmCtrValid
                        ' becomes 2.
                        For Each AcId In AOId_BLREFS
                            If AcId.IsValid = True AndAlso AcId.IsErased = False Then
                                If Not LastId.IsValid Then
                                    LastId = AcId
                                End If
                                ItmCtrValid += 1
                            End If
                        Next
                        ' More than one valid insert is reported as an error, but processing
                        ' continues with the first valid insert found.
                        If ItmCtrValid > 1 Then
                            'Es gibt zu viele valide Einfügungen. Das kann nicht laufen. Wir müssen die Anzahl der Einfügungen korrigieren:
                            MessageAdd2("Error: multiple block-insertions exist for same surface, please delete the block-insertions which are not on correct coordinates.", Nothing, MsgTypes.Err, False, Nothing)

                            pDgmBlockRefID = LastId
                        ElseIf ItmCtrValid = 0 Then
                            ' All inserts erased: the id is cleared so that the next block creates
                            ' a new insert.
                            pDgmBlockRefID = Teigha.DatabaseServices.ObjectId.Null
                        Else
                            pDgmBlockRefID = LastId
                        End If
                    End If

                    ' A new insert is created only when the definition is usable and no valid
                    ' insert was found. It is placed at pDgmBasePnt in model space.
                    If pDgmBlockDefID.IsValid AndAlso Not pDgmBlockDefID.IsErased AndAlso (Not pDgmBlockRefID.IsValid OrElse pDgmBlockRefID.IsErased) Then
                        Dim spc As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDocDB, Teigha.DatabaseServices.OpenMode.ForWrite)
                        pBlRef = New BlockReference(pDgmBasePnt, br.ObjectId)
                        Dim LayerID = TORTERIOAcTools.createLayer(TrAct, AcadDocDB, pDgmLayerName, 7, -1, 0, "", True, True, 0)
                        ' When createLayer does not give a valid layer id, the insert goes on the
                        ' database's current layer.
                        If Not LayerID.IsValid Then LayerID = AcadDocDB.Clayer
                        pBlRef.LayerId = LayerID
                        spc.AppendEntity(pBlRef)
                        ' The insert must be appended to model space and registered with the
                        ' transaction. Otherwise it is not committed with the transaction.
                        TrAct.AddNewlyCreatedDBObject(pBlRef, True)
                        pDgmBlockRefID = pBlRef.ObjectId

                    End If
                End If


                ' Whether the insert was reused or just created, its BlockTransform is cached for
                ' later coordinate conversions.
                If pDgmBlockRefID.IsValid AndAlso Not pDgmBlockRefID.IsErased Then
                    pBlRef = TrAct.GetObject(pDgmBlockRefID, OpenMode.ForRead)
                    pDgmBlockRefTransform = pBlRef.BlockTransform
                End If

            Catch ex As Exception
                ' The error is only reported. The caller has to check the returned id for
                ' validity.
                MessageAdd2("Error during DGM-Base creation", ex, MsgTypes.Err, False, Nothing)
            End Try
        Else
            pDgmBlockRefID = Teigha.DatabaseServices.ObjectId.Null
        End If
        Return pDgmBlockRefID
    End Function

    ''' <summary>
    ''' Adds an empty block table record named BlockName and makes it the current definition. Any
    ''' exception, for example when the name already exists in the table, is reported and leaves
    ''' both pDgmBlockDefID and the return value Null.
    ''' </summary>
    Private Function createDgmBlockDef(ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                       ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                       BlockName As String) As Teigha.DatabaseServices.ObjectId

        Dim pReturnID As Teigha.DatabaseServices.ObjectId = Teigha.DatabaseServices.ObjectId.Null
        Try

            ' Adding a record needs the block table opened for write, which is why it is opened
            ' for write here rather than read.
            Dim bt As Teigha.DatabaseServices.BlockTable = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForWrite), BlockTable)

            If bt.IsWriteEnabled = False Then
                bt = CType(TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForWrite), BlockTable)
            End If

            Dim BTDef As New Teigha.DatabaseServices.BlockTableRecord
            BTDef.Name = BlockName
            bt.Add(BTDef)

            ' A new record must be registered with the transaction, or it is not committed along
            ' with it.
            TrAct.AddNewlyCreatedDBObject(BTDef, True)

            ' pDgmBlockDefID is set before saveDgmDetails_GeneralProps runs, so the new definition
            ' id is already in place for that call.
            pDgmBlockDefID = BTDef.ObjectId
            pReturnID = pDgmBlockDefID

            'Save the base point to the block definition
            saveDgmDetails_GeneralProps(TrAct)

        Catch ex As Exception
            MessageAdd2("Error creating DGMBlockDef", ex, MsgTypes.Err, False, Nothing)
            pDgmBlockDefID = Teigha.DatabaseServices.ObjectId.Null
            pReturnID = Teigha.DatabaseServices.ObjectId.Null
        End Try

        Return pReturnID
    End Function

    ''' <summary>
    ''' This stores points and optional radii on the block definition, optionally rebuilds the
    ''' outline, and then updates the model. Returns False when the radii count does not match the
    ''' point count, when the points cannot be saved, or when an exception occurs.
    ''' </summary>
    Public Function setPoints(ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                    ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                    ByRef PntColl As Teigha.Geometry.Point3dCollection, _
                    ByRef RadiusColl As Teigha.Geometry.DoubleCollection, _
                    ByVal createNewOutlineAutomatically As Boolean, _
                    ByVal OutlineLayer As String) As Boolean


        Dim res As Boolean = False
        Try
            Dim pDataOK As Boolean = True

            'Do the Radii-Values Match?
            If Not RadiusColl Is Nothing AndAlso RadiusColl.Count > 0 Then
                ' Radii are checked only when some are given. Five points with four radii fail
                ' here. Five points with no radii, or an empty collection, pass, and every point
                ' is stored with radius 0.
                If RadiusColl.Count <> PntColl.Count Then
                    pDataOK = False
                End If
            End If

            If pDataOK = True Then
                ' The save result is returned, but the outline rebuild, the grid reset and
                ' updateDgm_ALL below still run when saving fails.
                res = Me.saveDgmDetails_Points(TrAct, PntColl, RadiusColl)

                If createNewOutlineAutomatically Then
                    getDgmOutline(TrAct, False, "", OutlineLayer, True, True)
                End If

                ' Clearing IsValid_GridXY before updateDgm_ALL marks the stored grid as not
                ' matching the new point set.
                Me.IsValid_GridXY = False
                Me.updateDgm_ALL(TrAct)
            Else
                MessageAdd2("Different number of points and radii: " & PntColl.Count & " points, " & RadiusColl.Count & " radii.", Nothing, MsgTypes.Err, False, Nothing)
                res = False
            End If

        Catch ex As System.Exception
            MessageAdd2("Unkown error", ex, MsgTypes.Err, False, Nothing)
            res = False
        End Try

        Return res
    End Function

    ''' <summary>
    ''' Requires a valid, non-erased pDgmBlockDefID. It replaces the points Xrecord (group code 10
    ''' per point) and the radii Xrecord (group code 1040 per value) in the definition's extension
    ''' dictionary. Both lists have the same length and order, and readDgmPoints relies on that to
    ''' pair each point with its radius by index.
    ''' </summary>
    Private Function saveDgmDetails_Points(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                          ByRef PntColl As Teigha.Geometry.Point3dCollection, _
                         ByVal RadiusColl As Teigha.Geometry.DoubleCollection) As Boolean
        Dim res As Boolean = True

        If pDgmBlockDefID.IsValid AndAlso pDgmBlockDefID.IsErased = False Then
            Try
                Dim pBTR_Block As BlockTableRecord = CType(TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite), BlockTableRecord)
                ' The extension dictionary is created on first use, so the definition does not
                ' need one in advance.
                If pBTR_Block.ExtensionDictionary.IsValid = False Then pBTR_Block.CreateExtensionDictionary()
                Dim pBTRXDict As DBDictionary = CType(TrAct.GetObject(pBTR_Block.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)


                'POINTS
                Dim xrecData() As Teigha.DatabaseServices.TypedValue = {}
                'RADII
                Dim xrecDataRadii() As Teigha.DatabaseServices.TypedValue = {}

                If Not PntColl Is Nothing Then
                    Dim checkCollection As New Teigha.Geometry.Point2dCollection

                    ' The arrays are sized for every input point and later trimmed when duplicates
                    ' are dropped. An empty collection gives a 0 To -1 range, which is an empty
                    ' array.
                    ReDim xrecData(0 To PntColl.Count - 1)
                    ReDim xrecDataRadii(0 To PntColl.Count - 1)

                    Dim _idx As Integer = 0
                    Dim _idx_removed As Integer = 0
                    For jj As Integer = 0 To PntColl.Count - 1

                        Dim myPoint As Teigha.Geometry.Point3d = PntColl.Item(jj)

                        'If the Cad Polygon was topographically correct, then this point-set will contain NO DOUBLE POINTS, 
                        'but for the compensation of double-points, if they still occur, we verify the array here:
                        Dim pnt2d As Point2d = myPoint.Convert2d(New Plane())
                        If Not checkCollection.Contains(pnt2d) Then
                            checkCollection.Add(pnt2d)
                            ' Assigning Nothing to a Double gives 0, so each point gets radius 0
                            ' when no radius collection, or an empty one, is given.
                            Dim myRadius As Double = Nothing
                            If Not RadiusColl Is Nothing AndAlso RadiusColl.Count > 0 Then
                                ' The radius is read by the original index jj, not by _idx, so it
                                ' stays paired with its own point after earlier duplicates are
                                ' skipped. Negative radii are stored as 0.
                                myRadius = Val(RadiusColl.Item(jj))
                                If myRadius < 0 Then myRadius = 0
                            End If
                            ' Entries are packed from the front. Example: points P1, P2, P1' (same
                            ' X/Y as P1) with radii 1, 2, 3 are stored as P1/1 and P2/2, with
                            ' _idx_removed = 1.
                            xrecData(_idx) = New Teigha.DatabaseServices.TypedValue(10, myPoint)
                            xrecDataRadii(_idx) = New Teigha.DatabaseServices.TypedValue(1040, myRadius)
                            _idx = _idx + 1
                        Else
                            MessageAdd2("Double/mutiple points at X/Y:" & Format(myPoint.X, "0.000") & "/" & Format(myPoint.Y, "0.000") & "...ignored", Nothing, MsgTypes.Notice, False, Nothing)
                            _idx_removed = _idx_removed + 1
                        End If
                    Next

                    If _idx_removed > 0 Then
                        ' Trims the unused tail slots left by skipped duplicates. In the example
                        ' above, three slots become two.
                        ReDim Preserve xrecData(0 To PntColl.Count - _idx_removed - 1)
                        ReDim Preserve xrecDataRadii(0 To PntColl.Count - _idx_removed - 1)
                        MessageAdd2("Double/multiple points ignored: " & _idx_removed.ToString, Nothing, MsgTypes.Err, False, Nothing)
                    End If

                    checkCollection.Clear()
                    checkCollection = Nothing

                End If

                ' When PntColl is Nothing, both arrays are still empty, so empty Xrecords replace
                ' any previously stored points and radii.
                Dim rb As New Teigha.DatabaseServices.ResultBuffer(xrecData)
                Dim rbRadii As New Teigha.DatabaseServices.ResultBuffer(xrecDataRadii)
                Dim xrec_Points As New Teigha.DatabaseServices.Xrecord
                Dim xrec_Radii As New Teigha.DatabaseServices.Xrecord

                ' SetAt stores each new Xrecord under the fixed key, replacing any entry already
                ' held there.
                pBTRXDict.SetAt(XRecName_Points, xrec_Points)
                pBTRXDict.SetAt(XRecName_PointRadii, xrec_Radii)

                TrAct.AddNewlyCreatedDBObject(xrec_Points, True)
                TrAct.AddNewlyCreatedDBObject(xrec_Radii, True)

                xrec_Points.Data = rb
                xrec_Radii.Data = rbRadii

            Catch ex As System.Exception
                MessageAdd2("Error saving properties to surface", ex, MsgTypes.Err, False, Nothing)
                res = False
            End Try
        Else
            MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, MsgTypes.Err, False, Nothing)
            res = False
        End If



        Return res

    End Function

    ''' <summary>
    ''' Flattens the grid row by row into one points Xrecord and writes its dimensions into the
    ''' properties Xrecord. Element (r, c) goes to index r * dby + c. For a 3 x 4 grid, that gives
    ''' 12 entries, and (2, 1) lands at index 9. The method needs a valid pDgmBlockDefID and a
    ''' non-empty array.
    ''' </summary>
    Private Function saveDgmDetails_Grid(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                          ByVal GridPntArr(,) As Teigha.Geometry.Point3d) As Boolean

        Dim res As Boolean = True

        If pDgmBlockDefID.IsValid AndAlso pDgmBlockDefID.IsErased = False Then
            Try
                Dim pBTR_Block As BlockTableRecord = CType(TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite), BlockTableRecord)
                If pBTR_Block.ExtensionDictionary.IsValid = False Then pBTR_Block.CreateExtensionDictionary()
                Dim pBTRXDict As DBDictionary = CType(TrAct.GetObject(pBTR_Block.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                If Not GridPntArr Is Nothing AndAlso GridPntArr.Length > 0 Then

                    Dim Pnt As New Teigha.Geometry.Point3d(0, 0, 0)
                    Dim dbx As Integer = GridPntArr.GetLength(0)
                    Dim dby As Integer = GridPntArr.GetLength(1)

                    Dim xrecData(0 To dbx * dby - 1) As Teigha.DatabaseServices.TypedValue
                    Dim _idx As Integer

                    For r As Integer = 0 To dbx - 1
                        Dim ridx As Integer = r * dby
                        For c As Integer = 0 To dby - 1
                            Pnt = GridPntArr(r, c)
                            _idx = ridx + c
                            xrecData(_idx) = New Teigha.DatabaseServices.TypedValue(10, Pnt)
                        Next
                    Next

                    'Adjust the Grid-Properties
                    'Let us first adjust the Properties.Data, then write it back to XRec
                    Dim xrec_Props As Xrecord = TrAct.GetObject(pBTRXDict.GetAt(XRecName_Properties), OpenMode.ForWrite)
                    If Not xrec_Props Is Nothing Then
                        If Not xrec_Props.Data Is Nothing Then
                            Dim TypeVals() As Teigha.DatabaseServices.TypedValue = xrec_Props.Data.AsArray()
                            TypeVals.SetValue(New Teigha.DatabaseServices.TypedValue(400, dbx), 1)
                            TypeVals.SetValue(New Teigha.DatabaseServices.TypedValue(400, dby), 2)
                            Dim rb2 As New ResultBuffer(TypeVals)
                            xrec_Props.Data = rb2
                        End If
                    End If

                    Dim rb As New Teigha.DatabaseServices.ResultBuffer(xrecData)
                    Dim xrecGrid As New Teigha.DatabaseServices.Xrecord
                    ' SetAt puts the new grid Xrecord under the grid key, replacing any earlier
                    ' one.
                    pBTRXDict.SetAt(XRecName_GridPoints, xrecGrid)
                    TrAct.AddNewlyCreatedDBObject(xrecGrid, True)
                    xrecGrid.Data = rb

                    ' Convert.ToInt16 throws for dimensions above 32767. In that case the Xrecords
                    ' have already been written, but the method reports an error and returns
                    ' False.
                    pArrLenX = Convert.ToInt16(dbx)
                    pArrLenY = Convert.ToInt16(dby)
                    res = True
                Else
                    MessageAdd2("Grid point array could not be saved to block, was empty", Nothing, MsgTypes.Err, False, Nothing)
                    res = False
                End If


            Catch ex As Exception
                MessageAdd2("Grid point array could not be saved to block, an error occured.", ex, MsgTypes.Err, False, Nothing)
                res = False
            End Try
        Else
            MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, MsgTypes.Err, False, Nothing)
            res = False
        End If

        Return res
    End Function

#Region "SAVE GRID AS ARRAYPNT"
    ''' <summary>
    ''' Same storage layout and properties update as the Point3d overload. Only the Pnt of each
    ''' myArrayPnt element is persisted, and the element's other members are not stored.
    ''' </summary>
    Private Function saveDgmDetails_Grid(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                          ByVal GridPntArr(,) As TORTERIODgmRaster.myArrayPnt) As Boolean

        Dim res As Boolean = True

        If pDgmBlockDefID.IsValid AndAlso pDgmBlockDefID.IsErased = False Then
            Try
                Dim pBTR_Block As BlockTableRecord = CType(TrAct.GetObject(pDgmBlockDefID, OpenMode.ForWrite), BlockTableRecord)
                If pBTR_Block.ExtensionDictionary.IsValid = False Then pBTR_Block.CreateExtensionDictionary()
                Dim pBTRXDict As DBDictionary = CType(TrAct.GetObject(pBTR_Block.ExtensionDictionary, OpenMode.ForWrite), DBDictionary)

                If Not GridPntArr Is Nothing AndAlso GridPntArr.Length > 0 Then

                    Dim dbx As Integer = GridPntArr.GetLength(0)
                    Dim dby As Integer = GridPntArr.GetLength(1)

                    Dim xrecData(0 To dbx * dby - 1) As Teigha.DatabaseServices.TypedValue
                    Dim _idx As Integer
                    Dim myArray As TORTERIODgmRaster.myArrayPnt
                    For r As Integer = 0 To dbx - 1
                        Dim ridx As Integer = r * dby
                        For c As Integer = 0 To dby - 1
                            myArray = GridPntArr(r, c)
                            _idx = ridx + c
                            ' Row-major position r * dby + c, the same as the other overload, so
                            ' either overload produces a layout the grid reader sees the same way.
                            xrecData(_idx) = New Teigha.DatabaseServices.TypedValue(10, myArray.Pnt)
                            If myArray.Pnt.Y <> 0 AndAlso Double.IsNaN(myArray.Pnt.Z) = True Then
                                Debug.Print("")
                            End If
                        Next
                    Next

                    'Adjust the Grid-Properties
                    Dim xrec_Props As Xrecord = TrAct.GetObject(pBTRXDict.GetAt(XRecName_Properties), OpenMode.ForWrite)
                    If Not xrec_Props Is Nothing Then
                        If Not xrec_Props.Data Is Nothing Then
                            Dim TypeVals() As Teigha.DatabaseServices.TypedValue = xrec_Props.Data.AsArray()
                            ' Row and column counts go into properties positions 1 and 2, exactly
                            ' as in the Point3d overload.
                            TypeVals.SetValue(New Teigha.DatabaseServices.TypedValue(400, dbx), 1)
                            TypeVals.SetValue(New Teigha.DatabaseServices.TypedValue(400, dby), 2)
                            Dim rb2 As New ResultBuffer(TypeVals)
                            xrec_Props.Data = rb2
                        End If
                    End If

                    Dim rb As New Teigha.DatabaseServices.ResultBuffer(xrecData)
                    Dim xrecGrid As New Teigha.DatabaseServices.Xrecord
                    pBTRXDict.SetAt(XRecName_GridPoints, xrecGrid)
                    TrAct.AddNewlyCreatedDBObject(xrecGrid, True)
                    xrecGrid.Data = rb

                    ' These cached lengths are updated only after both Xrecords are written. A
                    ' Short overflow still raises an error and returns False.
                    pArrLenX = Convert.ToInt16(dbx)
                    pArrLenY = Convert.ToInt16(dby)
                    res = True
                Else
                    MessageAdd2("Grid point array could not be saved to block, was empty", Nothing, MsgTypes.Err, False, Nothing)
                    res = False
                End If


            Catch ex As Exception
                MessageAdd2("Grid point array could not be saved to block, an error occured.", ex, MsgTypes.Err, False, Nothing)
                res = False
            End Try
        Else
            MessageAdd2("Error saving properties to surface, block-definition does not exist", Nothing, MsgTypes.Err, False, Nothing)
            res = False
        End If

        Return res
    End Function
#End Region

    ''' <summary>
    ''' Returns the stored points mapped to their radii, read through the insert's block definition.
    ''' getDgmBlRefID is called with both flags False, so a result comes back only while a valid
    ''' insert id is cached. Otherwise the id is Null, the error message is shown and an empty
    ''' dictionary is returned.
    ''' </summary>
    Private Function readDgmPoints(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef DB As Database) As Dictionary(Of Point3d, Double)
        Dim ResDict As New Dictionary(Of Point3d, Double)
        Dim pBLREF_ID As Teigha.DatabaseServices.ObjectId = getDgmBlRefID(DB, TrAct, False, False)
        If pBLREF_ID.IsValid AndAlso pBLREF_ID.IsErased = False Then
            Dim pBLREF As BlockReference = TrAct.GetObject(pBLREF_ID, OpenMode.ForWrite)
            If Not TrAct Is Nothing AndAlso Not pBLREF Is Nothing Then

                Try
                    Dim pBlDef As BlockTableRecord = TryCast(TrAct.GetObject(pBLREF.BlockTableRecord, OpenMode.ForRead), BlockTableRecord)
                    If Not pBlDef Is Nothing Then
                        If pBlDef.ExtensionDictionary.IsValid Then
                            Dim pBtrDict As DBDictionary = TrAct.GetObject(pBlDef.ExtensionDictionary, OpenMode.ForRead)

                            ' Both Xrecord keys must be present. When either is missing, nothing
                            ' is read and the dictionary stays empty.
                            If Not pBtrDict Is Nothing AndAlso (pBtrDict.GetAt(XRecName_Points).IsValid AndAlso pBtrDict.GetAt(XRecName_PointRadii).IsValid) Then

                                Dim OID_xrec_Points As Teigha.DatabaseServices.ObjectId = pBtrDict.GetAt(XRecName_Points)
                                Dim OID_xrec_Radius As Teigha.DatabaseServices.ObjectId = pBtrDict.GetAt(XRecName_PointRadii)

                                Dim xrec_Points As Xrecord = TrAct.GetObject(OID_xrec_Points, OpenMode.ForRead)
                                Dim xrec_Radius As Xrecord = TrAct.GetObject(OID_xrec_Radius, OpenMode.ForRead)
                                If Not xrec_Points Is Nothing AndAlso Not xrec_Radius Is Nothing Then
                                    If Not xrec_Points.Data Is Nothing AndAlso Not xrec_Points.Data Is Nothing Then
                                        Dim rb_Points As Teigha.DatabaseServices.ResultBuffer = xrec_Points.Data
                                        Dim rb_Radius As Teigha.DatabaseServices.ResultBuffer = xrec_Radius.Data

                                        Dim xpntArr() As Teigha.DatabaseServices.TypedValue = rb_Points.AsArray
                                        Dim xradArr() As Teigha.DatabaseServices.TypedValue = rb_Radius.AsArray

                                        Dim jj As Integer
                                        ' Radii are paired with points by index, matching the
                                        ' parallel layout written by saveDgmDetails_Points. A
                                        ' radii list shorter than the points list throws partway
                                        ' through the loop.
                                        For jj = 0 To xpntArr.Length - 1
                                            ' The group-10 value comes back as a Point3d and is
                                            ' used as the key. A repeated exact point makes Add
                                            ' throw. The empty Catch below then ends reading
                                            ' silently, so the caller gets only the entries added
                                            ' before the failure.
                                            ResDict.Add(xpntArr(jj).Value, Val(xradArr(jj).Value))
                                        Next
                                    End If
                                End If
                            Else
                                'No data in YAXDD...
                            End If
                        End If
                    End If
                Catch ex As Exception
                End Try
            End If
        Else
            MessageAdd2("Block reference was invalid or erased.", Nothing, MsgTypes.Err, False, Nothing)
        End If
        Return ResDict
    End Function

End Class
