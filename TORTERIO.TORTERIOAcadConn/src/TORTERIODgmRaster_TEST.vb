' Registers a command that lets the user pick block references in the active drawing, collects
' their insertion points and passes them, with a fixed name and the origin as reference point, to
' the TORTERIODgmRaster constructor together with the command's transaction. selectPoints runs its
' own read-only transaction nested inside the command's transaction and returns the points. The
' command commits only when construction returned an object. Afterwards it shows messages through
' TORTERIOMessaging if any were added while it ran.
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports System.Windows.Forms
Imports Teigha.Geometry
Imports Teigha.Colors
Imports TORTERIO.TORTERIOTools

Public Class TORTERIODgmRaster_TEST
    '''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' Test-Funktion
    '
    Private Shared pTORTERIOPalSet As Bricscad.Windows.PaletteSet = Nothing
    ''' <summary>
    ''' Holds the object built by the most recent run of the command, so it outlives the command
    ''' call; it is assigned before the commit.
    ''' </summary>
    Private Shared pMyDGM As TORTERIODgmRaster = Nothing
    <CommandMethod("TORTERIODgmRasterCreate02", CommandFlags.NoPaperSpace Or CommandFlags.NoBlockEditor)>
    Public Shared Sub TORTERIODgmRasterCreate02()
        Dim DgmName As String = "TestDGM"
        Dim RefPnt As Point3d = Point3d.Origin
        Dim TestDGM As TORTERIODgmRaster = Nothing

        ' Last message ID before the command starts; it is compared at the end so that messages
        ' are shown only when new ones were added, starting from this ID.
        Dim MsgCnt As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Dim AcadDoc As Document = Nothing
        Dim AcadDocLock As DocumentLock = Nothing
        Dim ActiveTrans As Transaction = Nothing
        '
        Try
            '
            AcadDoc = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
            ' The lock is held until the Finally block disposes it, and that happens after the
            ' transaction has been disposed.
            AcadDocLock = AcadDoc.LockDocument
            '
            ActiveTrans = AcadDoc.Database.TransactionManager.StartTransaction
            '
            ' Punkte selektieren
            '
            Dim oPtsCollection As Point3dCollection = selectPoints(AcadDoc, "INSERT")
            ' Passed to the constructor as Nothing, so the points are given without any
            ' accompanying values.
            Dim oDblCollection As DoubleCollection = Nothing

            '
            ' Dgm generieren
            '
            TestDGM = New TORTERIODgmRaster(AcadDoc, ActiveTrans, DgmName, RefPnt, "", "", oPtsCollection, oDblCollection)

            pMyDGM = TestDGM
            '
            ' Transaction commit
            '
            If TestDGM IsNot Nothing Then
                ' Changes are kept only if the transaction is committed. If the constructor
                ' throws, the Catch sets TestDGM to Nothing, and disposing the uncommitted
                ' transaction in Finally rolls the work back.
                ActiveTrans.Commit()
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Unkown error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            TestDGM = Nothing
        Finally
            If ActiveTrans IsNot Nothing Then
                ActiveTrans.Dispose()
                ActiveTrans = Nothing
            End If
            If AcadDocLock IsNot Nothing Then
                '
                AcadDocLock.Dispose()
                AcadDocLock = Nothing
                '
            End If

        End Try
        '
        '
        If MsgCnt < TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All) Then
            '
            TORTERIOMessaging.MessagesShow(MsgCnt, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
            '
        End If
    End Sub
    ' 
    ' select Points
    '
    Private Shared Function selectPoints(ByRef AcadDoc As Document, ObjectTypeStr As String) As Point3dCollection
        '
        Dim oPnts As New Point3dCollection
        ' This transaction is started while the command's transaction is still active, so it is
        ' nested inside it. Objects are only read, so it is disposed without a commit.
        Dim ActiveTrans As Transaction = Nothing
        '
        Try
            '
            ActiveTrans = AcadDoc.Database.TransactionManager.StartTransaction
            '
            Dim ObjectIDs As Bricscad.EditorInput.SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadDoc.Editor, ObjectTypeStr, "*", True, True, "Punkte selektieren: ")
            '
            If ObjectIDs IsNot Nothing AndAlso Not ObjectIDs.GetObjectIds Is Nothing AndAlso ObjectIDs.GetObjectIds.Length > 0 Then
                '
                Dim ObjectIDArr() As ObjectId = ObjectIDs.GetObjectIds
                ' Invalid or erased IDs are skipped. For a type string other than POINT or INSERT
                ' nothing is added, so the returned collection stays empty.
                For Each oID As ObjectId In ObjectIDArr
                    '
                    If oID.IsValid AndAlso Not oID.IsErased Then
                        '
                        Select Case ObjectTypeStr.ToUpper

                            Case "POINT"
                                '
                                Dim dbPnt As DBPoint = ActiveTrans.GetObject(oID, OpenMode.ForRead)
                                oPnts.Add(dbPnt.Position)
                            Case "INSERT"
                                '
                                Dim dbInst As BlockReference = ActiveTrans.GetObject(oID, OpenMode.ForRead)
                                oPnts.Add(dbInst.Position)
                                '
                        End Select
                        '
                    End If
                    '
                Next
                '
                '
            Else
                '
                TORTERIOMessaging.MessageAdd2("No valid points selected.", Nothing, TORTERIOMessaging.MsgTypes.All, False, Nothing)
                '
            End If
            '
        Catch ex As Exception
            '
            TORTERIOMessaging.MessageAdd2("Unkown error", ex, TORTERIOMessaging.MsgTypes.All, False, Nothing)
            ' On any error the collection is disposed and Nothing is returned instead of a partial
            ' set. An empty selection, by contrast, returns an empty collection after the message.
            oPnts.Dispose()
            oPnts = Nothing
            '
        Finally
            If ActiveTrans IsNot Nothing Then
                ActiveTrans.Dispose()
                ActiveTrans = Nothing
            End If
        End Try
        '
        Return oPnts
        '
    End Function
End Class
