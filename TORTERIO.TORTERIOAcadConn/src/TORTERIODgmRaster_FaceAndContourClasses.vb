' Models a height grid as a mesh and traces its contour lines as BricsCAD drawing entities. Each
' myArrayPnt is a grid point that maps every neighbouring point to the ID of the edge between
' them. A my3DFace built on four points uses that map and an ID-keyed edge dictionary to reuse
' edges made by earlier faces, creating only the missing ones. Each face holds two pairs of
' triangular my3DSubFace objects, one pair across the P1–P3 diagonal and one across P2–P4;
' SetOrientation picks the pair, and generateFaces or getCombinedFace turn that choice into Face
' entities. MyContourLine wraps two-point segments, and repeated addMyContourLines passes join the
' segments of one level into polylines.
Imports System.Collections.Generic
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.Windows
Imports Bricscad.Windows
Imports BReps = Bricscad.BReps
Imports Bricscad.Geometry
Imports Bricscad.Runtime
Imports Bricscad.ApplicationServices

Imports IO = System.IO
Imports System.Reflection.Assembly
Imports System.Windows.Forms
Imports System.Math
Imports System.Collections.Concurrent

Imports TORTERIO.TORTERIOTools

Partial Public Class TORTERIODgmRaster
        Partial Friend Class my3DSubFace

            ''' <summary>
            ''' True while this triangle belongs to the diagonal its face chose;
            ''' my3DFace.SetOrientation sets it for both pairs, and it starts false.
            ''' </summary>
            Private pIsValid As Boolean = False
            Private pPnts As New Point3dCollection
            ''' <summary>
            ''' Takes two edges of one cell that share a corner, so the loop below collects three
            ''' distinct points and Face can build a triangle. The edges' IDs key pEdges, so two
            ''' edges with the same ID make Dictionary.Add throw. The ID comes from a counter shared
            ''' by all subfaces.
            ''' </summary>
            Sub New(ByVal Edge1 As my3DEdge, ByVal Edge2 As my3DEdge)
                pID = pNextID
                pNextID += 1

                pEdges = New Dictionary(Of Integer, my3DEdge)
                pEdges.Add(Edge1.ID, Edge1)
                pEdges.Add(Edge2.ID, Edge2)

                '' 1. Add New to Edges
                Edge1.addFace(Me)
                Edge2.addFace(Me)

                '' 2. Add corners to corner Collection

                For Each oEdge As my3DEdge In pEdges.Values
                    ' Contains compares point values, so the corner shared by both edges is stored
                    ' once: edges P1–P2 and P2–P3 leave the three corners P1, P2 and P3.
                    If Not pPnts.Contains(oEdge.Pnt1) Then
                        pPnts.Add(oEdge.Pnt1)
                    End If
                    If Not pPnts.Contains(oEdge.Pnt2) Then
                        pPnts.Add(oEdge.Pnt2)
                    End If
                Next
            End Sub
            Friend ReadOnly Property ID As Integer
                Get
                    Return pID
                End Get
            End Property
            Friend Property isValid As Boolean
                Get
                    Return pIsValid
                End Get
                Set(value As Boolean)
                    pIsValid = value
                End Set
            End Property


            Public ReadOnly Property Edges As Dictionary(Of Integer, my3DEdge)
                Get
                    Return pEdges
                End Get
            End Property
            ''' <summary>
            ''' Built on first read and kept in pFace. Only exactly three distinct corners give a
            ''' triangle; two edges that share no corner give four points, and then the property
            ''' returns Nothing. Every edge of the triangle is made visible, and the call for a
            ''' fourth edge index sits in a Try so that a failure there is ignored.
            ''' </summary>
            Public ReadOnly Property Face As Face
                Get
                    If pFace Is Nothing Then
                        If pPnts.Count = 3 Then
                            pFace = New Face(pPnts.Item(0), pPnts.Item(1), pPnts.Item(2), False, False, False, False)
                            pFace.MakeEdgeVisibleAt(0)
                            pFace.MakeEdgeVisibleAt(1)
                            pFace.MakeEdgeVisibleAt(2)
                            Try
                                pFace.MakeEdgeVisibleAt(3)
                            Catch ex As Exception
                            End Try
                        End If
                    End If
                    Return pFace
                End Get
            End Property
        End Class

        ''' <summary>
        ''' One grid cell given by four corners in order P1, P2, P3, P4, with edges P1–P2, P2–P3,
        ''' P3–P4 and P4–P1. Orientation 0 splits it along the P1–P3 diagonal and orientation 1
        ''' along P2–P4; the choice is kept in pOrientation and in the isValid flags of the
        ''' subfaces.
        ''' </summary>
        Friend Class my3DFace
            Private Shared pNextID As Integer = 0
            Private pID As Integer
            Private pEdges As List(Of my3DEdge)
            Private pPnt1 As myArrayPnt
            Private pPnt2 As myArrayPnt
            Private pPnt3 As myArrayPnt
            Private pPnt4 As myArrayPnt
            Private pArrPos() As Integer
            Private pOrientation As Integer = 0
            Private pSubFaces0 As List(Of my3DSubFace)
            Private pSubFaces1 As List(Of my3DSubFace)
            Private pColor As Color
            Private pFace As Face
            Private pDeltaZ As Double
            Private pEvaluated As Boolean = False

            Sub New(ByVal P1 As myArrayPnt, ByVal P2 As myArrayPnt, ByVal P3 As myArrayPnt, ByVal P4 As myArrayPnt, ByRef Edges As Dictionary(Of Integer, my3DEdge))
                pID = pNextID
                pNextID += 1

                pPnt1 = P1
                pPnt2 = P2
                pPnt3 = P3
                pPnt4 = P4
                ' -1 marks deltaZ as not yet computed; a computed value is an absolute difference
                ' and so is never negative.
                pDeltaZ = -1

                pSubFaces0 = New List(Of my3DSubFace)
                pSubFaces1 = New List(Of my3DSubFace)

                ' getEdges only reads the Edges dictionary. A later face finds an edge created
                ' here only once that edge is in the dictionary, because getEdges does not add it.
                generateSubFaces(Edges)

            End Sub
            ''' <summary>
            ''' One four-sided face for the whole cell with all edges visible. Orientation 1 rotates
            ''' the corner order by one so it starts at P2, an end of the P2–P4 diagonal, while
            ''' orientation 0 starts at P1. The colour worked out here is also stored for the Color
            ''' property, which returns the value from the last such call.
            ''' </summary>
            Friend Function getCombinedFace() As Face
                Dim oFace As Face = Nothing

                If pOrientation = 0 Then
                    oFace = New Face(pPnt1.Pnt, pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, True, True, True, True)
                ElseIf pOrientation = 1 Then
                    oFace = New Face(pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, pPnt1.Pnt, True, True, True, True)
                End If
                ' Any other orientation gives no face, as in generateFaces. The colour is the mean
                ' of the corners' colours.
                If oFace IsNot Nothing Then
                    pColor = getFaceColor()
                    oFace.Color = pColor
                End If

                Return oFace
            End Function
            ''' <summary>
            ''' Generates Faces, depending on the style and the orientation of the subfaces.
            ''' </summary>
            Friend Function generateFaces(Style As Integer) As DBObjectCollection
                Dim oColl As New DBObjectCollection

                ' Style 0 gives the cell as one four-sided face whatever the orientation, and no
                ' colour is set on it here.
                If Style = 0 Then
                    '' Solid
                    Dim oFace As New Face(pPnt1.Pnt, pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, True, True, True, True)
                    oColl.Add(oFace)
                ElseIf Style = 1 OrElse Style = 2 Then
                    If pOrientation = 0 Then
                        For Each oSubFace In SubFaces0
                            oColl.Add(oSubFace.Face)
                        Next
                    ElseIf pOrientation = 1 Then
                        For Each oSubFace In SubFaces1
                            oColl.Add(oSubFace.Face)
                        Next
                    End If
                End If

                Return oColl

            End Function

            ''' <summary>
            ''' Pairs edges that meet at a corner. Edges 0 and 1 meet at P2 and edges 2 and 3 at P4,
            ''' so set 0 holds P1-P2-P3 and P3-P4-P1. Edges 0 and 3 meet at P1 and edges 1 and 2 at
            ''' P3, so set 1 holds P4-P1-P2 and P2-P3-P4. Each new subface registers itself with its
            ''' two edges, so every edge of the cell ends up referring to one subface of each set.
            ''' </summary>
            Private Sub generateSubFaces(ByRef Edges As Dictionary(Of Integer, my3DEdge))
                Dim lEdges As List(Of my3DEdge) = getEdges(Edges)
                Dim nSubFace0 As New my3DSubFace(lEdges.Item(0), lEdges.Item(1))
                Dim nSubFace1 As New my3DSubFace(lEdges.Item(2), lEdges.Item(3))
                Dim nSubFace2 As New my3DSubFace(lEdges.Item(0), lEdges.Item(3))
                Dim nSubFace3 As New my3DSubFace(lEdges.Item(1), lEdges.Item(2))

                pSubFaces0.Add(nSubFace0)
                pSubFaces0.Add(nSubFace1)

                pSubFaces1.Add(nSubFace2)
                pSubFaces1.Add(nSubFace3)

            End Sub
            ''' <summary>
            ''' Get Edges that make up current Face. If needed Create new ones
            ''' Edges are referenced within the points themselfes allowing for effective quicksearch and rendundancy check
            ''' </summary>
            ''' <param name="EdgeColl">Existing Edges Collection</param>
            ''' <returns>List of Edges that make up current Face</returns>
            Friend Function getEdges(ByRef EdgeColl As Dictionary(Of Integer, my3DEdge)) As List(Of my3DEdge)
                Dim lList As New List(Of my3DEdge)

                ' Once computed, the edge list is cached in pEdges and returned as is, so EdgeColl
                ' is ignored on every later call.
                If Not pEdges Is Nothing Then
                    lList = pEdges
                    Return lList
                End If

                Dim nEdge1 As my3DEdge = Nothing
                Dim nEdge2 As my3DEdge = Nothing
                Dim nEdge3 As my3DEdge = Nothing
                Dim nEdge4 As my3DEdge = Nothing

                '' Check if Edge1 exists
                Dim oEdge1 As my3DEdge = Nothing
                Dim oEdge2 As my3DEdge = Nothing
                Dim oEdge3 As my3DEdge = Nothing
                Dim oEdge4 As my3DEdge = Nothing
                ' Edge lookups only run when the collection is non-empty; a Nothing or empty
                ' collection skips them. An edge found there is shared with the neighbouring face,
                ' and only a missing one is created.
                If Not EdgeColl Is Nothing AndAlso EdgeColl.Count > 0 Then
                    '' Check First Two Points for an existing long edge
                    If pPnt1.Connections.ContainsKey(pPnt2) Then
                        ' A point's Connections map each neighbour to an edge ID, and
                        ' addConnection writes both directions, so checking P1→P2 also finds an
                        ' edge that a neighbour created as P2→P1. An ID with no entry in EdgeColl
                        ' counts as no edge.
                        If EdgeColl.ContainsKey(pPnt1.Connections.Item(pPnt2)) Then
                            oEdge1 = EdgeColl.Item(pPnt1.Connections.Item(pPnt2))
                        End If
                    End If
                    If pPnt2.Connections.ContainsKey(pPnt3) Then
                        If EdgeColl.ContainsKey(pPnt2.Connections.Item(pPnt3)) Then
                            oEdge2 = EdgeColl.Item(pPnt2.Connections.Item(pPnt3))
                        End If
                    End If
                    If pPnt3.Connections.ContainsKey(pPnt4) Then
                        If EdgeColl.ContainsKey(pPnt3.Connections.Item(pPnt4)) Then
                            oEdge3 = EdgeColl.Item(pPnt3.Connections.Item(pPnt4))
                        End If
                    End If
                    If pPnt4.Connections.ContainsKey(pPnt1) Then
                        If EdgeColl.ContainsKey(pPnt4.Connections.Item(pPnt1)) Then
                            oEdge4 = EdgeColl.Item(pPnt4.Connections.Item(pPnt1))
                        End If
                    End If
                End If

                ' Each missing edge is created and recorded in both points' Connections. If a
                ' connection already held an ID absent from EdgeColl, addConnection keeps that old
                ' ID, and the points then still map to it rather than to the new edge.
                nEdge1 = oEdge1
                If nEdge1 Is Nothing Then
                    nEdge1 = New my3DEdge(pPnt1, pPnt2)
                    pPnt1.addConnection(pPnt2, nEdge1.ID)
                End If
                nEdge2 = oEdge2
                If nEdge2 Is Nothing Then
                    nEdge2 = New my3DEdge(pPnt2, pPnt3)
                    pPnt2.addConnection(pPnt3, nEdge2.ID)
                End If

                nEdge3 = oEdge3
                If nEdge3 Is Nothing Then
                    nEdge3 = New my3DEdge(pPnt3, pPnt4)
                    pPnt3.addConnection(pPnt4, nEdge3.ID)
                End If
                nEdge4 = oEdge4
                If nEdge4 Is Nothing Then
                    nEdge4 = New my3DEdge(pPnt4, pPnt1)
                    pPnt4.addConnection(pPnt1, nEdge4.ID)
                End If

                lList.Add(nEdge1)
                lList.Add(nEdge2)
                lList.Add(nEdge3)
                lList.Add(nEdge4)

                ' The same list object is later returned by the Edges property and by every
                ' further call.
                pEdges = lList

                Return lList

            End Function
            ''' <summary>
            ''' Return Difference in Z Coords between the Sub-Faces
            ''' </summary>
            Friend Function deltaZ() As Double
                ' Compares the mean height of the P1–P3 diagonal with that of P2–P4 and caches the
                ' result. Example: P1 and P3 at 10 and 12 give 11, P2 and P4 at 10 and 14 give 12,
                ' so deltaZ is 1. A corner height changed after the first call is not reflected.
                Dim tResult As Double = 0
                If pDeltaZ >= 0 Then
                    Return pDeltaZ
                Else
                    Dim tD1 = (pPnt1.Pnt.Z + pPnt3.Pnt.Z) / 2
                    Dim tD2 = (pPnt2.Pnt.Z + pPnt4.Pnt.Z) / 2
                    tResult = Abs(tD1 - tD2)
                    pDeltaZ = tResult
                End If

                Return tResult
            End Function
            ''' <summary>
            ''' Mean height of the four corners, recomputed on every read of Pos; heights 10, 12, 10
            ''' and 14 give 11.5.
            ''' </summary>
            Private Function getZPos() As Double
                Dim tPos As Double = 0.0
                Dim tValue As Double = 0.0
                tValue += pPnt1.Pnt.Z
                tValue += pPnt2.Pnt.Z
                tValue += pPnt3.Pnt.Z
                tValue += pPnt4.Pnt.Z

                tPos = tValue / 4.0

                Return tPos

            End Function
            ''' <summary>
            ''' Averages the corners' colour channels. A corner's Color is black until that point's
            ''' getColor has cached a colour, so such corners pull the mean toward black. Corners
            ''' always holds four points, so the divisor is 4. Round rounds halves to even: red
            ''' values 0, 100, 200 and 102 sum to 402, give 100.5 and round to 100.
            ''' </summary>
            Private Function getFaceColor() As Color
                Dim tResult As Color = colorTriangleDefault
                Dim tR As Double = 0
                Dim tG As Double = 0
                Dim tB As Double = 0
                For Each oCorner As myArrayPnt In {pPnt1, pPnt2, pPnt3, pPnt4}
                    tR += oCorner.Color.R
                    tG += oCorner.Color.G
                    tB += oCorner.Color.B
                Next
                Dim tCount As Integer = Corners.Count
                Dim tColor As Drawing.Color = Drawing.Color.FromArgb(CInt(Round(tR / tCount, 0)),
                                                              CInt(Round(tG / tCount, 0)),
                                                              CInt(Round(tB / tCount, 0)))
                tResult = Color.FromRgb(tColor.R, tColor.G, tColor.B)

                Return tResult
            End Function
            ''' <summary>
            ''' Stores the orientation, marks the matching subface pair valid and marks the other
            ''' pair invalid. Other values are stored but leave the flags as they were, and then
            ''' generateFaces with style 1 or 2 and getCombinedFace produce no faces.
            ''' </summary>
            Friend Sub SetOrientation(Orientation As Integer)
                pOrientation = Orientation
                If Orientation = 0 Then
                    For Each oSubFace In pSubFaces0
                        oSubFace.isValid = True
                    Next
                    For Each oSubFace In pSubFaces1
                        oSubFace.isValid = False
                    Next
                ElseIf Orientation = 1 Then
                    For Each oSubFace In pSubFaces1
                        oSubFace.isValid = True
                    Next
                    For Each oSubFace In pSubFaces0
                        oSubFace.isValid = False
                    Next
                End If
            End Sub

            Public ReadOnly Property SubFaces0() As List(Of my3DSubFace)
                Get
                    Return pSubFaces0
                End Get
            End Property
            Public ReadOnly Property SubFaces1() As List(Of my3DSubFace)
                Get
                    Return pSubFaces1
                End Get
            End Property
            Friend Property Evaluated() As Boolean
                Get
                    Return pEvaluated
                End Get
                Set(ByVal value As Boolean)
                    pEvaluated = value
                End Set
            End Property
            Friend Property ArrPos() As Integer()
                Get
                    Return pArrPos
                End Get
                Set(ByVal value As Integer())
                    pArrPos = value
                End Set
            End Property
            Public ReadOnly Property Edges() As List(Of my3DEdge)
                Get
                    Return pEdges
                End Get
            End Property
            Public ReadOnly Property Color() As Color
                Get
                    Return pColor
                End Get
            End Property
            Public ReadOnly Property Pos As Double
                Get
                    Return getZPos()
                End Get
            End Property
            Public ReadOnly Property Pnt1() As myArrayPnt
                Get
                    Return pPnt1
                End Get
            End Property
            Public ReadOnly Property Pnt2() As myArrayPnt
                Get
                    Return pPnt2
                End Get
            End Property
            Public ReadOnly Property Pnt3() As myArrayPnt
                Get
                    Return pPnt3
                End Get
            End Property
            Public ReadOnly Property Pnt4() As myArrayPnt
                Get
                    Return pPnt4
                End Get
            End Property
            ''' <summary>
            ''' Midpoint of the P1–P3 diagonal only. For a cell that is not flat it differs from the
            ''' midpoint of P2–P4, and its Z differs from Pos, which averages all four corners.
            ''' </summary>
            Public ReadOnly Property Center() As Point3d
                Get
                    Dim oCenter As New Point3d((pPnt1.Pnt.X + pPnt3.Pnt.X) / 2, (pPnt1.Pnt.Y + pPnt3.Pnt.Y) / 2, (pPnt1.Pnt.Z + pPnt3.Pnt.Z) / 2)
                    Return oCenter
                End Get
            End Property
            ''' <summary>
            ''' Builds a new collection on every read, so changing it does not move the corners.
            ''' </summary>
            Public ReadOnly Property Corners() As Point3dCollection
                Get
                    Dim oColl As New Point3dCollection
                    oColl.Add(pPnt1.Pnt)
                    oColl.Add(pPnt2.Pnt)
                    oColl.Add(pPnt3.Pnt)
                    oColl.Add(pPnt4.Pnt)

                    Return oColl
                End Get
            End Property
        End Class
        ''' <summary>
        ''' Combination of a Point (Pnt3D) and its position in the Grid
        ''' </summary>
        Public Class myArrayPnt
            ''' <summary>
            ''' Shared counter that gives each point a distinct ID in creation order.
            ''' </summary>
            Private Shared pNextPntID As Integer = 0
            Private pID As Integer
            Private pPnt00 As Point3d
            Private pPnt As Point3d
            Private pAngle As Double
            Private pIsInside As Boolean
            Private pArrayX As Integer
            Private pArrayY As Integer
            Private pColor As Drawing.Color
            Private pRefPntList As String
            Private pConnections As Dictionary(Of myArrayPnt, Integer)  '' All Points Connected to this one, first parameter the Point, second the Index of the Edge connecting both Points

            '' 20170411 Most expensive process Optimization
            Private pColorCached As Boolean = False
            ''' <summary>
            ''' Height at which the cached colour was computed; getColor computes again when the
            ''' point's Z differs from it.
            ''' </summary>
            Private pColorCached_Z As Double = Double.MinValue
            ''' <summary>
            ''' Last colour getColor interpolated. It stays Nothing until the first in-range call,
            ''' and the Color property reads it.
            ''' </summary>
            Private pColorCachedValue As Color = Nothing

            ''' <summary>
            ''' Connections starts empty; addConnection fills it from both ends.
            ''' </summary>
            Sub New(ByVal Pnt3D As Point3d, ByVal isInside As Boolean, ByVal ArrayX As Integer, ByVal ArrayY As Integer)
                '' Class that adds Array Information to a Point
                pID = pNextPntID
                pNextPntID += 1
                pPnt = Pnt3D
                pArrayX = ArrayX
                pArrayY = ArrayY
                pIsInside = isInside
                pConnections = New Dictionary(Of myArrayPnt, Integer)

            End Sub
            Public Property Pnt() As Point3d
                Get
                    Return pPnt
                End Get
                Set(ByVal value As Point3d)
                    pPnt = value
                End Set
            End Property
            Public Property ArrayX As Integer
                Get
                    Return pArrayX
                End Get
                Set(ByVal value As Integer)
                    pArrayX = value
                End Set
            End Property
            Public Property ArrayY As Integer
                Get
                    Return pArrayY
                End Get
                Set(ByVal value As Integer)
                    pArrayY = value
                End Set
            End Property




            Public Property IsInside As Boolean
                Get
                    Return pIsInside
                End Get
                Set(ByVal value As Boolean)
                    pIsInside = value
                End Set
            End Property
            Public Property RefPntList As String
                Get
                    Return pRefPntList
                End Get
                Set(ByVal value As String)
                    pRefPntList = value
                End Set
            End Property
            ''' <summary>
            ''' Converts the cached colour to a System.Drawing colour, or gives black when getColor
            ''' has never cached one. It reflects the last successful getColor call even if Z has
            ''' changed since.
            ''' </summary>
            Public ReadOnly Property Color As Drawing.Color
                Get
                    Dim oColor As Drawing.Color = Drawing.Color.Black
                    If Not pColorCachedValue Is Nothing Then
                        oColor = Drawing.Color.FromArgb(pColorCachedValue.Red, pColorCachedValue.Green, pColorCachedValue.Blue)
                    End If
                    Return oColor
                End Get
            End Property


            Public ReadOnly Property ID As Integer
                Get
                    Return pID
                End Get
            End Property
            Public ReadOnly Property Connections As Dictionary(Of myArrayPnt, Integer)
                Get
                    Return pConnections
                End Get
            End Property
            ''' <summary>
            ''' Records the edge in both points' maps so a lookup works from either end. An existing
            ''' entry on either side is kept, so a repeated call, or a call with a different EdgeID,
            ''' leaves that side unchanged.
            ''' </summary>
            Public Sub addConnection(ByRef Pnt As myArrayPnt, EdgeID As Integer)
                If Not pConnections.ContainsKey(Pnt) Then
                    '' Add to Current Point
                    pConnections.Add(Pnt, EdgeID)

                End If
                If Not Pnt.Connections.ContainsKey(Me) Then
                    '' Add to Conencted Point
                    Pnt.Connections.Add(Me, EdgeID)
                End If
            End Sub
            ''' <summary>
            ''' Interpolates a colour linearly from the point's height, with ZMin giving ColMax and
            ''' ZMax giving ColMin. Example: ZMin 0, ZMax 10 and Z 2.5 give a factor of 0.25; with
            ''' ColMax red 0 and ColMin red 200, red is 0 + 0.25 × 200 = 50.
            ''' </summary>
            Public Function getColor(ZMin As Double, ZMax As Double, ColMin As Drawing.Color, ColMax As Drawing.Color) As Color

                Dim tColor As New Color
                Dim tCalc As Boolean = True

                ' The cache is keyed on Z alone, so a later call at the same Z returns the cached
                ' colour even when ZMin, ZMax or the colours differ.
                If Not pColorCached Then
                    tCalc = True
                Else
                    If Not pColorCached_Z = pPnt.Z Then
                        tCalc = True
                    Else
                        tCalc = False
                        tColor = pColorCachedValue
                    End If
                End If

                If tCalc Then
                    Try
                        ' Equal bounds would divide by zero, so the default triangle colour is
                        ' used instead.
                        If ZMin = ZMax Then
                            tColor = colorTriangleDefault
                        Else
                            Dim tCurrentZ As Double = pPnt.Z
                            Dim tDeltaR As Double = (Val(ColMin.R) - Val(ColMax.R))
                            Dim tDeltaG As Double = (Val(ColMin.G) - Val(ColMax.G))
                            Dim tDeltaB As Double = (Val(ColMin.B) - Val(ColMax.B))
                            Dim tFactor As Double = ((tCurrentZ - ZMin) / (ZMax - ZMin))
                            ' Only heights within ZMin..ZMax are interpolated and cached. A height
                            ' outside that range gives the default colour and leaves the cache as
                            ' it was, so the next call computes again.
                            If tFactor >= 0 AndAlso tFactor <= 1 Then
                                Dim tR As Byte = Convert.ToByte(Round(ColMax.R + (tFactor * tDeltaR), 0))
                                Dim tG As Byte = Convert.ToByte(Round(ColMax.G + (tFactor * tDeltaG), 0))
                                Dim tB As Byte = Convert.ToByte(Round(ColMax.B + (tFactor * tDeltaB), 0))
                                tColor = Teigha.Colors.Color.FromRgb(tR, tG, tB)
                                pColorCachedValue = tColor
                                pColorCached = True
                                pColorCached_Z = pPnt.Z
                            Else
                                tColor = colorTriangleDefault
                            End If
                        End If
                    Catch ex As Exception
                        ' A failure during the conversion falls back to the default colour,
                        ' reports the height through the messaging helper and caches nothing.
                        tColor = colorTriangleDefault
                        TORTERIOMessaging.MessageAdd2("Color could not be assigned, value: " + pPnt.Z.ToString(), Nothing, TORTERIOMessaging.MsgTypes.AllRegular, False, Nothing)
                    End Try
                End If

                Return tColor
            End Function
        End Class
        ''' <summary>
        ''' Class for holding Contour Lins CompiledPolyline
        ''' </summary>
        Friend Class MyContourLine
            ''' <summary>
            ''' Shared by all instances, and every constructor takes the next value; the ID property
            ''' can later overwrite the assigned value.
            ''' </summary>
            Private Shared pNextID As Integer = 0
            Private pID As Integer
            Private pisUsed As Boolean = False
            Private pPoly As Polyline
            Private pPnts As Point3dCollection
            Private pZLevel As Double
            Private pLayerID As ObjectId
            Private pIsValid As Boolean = True

            ''' <summary>
            ''' An empty contour line that addMyContourLines fills from the segments of one level.
            ''' </summary>
            Sub New()
                pID = pNextID
                pNextID += 1
                pPnts = New Point3dCollection
            End Sub

            ''' <summary>
            ''' Keeps only the polyline's start and end point as the segment, so any vertices in
            ''' between play no part in joining. The level is the start point's Z rounded to 8
            ''' decimals.
            ''' </summary>
            Sub New(ByVal Polyline As Polyline)
                pID = pNextID
                pNextID += 1
                pPnts = New Point3dCollection
                pPnts.Add(Polyline.StartPoint)
                pPnts.Add(Polyline.EndPoint)
                pPoly = Polyline

                pZLevel = Round(Polyline.StartPoint.Z, 8)

            End Sub


            Friend Property Pnts() As Point3dCollection
                Get
                    Return pPnts
                End Get
                Set(ByVal value As Point3dCollection)
                    pPnts = value
                End Set
            End Property
            Friend Property ID As Integer
                Get
                    Return pID
                End Get
                Set(ByVal value As Integer)
                    pID = value
                End Set
            End Property
            Friend Property Poly As Polyline
                Get
                    Return pPoly
                End Get
                Set(ByVal value As Polyline)
                    pPoly = value
                End Set
            End Property
            Friend Property isUsed() As Boolean
                Get
                    Return pisUsed
                End Get
                Set(ByVal value As Boolean)
                    pisUsed = value
                End Set
            End Property
            Public ReadOnly Property ZLevel As Double
                Get
                    Return pZLevel
                End Get
            End Property

            ''' <summary>
            ''' Joins the unused segments whose end meets the start or end of Target (within
            ''' DgmPntTolerance), in one pass over Segments, and lists them in addContours. An
            ''' empty Target starts with the first unused segment. A pass that joins nothing to an
            ''' open line drops its points, so the next pass starts again from an unused segment;
            ''' with none left the line is invalid.
            ''' </summary>
            Friend Sub addMyContourLines(ByVal Segments As List(Of MyContourLine), ByVal addContours As List(Of MyContourLine), ByVal Target As MyContourLine)
                ' Points closer than DgmPntTolerance count as the same point.
                Dim Tol As New Tolerance(DgmPntTolerance, DgmPntTolerance)
                ' Segments are scanned once in list order. A segment that touches only a piece
                ' joined later in the same pass is picked up only by a later pass.
                For Each Seg As MyContourLine In Segments
                    If Seg.isUsed Then Continue For
                    Dim TPnts As Point3dCollection = Target.pPnts
                    ' An empty target takes the first unused segment as it is, together with that
                    ' segment's level; the levels of later segments are not compared.
                    If TPnts.Count = 0 Then
                        TPnts.Add(Seg.pPnts(0))
                        TPnts.Add(Seg.pPnts(1))
                        Target.pZLevel = Seg.ZLevel
                    ElseIf TPnts(TPnts.Count - 1).IsEqualTo(Seg.pPnts(0), Tol) Then
                        TPnts.Add(Seg.pPnts(1))
                    ElseIf TPnts(TPnts.Count - 1).IsEqualTo(Seg.pPnts(1), Tol) Then
                        TPnts.Add(Seg.pPnts(0))
                    ElseIf TPnts(0).IsEqualTo(Seg.pPnts(1), Tol) Then
                        TPnts.Insert(0, Seg.pPnts(0))
                    ElseIf TPnts(0).IsEqualTo(Seg.pPnts(0), Tol) Then
                        TPnts.Insert(0, Seg.pPnts(1))
                    Else
                        Continue For
                    End If
                    ' Marked used so no later pass or target takes it again; addContours lists
                    ' each segment joined in this pass.
                    Seg.isUsed = True
                    addContours.Add(Seg)
                    ' A closed loop takes no more segments, even ones that touch it.
                    If Target.IsClosed Then Exit For
                Next
                If addContours.Count = 0 AndAlso Not Target.IsClosed Then
                    Target.pIsValid = Segments.Exists(Function(S) Not S.isUsed)
                    Target.pPnts.Clear()
                End If
            End Sub

            ''' <summary>True when the joined points end where they start.</summary>
            Friend ReadOnly Property IsClosed As Boolean
                Get
                    ' More than two points are needed, so a lone segment whose two ends coincide
                    ' is not closed, while A, B, A is.
                    Return pPnts.Count > 2 AndAlso pPnts(0).IsEqualTo(pPnts(pPnts.Count - 1), New Tolerance(DgmPntTolerance, DgmPntTolerance))
                End Get
            End Property

            ''' <summary>False once no unused segment was left to start a line from.</summary>
            Friend ReadOnly Property IsValid As Boolean
                Get
                    Return pIsValid
                End Get
            End Property

            ''' <summary>
            ''' A new polyline through the joined points at the line's level, closed when the
            ''' points end where they start.
            ''' </summary>
            Friend Function newContourPolyline() As Polyline
                Dim NewPoly As New Polyline()
                ' A closed line's last point repeats its first, so that point is left out and
                ' Closed draws the closing segment: A, B, C, A gives vertices A, B, C. With no
                ' points LastIndex is -1 and the polyline stays empty.
                Dim LastIndex As Integer = If(IsClosed, pPnts.Count - 2, pPnts.Count - 1)
                For i As Integer = 0 To LastIndex
                    ' Vertices are 2D with zero bulge and zero widths, so every segment is
                    ' straight; the height comes only from Elevation below.
                    NewPoly.AddVertexAt(NewPoly.NumberOfVertices, New Point2d(pPnts(i).X, pPnts(i).Y), 0, 0, 0)
                Next
                NewPoly.Closed = IsClosed
                NewPoly.Elevation = pZLevel
                Return NewPoly
            End Function
        End Class
    End Class
