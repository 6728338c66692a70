' Selects block references that lie inside a closed curve and match attribute filters, and offers
' a guarded lookup of the last entity. selectBlockRefsByArea gathers candidates by block and layer
' names and keeps those whose insertion point isInside2D reports inside the polygon built from the
' curve. Each of those then passes through checkAttMatchFilter, which compares tags and texts via
' checkMatchingStr.
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Internal

Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.GraphicsInterface

Public Class TORTERIOAcSelect


    ''' <summary>
    ''' Returns Nothing, not an empty collection, when a precondition fails (no document,
    ''' transaction or curve, or an open curve), when no candidates are found, or when none pass;
    ''' callers must test for Nothing. Only the insertion point is tested, so a block reaching
    ''' partly outside the area still counts.
    ''' </summary>
    Public Shared Function selectBlockRefsByArea(ByRef AcadDoc As Document, ByRef TrAct As Transaction, ByRef CurveObj As Curve, BlNames As String, BlLayerNames As String, AttFilter() As String) As ObjectIdCollection
        Dim retVal As New ObjectIdCollection
        Dim checkOK As Boolean = True
        If checkOK Then checkOK = (AcadDoc IsNot Nothing AndAlso TrAct IsNot Nothing AndAlso CurveObj IsNot Nothing AndAlso CurveObj.Closed = True)

        Dim pPoly As MPolygon_TORTERIO = Nothing
        If checkOK Then
            pPoly = New MPolygon_TORTERIO(CurveObj)
            checkOK = pPoly IsNot Nothing
        End If
        If checkOK AndAlso (AttFilter Is Nothing OrElse AttFilter.GetUpperBound(0) < 0) Then
        End If

        If checkOK Then
            Dim BlSelSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(AcadDoc.Editor, BlNames, BlLayerNames, True, False, "")
            If BlSelSet IsNot Nothing AndAlso BlSelSet.GetObjectIds.Length > 0 Then
                For Each BlRefID As ObjectId In BlSelSet.GetObjectIds()
                    If BlRefID.IsValid AndAlso Not BlRefID.IsErased Then
                        Dim BlRefObj As BlockReference = TryCast(TrAct.GetObject(BlRefID, OpenMode.ForRead), BlockReference)
                        If Not BlRefObj.IsAProxy Then
                            If pPoly.isInside2D(BlRefObj.Position, 0.1) Then
                                If checkAttMatchFilter(TrAct, BlRefObj, AttFilter) Then
                                    retVal.Add(BlRefObj.ObjectId)
                                End If
                            End If
                        End If
                    End If
                Next
            Else
                checkOK = False
            End If
        End If

        If retVal IsNot Nothing AndAlso retVal.Count = 0 Then
            retVal.Dispose()
            retVal = Nothing
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Each filter has the form "tag;value". For every attribute whose tag matches the tag part,
    ''' its text must match the value part, and one mismatch fails the block. A filter whose tag
    ''' matches no attribute does not fail it. Example: "TYP;A*" passes TYP = "abc" and fails TYP =
    ''' "B1".
    ''' </summary>
    Private Shared Function checkAttMatchFilter(ByRef TrAct As Transaction, ByRef BlRef As BlockReference, BlockAttFilters() As String) As Boolean
        Dim retVal As Boolean = False
        If (BlRef.AttributeCollection Is Nothing OrElse BlRef.AttributeCollection.Count = 0) AndAlso (BlockAttFilters Is Nothing OrElse BlockAttFilters.GetLength(0) = 0) Then
            'BlockRef no Attributes and Filter no Entrys
            retVal = True
        ElseIf (BlRef.AttributeCollection Is Nothing OrElse BlRef.AttributeCollection.Count = 0) Then
            'BlockRef no Attributes and Filter is set
            retVal = False
        ElseIf (BlockAttFilters Is Nothing OrElse BlockAttFilters.GetLength(0) = 0) Then
            'BlockRef has Attributes and Filter no Entrys
            retVal = False
        Else
            'BlockRef has Attributes and Filter is set
            Dim CheckUntilNow As Boolean = True
            For Each Filter As String In BlockAttFilters
                Dim Fentry() As String = Filter.Split(";"c)
                For Each attID As ObjectId In BlRef.AttributeCollection
                    If attID.IsValid AndAlso Not attID.IsErased Then
                        Dim AttRefObj As AttributeReference = TryCast(TrAct.GetObject(attID, OpenMode.ForRead), AttributeReference)
                        If AttRefObj IsNot Nothing Then
                            Dim AttTag As String = AttRefObj.Tag.ToUpper.Trim
                            Dim AttText As String = AttRefObj.TextString.ToUpper.Trim
                            If checkMatchingStr(AttTag, Fentry(0)) Then
                                If Not checkMatchingStr(AttText, Fentry(1)) Then
                                    CheckUntilNow = False
                                End If
                            End If
                        End If
                    End If
                    ' Leaves both loops at the first mismatch, because the result can no longer
                    ' become True.
                    If Not CheckUntilNow Then Exit For
                Next
                If Not CheckUntilNow Then Exit For
            Next
            retVal = CheckUntilNow
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Compares trimmed, upper-cased strings. If Str1 holds * or ? it is the Like pattern;
    ''' otherwise Str2 is the pattern when it holds one; otherwise the strings must be equal.
    ''' Example: ("A*", "abc") tests "ABC" Like "A*" and returns True.
    ''' </summary>
    Private Shared Function checkMatchingStr(Str1 As String, Str2 As String) As Boolean
        Dim retVal As Boolean = False
        Dim Str1Check As String = Str1.Trim.ToUpper
        Dim Str2Check As String = Str2.Trim.ToUpper
        If Str1Check.Contains("*") OrElse Str1Check.Contains("?") Then
            retVal = (Str2Check Like Str1Check)
        ElseIf Str2Check.Contains("*") OrElse Str2Check.Contains("?") Then
            retVal = (Str1Check Like Str2Check)
        Else
            retVal = (Str1Check = Str2Check)
        End If
        Return retVal
    End Function

    ''' <summary>
    ''' Returns ObjectId.Null instead of passing on any exception from Utils.EntLast.
    ''' </summary>
    Public Shared Function getEntLast() As ObjectId
        Dim retVal As ObjectId = ObjectId.Null
        Try
            retVal = Utils.EntLast()
        Catch ex As System.Exception
            retVal = ObjectId.Null
        End Try
        Return retVal
    End Function


End Class
