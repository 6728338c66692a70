' Turns the DGM point grid into smoothed grid heights, 3D faces and contour polylines inside the
' DGM block definition, all through the caller's transaction. The update methods form a chain:
' updateDgm_Contour calls updateDgm_Triangle, which calls updateDgm_Rectang, which calls
' updateDgm_Smoothing, which calls updateDgm_GridZ. Each calls the earlier stage only when that
' stage's IsValid_ flag is False (smoothing also needs pDgmSmoothing), then rebuilds its own stage
' only when its own flag is False. These flags are the shared state: setting one to False forces
' that stage to be rebuilt on a later call. Grid heights are read with readDgmGrid and stored with
' saveDgmDetails_Grid, and faces are read back with readDgmFaces before contouring.
Option Explicit On
Option Strict On

Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports System.Collections.Concurrent

Partial Public Class TORTERIODgmRaster

#Region "attributes"
    'scale given for the DGMspace within the model/paper space

    '*******************************
    'triangle settings-------------
    '*******************************

    '*******************************
    'contour settings--------------
    '*********************************************

#End Region

#Region "DGM Details"
    ''' <summary>
    ''' Ranks the points of DataPnts by planar distance to GridPnt minus the point's value, ignoring
    ''' both Z coordinates, and returns up to Count of them with their values, best first. For
    ''' example, a point 5 units away with value 2 scores 3 and ranks ahead of a point 4 units away
    ''' with value 0. A Count of zero or less returns every point that qualifies.
    ''' </summary>
    Private Function getClosestDataPnts(ByRef GridPnt As Point3d, _
                                        ByRef DataPnts As Dictionary(Of Point3d, Double), _
                                        Count As Integer) As Dictionary(Of Point3d, Double)
        Dim PntsDic As New Dictionary(Of Point3d, Double)
        Try
            Dim GridPnt2d = New Point3d(GridPnt.X, GridPnt.Y, 0)
            ' The SortedList keeps scores in ascending order, but its keys must be unique, so
            ' equal scores are nudged apart below.
            Dim OrderedPnts As New SortedList(Of Double, Point3d)

            For Each kvp As KeyValuePair(Of Point3d, Double) In DataPnts
                Dim DataPnt2d As New Point3d(kvp.Key.X, kvp.Key.Y, 0)
                'Calculate the reduced distance, so that points with high negative 
                'zvalues do not have much priority
                Dim ReducedDist As Double = DataPnt2d.DistanceTo(GridPnt2d) - kvp.Value
                'add point if the radius is not defined, or if the InfluenceRadius is greater 0
                If pPointsInfluenceRadius > 0 Then
                    ' With a positive radius, only points scoring at most the radius are kept; a
                    ' score exactly equal to the radius is still included.
                    If Not ReducedDist > pPointsInfluenceRadius Then
                        ' Each pass adds 0.00000001 until the key is free, so two points scoring 3
                        ' get keys 3 and 3.00000001, and the one enumerated later ranks second.
                        Do While OrderedPnts.ContainsKey(ReducedDist)
                            'change slightly to allow it being added
                            ReducedDist += 0.00000001
                        Loop
                        OrderedPnts.Add(ReducedDist, kvp.Key)
                    End If
                Else
                    ' This branch runs only when the radius is zero or negative, so the condition
                    ' holds for every point and no radius filter applies.
                    If pPointsInfluenceRadius <= 0 OrElse Not ReducedDist > pPointsInfluenceRadius Then
                        Do While OrderedPnts.ContainsKey(ReducedDist)
                            'change slightly to allow it being added
                            ReducedDist += 0.00000001
                        Loop
                        OrderedPnts.Add(ReducedDist, kvp.Key)
                    End If
                End If
            Next
            ' Entries are copied in ascending score order, and Exit For stops once Count entries
            ' are in; if fewer points qualify, all of them are returned.
            For x As Integer = 0 To OrderedPnts.Count - 1
                Dim Pnt As Point3d = OrderedPnts.Values.Item(x)
                ' The value is looked up again in DataPnts with the original 3D key, so the
                ' returned value is the stored one, not the score.
                Dim Value As Double = DataPnts.Item(Pnt)
                PntsDic.Add(Pnt, Value)
                If x = Count - 1 Then Exit For
            Next
        Catch ex As Exception
            ' On an exception, the points copied so far are still returned.
            Debug.Print("")
        End Try
        Return PntsDic
    End Function
#End Region

#Region "DGM Smoothing"
    ''' <summary>
    ''' Brings the grid heights up to date, then smooths them once when pDgmSmoothing is set. It
    ''' returns IsValid_Smoothing, not the local result, so with smoothing off it reports whatever
    ''' that flag last held, and with no document it changes nothing.
    ''' </summary>
    Private Function updateDgm_Smoothing(ByRef TrAct As Transaction) As Boolean
        updateDgm_Smoothing = True
        Dim AcadDoc = getAcadDoc()
        If AcadDoc IsNot Nothing Then
            ' The grid heights are rebuilt only when flagged invalid, and their result decides
            ' whether smoothing may run.
            If Not IsValid_GridZ Then updateDgm_Smoothing = updateDgm_GridZ(TrAct)
            If updateDgm_Smoothing Then
                If pDgmSmoothing Then
                    'create smooth surface
                    If Not IsValid_Smoothing Then IsValid_Smoothing = enhancedGridHeightAdjustment(AcadDoc, TrAct)
                End If
            Else
                ' A failed grid update marks smoothing invalid, so a later call smooths again once
                ' the grid is rebuilt.
                IsValid_Smoothing = False
            End If
        End If
        Return IsValid_Smoothing
    End Function
    'VERY slow enhanced grid height calucation...parallelized
    Private Function enhancedGridHeightAdjustment(ByRef AcadDoc As Bricscad.ApplicationServices.Document, _
                                                  ByRef TrAct As Transaction) As Boolean
        ' Replaces the height of each grid cell that is not at the origin with a weighted average
        ' of its 7 by 7 neighbourhood, then saves the grid. It returns False when an exception
        ' occurs or the save fails.
        enhancedGridHeightAdjustment = True
        Dim DB As Database = AcadDoc.Database
        Dim Ed As Bricscad.EditorInput.Editor = AcadDoc.Editor
        If enhancedGridHeightAdjustment Then
            Try
                Dim Ms As BlockTableRecord = getModelSpace(TrAct, DB, OpenMode.ForWrite)
                Dim MinZ As Double = Double.MaxValue
                Dim MaxZ As Double = Double.MinValue
                ' The grid is read twice: averages take the unsmoothed heights of KopieArray, and
                ' only the cells of GridPnts get the new heights.
                Dim KopieArray As myArrayPnt(,) = readDgmGrid(TrAct, DB)
                Dim GridPnts As myArrayPnt(,) = readDgmGrid(TrAct, DB)
                ' The weights are rebuilt from the current settings on every run, and the matrix
                ' size sets the neighbourhood size used by getNewZ2.
                Dim WeightMatrix(,) As Double = getWeightMatrix()
                If pMultithreading Then
                    Dim Options As ParallelOptions = New ParallelOptions()
                    ' Leaves two processors free; for example 8 processors give 6 workers, while 3
                    ' or fewer give 1.
                    Options.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2)

                    ' for each row(X) in the main thread
                    For X As Integer = 0 To GridPnts.GetLength(0) - 1
                        ' inside that row (X), for each column(Y)
                        Parallel.For(0, GridPnts.GetLength(1), Options, _
                                     Sub(Y)
                                         ' Rows run one after another on the calling thread,
                                         ' and the columns of one row run in parallel. Each
                                         ' iteration writes only its own cell of GridPnts and
                                         ' reads only KopieArray.
                                         Dim TempPnt As Point3d = GridPnts(X, Y).Pnt
                                         ' Cells at the origin hold no data: they keep their
                                         ' point, get no new height and are also skipped as
                                         ' neighbours by getPntMatrix.
                                         If Not TempPnt.IsEqualTo(Point3d.Origin) Then
                                             'calculate a new z value (weighted average)
                                             Dim Newz As Double = getNewZ2(KopieArray, X, Y, WeightMatrix)
                                             'and get max and minZ
                                             If Newz < MinZ Then MinZ = Newz
                                             If Newz > MaxZ Then MaxZ = Newz
                                             Dim NewPnt As Point3d = New Point3d(TempPnt.X, TempPnt.Y, Newz)
                                             TempPnt = NewPnt
                                             ' set new myarraypnt
                                             GridPnts(X, Y).Pnt = NewPnt
                                         End If
                                     End Sub)
                    Next
                Else
                    ' The sequential path visits rows then columns and gives the same cell heights
                    ' as the parallel path, because averages read only KopieArray.
                    For x As Integer = 0 To GridPnts.GetLength(0) - 1
                        For y As Integer = 0 To GridPnts.GetLength(1) - 1
                            Dim TempPnt As Point3d = GridPnts(x, y).Pnt
                            If Not TempPnt.IsEqualTo(Point3d.Origin) Then
                                'calculate a new z value (weighted average)
                                Dim Newz As Double = getNewZ2(KopieArray, x, y, WeightMatrix)
                                'and get max and minZ
                                If Newz < MinZ Then MinZ = Newz
                                If Newz > MaxZ Then MaxZ = Newz
                                Dim NewPnt As Point3d = New Point3d(TempPnt.X, TempPnt.Y, Newz)
                                TempPnt = NewPnt
                                GridPnts(x, y).Pnt = NewPnt
                            End If
                        Next
                    Next
                End If

                ' The grid is stored only after every cell is done. An exception skips the
                ' save and returns False, as does a failed save.
                If enhancedGridHeightAdjustment Then enhancedGridHeightAdjustment = saveDgmDetails_Grid(TrAct, GridPnts)
            Catch ex As Exception
                MessageAdd2("function error", ex)
                enhancedGridHeightAdjustment = False
            End Try
        End If
    End Function
    ''' <summary>
    ''' Computes sum(height times weight) divided by sum(weight) over the window cells that hold
    ''' data, so missing or out-of-grid cells add neither height nor weight, and cells near the edge
    ''' average only the neighbours they have. For example, a centre of height 10 with weight 4 and
    ''' one neighbour of height 13 with weight 2, all others missing, gives (40 + 26) / 6 = 11.
    ''' </summary>
    Private Function getNewZ2(ByRef PntArrayCopy(,) As myArrayPnt, ArrayX As Integer, ArrayY As Integer, WeightMatrix(,) As Double) As Double
        Dim Z As Double
        Try
            Dim NewZ As Double = 0
            Dim totalW As Double = 0
            'here inital height from the grid is used
            Dim PntHeightArraycopy(,) As Double = getPntMatrix(PntArrayCopy, ArrayX, ArrayY, WeightMatrix.GetLength(0), WeightMatrix.GetLength(1))
            For X As Integer = 0 To WeightMatrix.GetLength(0) - 1
                For Y As Integer = 0 To WeightMatrix.GetLength(1) - 1
                    ' Double.MinValue is the marker getPntMatrix uses for an empty or out-of-grid
                    ' cell.
                    If Not (PntHeightArraycopy(X, Y) = Double.MinValue) Then
                        Dim XYWeight As Double = PntHeightArraycopy(X, Y) * WeightMatrix(X, Y)
                        NewZ = NewZ + XYWeight
                        totalW = totalW + WeightMatrix(X, Y)
                    End If
                Next
            Next
            Z = NewZ / totalW
        Catch ex As Exception
            MessageAdd2("getNewZ Error: " & ex.Message)
            ' On an exception the new height is 0, and the caller writes that into the cell.
            Z = 0
        End Try
        Return Z
    End Function
    ''' <summary>
    ''' Copies the heights of an ArrLenX by ArrLenY window, centred on (StartPntX, StartPntY), into
    ''' a matrix laid out like the weight matrix, with Double.MinValue where there is no data.
    ''' </summary>
    Private Function getPntMatrix(ByVal PntArr As myArrayPnt(,), _
                                  StartPntX As Integer, StartPntY As Integer, _
                                  ArrLenX As Integer, ArrLenY As Integer) As Double(,)
        Dim PntMatrix(ArrLenX - 1, ArrLenY - 1) As Double
        Try
            ' For length 7 the offset is 3, so matrix index X reads grid column StartPntX + X - 3.
            ' Starting at (0,0), matrix cell (0,0) reads grid (-3,-3), which is out of range and
            ' gets Double.MinValue, while matrix cell (3,3) reads the centre cell itself. An even
            ' length would put the window off-centre, for example offsets -3 to 2 for length 6.
            Dim mid() As Integer = {ArrLenX \ 2, ArrLenY \ 2}
            For X As Integer = 0 To ArrLenX - 1
                For Y As Integer = 0 To ArrLenY - 1
                    Dim NewHeight As Double = Double.MinValue
                    Dim midposArr() As Integer = {X - mid(0), Y - mid(1)}
                    Dim SearchPos() As Integer = {StartPntX + midposArr(0), StartPntY + midposArr(1)}
                    ' Both dimensions are bounds-checked, so windows that overhang the grid edge
                    ' fill the overhang with the marker instead of throwing.
                    If SearchPos(0) >= 0 AndAlso SearchPos(0) <= PntArr.GetLength(0) - 1 AndAlso _
                        SearchPos(1) >= 0 AndAlso SearchPos(1) <= PntArr.GetLength(1) - 1 Then
                        Dim ArrPnt As Point3d = PntArr(SearchPos(0), SearchPos(1)).Pnt
                        ' check for not initialized ArrayPoints (no real data)
                        If Not ArrPnt.IsEqualTo(Point3d.Origin) Then
                            NewHeight = ArrPnt.Z
                        Else
                            NewHeight = Double.MinValue
                        End If
                    Else
                        NewHeight = Double.MinValue
                    End If
                    PntMatrix.SetValue(NewHeight, X, Y)
                Next
            Next
        Catch ex As Exception
            MessageAdd2("PntMatrix Error: " & ex.Message)
        End Try
        Return PntMatrix
    End Function
    ''' <summary>
    ''' Builds a 7 by 7 matrix that is symmetric about its centre: pWeightMult0 on the centre,
    ''' pWeightMult1 on the four direct neighbours, pWeightMult2 on the four diagonal neighbours,
    ''' pWeightMult3 two steps away along an axis, pWeightMult4 on the rest of the 5 by 5 ring, and
    ''' pWeightMult5 on the whole outer border. getNewZ2 divides by the weight total, so scaling
    ''' every weight by the same factor leaves the result unchanged.
    ''' </summary>
    Private Function getWeightMatrix() As Double(,)
        Dim WeightArray(,) As Double = New Double(,) _
                             {{pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5}, _
                              {pWeightMult5, pWeightMult4, pWeightMult4, pWeightMult3, pWeightMult4, pWeightMult4, pWeightMult5}, _
                              {pWeightMult5, pWeightMult4, pWeightMult2, pWeightMult1, pWeightMult2, pWeightMult4, pWeightMult5}, _
                              {pWeightMult5, pWeightMult3, pWeightMult1, pWeightMult0, pWeightMult1, pWeightMult3, pWeightMult5}, _
                              {pWeightMult5, pWeightMult4, pWeightMult2, pWeightMult1, pWeightMult2, pWeightMult4, pWeightMult5}, _
                              {pWeightMult5, pWeightMult4, pWeightMult4, pWeightMult3, pWeightMult4, pWeightMult4, pWeightMult5}, _
                              {pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5, pWeightMult5}}
        Return WeightArray
    End Function
#End Region

#Region "DGM 3D RECT (square)"
    ''' <summary>
    ''' Runs the smoothing stage first when smoothing is enabled and invalid, then builds the square
    ''' faces once, but only while triangles or contours are shown. When neither is shown, it
    ''' deletes contours and faces and marks the stage invalid, so showing them again rebuilds
    ''' everything. It returns IsValid_Rectang.
    ''' </summary>
    Private Function updateDgm_Rectang(ByRef TrAct As Transaction) As Boolean
        updateDgm_Rectang = True
        Dim AcadDoc = getAcadDoc()
        If AcadDoc IsNot Nothing Then
            'check all displayed objects (updating contours like rectangles are updated as well)
            If Not IsValid_Smoothing AndAlso pDgmSmoothing Then updateDgm_Rectang = updateDgm_Smoothing(TrAct)
            If pShowTriang OrElse pShowContour Then
                If updateDgm_Rectang Then
                    If Not IsValid_Rectang Then IsValid_Rectang = createRectang(AcadDoc, TrAct)
                Else
                    IsValid_Rectang = False
                End If
            Else
                IsValid_Rectang = False
                clearContours(TrAct)
                clearFaces(TrAct)
            End If
        End If
        Return IsValid_Rectang
    End Function
    'Generate square faces
    Private Function createRectang(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByVal TrAct As Transaction) As Boolean
        ' Draws one square Face per complete grid cell from fill3DGaps on the face layer in the
        ' DGM block definition. Faces already there are left in place; drawTriangles is the method
        ' that clears them.
        createRectang = True
        Dim DB As Database = AcadDoc.Database
        Dim Ed As Bricscad.EditorInput.Editor = AcadDoc.Editor
        ' MS is the DGM block definition opened for write, not model space, and it is fetched
        ' outside the Try, so a failure here reaches the caller.
        Dim MS As BlockTableRecord = CType(TrAct.GetObject(getDgmBlockDefID(), OpenMode.ForWrite), BlockTableRecord)
        If createRectang Then
            Try
                'get grid and calculate faces
                Dim myArrayPnts(,) As myArrayPnt = readDgmGrid(TrAct, DB)
                ' The face array takes the grid's bounds; fill3DGaps fills it only up to the
                ' second-to-last row and column, so the last ones stay Nothing.
                Dim myFaces(myArrayPnts.GetUpperBound(0), myArrayPnts.GetUpperBound(1)) As my3DFace
                Dim pFaces As List(Of my3DFace) = fill3DGaps(myArrayPnts, myFaces)
                If pFaces Is Nothing Then createRectang = False
                If createRectang Then
                    If Not String.IsNullOrWhiteSpace(pDgmFaceLayerName) Then
                        Dim DgmFaceLayerID As ObjectId = createLayer(TrAct, DB, pDgmFaceLayerName, 7)
                        For Each myFace In pFaces
                            ' Only the first object of the collection returned by generateFaces(0)
                            ' is drawn, giving one entity per grid cell.
                            Dim newFace As Face = CType(myFace.generateFaces(0)(0), Face)
                            newFace.SetLayerId(DgmFaceLayerID, True)
                            MS.AppendEntity(newFace)
                            TrAct.AddNewlyCreatedDBObject(newFace, True)
                            ' The face is transformed by the inverse of pDgmBlockRefTransform
                            ' after joining the block definition, so once the block reference
                            ' applies that transform, the face appears at the coordinates it was
                            ' built with.
                            newFace.TransformBy(pDgmBlockRefTransform.Inverse)
                        Next
                    Else
                        MessageAdd2("Could not draw 3D faces, invalid layername: '" & pDgmFaceLayerName & "'")
                        createRectang = False
                    End If
                End If
            Catch ex As Exception
                MessageAdd2("Error calculating square faces", ex)
                createRectang = False
            End Try
        End If
    End Function
#End Region

#Region "DGM 3D TRIANGLES"
    'calculate triangular faces. 
    '(VERY SLOW MALUS)
    Private Function fill3DGaps(ByVal Array As myArrayPnt(,), ByRef FaceArray As my3DFace(,)) As List(Of my3DFace)
        ' Walks each cell spanned by (x,y) and (x+1,y+1) and builds a my3DFace only when all four
        ' corners exist and are inside, so partly covered cells become gaps. A 3 by 3 grid yields
        ' at most 4 faces. The method returns Nothing if an exception escapes the per-cell corner
        ' checks.
        Dim Faces As New List(Of my3DFace)
        ' Edges are kept by ID in one dictionary that is shared across all faces and handed to
        ' both the my3DFace constructor and getEdges.
        Dim TempEdgeDic As New Dictionary(Of Integer, my3DEdge)
        Dim xsize As Integer = Array.GetLength(0)
        Dim ysize As Integer = Array.GetLength(1)
        Try
            ' Stopping at size minus 2 keeps x+1 and y+1 in range; a grid with fewer than 2 points
            ' in either direction gives an empty list.
            For x As Integer = 0 To xsize - 2
                For y As Integer = 0 To ysize - 2
                    ' Keys 0 to 3 fix the corner order (x,y), (x,y+1), (x+1,y+1), (x+1,y), which
                    ' goes round the cell.
                    Dim Pnts As New SortedList(Of Integer, myArrayPnt)
                    Try
                        If Array(x, y) IsNot Nothing AndAlso Array(x, y).IsInside Then Pnts.Add(0, Array(x, y))
                        If Array(x, y + 1) IsNot Nothing AndAlso Array(x, y + 1).IsInside Then Pnts.Add(1, Array(x, y + 1))
                        'Switching 2 and 3 to avoid twisted triangles
                        If Array(x + 1, y + 1) IsNot Nothing AndAlso Array(x + 1, y + 1).IsInside Then Pnts.Add(2, Array(x + 1, y + 1))
                        If Array(x + 1, y) IsNot Nothing AndAlso Array(x + 1, y).IsInside Then Pnts.Add(3, Array(x + 1, y))
                    Catch ex As Exception
                    End Try
                    ' Four corners are present only when every corner check succeeded; if the
                    ' empty catch swallowed an exception partway, the cell has fewer corners and
                    ' is skipped.
                    If Pnts.Count = 4 Then
                        Dim tempFace As New my3DFace(Pnts(0), Pnts(1), Pnts(2), Pnts(3), TempEdgeDic)
                        For Each Edge In tempFace.getEdges(TempEdgeDic)
                            ' An edge whose ID is already registered, such as one shared with an
                            ' earlier face, is not added again, so each ID appears once.
                            If Not TempEdgeDic.ContainsKey(Edge.ID) Then TempEdgeDic.Add(Edge.ID, Edge)
                        Next
                        Faces.Add(tempFace)
                        FaceArray.SetValue(tempFace, x, y)
                        ' ArrPos records the cell, matching the face's slot in FaceArray.
                        tempFace.ArrPos = {x, y}
                    End If
                Next
            Next
        Catch ex As Exception
            Faces = Nothing
            MessageAdd2("Error while generating 3D-Faces: " & ex.Message)
        End Try

        Return Faces
    End Function

    ''' <summary>
    ''' Makes sure the square-face stage has run, then replaces the faces with triangles once while
    ''' triangles or contours are shown. When neither is shown, it resets IsValid_Rectang and
    ''' deletes contours and faces. It returns IsValid_Triangle.
    ''' </summary>
    Private Function updateDgm_Triangle(ByRef TrAct As Transaction) As Boolean
        updateDgm_Triangle = True
        Dim AcadDoc = getAcadDoc
        If AcadDoc IsNot Nothing Then
            If Not IsValid_Rectang Then updateDgm_Triangle = updateDgm_Rectang(TrAct)
            If pShowTriang OrElse pShowContour Then
                'triangulate
                If updateDgm_Triangle Then
                    If Not IsValid_Triangle Then IsValid_Triangle = drawTriangles(AcadDoc, TrAct)
                Else
                    IsValid_Triangle = False
                End If
            Else
                IsValid_Rectang = False
                clearContours(TrAct)
                clearFaces(TrAct)
            End If
        End If
        Return IsValid_Triangle
    End Function
    Private Function drawTriangles(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As Transaction) As Boolean
        drawTriangles = True
        Dim DB As Database = AcadDoc.Database
        Dim MS As BlockTableRecord = CType(TrAct.GetObject(getDgmBlockDefID(), OpenMode.ForWrite), BlockTableRecord)
        ' All existing faces, including the squares from createRectang, are removed first, so
        ' afterwards only triangles remain in the block definition.
        clearFaces(TrAct)
        If drawTriangles Then
            Try
                'get grid and calculate triangles
                Dim myArrayPnts(,) As myArrayPnt = readDgmGrid(TrAct, DB)
                Dim myFaces(myArrayPnts.GetUpperBound(0), myArrayPnts.GetUpperBound(1)) As my3DFace
                Dim pFaces As List(Of my3DFace) = fill3DGaps(myArrayPnts, myFaces)
                If pFaces Is Nothing Then drawTriangles = False
                If drawTriangles Then
                    If Not String.IsNullOrWhiteSpace(pDgmFaceLayerName) Then
                        Dim DgmFaceLayerID As ObjectId = createLayer(TrAct, DB, pDgmFaceLayerName, 7)
                        For Each myFace In pFaces
                            ' generateFaces(1) can return several Face objects for one cell, and
                            ' every one of them is drawn.
                            Dim myFaceOBJ As DBObjectCollection = myFace.generateFaces(1)
                            For Each newFace As Face In myFaceOBJ
                                newFace.SetLayerId(DgmFaceLayerID, True)
                                MS.AppendEntity(newFace)
                                TrAct.AddNewlyCreatedDBObject(newFace, True)
                                newFace.TransformBy(pDgmBlockRefTransform.Inverse)
                            Next
                        Next
                    Else
                        MessageAdd2("Could not draw 3D faces, invalid layername: '" & pDgmFaceLayerName & "'")
                        drawTriangles = False
                    End If
                End If
            Catch ex As Exception
                MessageAdd2("function error", ex)
                drawTriangles = False
            End Try
        End If
    End Function

#End Region

#Region "DGM Contour (FAST)...simple All Faces Conoturing"
    '*********************************************************************************
    Private Function updateDgm_Contour(ByRef TrAct As Transaction) As Boolean
        ' Top of the update chain: it runs the triangle stage when that stage is invalid, then
        ' builds contours once while they are shown, or deletes them when they are not. It returns
        ' IsValid_Contours.
        updateDgm_Contour = True
        Dim AcadDoc = getAcadDoc()
        If AcadDoc IsNot Nothing Then
            If Not IsValid_Triangle Then updateDgm_Contour = updateDgm_Triangle(TrAct)
            If updateDgm_Contour Then
                If pShowContour Then
                    ' Contours are built before the faces may be cleared below, because
                    ' generateContours reads the faces from the drawing.
                    If Not IsValid_Contours Then IsValid_Contours = generateContours(TrAct, AcadDoc.Database)
                    ' When only contours are wanted, the faces are deleted after contouring and
                    ' both face flags are reset, so the next update rebuilds the faces before
                    ' contours can be generated again.
                    If Not pShowTriang Then
                        IsValid_Triangle = False
                        IsValid_Rectang = False
                        clearFaces(TrAct)
                    End If
                Else
                    'Delete AcadEntities:
                    IsValid_Contours = False
                    clearContours(TrAct)
                End If
            Else
                ' A failed earlier stage marks contours invalid but leaves existing contour
                ' entities in place.
                IsValid_Contours = False
            End If
        End If
        Return IsValid_Contours
    End Function
    ''' <summary>
    ''' Reads every face, takes the height range from their mid-heights, chooses contour intervals
    ''' when none are set, cuts the faces in range into contour pieces in parallel, joins the
    ''' pieces, and adds them to the block definition on major or minor layers.
    ''' </summary>
    Private Function generateContours(ByRef TrAct As Transaction, ByRef DB As Database) As Boolean
        generateContours = True
        Dim ContMaxZ As Double = Double.MinValue
        Dim ContMinZ As Double = Double.MaxValue
        Dim DgmFaces As DBObjectCollection = readDgmFaces(TrAct, DB)
        Dim AcadFaces As New List(Of Face)
        For Each DgmFace As DBObject In DgmFaces
            Dim FaceDB As Face = CType(DgmFace, Face)
            AcadFaces.Add(FaceDB)

            ' A face's height is the middle of its extents, for example 4 for a face spanning
            ' heights 2 to 6, so the range covers face mid-heights rather than extreme corners.
            Dim FaceHeight As Double = (FaceDB.GeometricExtents.MaxPoint.Z + FaceDB.GeometricExtents.MinPoint.Z) / 2
            If FaceHeight > ContMaxZ Then ContMaxZ = FaceHeight
            If FaceHeight < ContMinZ Then ContMinZ = FaceHeight
        Next

        'got distances?
        If pContourDistMajor < 0 OrElse pContourDistMinor < 0 Then
            ' Distance between contours
            Dim interval As Double = ContMaxZ - ContMinZ
            ' Automatic intervals are chosen only when either distance is negative; zero does not
            ' trigger them. With no faces, ContMaxZ stays Double.MinValue and ContMinZ stays
            ' Double.MaxValue, so the interval is negative and the defaults apply.
            If interval > 0 Then

                ' Aims for about 20 minor steps across the range. The loops scale the value into
                ' 10 to 100, and ExpCorr counts the powers of ten. For example, a range of 12.34
                ' gives 0.617, which three multiplications turn into 617 and one division into
                ' 61.7 with ExpCorr 2; rounding gives 62, times 10^-2 gives 0.62, and the major
                ' interval becomes 3.1.
                Dim MinorInterval As Double = interval / 20.0
                Dim ExpCorr As Integer = 0
                Do While MinorInterval < 100.0
                    MinorInterval *= 10.0
                    ExpCorr += 1
                Loop
                Do While MinorInterval > 100.0
                    MinorInterval /= 10.0
                    ExpCorr -= 1
                Loop
                ' auf ganze Zehner runden Und Korrekturfaktor verrechnen
                MinorInterval = Math.Round(MinorInterval, 0) * 10.0 ^ (0 - ExpCorr)
                ' Rounding to 8 digits removes floating-point noise from the power-of-ten product.
                pContourDistMinor = Math.Round(MinorInterval, 8)
                ' These values are written back to the fields, so later runs reuse them instead of
                ' choosing again.
                pContourDistMajor = pContourDistMinor * 5.0

            Else
                'default settings
                pContourDistMinor = 0.2
                pContourDistMajor = 1
            End If
        End If
        ' contIntervalValid decides whether the pair is usable; if not, the message below is
        ' reported and nothing is cleared or drawn.
        Dim intervalGood As Boolean = contIntervalValid(pContourDistMajor, pContourDistMinor)
        If intervalGood Then
            Dim AcadMS As BlockTableRecord = CType(TrAct.GetObject(getDgmBlockDefID(), OpenMode.ForWrite), BlockTableRecord)
            ' Old contours are deleted only after the intervals pass the check.
            clearContours(TrAct)
            Dim newMajCLayerID As ObjectId = createLayer(TrAct, DB, pDgmContourMjrLayerName, 170)
            Dim newMinCLayerID As ObjectId = createLayer(TrAct, DB, pDgmContourMnrLayerName, 253)
            ' The ConcurrentBag gathers pieces from all parallel workers in no fixed order;
            ' connectContours joins them afterwards.
            Dim CollectedContoursBag As New ConcurrentBag(Of DBObject)
            Dim ParalOptContours As New ParallelOptions()
            ParalOptContours.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - 2)
            Parallel.ForEach(AcadFaces, _
                            Sub(Face)
                                ' The four corners of Vertices are compared, each lowered by
                                ' 0.00000001 and rounded to 8 digits. A face is kept when at least
                                ' one corner pair reaches down to ContMaxZ and at least one pair
                                ' reaches up to ContMinZ.
                                Dim FacePts As Point3dCollection = Face.Vertices()
                                ' All four corners count: a face whose first two corners lie at the lowest height still reaches into the range.
                                If (Math.Min((getRndAcc(FacePts(0).Z - 0.00000001)), (getRndAcc(FacePts(1).Z - 0.00000001))) <= getRndAcc(ContMaxZ) OrElse _
                                    Math.Min((getRndAcc(FacePts(2).Z - 0.00000001)), (getRndAcc(FacePts(3).Z - 0.00000001))) <= getRndAcc(ContMaxZ)) AndAlso _
                                   (Math.Max((getRndAcc(FacePts(0).Z - 0.00000001)), (getRndAcc(FacePts(1).Z - 0.00000001))) >= getRndAcc(ContMinZ) OrElse _
                                    Math.Max((getRndAcc(FacePts(2).Z - 0.00000001)), (getRndAcc(FacePts(3).Z - 0.00000001))) >= getRndAcc(ContMinZ)) Then
                                    'calculate and draw contours in specific contour intervals
                                    Dim newCollectedContours As DBObjectCollection = calculateContours(Face)
                                    ' Faces that yield no pieces, whether Nothing or empty, add
                                    ' nothing.
                                    If newCollectedContours IsNot Nothing AndAlso newCollectedContours.Count > 0 Then
                                        For Each dbo As DBObject In newCollectedContours
                                            CollectedContoursBag.Add(dbo)
                                        Next
                                    End If
                                End If
                            End Sub)
            Dim CollectedContours As New DBObjectCollection
            If CollectedContoursBag IsNot Nothing AndAlso CollectedContoursBag.Count > 0 Then
                ' connectContours joins the pieces; the loop below treats each joined result as a
                ' Polyline.
                CollectedContours = connectContours(CollectedContoursBag)
                If CollectedContours IsNot Nothing AndAlso CollectedContours.Count > 0 Then
                    For Each dbo As Polyline In CollectedContours
                        ' Each polyline is appended to the block definition and registered with
                        ' the transaction before its layer is set.
                        AcadMS.AppendEntity(dbo)
                        TrAct.AddNewlyCreatedDBObject(dbo, True)

                        'Control Contour:
                        If Math.Round(dbo.Elevation * 10000, 8) Mod (pContourDistMajor * 10000) = 0 Then
                            dbo.SetLayerId(newMajCLayerID, True)
                        Else
                            dbo.SetLayerId(newMinCLayerID, True)
                        End If
                    Next
                End If
            End If
        Else
            MessageAdd2("Major contour interval (" & pContourDistMajor & ") is not a multiple of minor contour interval (" & pContourDistMinor & ")")
            generateContours = False
        End If
    End Function
#End Region

    ''' <summary>
    ''' Rounds a height to the accuracy that the class compares heights with (8 digits).
    ''' </summary>
    Private Shared Function getRndAcc(ByVal Value As Double) As Double
        ' Math.Round with a digit count rounds midpoints to the even digit by default.
        Return Math.Round(Value, 8)
    End Function

End Class
