' Represents a raster terrain model as a block definition named "TORTERIODgmRaster_" plus the
' model name. Its settings are kept as one Xrecord in that block definition's extension
' dictionary. The two creating constructors look up the block reference through getDgmBlRefID and
' then store the points through setPoints. The loading constructor reads the settings back from an
' existing block reference. saveDgmDetails_GeneralProps writes the fields as 28 typed values in a
' fixed order, and readDgmDetails_GeneralProperties reads them back by index, so both must change
' together. pIsValid records whether creation or loading succeeded, and eraseDGM clears it.
Imports TORTERIO.TORTERIOTools
Imports TeighaDb = Teigha.DatabaseServices
Imports TeighaGeom = Teigha.Geometry
Imports TeighaColor = Teigha.Colors

Partial Public Class TORTERIODgmRaster
#Region "Properties / Declarations"

    ''' <summary>
    ''' Block names are built as this prefix followed by the trimmed model name. getDgmNameList
    ''' matches the prefix without regard to case and cuts it off by its length to recover the name.
    ''' </summary>
    Public Const DgmBlockPrefix As String = "TORTERIODgmRaster_"
    Private Const DgmPntTolerance As Double = 0.00001
    ''' <summary>
    ''' Colour index 256 is the ACI value for ByLayer.
    ''' </summary>
    Private Shared colorTriangleDefault As TeighaColor.Color = TeighaColor.Color.FromColorIndex(TeighaColor.ColorMethod.ByAci, 256)
    'Xrecord names attached to blockref and blockdef
    Private Const XRecName_Properties As String = "TORTERIODgmRaster_Properties"
    Private Const XRecName_Points As String = "TORTERIODgmRaster_Points"
    Private Const XRecName_PointRadii As String = "TORTERIODgmRaster_PointRadii"
    Private Const XRecName_GridPoints As String = "TORTERIODgmRaster_GridPoints"
    'Global DGM attributes saved in an Xrecord in BlockDef
    'General properties
    Private pDgmName As String = ""
    ''' <summary>
    ''' The base point is kept as an absolute coordinate, exactly as passed to the creating
    ''' constructors.
    ''' </summary>
    Private pDgmBasePnt As TeighaGeom.Point3d = TeighaGeom.Point3d.Origin
    Private pDgmLayerName As String = "TORTERIODgm_DGM"            'on which layer is the DGM stored? The layer name of the blockref
    Private pDgmOutlineLayer As String = "TORTERIODgm_Outline"
    ''' <summary>
    ''' Both IDs stay Null until readDgmDetails_GeneralProperties finds a properties record. With a
    ''' Null definition ID, saveDgmDetails_GeneralProps reports an error and eraseDGM erases
    ''' nothing.
    ''' </summary>
    Private pDgmBlockDefID As TeighaDb.ObjectId = TeighaDb.ObjectId.Null
    Private pDgmBlockRefID As TeighaDb.ObjectId = TeighaDb.ObjectId.Null
    Private pDgmBlockRefTransform As TeighaGeom.Matrix3d
    'Gridprops
    Private pArrLenX As Int16 = -1
    Private pArrLenY As Int16 = -1
    'Layers
    Private pDgmFaceLayerName As String = "TORTERIODgm_Faces"
    Private pDgmContourMnrLayerName As String = "TORTERIODgm_ContourMnr"
    Private pDgmContourMjrLayerName As String = "TORTERIODgm_ContourMjr"
    Private pDgmContourMnrLayerNamePrevious As String = ""
    Private pDgmContourMjrLayerNamePrevious As String = ""

    'Display
    Private pShowTriang As Boolean = True
    Private pShowContour As Boolean = True
    Private pShowColors As Boolean = False
    Private pDgmSmoothing As Boolean = False
    ''' <summary>
    ''' -1 marks an unset contour spacing. setDefaults copies both distances without any range
    ''' check.
    ''' </summary>
    Private pContourDistMinor As Double = -1
    Private pContourDistMajor As Double = -1
    Private pShowBorderObj As Boolean = True
    ''' <summary>
    ''' The handle is saved as a handle value and rebuilt on load by parsing its text as
    ''' hexadecimal.
    ''' </summary>
    Private pOutlineObjHandle As TeighaDb.Handle = Nothing
    Private pAngRad As Double = 0
    ''' <summary>
    ''' -1 until a grid size is given. setDefaults accepts only values above zero, so it can never
    ''' reset this to -1.
    ''' </summary>
    Private pGridSize As Double = -1
    Private pPointsForZEval As Integer = 5          'how many surrounding points to be considered for evaluation (home many closes)
    Private pPointsInfluenceRadius As Double = 0    'radius of the circle, within a point has influence on teh Z value. Default =0 (consider all points)
    Private pMultithreading As Boolean = True
    Private pGridColMax As System.Drawing.Color = System.Drawing.Color.Yellow
    Private pGridColMin As System.Drawing.Color = System.Drawing.Color.Red
    ''' <summary>
    ''' Smoothing weights for levels 0 to 5, falling from 16 to 0. setDefaults replaces a weight
    ''' only when the new value is zero or more, so passing a negative value keeps the current
    ''' weight.
    ''' </summary>
    Private pWeightMult0 As Double = 16
    Private pWeightMult1 As Double = 8
    Private pWeightMult2 As Double = 6
    Private pWeightMult3 As Double = 4
    Private pWeightMult4 As Double = 2
    Private pWeightMult5 As Double = 0


    ''' <summary>
    ''' Set by the constructors and cleared by eraseDGM. It is exposed through isValid, which
    ''' isValidDgm and getDgmByName check.
    ''' </summary>
    Private pIsValid As Boolean = False
    Private pShowErrMsg As Boolean = True

    'With this class already very big, most of the code is splitted into Partial classes
    'See in the folder DGM for the related code.


    Private pIsValid_GridXY As Boolean = False
    Private pIsValid_GridZ As Boolean = False
    Private pIsValid_Smoothing As Boolean = False
    Private pIsValid_Rectang As Boolean = False
    Private pIsValid_Triangle As Boolean = False
    Private pIsValid_Contours As Boolean = False
    Private pIsValid_Colors As Boolean = False

#End Region
#Region "Constructors"
    ''' <summary>
    ''' Creates a new ISHDGMD (in a DB map, not placed in a document). Created by Z or -Z coordinates
    ''' </summary>
    ''' <param name="AcadDoc">Document to place the DGM into</param>
    ''' <param name="TrAct">Current transaction</param>
    ''' <param name="DgmName">Name of the desired DGM</param>
    ''' <param name="DgmBasePnt">DGM base point (absolute, NOT related to DB origin)</param>
    ''' <param name="DgmLayer">Layername of the DGM base block (the XY points)</param>
    ''' <param name="OutlineLayerName">Layer where the DGM outline will be placed into (in each related blockref)</param>
    ''' <param name="PntColl">Point collection with Z (absolute, NOT related to DGM base point)</param>
    ''' <param name="RadiusColl">optional point radii collection - required if only -Z coordinates are used</param>
    ''' <remarks></remarks>
    Sub New(ByRef AcadDoc As Bricscad.ApplicationServices.Document, ByRef TrAct As TeighaDb.Transaction,
            ByVal DgmName As String, ByVal DgmBasePnt As TeighaGeom.Point3d, ByVal DgmLayer As String, ByVal OutlineLayerName As String,
            ByRef PntColl As TeighaGeom.Point3dCollection, ByRef RadiusColl As TeighaGeom.DoubleCollection)
        ' Same steps as the Database overload below; the document only supplies its database.
        Dim AcadDocDB As TeighaDb.Database = AcadDoc.Database
        pDgmName = DgmName
        pDgmBasePnt = DgmBasePnt
        ' A blank or whitespace layer argument keeps the default layer name. A non-blank one is
        ' trimmed before it is stored.
        If Not String.IsNullOrWhiteSpace(DgmLayer) Then pDgmLayerName = DgmLayer.Trim
        If Not String.IsNullOrWhiteSpace(OutlineLayerName) Then pDgmOutlineLayer = OutlineLayerName.Trim
        ' Runs before any points are written. If the point collection is Nothing or empty,
        ' setPoints is skipped and pIsValid keeps its False default.
        getDgmBlRefID(AcadDocDB, TrAct, True, True)
        If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
            ' setPoints receives the OutlineLayerName argument as passed, not the trimmed
            ' pDgmOutlineLayer field.
            pIsValid = setPoints(AcadDocDB, TrAct, PntColl, RadiusColl, True, OutlineLayerName)
        End If
    End Sub
    ''' <summary>
    ''' Creates a new ISHDGMD (in a DB map, not placed in a document). Created by Z or -Z coordinates
    ''' </summary>
    ''' <param name="AcadDocDB">Database to write the DGM into</param>
    ''' <param name="TrAct">Current transaction</param>
    ''' <param name="DgmName">Name of the desired DGM (format: DGM_Name is a prefix)</param>
    ''' <param name="DgmBasePnt">DGM base point (absolute, NOT related to DB origin)</param>
    ''' <param name="DgmLayer">Layername of the DGM base block</param>
    ''' <param name="OutlineLayerName">Layer where the DGM outline will be placed into (in each related blockref)</param>
    ''' <param name="PntColl">Point collection with Z (absolute, NOT related to DGM base point)</param>
    ''' <param name="RadiusColl">optional point radii collection - required if only -Z coordinates are used</param>
    ''' <remarks></remarks>
    Sub New(ByRef AcadDocDB As TeighaDb.Database, ByRef TrAct As TeighaDb.Transaction,
            ByVal DgmName As String, ByVal DgmBasePnt As TeighaGeom.Point3d, ByVal DgmLayer As String, ByVal OutlineLayerName As String,
            ByRef PntColl As TeighaGeom.Point3dCollection, ByRef RadiusColl As TeighaGeom.DoubleCollection)
        pDgmName = DgmName
        pDgmBasePnt = DgmBasePnt
        If Not String.IsNullOrWhiteSpace(DgmLayer) Then pDgmLayerName = DgmLayer.Trim
        If Not String.IsNullOrWhiteSpace(OutlineLayerName) Then pDgmOutlineLayer = OutlineLayerName.Trim
        ' Runs before any points are written. If the point collection is Nothing or empty,
        ' setPoints is skipped and pIsValid keeps its False default.
        getDgmBlRefID(AcadDocDB, TrAct, True, True)
        If Not PntColl Is Nothing AndAlso PntColl.Count > 0 Then
            pIsValid = setPoints(AcadDocDB, TrAct, PntColl, RadiusColl, True, OutlineLayerName)
        End If
    End Sub

    ''' <summary>
    ''' Loads an ISHDGMD object, based on an Entity
    ''' </summary>
    ''' <param name="TrAct">current transaction</param>
    ''' <param name="BlRefID">ID of the blockref, with XRecord information</param>
    ''' <param name="ThrowErrorIfNotValid">throw an error if the object is invalid, otherwise set pIsValid to false and show an error message</param>
    ''' <remarks></remarks>
    Sub New(ByRef TrAct As TeighaDb.Transaction,
                ByRef BlRefID As TeighaDb.ObjectId, ByVal ThrowErrorIfNotValid As Boolean)
        ' Every failure ends in the same catch: an ID that is not a block reference, a bad name,
        ' or a failed properties read. The original exception is discarded.
        Try
            Dim tBlRef As TeighaDb.BlockReference = TrAct.GetObject(BlRefID, TeighaDb.OpenMode.ForRead)
            ' AndAlso stops before the Xrecord read when the block name does not pass
            ' isDgmBlockNameValid. The read itself gets ThrowErrorIfNotValid, which decides
            ' whether its messages are Critical or Warning.
            If isDgmBlockNameValid(tBlRef.Name) AndAlso readDgmDetails_GeneralProperties(TrAct, tBlRef, ThrowErrorIfNotValid) Then
                pIsValid = True
            Else
                pIsValid = False
                ' This exception is caught by the handler below and thrown again with the same
                ' text. The caller therefore sees one generic "Not a valid BlockRef" error in
                ' every failing case.
                If ThrowErrorIfNotValid Then Throw New Exception("Not a valid BlockRef")
            End If
        Catch ex As Exception
            ' When no exception is requested, the object is still constructed but left invalid.
            If ThrowErrorIfNotValid Then Throw New Exception("Not a valid BlockRef")
            pIsValid = False
        End Try
    End Sub
#End Region

    Shared Function isValidDgm(ByRef TrAct As TeighaDb.Transaction, ByVal BlRefID As TeighaDb.ObjectId) As Boolean
        Dim Erg As Boolean = False
        Try
            ' Passing False means a failed read only logs warnings instead of throwing. The outer
            ' Try catches anything else, such as an ID that is not a block reference.
            Dim TestDgm As New TORTERIODgmRaster(TrAct, BlRefID, False)

            Erg = TestDgm.isValid
        Catch ex As Exception
            Erg = False
        End Try
        Return Erg
    End Function

    ''' <summary>
    ''' Retrieves a DGM object by its name (wih rexarding blockref of the current space)
    ''' </summary>
    ''' <param name="AcadDocDB">Database to be searched</param>
    ''' <param name="TrAct">current transaction</param>
    ''' <param name="DgmName">desired DgmName</param>
    ''' <returns>The rerquested ISHDGMD object</returns>
    ''' <remarks></remarks>
    Shared Function getDgmByName(ByRef AcadDocDB As TeighaDb.Database,
                                 ByRef TrAct As TeighaDb.Transaction, ByVal DgmName As String) As TORTERIODgmRaster
        ' The model is the block "TORTERIODgmRaster_<name>"; it is loaded from its first reference
        ' in the current space that reads back as valid.
        Dim BlockName As String = DgmBlockPrefix & DgmName.Trim
        ' DgmName.Trim is evaluated first, so a Nothing name throws before the block table is
        ' read.
        Dim bt As TeighaDb.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, TeighaDb.OpenMode.ForRead)
        If bt.Has(BlockName) Then
            Dim tBlockDef As TeighaDb.BlockTableRecord = TrAct.GetObject(bt(BlockName), TeighaDb.OpenMode.ForRead)
            ' The two Boolean arguments are (directOnly = True, forceValidity = False). Each
            ' candidate is then checked for validity, erasure and owning space before a model is
            ' built from it.
            For Each BlRefID As TeighaDb.ObjectId In tBlockDef.GetBlockReferenceIds(True, False)
                ' Only references owned by the current space (model space or the active layout)
                ' qualify. A model placed only in another layout is not returned.
                If BlRefID.IsValid AndAlso Not BlRefID.IsErased AndAlso TrAct.GetObject(BlRefID, TeighaDb.OpenMode.ForRead).OwnerId = AcadDocDB.CurrentSpaceId Then
                    Dim tDgm As New TORTERIODgmRaster(TrAct, BlRefID, False)
                    ' Returns the first reference that loads as valid. Nothing is returned if the
                    ' block does not exist or no reference in the current space reads back
                    ' correctly.
                    If tDgm.isValid Then Return tDgm
                End If
            Next
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Retrieves a list of DGM Names in the given Database
    ''' </summary>
    ''' <param name="AcadDocDB">The databse to read the names from</param>
    ''' <param name="TrAct">Current transaction</param>
    ''' <returns>List with Namestrings</returns>
    ''' <remarks></remarks>
    Shared Function getDgmNameList(ByRef AcadDocDB As TeighaDb.Database, ByRef TrAct As TeighaDb.Transaction) As List(Of String)
        Dim Names As New List(Of String)
        Dim bt As TeighaDb.BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, TeighaDb.OpenMode.ForRead)
        For Each BlockID As TeighaDb.ObjectId In bt
            Dim tBlockDef As TeighaDb.BlockTableRecord = TrAct.GetObject(BlockID, TeighaDb.OpenMode.ForRead)
            ' Both sides are upper-cased before comparing, so a block named
            ' "torteriodgmraster_Site" yields "Site". Blocks are listed in block-table order and
            ' are not checked for a properties record.
            If tBlockDef.Name.ToUpper.StartsWith(DgmBlockPrefix.ToUpper) Then Names.Add(tBlockDef.Name.Substring(DgmBlockPrefix.Length))
        Next
        Return Names
    End Function
#Region "General functions, DGM details"
    ''' <summary>
    ''' Only updates fields in memory; nothing reaches the drawing until saveDgmDetails_GeneralProps
    ''' writes them. Empty strings and out-of-range numbers keep the current values. Booleans, the
    ''' angle, both colours and both contour distances are always overwritten.
    ''' </summary>
    Function setDefaults(ByVal DgmName As String, ByVal DgmLayerName As String, ByVal DgmOutlineLayerName As String,
                         ByVal FaceLayerName As String, ByVal ContLayerNameMnr As String, ByVal ContLayerNameMjr As String,
                         ByVal DGMSmoothing As Boolean, ByVal ShowTriang As Boolean, ByVal ShowColors As Boolean, ByVal ShowContour As Boolean, ByVal Multithreading As Boolean,
                         ByVal GridSize As Double, ByVal DgmAngRad As Double, ByVal DatapointsEvalCount As Integer, ByVal DatapointsInflRadius As Double,
                         ByVal FaceColorMax As System.Drawing.Color, ByVal FaceColorMin As System.Drawing.Color,
                         ByVal ContDistMnr As Double, ByVal ContDistMjr As Double,
                         ByVal SmoothMult0 As Double, ByVal SmoothMult1 As Double, ByVal SmoothMult2 As Double, ByVal SmoothMult3 As Double, ByVal SmoothMult4 As Double, ByVal SmoothMult5 As Double) As Boolean
        Dim Erg As Boolean = True
        Try
            ' Unlike the constructors, these names are stored without trimming. A whitespace-only
            ' string counts as non-empty and replaces the current name.
            If Not String.IsNullOrEmpty(DgmName) Then pDgmName = DgmName
            If Not String.IsNullOrEmpty(DgmLayerName) Then pDgmLayerName = DgmLayerName
            If Not String.IsNullOrEmpty(DgmOutlineLayerName) Then pDgmOutlineLayer = DgmOutlineLayerName

            If Not String.IsNullOrEmpty(FaceLayerName) Then pDgmFaceLayerName = FaceLayerName
            If Not String.IsNullOrEmpty(ContLayerNameMnr) Then pDgmContourMnrLayerName = ContLayerNameMnr
            If Not String.IsNullOrEmpty(ContLayerNameMjr) Then pDgmContourMjrLayerName = ContLayerNameMjr

            pDgmSmoothing = DGMSmoothing
            pShowTriang = ShowTriang
            pShowColors = ShowColors
            pShowContour = ShowContour
            pMultithreading = Multithreading
            If GridSize > 0 Then pGridSize = GridSize
            pAngRad = DgmAngRad
            ' A count of zero or less keeps the current count, which defaults to 5. A radius of
            ' zero is accepted and, per the field comment, means every point is considered.
            If DatapointsEvalCount > 0 Then pPointsForZEval = DatapointsEvalCount
            If DatapointsInflRadius >= 0 Then pPointsInfluenceRadius = DatapointsInflRadius
            pGridColMax = FaceColorMax
            pGridColMin = FaceColorMin
            pContourDistMinor = ContDistMnr
            pContourDistMajor = ContDistMjr
            If SmoothMult0 >= 0 Then pWeightMult0 = SmoothMult0
            If SmoothMult1 >= 0 Then pWeightMult1 = SmoothMult1
            If SmoothMult2 >= 0 Then pWeightMult2 = SmoothMult2
            If SmoothMult3 >= 0 Then pWeightMult3 = SmoothMult3
            If SmoothMult4 >= 0 Then pWeightMult4 = SmoothMult4
            If SmoothMult5 >= 0 Then pWeightMult5 = SmoothMult5
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unknown error setting DgmRaster defaults")
            Erg = False
        End Try
        Return Erg
    End Function

#Region "Handling XRecords in BlockDefs and BlockRefs"
    Private Function readDgmDetails_GeneralProperties(ByRef TrAct As TeighaDb.Transaction,
                                                      ByRef BlRef As TeighaDb.BlockReference, ByVal evalErrorAsCritical As Boolean) As Boolean
        Dim Erg As Boolean = False
        ' The caller's flag only selects the severity of the logged messages. This method itself
        ' never throws; every error ends in a False result.
        Dim MsgTp As TORTERIOMessaging.MsgTypes = TORTERIOMessaging.MsgTypes.Critical
        If evalErrorAsCritical = False Then MsgTp = TORTERIOMessaging.MsgTypes.Warning

        If Not TrAct Is Nothing AndAlso Not BlRef Is Nothing AndAlso isDgmBlockNameValid(BlRef.Name) Then
            Try
                Dim tBlockDef As TeighaDb.BlockTableRecord = TryCast(TrAct.GetObject(BlRef.BlockTableRecord, TeighaDb.OpenMode.ForRead), TeighaDb.BlockTableRecord)
                If Not tBlockDef Is Nothing Then
                    If tBlockDef.ExtensionDictionary.IsValid Then
                        ' Taken from the reference before the properties record is confirmed. A
                        ' read that later fails has still changed pDgmLayerName.
                        pDgmLayerName = BlRef.Layer
                        Dim BlDefExtDict As TeighaDb.DBDictionary = TrAct.GetObject(tBlockDef.ExtensionDictionary, TeighaDb.OpenMode.ForRead)
                        If Not BlDefExtDict Is Nothing AndAlso BlDefExtDict.GetAt(XRecName_Properties).IsValid Then
                            Dim GenPropRec As TeighaDb.Xrecord = TrAct.GetObject(BlDefExtDict.GetAt(XRecName_Properties), TeighaDb.OpenMode.ForRead)
                            If Not GenPropRec Is Nothing Then
                                If Not GenPropRec.Data Is Nothing Then
                                    ' The IDs are recorded only once a properties record with data
                                    ' exists. saveDgmDetails_GeneralProps and eraseDGM depend on
                                    ' them.
                                    pDgmBlockRefID = BlRef.ObjectId
                                    pDgmBlockDefID = tBlockDef.ObjectId
                                    ' Element 0 holds the record name and is skipped. Elements 1
                                    ' to 27 follow the order used in saveDgmDetails_GeneralProps:
                                    ' for example, 9 is the angle, 10 the grid size and 11 the
                                    ' model name. A shorter record throws an index error, which
                                    ' the catch below turns into a message and False, leaving
                                    ' earlier fields already overwritten.
                                    Dim tValArr() As TeighaDb.TypedValue = GenPropRec.Data.AsArray
                                    pArrLenX = tValArr(1).Value.ToString
                                    pArrLenY = tValArr(2).Value.ToString
                                    ' Text such as "True" or "False" is converted to Boolean
                                    ' implicitly. Any other text throws and ends in the catch
                                    ' below.
                                    pShowTriang = tValArr(3).Value.ToString
                                    pShowContour = tValArr(4).Value.ToString
                                    ' Val always uses '.' as the decimal separator and stops at
                                    ' the first character it cannot read. Replacing ',' first
                                    ' turns "2,5" into 2.5 instead of 2; text with no leading
                                    ' number gives 0.
                                    pContourDistMinor = Val(tValArr(5).Value.ToString.Replace(",", "."))       'just ensure proper conversion for DE-locale
                                    pContourDistMajor = Val(tValArr(6).Value.ToString.Replace(",", "."))       'just ensure proper conversion for DE-locale
                                    pShowBorderObj = tValArr(7).Value.ToString
                                    ' The handle's text is read as hexadecimal, so "1A3" becomes
                                    ' 419. Text that is not valid hex throws and lands in the
                                    ' catch.
                                    pOutlineObjHandle = New TeighaDb.Handle(Convert.ToInt64(tValArr(8).Value.ToString, 16))
                                    pAngRad = Val(tValArr(9).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pGridSize = Val(tValArr(10).Value.ToString.Replace(",", "."))        'just ensure proper conversion for DE-locale
                                    pDgmName = tValArr(11).Value.ToString
                                    ' Round trip with ToArgb in the save method: for example,
                                    ' Color.Red is stored as -65536 (&HFFFF0000) and rebuilt by
                                    ' FromArgb.
                                    pGridColMax = System.Drawing.Color.FromArgb(CInt(tValArr(12).Value))
                                    pGridColMin = System.Drawing.Color.FromArgb(CInt(tValArr(13).Value))
                                    pDgmSmoothing = tValArr(14).Value.ToString
                                    pWeightMult0 = Val(tValArr(15).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pWeightMult1 = Val(tValArr(16).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pWeightMult2 = Val(tValArr(17).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pWeightMult3 = Val(tValArr(18).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pWeightMult4 = Val(tValArr(19).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pWeightMult5 = Val(tValArr(20).Value.ToString.Replace(",", "."))           'just ensure proper conversion for DE-locale
                                    pShowColors = tValArr(21).Value.ToString
                                    pDgmOutlineLayer = tValArr(22).Value.ToString
                                    pDgmFaceLayerName = tValArr(23).Value.ToString
                                    pDgmContourMnrLayerName = tValArr(24).Value.ToString
                                    pDgmContourMjrLayerName = tValArr(25).Value.ToString
                                    ' Assigned straight from the stored value without Val. This
                                    ' relies on the integer written under the same group code as
                                    ' the array sizes.
                                    pPointsForZEval = tValArr(26).Value
                                    pPointsInfluenceRadius = Val(tValArr(27).Value.ToString.Replace(",", "."))     'just ensure proper conversion for DE-locale

                                    ' Success means the record was read to the end and holds a
                                    ' non-blank model name. A record with a blank name still
                                    ' overwrites every field but reports False.
                                    Erg = Not String.IsNullOrWhiteSpace(pDgmName)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Block reference has no DGM properties stored under 'TORTERIODgmRaster_Properties'.",
                                                             Nothing, MsgTp, False, Nothing)
                                End If
                            Else
                                TORTERIOMessaging.MessageAdd2("Block reference has no DGM properties stored under 'TORTERIODgmRaster_Properties'.",
                                                         Nothing, MsgTp, False, Nothing)
                            End If
                        End If
                    Else
                        TORTERIOMessaging.MessageAdd2("Block reference extension dictionary is invalid.",
                                                 Nothing, MsgTp, False, Nothing)
                    End If
                Else
                    TORTERIOMessaging.MessageAdd2("Block definition for '" & BlRef.BlockName & "' not found.",
                                             Nothing, MsgTp, False, Nothing)
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Failed to read DGM properties for '" & BlRef.BlockName & "'.",
                                         Nothing, MsgTp, False, Nothing)
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Blockreference '" & BlRef.BlockName & "' was nothing or not valid.",
                                     Nothing, MsgTp, False, Nothing)
        End If
        Return Erg
    End Function
    Private Function saveDgmDetails_GeneralProps(ByRef TrAct As TeighaDb.Transaction) As Boolean
        Dim Erg As Boolean = True
        ' The reference's layer is synchronised first. This step can fail and set False, yet the
        ' properties record below is still written.
        If pDgmBlockRefID.IsValid AndAlso Not pDgmBlockRefID.IsErased Then
            Try
                Dim tBlockRef As TeighaDb.BlockReference = TrAct.GetObject(pDgmBlockRefID, TeighaDb.OpenMode.ForRead)
                If tBlockRef.Layer <> pDgmLayerName Then
                    Dim LayerID As TeighaDb.ObjectId = TORTERIOAcTools.createLayer(TrAct, tBlockRef.Database, pDgmLayerName, 7, -1, 0, "", True, True, 0)
                    If LayerID.IsValid Then
                        ' The reference was opened for reading, so it must be upgraded before its
                        ' layer can change. This only happens when createLayer returned a valid
                        ' ID.
                        tBlockRef.UpgradeOpen()
                        tBlockRef.LayerId = LayerID
                    End If
                End If
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error saving properties to surface (A)", ex)
                Erg = False
            End Try
        End If
        If pDgmBlockDefID.IsValid AndAlso Not pDgmBlockDefID.IsErased Then
            Try
                Dim tBlockDef As TeighaDb.BlockTableRecord = TrAct.GetObject(pDgmBlockDefID, TeighaDb.OpenMode.ForWrite)
                ' A block definition without an extension dictionary gets one here, so the first
                ' save on a new definition can store the record.
                If Not tBlockDef.ExtensionDictionary.IsValid Then tBlockDef.CreateExtensionDictionary()
                Dim DefExtDict As TeighaDb.DBDictionary = TrAct.GetObject(tBlockDef.ExtensionDictionary, TeighaDb.OpenMode.ForWrite)
                ' The upper bound 27 gives 28 entries. The index of each value is the contract
                ' with readDgmDetails_GeneralProperties, so new values belong at the end, and both
                ' methods must change together.
                Dim Values(27) As TeighaDb.TypedValue
                ' Element 0 stores the record's own name; the reader never uses it.
                Values(0) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, XRecName_Properties)
                ' Some values are taken from public properties (ShowTriang, GridSize, DgmName, and
                ' so on) and others straight from private fields. What is stored depends on what
                ' those properties return at save time.
                Values(1) = New TeighaDb.TypedValue(400, pArrLenX)
                Values(2) = New TeighaDb.TypedValue(400, pArrLenY)
                Values(3) = New TeighaDb.TypedValue(TeighaDb.DxfCode.Bool, ShowTriang)
                Values(4) = New TeighaDb.TypedValue(TeighaDb.DxfCode.Bool, ShowContour)
                Values(5) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, ContourDistMnr)
                Values(6) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, ContourDistMjr)
                Values(7) = New TeighaDb.TypedValue(TeighaDb.DxfCode.Bool, ShowBorderObj)
                Values(8) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataHandle, OutlineObjHandle)
                Values(9) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, AngRad)
                Values(10) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, GridSize)
                Values(11) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, DgmName)
                Values(12) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ColorRgb, GridColorMax.ToArgb)
                Values(13) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ColorRgb, GridColorMin.ToArgb)
                Values(14) = New TeighaDb.TypedValue(TeighaDb.DxfCode.Bool, DGMSmoothing)
                Values(15) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult0)
                Values(16) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult1)
                Values(17) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult2)
                Values(18) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult3)
                Values(19) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult4)
                Values(20) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, SmoothingMult5)
                Values(21) = New TeighaDb.TypedValue(TeighaDb.DxfCode.Bool, ShowColors)
                Values(22) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, pDgmOutlineLayer)
                Values(23) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, pDgmFaceLayerName)
                Values(24) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, pDgmContourMnrLayerName)
                Values(25) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataAsciiString, pDgmContourMjrLayerName)
                Values(26) = New TeighaDb.TypedValue(400, pPointsForZEval)
                Values(27) = New TeighaDb.TypedValue(TeighaDb.DxfCode.ExtendedDataReal, pPointsInfluenceRadius)
                Dim ResBuf As New TeighaDb.ResultBuffer(Values)
                Dim XRecDGM As New TeighaDb.Xrecord

                ' The record is stored under the fixed properties key, so every save writes a new
                ' Xrecord under that name. It is added to the transaction before its data is set,
                ' all within the caller's transaction.
                DefExtDict.SetAt(XRecName_Properties, XRecDGM)
                TrAct.AddNewlyCreatedDBObject(XRecDGM, True)
                XRecDGM.Data = ResBuf
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Error saving properties to surface (B)", ex)
                Erg = False
            End Try
        Else
            TORTERIOMessaging.MessageAdd2("Error saving properties to surface, block-definition does not exist")
            Erg = False
        End If
        Return Erg
    End Function
#End Region

    Sub eraseDGM(ByRef TrAct As TeighaDb.Transaction)
        Try
            ' All references to the definition, including nested ones, are erased before the
            ' definition itself. Each ID is checked so that an already-erased reference is not
            ' erased again.
            If pDgmBlockDefID.IsValid AndAlso Not pDgmBlockDefID.IsErased Then
                Dim tBlockDef As TeighaDb.BlockTableRecord = TrAct.GetObject(pDgmBlockDefID, TeighaDb.OpenMode.ForWrite)
                Dim IDs As TeighaDb.ObjectIdCollection = tBlockDef.GetBlockReferenceIds(True, True)
                If Not IDs Is Nothing Then
                    For Each ID As TeighaDb.ObjectId In IDs
                        If ID.IsValid AndAlso Not ID.IsErased Then
                            TrAct.GetObject(ID, TeighaDb.OpenMode.ForWrite).Erase()
                        End If
                    Next
                End If
                tBlockDef.Erase()
            End If
            ' Usually already erased by the loop above when it refers to this definition. The
            ' IsErased test keeps it from being erased twice.
            If pDgmBlockRefID.IsValid AndAlso Not pDgmBlockRefID.IsErased Then
                TrAct.GetObject(pDgmBlockRefID, TeighaDb.OpenMode.ForWrite).Erase()
            End If
            ' Reached only when no exception occurred. If any erase fails, the error is logged and
            ' pIsValid keeps its previous value.
            pIsValid = False
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during DGM-Base deletion", ex)
        End Try
    End Sub
#End Region

End Class
