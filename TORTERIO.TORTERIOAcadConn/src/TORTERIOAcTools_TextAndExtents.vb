Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools

Partial Public Class TORTERIOAcTools


#Region "User Input"

    ''' <summary>
    ''' Fragt den Anwender nach einem Bemaßungsvektor 
    ''' </summary>
    ''' <param name="AcadDocED">Editor der Zeichnung, in der der Vektor erfragt werden soll</param>
    ''' <param name="MsgStrPnt">Meldung mit der der Anwender zur Pointeneingabe aufgefordert werden soll</param>
    ''' <param name="BasePnt">Startpunkt des Bemaßungsvektors</param>
    ''' <param name="RetPnt">Endpunkt des Bemaßungsvektors</param>
    ''' <returns>True, wenn Vektor korrekt ermittelt wurde</returns>
    Public Shared Function getVector(ByRef AcadDocED As Bricscad.EditorInput.Editor _
                            , ByVal MsgStrPnt As String _
                            , ByVal BasePnt As Point3d _
                            , ByRef RetPnt As Point3d) As Boolean

        getVector = False

        Try
            ' UseBasePoint and UseDashedLine draw a dashed rubber band from BasePnt to the
            ' cursor, so the user sees the vector while picking.
            Dim PPO As New Bricscad.EditorInput.PromptPointOptions(MsgStrPnt)
            PPO.BasePoint = BasePnt
            PPO.UseBasePoint = True
            PPO.UseDashedLine = True
            Dim Pres As Bricscad.EditorInput.PromptPointResult = AcadDocED.GetPoint(PPO)
            ' Any status other than OK, such as a cancel, returns False and leaves RetPnt
            ' unchanged. A thrown exception also results in False.
            If Not Pres Is Nothing Then
                If Pres.Status = Bricscad.EditorInput.PromptStatus.OK Then
                    RetPnt = Pres.Value
                    getVector = True
                End If
            End If

        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' Fragt den Anwender nach zwei Punkten (z.Bsp. Bemaßungsvektor)
    ''' </summary>
    ''' <param name="AcadDocED">Editor der Zeichnung, in der der Vektor erfragt werden soll</param>
    ''' <param name="MsgStrPnt1">Meldung mit der der Anwender zur Eingabe des Startpunktes aufgefordert werden soll</param>
    ''' <param name="MsgStrPnt2">Meldung mit der der Anwender zur Eingabe des Endpunktes aufgefordert werden soll</param>
    ''' <param name="RetPnt1">Startpunkte des Bemaßungsvektors</param>
    ''' <param name="RetPnt2">Endpunkt des Bemaßungsvektors</param>
    ''' <returns>True, wenn Vektor korrekt ermittelt wurde</returns>
    <CLSCompliant(False)>
    Public Shared Function getVector(ByRef AcadDocED As Bricscad.EditorInput.Editor _
                            , ByVal MsgStrPnt1 As String _
                            , ByVal MsgStrPnt2 As String _
                            , ByRef RetPnt1 As Point3d _
                            , ByRef RetPnt2 As Point3d) As Boolean

        getVector = False

        Try
            Dim TmpPnt1 As New Point3d
            ' Both outputs are written only after both points succeed. A cancel at the second
            ' prompt leaves RetPnt1 and RetPnt2 untouched.
            If getPoint(AcadDocED, MsgStrPnt1, TmpPnt1) Then

                Dim TmpPnt2 As New Point3d
                ' The first point is passed as the base, so the second prompt shows the rubber
                ' band from it.
                If getVector(AcadDocED, MsgStrPnt2, TmpPnt1, TmpPnt2) Then
                    RetPnt1 = TmpPnt1
                    RetPnt2 = TmpPnt2
                    getVector = True
                End If

            End If

        Catch ex As Exception
        End Try

    End Function


    ''' <summary>
    ''' Retourniert den Textanker vom DBText bzw AttributeReference
    ''' </summary>
    ''' <param name="TrAct">Transaction-Objekt in dem der Text gesucht werden soll</param>
    ''' <param name="ObjID">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <param name="RetPoint">Einfügepunkt, des gegebenen Textes</param>
    ''' <returns>True wenn Punkt korrekt ermittelt werden konnte</returns>
    Public Overloads Shared Function getTextPositionPoint2(ByRef TrAct As Transaction _
                                        , ByRef ObjID As ObjectId _
                                        , ByRef RetPoint As Point3d) As Boolean
        ' Forwards to getTextPositionPoint, so the result is only True for DBText and
        ' AttributeReference.
        Return TORTERIOAcTools.getTextPositionPoint(TrAct, ObjID, RetPoint)
    End Function

    ''' <summary>
    ''' Retourniert den Textanker vom DBText bzw AttributeReference
    ''' </summary>
    ''' <param name="Obj">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Textes</returns>
    Public Overloads Shared Function getTextPositionPoint2(ByRef Obj As DBText) As Point3d
        Return TORTERIOAcTools.getTextPositionPoint(Obj)
    End Function


    ''' <summary>
    ''' Retourniert den Textanker vom DBText bzw AttributeReference
    ''' </summary>
    ''' <param name="Obj">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Textes</returns>
    Public Overloads Shared Function getTextPositionPoint2(ByRef Obj As AttributeReference) As Point3d
        Return TORTERIOAcTools.getTextPositionPoint(Obj)
    End Function

    ''' <summary>
    ''' Retourniert den Textanker vom AttributeDefinition
    ''' </summary>
    ''' <param name="Obj">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Textes</returns>
    Public Overloads Shared Function getTextPositionPoint2(ByRef Obj As AttributeDefinition) As Point3d
        Return TORTERIOAcTools.getTextPositionPoint(Obj)
    End Function

    ''' <summary>
    ''' Retourniert den Textanker von Text in Dimension (Maßzahl)
    ''' </summary>
    ''' <param name="Obj">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Textes</returns>
    Public Overloads Shared Function getTextPositionPoint2(ByRef Obj As Dimension) As Point3d
        Return TORTERIOAcTools.getTextPositionPoint(Obj)
    End Function

    ''' <summary>
    ''' Retourniert den Textanker vom DBText bzw AttributeReference
    ''' </summary>
    ''' <param name="TrAct">Transaction-Objekt in dem der Text gesucht werden soll</param>
    ''' <param name="ObjID">ObjectID des Textes, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <param name="RetPoint">Einfügepunkt, des gegebenen Textes</param>
    ''' <returns>True wenn Punkt korrekt ermittelt werden konnte</returns>
    Public Overloads Shared Function getTextPositionPoint(ByRef TrAct As Transaction _
                                        , ByRef ObjID As ObjectId _
                                        , ByRef RetPoint As Point3d) As Boolean

        getTextPositionPoint = False

        ' A null transaction, or an invalid or erased id, gives False without opening
        ' anything.
        If Not TrAct Is Nothing Then
            If ObjID.IsValid Then
                If Not ObjID.IsErased Then
                    Try
                        ' An object that is not an Entity makes the cast throw. The exception
                        ' is swallowed and the result stays False.
                        Dim TmpEnt As Entity = TrAct.GetObject(ObjID, OpenMode.ForRead)
                        ' The type name is compared exactly, so only DBText and
                        ' AttributeReference give True. AttributeDefinition, although derived
                        ' from DBText, gives False like every other type, and RetPoint stays
                        ' unchanged.
                        Select Case TmpEnt.GetType.Name
                            Case GetType(DBText).Name
                                RetPoint = TORTERIOAcTools.getTextPositionPoint(CType(TmpEnt, DBText))
                                getTextPositionPoint = True
                            Case GetType(AttributeReference).Name
                                RetPoint = TORTERIOAcTools.getTextPositionPoint(CType(TmpEnt, AttributeReference))
                                getTextPositionPoint = True
                        End Select

                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Function


    ''' <summary>
    ''' Retourniert den Textanker von Text
    ''' </summary>
    ''' <param name="Obj">Text, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Textes</returns>
    Public Overloads Shared Function getTextPositionPoint(ByRef Obj As DBText) As Point3d
        ' Null input yields the origin, which cannot be told apart from a text anchored at the
        ' origin.
        getTextPositionPoint = New Point3d
        If Not Obj Is Nothing Then
            ' Baseline Left, Aligned and Fit texts are placed by Position, which for Aligned
            ' and Fit is the start point. Every other combination is placed by AlignmentPoint.
            ' setPositionPoint uses the same rule, so a point read here can be written back to
            ' the same anchor.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                getTextPositionPoint = Obj.Position
            Else
                getTextPositionPoint = Obj.AlignmentPoint
            End If
        End If
    End Function

    ''' <summary>
    ''' Retourniert den Textanker von Attribut
    ''' </summary>
    ''' <param name="Obj">Attribut, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Attributs</returns>
    Public Overloads Shared Function getTextPositionPoint(ByRef Obj As AttributeReference) As Point3d
        getTextPositionPoint = New Point3d
        If Not Obj Is Nothing Then
            ' Same anchor rule as for DBText. It must stay in step with setPositionPoint for
            ' attributes.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                getTextPositionPoint = Obj.Position
            Else
                getTextPositionPoint = Obj.AlignmentPoint
            End If
        End If
    End Function

    ''' <summary>
    ''' Retourniert den Textanker von Attribut
    ''' </summary>
    ''' <param name="Obj">Attribut, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Attributs</returns>
    Public Overloads Shared Function getTextPositionPoint(ByRef Obj As AttributeDefinition) As Point3d
        getTextPositionPoint = New Point3d
        If Not Obj Is Nothing Then
            ' Same anchor rule as for DBText, applied to the definition.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                getTextPositionPoint = Obj.Position
            Else
                getTextPositionPoint = Obj.AlignmentPoint
            End If
        End If
    End Function

    ''' <summary>
    ''' Retourniert den Textanker von Text in Dimension (Maßzahl)
    ''' </summary>
    ''' <param name="Obj">Dimension, dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen Attributs</returns>
    Public Overloads Shared Function getTextPositionPoint(ByRef Obj As Dimension) As Point3d
        getTextPositionPoint = New Point3d
        If Not Obj Is Nothing Then
            ' For a dimension the anchor is TextPosition, whatever the text alignment.
            getTextPositionPoint = Obj.TextPosition
        End If
    End Function


    ''' <summary>
    ''' Retourniert den Textanker von AttRef
    ''' </summary>
    ''' <param name="AttRefCOM">AttRef (COM-Objekt), dessen Einfügepunkt ermittelt werden soll</param>
    ''' <returns>Einfügepunkt, des gegebenen AttRefs</returns>
    ''' <remarks>Die AttRef können mit der getAllAttributesCOM-Methode ermittelt werden</remarks>
    <CLSCompliant(False)>
    Public Overloads Shared Function getTextPositionPoint(ByRef AttRefCOM As BricscadDb.AcadAttributeReference) As Point3d
        getTextPositionPoint = New Point3d
        If Not AttRefCOM Is Nothing Then
            ' COM counterpart of the anchor rule. COM Alignment combines horizontal and
            ' vertical modes, so Left here stands for baseline left.
            If AttRefCOM.Alignment = BricscadDb.AcAlignment.acAlignmentLeft _
                    OrElse AttRefCOM.Alignment = BricscadDb.AcAlignment.acAlignmentAligned _
                    OrElse AttRefCOM.Alignment = BricscadDb.AcAlignment.acAlignmentFit Then
                ' InsertionPoint comes back as a Variant of three doubles.
                getTextPositionPoint = New Point3d(AttRefCOM.InsertionPoint)
            Else
                getTextPositionPoint = New Point3d(AttRefCOM.TextAlignmentPoint)
            End If
        End If
    End Function


    ''' <summary>
    ''' Stellt Text so dar, dass er immer ab der oberen rechten Ecke abzulesen ist (kann
    ''' von bestimmter Aufruf-Markierung der Zeichnung abhängig gemacht werden)
    ''' </summary>
    ''' <param name="DBText">Attribut, welches gedreht werden soll</param>
    ''' <param name="DrehTyp">0-Es wird die Drehung des geg. Blockes für die Feststellung der Aufruf-Markierung verwendet
    ''' 3-Es wird die Drehung des geg. Blockes auch noch als Winkel der Aufrufmarkierung verwendet
    ''' Alles andere: Text wird mit Rotation=0 ausgeschrieben</param>
    ''' <returns>True-wenn Text gedreht wurde. False-wenn nicht </returns>
    Public Shared Function TextLesbarWCS(ByRef DBText As DBText, ByVal DrehTyp As Integer) As Boolean
        TextLesbarWCS = True
        Dim TxtRot As Double
        ' Only DrehTyp 1 with a non-blank string turns the text. Every other value leaves it
        ' untouched.
        If DrehTyp = 1 AndAlso DBText.TextString.Trim.Length > 0 Then 'nur dann drehen wenn es im Weltkoordinatensystem drehen soll und Block kein Aufrufblock ist
            If Not DBText Is Nothing Then
                TxtRot = DBText.Rotation
                ' Brings the angle into [0, 2π) before the range test, e.g. -π/2 becomes 3π/2.
                Do Until TxtRot >= 0
                    TxtRot += 2 * Math.PI
                Loop
                Do Until TxtRot < 2 * Math.PI
                    TxtRot -= 2 * Math.PI
                Loop
                ' Same 90 to 270 degree window as for attributes. The pivot is the
                ' bounding-box centre, which temporarily rewrites the text string.
                If TxtRot > Math.PI / 2 AndAlso TxtRot < Math.PI * 3 / 2 Then
                    Try
                        Dim TmpMatrix As Matrix3d = Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), getTextCenterCOM(DBText))
                        DBText.TransformBy(TmpMatrix)
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("TextLesbar meldet Fehler", ex, TORTERIOMessaging.MsgTypes.Icb_Error, False, Nothing)
                    End Try
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Stellt AttRef so dar, dass er immer ab der oberen rechten Ecke abzulesen ist (kann
    ''' von bestimmter Aufruf-Markierung der Zeichnung abhängig gemacht werden)
    ''' </summary>
    ''' <param name="AttRef">Attribut, welches gedreht werden soll</param>
    ''' <param name="DrehTyp">0-Es wird die Drehung des geg. Blockes für die Feststellung der Aufruf-Markierung verwendet
    ''' 1-Es wird die Drehung des geg. Blockes für die Feststellung der Aufruf-Markierung verwendet.
    ''' ABER: es wird der Attribtut-Text um seinemn Drehpunkt (Alignmentpoint) gedreht
    ''' 2-Es wird die Drehung des geg. Blockes für die Feststellung der Aufruf-Markierung verwendet.
    ''' ABER: es wird der Attribtut-Text um den Einfügepunkt des Blockes gedreht
    ''' 3-Es wird die Drehung des geg. Blockes auch noch als Winkel der Aufrufmarkierung verwendet</param>
    ''' <returns>True-wenn AttRef gedreht wurde. False-wenn nicht </returns>
    <CLSCompliant(False)>
    Public Shared Function TextLesbarWCS(ByRef AttRef As AttributeReference, ByVal DrehTyp As Integer, ByVal BlRefInsPnt As Point3d) As Boolean
        TextLesbarWCS = True

        If AttRef.TextString.Trim.Length > 0 Then 'nur dann drehen wenn es im Weltkoordinatensystem drehen soll und Block kein Aufrufblock ist

            Try
                ' AdjustAlignment recomputes the text geometry from the alignment settings, so
                ' the rotation below works on current coordinates. A failure here is ignored,
                ' and turning still proceeds.
                AttRef.AdjustAlignment(AttRef.Database) 'aligment evt anpassen
            Catch ex As Exception
            End Try

            ' Only types 1 and 2 turn the text by 180 degrees, and type 3 sets rotation 0. Any
            ' other value only adjusts alignment.
            If DrehTyp >= 1 AndAlso DrehTyp <= 2 Then
                Dim AttRefRot As Double = AttRef.Rotation
                ' Brings the angle into the range [0, 2π), e.g. -π/2 becomes 3π/2 and 7 rad
                ' becomes about 0.717 rad.
                Do Until AttRefRot >= 0
                    AttRefRot += 2 * Math.PI
                Loop
                Do Until AttRefRot < 2 * Math.PI
                    AttRefRot -= 2 * Math.PI
                Loop

                ' Strictly between 90 and 270 degrees the text reads upside down, so it is
                ' turned by 180 degrees about the Z axis. Exactly 90 or 270 degrees is left as
                ' it is.
                If AttRefRot > Math.PI / 2 AndAlso AttRefRot < Math.PI * 3 / 2 Then
                    Try
                        Dim TmpMatrix As New Matrix3d 'Matrix definieren

                        ' The pivot is chosen so the turned text stays in place. The border
                        ' centre is used first, then AlignmentPoint for centred text, then the
                        ' COM bounding-box centre. TmpMatrix is always set here, since only
                        ' types 1 and 2 reach this point.
                        If DrehTyp = 1 Then
                            Dim TxtExtents As New Extents3d 'ermitteln, ob text über Text- oder über Rahmenmaße ausgerichtet ist
                            If getTextExtentsViaBorder(AttRef, TxtExtents) Then
                                ' Midpoint of the frame's extents, e.g. min (2,1,0) and max
                                ' (8,3,0) give (5,2,0).
                                Dim TextCntr As New Point3d((TxtExtents.MinPoint.X + TxtExtents.MaxPoint.X) / 2 _
                                                            , (TxtExtents.MinPoint.Y + TxtExtents.MaxPoint.Y) / 2 _
                                                            , (TxtExtents.MinPoint.Z + TxtExtents.MaxPoint.Z) / 2)
                                TmpMatrix = Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), TextCntr)
                            Else
                                If AttRef.HorizontalMode = TextHorizontalMode.TextCenter Then
                                    TmpMatrix = Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), AttRef.AlignmentPoint)
                                Else
                                    ' The bounding-box centre temporarily rewrites the
                                    ' attribute string, so the attribute must be open for
                                    ' write.
                                    TmpMatrix = Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), getTextCenterCOM(AttRef))
                                End If
                            End If
                        ElseIf DrehTyp = 2 Then 'auszurichten anhand des Blockeinfügepunktes
                            ' Turning about the block insertion point also moves the attribute
                            ' to the opposite side of that point.
                            TmpMatrix = Matrix3d.Rotation(Math.PI, New Vector3d(0, 0, 1), BlRefInsPnt)
                        End If

                        AttRef.TransformBy(TmpMatrix) 'Matrix anwenden
                    Catch ex As Exception
                        TORTERIOMessaging.MessageAdd2("TextLesbar meldet Fehler", ex, TORTERIOMessaging.MsgTypes.Icb_Error, False, Nothing)
                    End Try
                End If
            ElseIf DrehTyp = 3 Then 'Text kann keinesfalls kann mehr orientiert werden
                ' Type 3 discards any orientation and writes rotation 0 whatever the current
                ' angle.
                AttRef.Rotation = 0 'Rotation auf 0 setzen
            End If
        End If
    End Function

    ''' <summary>
    ''' Retourniert den Mittelpunkt des Texts
    ''' </summary>
    ''' <param name="DBEnt">Text, dessen Mittelpunkt ermittelt werden soll</param>
    Private Shared Function getTextCenterCOM(ByRef DBEnt As Entity) As Point3d
        Dim pvarMin As Object = Nothing
        Dim pvarMax As Object = Nothing
        Dim ExtMinAsDouble As Double() = Nothing
        Dim ExtMaxAsDouble As Double() = Nothing

        ' The exact runtime type is compared, so classes derived from DBText or
        ' AttributeReference fall to the plain bounding box in Case Else.
        Select Case DBEnt.GetType.ToString
            Case GetType(DBText).ToString
                Dim TmpText As DBText = CType(DBEnt, DBText)
                Dim TextString As String = TmpText.TextString
                ' The first two characters are replaced by "Tg" so the bounding box spans both
                ' cap height and descender. This gives a vertical centre that does not depend
                ' on which letters the text holds, e.g. "AB12" is measured as "Tg12". The
                ' string is written to, so the text must be open for write.
                TmpText.TextString = "Tg" & Mid(TextString, 3)
                CType(DBEnt.AcadObject, BricscadDb.AcadEntity).GetBoundingBox(pvarMin, pvarMax)
                ' Puts the caller's string back, so the "Tg" form only exists during the
                ' bounding-box call.
                TmpText.TextString = TextString
            Case GetType(AttributeReference).ToString
                Dim TmpText As AttributeReference = CType(DBEnt, AttributeReference)
                Dim TextString As String = TmpText.TextString
                ' Only an empty attribute is replaced, by "Tg", so that there is something to
                ' measure. Non-empty attributes are measured with their own string.
                If TextString.Length = 0 Then TmpText.TextString = "Tg" & Mid(TextString, 3)
                CType(DBEnt.AcadObject, BricscadDb.AcadEntity).GetBoundingBox(pvarMin, pvarMax)
                TmpText.TextString = TextString
            Case Else
                CType(DBEnt.AcadObject, BricscadDb.AcadEntity).GetBoundingBox(pvarMin, pvarMax)
        End Select

        ExtMinAsDouble = pvarMin
        ExtMaxAsDouble = pvarMax

        ' Centre of the COM bounding box, e.g. min (0,0,0) and max (10,4,0) give (5,2,0).
        getTextCenterCOM = New Point3d((ExtMaxAsDouble(0) + ExtMinAsDouble(0)) / 2 _
                               , (ExtMaxAsDouble(1) + ExtMinAsDouble(1)) / 2 _
                               , (ExtMaxAsDouble(2) + ExtMinAsDouble(2)) / 2)
    End Function

    ''' <summary>
    ''' Ermittelt die Extents von Text unter Verwendung der Textumrisse (Raster)
    ''' </summary>
    ''' <param name="AttRefObj">Text für den die Extents unter Rasteransprache ermittelt werden sollen</param>
    ''' <param name="RetVal_Extents">Die ermittelten Extents des Textes</param>
    ''' <returns>True, falls ermittlung erfolgreich</returns>
    Public Shared Function getTextExtentsViaBorder(ByRef AttRefObj As AttributeReference _
                                                   , ByRef RetVal_Extents As Extents3d) As Boolean
        getTextExtentsViaBorder = False
        Dim TxtBorder As Curve = getStringBorder(AttRefObj)
        If Not TxtBorder Is Nothing Then
            ' Extents are read before the border is disposed, since only the box is kept.
            RetVal_Extents = TxtBorder.GeometricExtents
            TxtBorder.Dispose()
            getTextExtentsViaBorder = True
        End If
    End Function

    ''' <summary>
    ''' Ermittelt die Extents von Text unter Verwendung der Textumrisse (Raster)
    ''' </summary>
    ''' <param name="TextObj">Text für den die Extents unter Rasteransprache ermittelt werden sollen</param>
    ''' <param name="RetVal_Extents">Die ermittelten Extents des Textes</param>
    ''' <returns>True, falls ermittlung erfolgreich</returns>
    Public Shared Function getTextExtentsViaBorder(ByRef TextObj As DBText _
                                                   , ByRef RetVal_Extents As Extents3d) As Boolean
        getTextExtentsViaBorder = False
        Dim TxtBorder As Curve = getStringBorder(TextObj)
        If Not TxtBorder Is Nothing Then
            RetVal_Extents = TxtBorder.GeometricExtents
            TxtBorder.Dispose()
            getTextExtentsViaBorder = True
        End If
    End Function


    ''' <summary>
    ''' Ermittelt den Rahmen eines Textes
    ''' </summary>
    ''' <param name="TextObj">DBText dessen Rahmen ermittelt werden soll</param>
    Public Shared Function getStringBorder(ByRef TextObj As DBText) As Curve

        ' Returns Nothing for a null or blank text, and when any step throws. The error is
        ' then logged, not rethrown.
        getStringBorder = Nothing

        Dim Textenity As DBText = TextObj
        Dim Clone As Boolean = False
        Try
            If Not Textenity Is Nothing AndAlso Not Textenity.TextString.Trim.Length = 0 Then

                ' Rotating the text needs write access. A read-only text is cloned and the
                ' clone is turned. A write-enabled text is itself turned and turned back
                ' within this call.
                If Not TextObj.IsWriteEnabled Then
                    Textenity = TextObj.Clone
                    Clone = True
                End If

                'wenn Rotation, dann Text zurückdrehen, um richtige Extents-Punkte zu ermitteln
                Dim TextRot As Double = Textenity.Rotation
                If Not TextRot = 0 Then
                    ' Turning the text to rotation 0 about its Position makes GeometricExtents
                    ' follow the text direction. Without this, the box would enclose the
                    ' rotated text and be too large.
                    Textenity.TransformBy(Matrix3d.Rotation(-TextRot, New Vector3d(0, 0, 1), Textenity.Position))
                End If
                'Horizontale Extents und Vertikale Extents von geometrischem-Extents
                Dim TextExtents As Extents3d = Textenity.GeometricExtents

                ' Width is taken in the unrotated state, e.g. extents X from 3 to 13 give a
                ' width of 10.
                Dim TextWidth As Double = TextExtents.MaxPoint.X - TextExtents.MinPoint.X

                ' When Position and AlignmentPoint share the same X (exact equality here), the
                ' extents are moved left so the anchor sits at the centre or right edge. For
                ' example, extents 0..10 become -5..5 for Center/Mid and -10..0 for Right.
                ' Other modes keep the extents as read.
                If Not Textenity.HorizontalMode = TextHorizontalMode.TextLeft AndAlso Textenity.Position.X = Textenity.AlignmentPoint.X Then
                    Select Case Textenity.HorizontalMode
                        Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid
                            TextExtents = New Extents3d(New Point3d(TextExtents.MinPoint.X - TextWidth / 2, TextExtents.MinPoint.Y, TextExtents.MinPoint.Z), New Point3d(TextExtents.MaxPoint.X - TextWidth / 2, TextExtents.MaxPoint.Y, TextExtents.MaxPoint.Z))
                        Case TextHorizontalMode.TextRight
                            TextExtents = New Extents3d(New Point3d(TextExtents.MinPoint.X - TextWidth, TextExtents.MinPoint.Y, TextExtents.MinPoint.Z), New Point3d(TextExtents.MaxPoint.X - TextWidth, TextExtents.MaxPoint.Y, TextExtents.MaxPoint.Z))
                    End Select
                End If

                'Rahmen erstellen 
                Dim PLine As New Polyline 'Instanz eines neuen Polylinien-Objektes
                ' The frame is a 2D polyline built from X and Y only, and the Z of the extents
                ' is not carried over. The four vertices run counter-clockwise from the lower
                ' left corner.
                PLine.AddVertexAt(0, New Point2d(TextExtents.MinPoint.X, TextExtents.MinPoint.Y), 0, 0, 0) 'linke untere Ecke erstellen
                PLine.AddVertexAt(1, New Point2d(TextExtents.MaxPoint.X, TextExtents.MinPoint.Y), 0, 0, 0) 'rechte untere Ecke erstellen
                PLine.AddVertexAt(2, New Point2d(TextExtents.MaxPoint.X, TextExtents.MaxPoint.Y), 0, 0, 0) 'rechte obere Ecke erstellen
                PLine.AddVertexAt(3, New Point2d(TextExtents.MinPoint.X, TextExtents.MaxPoint.Y), 0, 0, 0) 'linke obere Ecke erstellen
                PLine.Closed = True 'Polyline schließen, damit ein Rahmen entsteht

                'Rahmen wieder zurückdrehen - Nicht die originale Textanordnung verändern
                If Not TextRot = 0 Then
                    ' Frame and text are turned back by the same angle about the same
                    ' Position. This makes the frame match the text as drawn and returns a
                    ' write-enabled text to its former rotation.
                    PLine.TransformBy(Matrix3d.Rotation(TextRot, New Vector3d(0, 0, 1), Textenity.Position))
                    Textenity.TransformBy(Matrix3d.Rotation(TextRot, New Vector3d(0, 0, 1), Textenity.Position))
                End If

                ' The caller owns the returned polyline. It is not in any database and has to
                ' be disposed, as getTextExtentsViaBorder does.
                getStringBorder = PLine
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during calculation of TextBorder", ex, _
                                     TORTERIOMessaging.MsgTypes.Icb_Error, False, Nothing)
        Finally
            ' Only the clone made above is disposed. The caller's object is left open.
            If Clone Then
                Textenity.Dispose()
            End If
        End Try
    End Function


    ''' <summary>
    ''' Ermittelt den Rahmen eines Textes
    ''' </summary>
    ''' <param name="AttRefObj">AttributeReference dessen Rahmen ermittelt werden soll</param>
    ''' <remarks>in jedem Fall muss Extents.Dispose() aufgerufen werden - Schreibschutz-Fehler</remarks>
    Public Shared Function getStringBorder(ByRef AttRefObj As AttributeReference) As Curve

        ' Returns Nothing for a null or blank attribute, and when any step throws. The error
        ' is then logged.
        getStringBorder = Nothing

        Dim AttRefEnity As AttributeReference = AttRefObj
        Dim Clone As Boolean = False
        Try
            If Not AttRefEnity Is Nothing AndAlso Not AttRefEnity.TextString.Trim.Length = 0 Then

                If Not AttRefObj.IsWriteEnabled Then
                    AttRefEnity = AttRefObj.Clone
                    Clone = True
                End If

                'wenn Rotation, dann Text zurückdrehen, um richtige Extents-Punkte zu ermitteln
                Dim TextRot As Double = AttRefEnity.Rotation
                If Not TextRot = 0 Then
                    AttRefEnity.TransformBy(Matrix3d.Rotation(-TextRot, New Vector3d(0, 0, 1), AttRefEnity.Position))
                End If
                'Horizontale Extents und Vertikale Extents von geometrischem-Extents
                Dim TextExtents As Extents3d = AttRefEnity.GeometricExtents

                Dim TextWidth As Double = TextExtents.MaxPoint.X - TextExtents.MinPoint.X

                ' Same shift as for DBText, but here Position and AlignmentPoint count as
                ' equal when their X differs by less than 0.0001.
                If AttRefEnity.HorizontalMode <> TextHorizontalMode.TextLeft AndAlso Math.Abs(AttRefEnity.Position.X - AttRefEnity.AlignmentPoint.X) < 0.0001 Then
                    Select Case AttRefEnity.HorizontalMode
                        Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid
                            TextExtents = New Extents3d(New Point3d(TextExtents.MinPoint.X - TextWidth / 2, TextExtents.MinPoint.Y, TextExtents.MinPoint.Z), New Point3d(TextExtents.MaxPoint.X - TextWidth / 2, TextExtents.MaxPoint.Y, TextExtents.MaxPoint.Z))
                        Case TextHorizontalMode.TextRight
                            TextExtents = New Extents3d(New Point3d(TextExtents.MinPoint.X - TextWidth, TextExtents.MinPoint.Y, TextExtents.MinPoint.Z), New Point3d(TextExtents.MaxPoint.X - TextWidth, TextExtents.MaxPoint.Y, TextExtents.MaxPoint.Z))
                    End Select
                End If

                'Rahmen erstellen 
                Dim PLine As New Polyline 'Instanz eines neuen Polylinien-Objektes
                PLine.AddVertexAt(0, New Point2d(TextExtents.MinPoint.X, TextExtents.MinPoint.Y), 0, 0, 0) 'linke untere Ecke erstellen
                PLine.AddVertexAt(1, New Point2d(TextExtents.MaxPoint.X, TextExtents.MinPoint.Y), 0, 0, 0) 'rechte untere Ecke erstellen
                PLine.AddVertexAt(2, New Point2d(TextExtents.MaxPoint.X, TextExtents.MaxPoint.Y), 0, 0, 0) 'rechte obere Ecke erstellen
                PLine.AddVertexAt(3, New Point2d(TextExtents.MinPoint.X, TextExtents.MaxPoint.Y), 0, 0, 0) 'linke obere Ecke erstellen
                PLine.Closed = True 'Polyline schließen, damit ein Rahmen entsteht

                'Rahmen wieder zurückdrehen - Nicht die originale Textanordnung verändern
                If Not TextRot = 0 Then
                    PLine.TransformBy(Matrix3d.Rotation(TextRot, New Vector3d(0, 0, 1), AttRefEnity.Position))
                    AttRefEnity.TransformBy(Matrix3d.Rotation(TextRot, New Vector3d(0, 0, 1), AttRefEnity.Position))
                End If

                getStringBorder = PLine
            End If

        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error during calculation of AttributeReference-Border", ex, _
                                     TORTERIOMessaging.MsgTypes.Icb_Error, False, Nothing)
        Finally
            If Clone Then
                AttRefEnity.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Setzt den relevanten Textanker für DBText
    ''' </summary>
    ''' <param name="Obj">Das Attribut, für das der Einfügepunkt gesetzt wird</param>
    ''' <param name="Pnt">Anker DBText</param>
    Public Overloads Shared Sub setPositionPoint(ByRef Obj As DBText, ByVal Pnt As Point3d)
        If Not Obj Is Nothing Then
            ' Must mirror getTextPositionPoint. For non-left alignments the Position is
            ' derived from AlignmentPoint, so writing Position there would not hold.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                Obj.Position = Pnt
            Else
                Obj.AlignmentPoint = Pnt
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setzt den relevanten Textanker für AttributeDefinition
    ''' </summary>
    ''' <param name="Obj">Das Attribut, für das der Einfügepunkt gesetzt wird</param>
    ''' <param name="Pnt">Anker AttributeDefinition</param>
    Public Overloads Shared Sub setPositionPoint(ByRef Obj As AttributeDefinition, ByVal Pnt As Point3d)
        If Not Obj Is Nothing Then
            ' Same rule as for DBText, so the point read by getTextPositionPoint can be
            ' written back.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                Obj.Position = Pnt
            Else
                Obj.AlignmentPoint = Pnt
            End If
        End If
    End Sub

    ''' <summary>
    ''' Setzt den relevanten Textanker für AttributeReference
    ''' </summary>
    ''' <param name="Obj">Das Attribut, für das der Einfügepunkt gesetzt wird</param>
    ''' <param name="Pnt">Anker AttributeReference</param>
    Public Overloads Shared Sub setPositionPoint(ByRef Obj As AttributeReference, ByVal Pnt As Point3d)
        If Not Obj Is Nothing Then
            ' Same rule as for DBText, so the point read by getTextPositionPoint can be
            ' written back.
            If Obj.VerticalMode = TextVerticalMode.TextBase _
                    AndAlso (Obj.HorizontalMode = TextHorizontalMode.TextLeft _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextAlign _
                             OrElse Obj.HorizontalMode = TextHorizontalMode.TextFit) Then
                Obj.Position = Pnt
            Else
                Obj.AlignmentPoint = Pnt
            End If
        End If
    End Sub


    ''' <summary>
    ''' Gibt die Geometrischen Extents (min und max) in Form von zwei Punkten zurück
    ''' </summary>
    ''' <param name="Ent">Ein Enitity dessen Extents ermittelt werden soll</param>
    ''' <param name="RetPntMin">min-Point der Extents (Rückgabeparameter)</param>
    ''' <param name="RetPntMax">max-Point der Extents (Rückgabeparameter)</param>
    ''' <returns>false, wenn keine Extents ermittelt werden konnten</returns>
    Public Overloads Shared Function getObjectExtents(ByRef Ent As Entity _
                                         , ByRef RetPntMin As Point3d _
                                         , ByRef RetPntMax As Point3d) As Boolean
        getObjectExtents = False
        Try
            If Not Ent Is Nothing Then
                ' Extents come from the COM bounding box of the entity's AcadObject, not from
                ' GeometricExtents.
                getObjectExtents = TORTERIOAcTools.getObjectExtents(CType(Ent.AcadObject, BricscadDb.AcadEntity), RetPntMin, RetPntMax)
            End If

        Catch ex As Exception
            ' Errors are logged at critical-info level, and the result stays False.
            TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, TORTERIOMessaging.MsgTypes.Icb_CriticalInfo, False, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Gibt die Geometrischen Extents (min und max) in Form von zwei Punkten zurück
    ''' </summary>
    ''' <param name="Ent">Ein Enitity dessen Extents ermittelt werden soll</param>
    ''' <param name="RetPntMin">min-Point der Extents (Rückgabeparameter)</param>
    ''' <param name="RetPntMax">max-Point der Extents (Rückgabeparameter)</param>
    ''' <returns>false, wenn keine Extents ermittelt werden konnten</returns>
    Public Overloads Shared Function getObjectExtents(ByRef Ent As BricscadDb.AcadEntity _
                                         , ByRef RetPntMin As Point3d _
                                         , ByRef RetPntMax As Point3d) As Boolean
        getObjectExtents = False

        Try
            If Not Ent Is Nothing Then
                Dim Min As Object = Nothing
                Dim Max As Object = Nothing
                ' GetBoundingBox fills both Variants with three doubles, which are converted
                ' below.
                Ent.GetBoundingBox(Min, Max)
                Dim MinAsDouble As Double() = Min
                Dim MaxAsDouble As Double() = Max

                ' A box is treated as empty when its min lies above 1e70 and its max lies
                ' below -1e70 on all three axes, and the result is then False. Any other box
                ' is returned as reported.
                If MinAsDouble(0) > 1.0E+70 AndAlso MinAsDouble(1) > 1.0E+70 AndAlso MinAsDouble(2) > 1.0E+70 AndAlso _
                    MaxAsDouble(0) < -1.0E+70 AndAlso MaxAsDouble(1) < -1.0E+70 AndAlso MaxAsDouble(2) < -1.0E+70 Then
                    getObjectExtents = False
                Else
                    ' The COM bounding box arrives as a Variant holding three doubles, which
                    ' Point3d takes directly.
                    RetPntMin = New Point3d(MinAsDouble)
                    RetPntMax = New Point3d(MaxAsDouble)
                    getObjectExtents = True
                End If
            End If
        Catch ex As Exception
            ' Errors are logged at critical-info level, and the result stays False.
            TORTERIOMessaging.MessageAdd2("Error getting GeomExtents", ex, TORTERIOMessaging.MsgTypes.Icb_CriticalInfo, False, Nothing)
        End Try
    End Function


    ''' <summary>
    ''' Gibt die geometrischen Extents in Originaldarstellung (ohne Blöcke transparent etc) 
    ''' </summary>
    ''' <param name="Ent">Das Entity von dem die Extents ermittelt werden sollen</param>
    ''' <remarks>Da die AcatGeomExtents auf transoarente Blöcke zoomen, was nicht iMMER gewünscht ist, wird 
    ''' hier eine eigene Prozedur definiert für die es einfach keine "transparenten" Blöcke gibt
    ''' aus diesem Grund sind die getAcadOrigGeomExtents3D für Bricscad und für Intellicad
    ''' anders definiert</remarks>
    Public Shared Function getAcadOrigExtents3D(ByRef Ent As Entity) As Extents3d
        'Je nach CAD unterschiedliche Definitionen hinterlegen
        Return AcadVersionSpecific.getAcadOrigGeomExtents3D(Ent)
    End Function

#End Region


End Class
