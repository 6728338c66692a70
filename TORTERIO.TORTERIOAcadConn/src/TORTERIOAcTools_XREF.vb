Option Strict On
Option Explicit On
Imports Teigha.Geometry
Imports Bricscad.ApplicationServices
Imports TORTERIO.TORTERIOTools

Imports Bricscad.EditorInput

Partial Public Class TORTERIOAcTools

    ''' <summary>
    ''' Projects Px straight down along -Z onto the plane through P1, P2 and P3, so Px.Z has no
    ''' effect. Example: P1 (0,0,0), P2 (1,0,0), P3 (0,1,1) give the plane z = y, and Px (2,3,10)
    ''' returns 3. The three points must not be collinear and the plane must not be vertical.
    ''' </summary>
    Public Shared Function TORTERIOMath_ZfromPlane(ByVal P1 As Point3d, ByVal P2 As Point3d, ByVal P3 As Point3d, ByVal Px As Point3d) As Double
        ' Berechnet zu einem Punkt (Px) die Z-Koordinate, die nach oben auf einer Ebene liegt, die durch drei Punkte
        ' festgelegt wird.
        ' P1..P3: drei Punkte, die die Ebene festlegen
        ' Px ist der Punkt, dessen Symbolpositions-Z-Koordinate gesucht wird
        ' Returns: Z value
        Dim Vect1 As New Vector3d((P2.X - P1.X), (P2.Y - P1.Y), (P2.Z - P1.Z))
        Dim Vect2 As New Vector3d((P3.X - P1.X), (P3.Y - P1.Y), (P3.Z - P1.Z))
        Dim ProjectPlane As New Plane(P1, Vect1, Vect2)
        Dim ProjectVect As New Vector3d(0, 0, -1)
        Dim Result As Point3d = Px.Project(ProjectPlane, ProjectVect)

        Return Result.Z

    End Function

    ''' <summary>
    ''' Findet XREF-Attchments in der DWG-Datei.
    ''' </summary>
    ''' <param name="DwgName">Name der DWG-Datei</param>
    ''' <param name="RetFullFileNames">Gibt eine Liste von Strings zurück, die den Vollständigen-Dateinnamen enthält, sofern XREF-Attachments gefunden wurden, anderenfalls leer.</param>
    ''' <returns>True, wenn die Datei geöffnet werden konnte, anderenfalls false.</returns>
    Public Shared Function getXRefFullnamesInDwg(ByVal DwgName As String,
                                                 ByRef RetFullFileNames As Collection) As Boolean
        ' Öffnet die DWG und ermittelt vorhandene XRef-Attachments in der Datei.
        ' XREF's, die die XREF's selbst haben, werden nicht ermittelt.

        Dim RetVal As Boolean = True
        Dim RetCollection As New Collection
        Dim AcadDocDB As Teigha.DatabaseServices.Database = Nothing

        Try
            If My.Computer.FileSystem.FileExists(DwgName) Then
                ' DB anlegen, Datei einlesen
                AcadDocDB = New Teigha.DatabaseServices.Database(False, True)
                AcadDocDB.ReadDwgFile(DwgName, System.IO.FileShare.ReadWrite, False, Nothing)
                If AcadDocDB IsNot Nothing Then
                    ' RetFullFileNames is assigned only when xrefs were found. Otherwise the
                    ' caller's collection stays untouched and the result is still True.
                    RetVal = getXRefFullnamesInDwg(AcadDocDB, RetCollection)
                    If RetVal Then
                        If (Not RetCollection Is Nothing) AndAlso (RetCollection.Count > 0) Then
                            ' Es wurden Xref's gefunden
                            RetFullFileNames = RetCollection
                        End If
                    End If
                    If Not AcadDocDB Is Nothing Then
                        AcadDocDB.Dispose()
                        AcadDocDB = Nothing
                    End If
                Else
                    ' Fehler beim Öffnen der DWG-Datei
                    TORTERIOMessaging.MessageAdd2("Error opening file " & vbCrLf & DwgName, Nothing, TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
                End If
            Else
                ' Angegebene Datei existiert nicht
                TORTERIOMessaging.MessageAdd2("File does not exist", Nothing, TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
                RetVal = False
            End If
        Catch ex As Exception
            RetVal = False
            If AcadDocDB IsNot Nothing Then AcadDocDB.Dispose()
            TORTERIOMessaging.MessageAdd2("unknown Error", ex, TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
        End Try
        ' False only for a missing file, a failed scan or an exception. True when no xrefs were
        ' found.
        Return RetVal
    End Function

    ''' <summary>
    ''' Findet XREF-Attchments in der aktuellen DWG-Datei
    ''' </summary>
    ''' <param name="AcadDocDB">Aktuelle TDV-Datenbank</param>
    ''' <param name="RetFullFileNames">Gibt eine Liste von Strings zurück, die den Vollständigen-Dateinnamen enthält, sofern XREF-Attachments gefunden wurden, anderenfalls leer.</param>
    ''' <returns>True, wenn die Datei geöffnet werden konnte, anderenfalls false.</returns>
    ''' <remarks>Hinweis: Die Liste RetFullfilenames kann nicht direkt als Param übergeben werden, da genau auch dann, wenn Xrefs 
    ''' nicht gefunden wurden eine leere Liste zurückzugeben ist, ohne dass der Parameter überschrieben wird. 
    ''' </remarks>
    Public Shared Function getXRefFullnamesInDwg(ByRef AcadDocDB As Teigha.DatabaseServices.Database, _
                                                 ByRef RetFullFileNames As Collection) As Boolean

        Dim RetVal As Boolean = True
        Dim RetColl As New Collection
        Dim BlockTrecord As Teigha.DatabaseServices.BlockTableRecord
        Dim Xrefdir As String
        Dim myAcadDocDBTrans As Teigha.DatabaseServices.Transaction = Nothing
        Dim myAcadBlockTable As Teigha.DatabaseServices.BlockTable

        Try
            ' The transaction only reads and is disposed without commit, so the database is not
            ' changed.
            myAcadDocDBTrans = AcadDocDB.TransactionManager.StartTransaction
            myAcadBlockTable = DirectCast(myAcadDocDBTrans.GetObject(AcadDocDB.BlockTableId, _
                                                                     Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTable)
            For Each btrId As Teigha.DatabaseServices.ObjectId In myAcadBlockTable
                BlockTrecord = DirectCast(myAcadDocDBTrans.GetObject(btrId, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
                ' Overlay references count as well as attached ones.
                If BlockTrecord.IsFromExternalReference OrElse BlockTrecord.IsFromOverlayReference Then
                    Xrefdir = BlockTrecord.PathName
                    ' A path starting with \\ is kept as is. A path failing this test is resolved
                    ' against the drawing's folder. Example: drawing D:\p\a.dwg and xref .\b.dwg
                    ' give D:\p\.\b.dwg, with the dot segment not normalized.
                    If Xrefdir.StartsWith("\\") OrElse Xrefdir.Substring(1, 1) = ":" Then
                        RetColl.Add(Xrefdir)
                    Else
                        RetColl.Add(System.IO.Path.Combine(getDirName(AcadDocDB.Filename), Xrefdir))
                    End If
                End If
            Next btrId

            If RetColl.Count > 0 Then
                RetFullFileNames = RetColl
            End If
        Catch ex As Exception
            TORTERIOMessaging.MessageAdd2("Error scanning file for XRef's" & vbCrLf & AcadDocDB.Filename, Nothing, TORTERIOMessaging.MsgTypes.Fehler, False, Nothing)
            RetVal = False
            ' On error RetFullFileNames is left untouched.
            RetColl = Nothing
        Finally
            If Not myAcadDocDBTrans Is Nothing Then
                myAcadDocDBTrans.Dispose() ' Trans freigeben
                myAcadDocDBTrans = Nothing
            End If
        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Only IsFromExternalReference is tested, overlays are not. Any error yields False.
    ''' </summary>
    Public Shared Function isReferenced(ByRef TrAct As Teigha.DatabaseServices.Transaction, _
                                        ByRef BlRef As Teigha.DatabaseServices.BlockReference) As Boolean
        Dim RetVal As Boolean = False
        Dim BlockDef As Teigha.DatabaseServices.BlockTableRecord
        Try
            BlockDef = CType(getObjectByObjectID(TrAct, BlRef.BlockTableRecord, Teigha.DatabaseServices.OpenMode.ForRead), Teigha.DatabaseServices.BlockTableRecord)
            If Not BlockDef Is Nothing Then
                RetVal = BlockDef.IsFromExternalReference
            End If
        Catch ex As Exception

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns the text before the last backslash, without the backslash: D:\p\a.dwg gives D:\p. A
    ''' name without a backslash is returned whole, and an empty name gives an empty string.
    ''' </summary>
    Public Shared Function getDirName(ByVal FullFileName As String) As String
        Dim RetVal As String = ""
        If FullFileName.Length > 0 Then
            If FullFileName.IndexOf("\"c) >= 0 Then
                RetVal = Left(FullFileName, FullFileName.LastIndexOf("\"c))
            Else
                RetVal = FullFileName
            End If
        End If

        Return (RetVal)
    End Function

    Public Shared Function getFileName(ByVal FullFileName As String, ByVal WithExtension As Boolean) As String
        Dim RetVal As String

        ' Mid is 1-based and LastIndexOf 0-based, hence +2. In D:\p\a.dwg the last backslash is at
        ' 4, so Mid starts at 6 and yields a.dwg. Without a backslash, -1 + 2 = 1 returns the
        ' whole name.
        RetVal = Mid(FullFileName, FullFileName.LastIndexOf("\"c) + 2)
        If Not WithExtension Then
            ' Only a .DWG extension, in any case, is removed. Other extensions are kept.
            If RetVal.ToUpper.EndsWith(".DWG") Then
                RetVal = Left(RetVal, RetVal.Length - 4)
            End If
        End If

        Return RetVal
    End Function


    ''' <summary>
    ''' Erstellt einen Vektor von einem Punkt zu einem anderen
    ''' </summary>
    Public Shared Function TORTERIOGetVectorTo(ByRef FromPnt As Point3d, ByRef ToPnt As Point3d) As Vector3d
        Return AcadVersionSpecific.TORTERIOGetVectorTo(FromPnt, ToPnt)
    End Function

    Public Shared Function setEntTransparency(ByRef Ent As Teigha.DatabaseServices.Entity, ByVal Transparency As Short) As Boolean
        Return AcadVersionSpecific.setEntTransparency(Ent, Transparency)
    End Function

    ''' <summary>
    ''' Prompts for one entity and prints its extended data. Always returns True. A cancelled prompt
    ''' or an error prints nothing.
    ''' </summary>
    Public Shared Function TORTERIO_XDList(ByRef AcadDoc As Document) As Boolean
        Dim RetVal As Boolean = True

        Dim AcadDocEditor As Editor = AcadDoc.Editor
        Dim trx As Teigha.DatabaseServices.Transaction = Nothing

        Try
            Dim Res As PromptEntityResult = AcadDocEditor.GetEntity("Select Element for TORTERIO_XDList: ")
            If Res.Status = PromptStatus.OK AndAlso Res.ObjectId.IsValid Then
                Dim objId As Teigha.DatabaseServices.ObjectId = Res.ObjectId
                trx = AcadDoc.TransactionManager.StartTransaction
                Dim drawingEntity As Teigha.DatabaseServices.DBObject = trx.GetObject(objId, Teigha.DatabaseServices.OpenMode.ForRead)
                If Not drawingEntity.XData Is Nothing Then
                    Dim rb As Teigha.DatabaseServices.ResultBuffer = drawingEntity.XData
                    For Each rbItem As Teigha.DatabaseServices.TypedValue In rb.AsArray()
                        ' Group code 1001 holds the registered application name, so each
                        ' application's block starts on a new unindented line and its values
                        ' follow indented.
                        If rbItem.TypeCode = 1001 Then
                            AcadDocEditor.WriteMessage(vbCrLf & "(" & rbItem.TypeCode.ToString & " . " & rbItem.Value.ToString & ")" & vbCrLf)
                        Else
                            AcadDocEditor.WriteMessage("      (" & rbItem.TypeCode.ToString & " . " & rbItem.Value.ToString & ")" & vbCrLf)
                        End If
                    Next
                    AcadDocEditor.WriteMessage(vbCr)
                End If
            End If
        Catch ex As Exception
        Finally
            If Not trx Is Nothing Then
                trx.Dispose()
                trx = Nothing
            End If
        End Try
        Return RetVal

    End Function


End Class
