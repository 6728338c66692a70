Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime

''' <summary>
''' Class doing something comparable to MPolygon.IsPointInsideMPolygon
''' </summary>
''' <remarks>This Class MUST be used instead of MPolygon.IsPointInsideMPolygon as thebehavioir of MPolygon.IsPointInsideMPolygon is unrealiable. This Class has been created
''' to find out if a given point is inside an in 2D-space overlapping figure. Islands in the Polygon
''' are respected. The Polygon may consist of arcs and lines. Using circles as Outline or Islands 
''' is not possible by this Class.</remarks>
Public Class MPolygon_TORTERIO
  Dim pOutLine As Curve
  ''' <summary>
  ''' Outline and island points are cached after their first use, so the SegDist of that first call
  ''' fixes them for all later calls.
  ''' </summary>
  Dim pOutlinePnts As Point3dCollection = Nothing
  Dim pIsLands As DBObjectCollection = Nothing
  Dim pIsLandPnts As Point3dCollection() = Nothing
  Dim pOutLineExtents2D As Extents2d = Nothing
  Dim pOutLineExtents2DEvaluated As Boolean = False

  ''' <summary>
  ''' Initializes a new instance of the MPolygon_TORTERIO class
  ''' </summary>
  ''' <param name="OutLine">Curve defining the polygon</param>
  ''' <remarks>This Class has been created to find out if a given point is inside an in 2D-space overlapping figure.
  ''' MPolygons may consist of circles and ellipses. Here not! The outline and all islands may consist of any number of
  ''' line segments and arc segments but not of circles or ellipses. This class is able to handle concave polgons.</remarks>
  Public Sub New(ByRef OutLine As Curve)
    pOutLine = OutLine
    pIsLands = Nothing
  End Sub

  ''' <summary>
  ''' Initializes a new instance of the MPolygon_TORTERIO class
  ''' </summary>
  ''' <param name="OutLine">Curve defining the polygon</param>
  ''' <param name="IsLands">Collection of Curves defining Islands in the polygon</param>
  ''' <remarks>This Class has been created to find out if a given point is inside an in 2D-space overlapping figure.
  ''' MPolygons may consist of circles and ellipses. Here not! The outline and all islands may consist of any number of
  ''' line segments and arc segments but not of circles or ellipses. This class is able to handle concave polgons.
  ''' There is no function checking for the islands to be inside the Polygon. If you want to have a valid Mpolgon
  ''' you are to ensure youtself, that this requirement is met.</remarks>
  Public Sub New(ByRef OutLine As Curve, ByRef IsLands As DBObjectCollection)
    Me.New(OutLine)
    pIsLands = IsLands
    If pIsLands IsNot Nothing Then
      ReDim pIsLandPnts(pIsLands.Count - 1)
    End If
  End Sub

  ''' <summary>
  ''' Adds a Curve acting as island to the Polgon
  ''' </summary>
  ''' <param name="IsLand">Curve walking around the Island</param>
  Public Sub addIsland(ByRef IsLand As Curve)
    If pIsLands Is Nothing Then pIsLands = New DBObjectCollection
    pIsLands.Add(IsLand)
    ' ReDim Preserve keeps island points that are already cached; the new slot stays Nothing until
    ' isInside2D fills it.
    ReDim Preserve pIsLandPnts(pIsLands.Count - 1)
  End Sub

  ''' <summary>
  ''' Checks if a given point is inside the polgon
  ''' </summary>
  ''' <param name="Pnt">Point to be examined</param>
  ''' <param name="SegDist">Distance in drawing units the check-function should be take between two test-points of a circle or arc</param>
  ''' <returns>True or false</returns>
  ''' <remarks>Whether the Point is inside an Island is respected. Thus if true is returned the point is 
  ''' not inside an Island. The coordinates of the points are weighted in 2d, the z-coordinates will be ignored.</remarks>
  Public Function isInside2D(ByVal Pnt As Point3d, Optional ByVal SegDist As Double = 0) As Boolean
    Dim Inside As Boolean = False

    ' The bounding-box test is a cheap way to reject points before the full angle test; points
    ' exactly on the box edge still go on to that test.
    If isInsideExtents2D(Pnt) Then
      If isInsidePoly(getOutlinePnts(SegDist), Pnt) Then
        Inside = True
        If pIsLands IsNot Nothing Then
          If pIsLands.Count > 0 Then
            For x As Integer = 0 To pIsLands.Count - 1
              ' Island points are built the first time a point reaches this island, using the
              ' SegDist of that call.
              If pIsLandPnts(x) Is Nothing Then pIsLandPnts(x) = getCurvePnts(CType(pIsLands(x), Curve), SegDist)
              ' The first island that contains the point makes the result False, so later islands
              ' are not checked.
              If isInsidePoly(pIsLandPnts(x), Pnt) Then
                Inside = False
                Exit For
              End If
            Next
          End If
        End If
      End If
    End If

    Return Inside
  End Function

  ''' <summary>
  ''' Creates and returns a collection of points defining the outline of the polygon
  ''' </summary>
  ''' <param name="SegDist">Distance in drawing units the check-function should be take between two test-points of a circle or arc</param>
  ''' <returns>Point3dCollection of the outline of the polygon</returns>
  Public Function getOutlinePnts(ByVal SegDist As Double) As Point3dCollection
    If pOutlinePnts Is Nothing Then
      pOutlinePnts = getCurvePnts(pOutLine, SegDist)
    End If
    Return pOutlinePnts
  End Function

  ''' <summary>
  ''' Creates and returns the Extents2d of the Outline
  ''' </summary>
  ''' <returns>Extents2d in World Coordinate System (WCS)</returns>
  Private Function getOutLineExtents2D() As Extents2d
    If Not pOutLineExtents2DEvaluated Then
      Dim Ext3D As Extents3d = pOutLine.GeometricExtents
      Dim Ext2D As New Extents2d(New Point2d(Ext3D.MinPoint.X, Ext3D.MinPoint.Y), New Point2d(Ext3D.MaxPoint.X, Ext3D.MaxPoint.Y))
      pOutLineExtents2D = Ext2D
      pOutLineExtents2DEvaluated = True
    End If
    Return pOutLineExtents2D
  End Function

  ''' <summary>
  ''' Checks if a given point is inside the Oiutlines Extents2d
  ''' </summary>
  Private Function isInsideExtents2D(ByVal Pnt As Point3d) As Boolean
    Dim R As Boolean = False
    Dim Extents2d As Extents2d = getOutLineExtents2D()
    If Pnt.X >= Extents2d.MinPoint.X AndAlso Pnt.X <= Extents2d.MaxPoint.X Then
      If Pnt.Y >= Extents2d.MinPoint.Y AndAlso Pnt.Y <= Extents2d.MaxPoint.Y Then
        R = True
      End If
    End If
    Return R
  End Function

  ''' <summary>
  ''' Reads the edges of a Curve
  ''' </summary>
  ''' <param name="Curve">Curve to explode</param>
  ''' <returns>Point3dCollection</returns>
  ''' <remarks>Those points will be points on the curve except for the first which is also the end of the first edge.
  ''' If the curve is closed an additional point wont be returned. If the curve is not closed and has only one or 
  ''' even no edge then less than 2 points will be returned</remarks>
  Private Function getCurvePnts(ByRef Curve As Curve, ByVal SegDist As Double) As Point3dCollection
    Dim Pnts As New Point3dCollection

    If SegDist = 0 Then
      ' SegDist 0 derives both values from the curve length; a curve of length 50 gives 0.05 and
      ' 0.005.
      Dim CurveLength As Double = Curve.GetDistanceAtParameter(Curve.EndParam)
      Pnts = TORTERIOCurveSegmented.CurveToPoints_SegArcsOnly(Curve, CurveLength / 1000, CurveLength / 10000)
    Else
      Pnts = TORTERIOAcTools.CurveToPoints_SegArcsOnly_noExplode(Curve, SegDist)
    End If

    ' An empty result is returned as Nothing, never as an empty collection.
    If Pnts Is Nothing OrElse Pnts.Count = 0 Then Pnts = Nothing
    Return Pnts
  End Function


  ''' <summary>
  ''' Checks if a given point is inside a CurvePoly
  ''' </summary>
  ''' <param name="CurvePnts">Poly to check against</param>
  ''' <param name="Pnt">Take this point into account</param>
  ''' <returns>True if inside, False if outside</returns>
  ''' <remarks>The Points in the Curve are considered to be connected in order the collection is defined. The last Point
  ''' and the first Point do not neccessarly need to be equal but youl'll get a line if they are not.</remarks>
  Private Function isInsidePoly(ByRef CurvePnts As Point3dCollection, ByRef Pnt As Point3d) As Boolean
    Dim Inside As Boolean = False
    Dim oldAngle As Double
    Dim diffAngle As Double = 0
    Dim nextAngle As Double
    ' This sums the angle swept from Pnt to each vertex in turn, including the closing step back
    ' to the first vertex. Divided by 2*PI it gives how often the outline winds around Pnt.
    oldAngle = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(0))
    For x As Integer = 1 To CurvePnts.Count - 1
      nextAngle = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(x))
      diffAngle = diffAngle + TORTERIOAcTools.getAngleDiff(nextAngle, oldAngle)
      oldAngle = nextAngle
    Next
    nextAngle = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(0))
    diffAngle = diffAngle + TORTERIOAcTools.getAngleDiff(nextAngle, oldAngle)

    diffAngle = diffAngle / (2 * Math.PI)
    ' Only a winding of plus or minus one, within 0.0001 turns, counts as inside, so clockwise and
    ' counterclockwise outlines both work.
    If Math.Abs(Math.Abs(diffAngle) - 1) < 0.0001 Then
      Inside = True
    Else
      Inside = False
    End If
    Return Inside
  End Function

  ''' <summary>
  ''' Only the stretch points are used, so the area is that of the straight-edged polygon through
  ''' them.
  ''' </summary>
  Public Shared Function getArea(ByRef Curve As Curve) As Double
    Dim Pnts As New Point3dCollection
    Curve.GetStretchPoints(Pnts)
    Return getArea(Pnts)
  End Function

  ''' <summary>
  ''' Shoelace formula, signed by direction: the counterclockwise unit square
  ''' (0,0),(1,0),(1,1),(0,1) returns 1. At least one point is needed.
  ''' </summary>
  Public Shared Function getArea(ByRef Pnts As Point3dCollection) As Double
    Dim P1, P2 As Point2d
    Dim Area As Double = 0

    For x As Integer = 0 To Pnts.Count - 2
      P1 = New Point2d(Pnts.Item(x).X, Pnts.Item(x).Y)
      P2 = New Point2d(Pnts.Item(x + 1).X, Pnts.Item(x + 1).Y)
      Area += P1.X * P2.Y - P1.Y * P2.X
    Next
    ' The closing edge from the last point back to the first is added here; if the first point is
    ' repeated at the end, this term is zero.
    P1 = New Point2d(Pnts.Item(Pnts.Count - 1).X, Pnts.Item(Pnts.Count - 1).Y)
    P2 = New Point2d(Pnts.Item(0).X, Pnts.Item(0).Y)
    Area += P1.X * P2.Y - P1.Y * P2.X

    Return Area / 2
  End Function

End Class
