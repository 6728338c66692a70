' Refreshes named block definitions in an open drawing from same-named DWG files in a folder,
' collects the references to a block, fills attribute references from "TAG=value" strings
' separated by "|||", sets dynamic-block properties and inserts a block interactively by dragging.
' BlockDefUpdate gets an uppercase-name-to-path map from getFileNames and, inside one transaction
' on the target database, calls replaceBlockDef for each matching block record; that method
' empties the record and clones the source file's model space into it. insertBlockJig builds a
' BlockReference, pre-creates its attribute references when values are given, and hands it to
' BlockRefJIG.doJIG, which runs point, rotation and scale stages. During dragging, the jig's
' Update re-places those attributes through the dictionary overload of
' updateAttributesFromBlockDef. Afterwards the transaction overload creates any missing attributes
' and writes the values.
Imports System.Collections.ObjectModel

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports Teigha.Runtime

Imports TORTERIO.TORTERIOTools

''' <summary>
''' Every member is Shared, so the class is used without instances; the nested BlockRefJIG is
''' private and is reached only through insertBlockJig.
''' </summary>
Public Class TORTERIOAcadTools_BlockTools


	'///////////////////////////////////////////////////////////////////////////////////////
	Public Shared Sub BlockDefUpdate(ByRef AcadDocDB As Database, _
	 ByVal DirName As String, ByVal SearchRecursive As Boolean, ByVal SendErrMessagesAsCritical As Boolean)
		' success gates the second phase: it is cleared only when no DWG file is found, which
		' skips opening a transaction at all.
		Dim success As Boolean = True
		Dim fNames As Collection = Nothing

		If success Then
			' getFileNames returns Nothing instead of an empty collection, so this Nothing test is
			' the only check for an empty or missing folder.
			fNames = getFileNames(DirName, SearchRecursive)
			If fNames Is Nothing Then
				If SendErrMessagesAsCritical Then
					' The same text goes out as OwnError or OwnError_Debug depending on
					' SendErrMessagesAsCritical; the two branches differ only in message type.
					TORTERIOMessaging.MessageAdd2("No DWG-files found in '" & DirName & "'", Nothing, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
				Else
					TORTERIOMessaging.MessageAdd2("No DWG-files found in '" & DirName & "'", Nothing, TORTERIOMessaging.MsgTypes.OwnError_Debug, False, Nothing)
				End If
				success = False
			End If
		End If

		If success Then
			Dim TrAct As Transaction = Nothing
			Try
				' All replacements share this one transaction, and it is committed only after the
				' whole loop finishes; an exception jumps past Commit and is swallowed, leaving
				' the Finally to dispose the uncommitted transaction.
				TrAct = AcadDocDB.TransactionManager.StartTransaction()
				Dim BlTabAct As BlockTable = TrAct.GetObject(AcadDocDB.BlockTableId, OpenMode.ForRead)

				Dim idBtrAct As ObjectId
				For Each idBtrAct In BlTabAct
					Dim BlTabRecAct As BlockTableRecord = TrAct.GetObject(idBtrAct, OpenMode.ForRead)
					' Layouts, external and overlay references, anonymous records and proxies are
					' skipped, so only ordinary named block definitions of this drawing can be
					' replaced.
					If BlTabRecAct.IsLayout Then Continue For
					If BlTabRecAct.IsFromExternalReference Then Continue For
					If BlTabRecAct.IsFromOverlayReference Then Continue For
					If BlTabRecAct.IsAnonymous Then Continue For
					If BlTabRecAct.IsAProxy Then Continue For

					Dim sName As String = BlTabRecAct.Name
					' Both sides are uppercase, so a block named "Door_90" matches a file
					' "door_90.dwg", stored under the key "DOOR_90"; the collection item is the
					' full file path.
					If fNames.Contains(sName.ToUpper) Then
						'Replace BlockDef with new one here ...
						If replaceBlockDef(TrAct, BlTabRecAct, fNames(sName.ToUpper), SendErrMessagesAsCritical) Then
						Else
						End If
					End If
				Next idBtrAct
				TrAct.Commit()
			Catch ex As System.Exception
			Finally
				If TrAct IsNot Nothing Then
					TrAct.Dispose()
					TrAct = Nothing
				End If
			End Try
		End If
	End Sub

	''' <summary>
	''' The record is cleared and refilled through the caller's transaction, so nothing is saved
	''' until BlockDefUpdate commits; on any exception it posts a message and returns False.
	''' </summary>
	Private Shared Function replaceBlockDef(ByRef TrAct As Transaction, ByRef BlTabRec As BlockTableRecord, _
	 ByVal SourceFileName As String, ByVal SendErrMessagesAsCritical As Boolean) As Boolean
		Dim success As Boolean = True

		Dim dbSource As Database = Nothing
		Dim TrSource As Transaction = Nothing
		Try
			'Get entities from file in new database
			' Read first, so a file that cannot be read leaves the definition as it is.
			dbSource = New Database(False, True)
			' OpenTryForReadShare lets a file that is open elsewhere still be read; no password is
			' passed.
			dbSource.ReadDwgFile(SourceFileName, FileOpenMode.OpenTryForReadShare, True, Nothing)

			'Erase all the entities in the block-table-record
			For Each idEnt As ObjectId In BlTabRec
				' Only live entities are opened for write and erased; the block record itself
				' stays, so its ObjectId and all references to it remain valid.
				If idEnt.IsValid AndAlso Not idEnt.IsErased Then
					Dim entDel As DBObject = TrAct.GetObject(idEnt, OpenMode.ForWrite)
					entDel.Erase()
				End If
			Next idEnt

			' This transaction only serves to open the source model space for reading; it is never
			' committed and is disposed in the Finally together with the throw-away source
			' database.
			TrSource = dbSource.TransactionManager.StartTransaction()
			' Only model space of the source file becomes the new block content; paper-space
			' entities of that file are not copied.
			Dim BtRecSource As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrSource, dbSource, OpenMode.ForRead)

			Dim idEntColl As New ObjectIdCollection
			For Each id As ObjectId In BtRecSource
				idEntColl.Add(id)
			Next

			Dim idMap As New IdMapping()
			' Cloning goes across databases with BlTabRec as the new owner;
			' DuplicateRecordCloning.Ignore keeps layers, styles and other records that already
			' exist in the target instead of overwriting them.
			dbSource.WblockCloneObjects(idEntColl, BlTabRec.ObjectId, idMap, DuplicateRecordCloning.Ignore, False)
			' The id mapping is not read afterwards, so it is disposed right away.
			idMap.Dispose()

			'Make sure we are using a block-definition for the origin-point by moving all entities relative ...
			If Point3d.Origin.DistanceTo(dbSource.Insbase) > 0.00001 Then
				Dim moveMat As Matrix3d = Matrix3d.Displacement(dbSource.Insbase.GetAsVector.Negate)
				' The record is reopened through the target transaction so that the enumeration
				' includes the entities cloned just above.
				Dim BtRecSourceOS As BlockTableRecord = TrAct.GetObject(BlTabRec.ObjectId, OpenMode.ForRead)
				For Each identB As ObjectId In BtRecSourceOS
					Dim entB As Entity = TrAct.GetObject(identB, OpenMode.ForWrite)
					entB.TransformBy(moveMat)
				Next
			End If

			' CloseInput(True) loads everything still pending from the file and releases it before
			' the database is disposed.
			dbSource.CloseInput(True)
		Catch ex As System.Exception
			If SendErrMessagesAsCritical Then
				TORTERIOMessaging.MessageAdd2("Error replacing BlockDef from '" & SourceFileName & "'", ex, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
			Else
				TORTERIOMessaging.MessageAdd2("Error replacing BlockDef from '" & SourceFileName & "'", ex, TORTERIOMessaging.MsgTypes.OwnError_Debug, False, Nothing)
			End If
			success = False
		Finally
			' The source transaction is disposed before its database, because it belongs to that
			' database.
			If TrSource IsNot Nothing Then
				TrSource.Dispose()
				TrSource = Nothing
			End If
			If dbSource IsNot Nothing Then
				dbSource.Dispose()
				dbSource = Nothing
			End If
		End Try

		'Return the result ...
		Return success
	End Function

	''' <summary>
	''' Builds a Collection keyed by the uppercase file name without ".DWG", holding the full path:
	''' "sub\Door.dwg" gives key "DOOR". A missing folder or no matches yields Nothing.
	''' </summary>
	Private Shared Function getFileNames(ByVal DirName As String, ByVal SearchRecursive As Boolean) As Collection
		Dim fNames As New Collection()
		If My.Computer.FileSystem.DirectoryExists(DirName) Then
			Dim sFnames As ReadOnlyCollection(Of String) = Nothing

			If SearchRecursive Then
				' SearchAllSubDirectories also collects files in nested folders, so two files with
				' the same name can both be found; only the first one listed is kept.
				sFnames = My.Computer.FileSystem.
						GetFiles(DirName, FileIO.SearchOption.SearchAllSubDirectories, "*.DWG")
			Else
				sFnames = My.Computer.FileSystem.
						GetFiles(DirName, FileIO.SearchOption.SearchTopLevelOnly, "*.DWG")
			End If

			If sFnames IsNot Nothing AndAlso sFnames.Count > 0 Then
				For Each fn As String In sFnames
					Dim fnName As String = My.Computer.FileSystem.GetFileInfo(fn).Name.ToUpper
					' Names are already uppercase here, so the check catches any case of the
					' extension before the last four characters are cut off.
					If fnName.EndsWith(".DWG") Then
						fnName = Left(fnName, fnName.Length - 4)
					End If

					' Adding an existing key to a VB Collection throws, so this check both avoids
					' the exception and keeps the first path for a repeated name.
					If Not fNames.Contains(fnName) Then
						fNames.Add(fn, fnName)
					End If
				Next
			End If
		End If

		If fNames.Count = 0 Then fNames = Nothing
		Return fNames
	End Function


	'///////////////////////////////////////////////////////////////////////////////////////
	Public Shared Function getBlockReferenceIDs(ByRef TrAct As Transaction, _
	 ByRef BlTabRec As BlockTableRecord, _
	 Optional ByVal SpaceID As ObjectId = Nothing) As ObjectIdCollection
		' Collects references to BlTabRec, optionally only those owned by the space record
		' SpaceID, and returns Nothing instead of an empty collection.
		Dim idcReturn As New ObjectIdCollection

		If TrAct IsNot Nothing AndAlso BlTabRec IsNot Nothing Then
			' The arguments (True, False) ask for direct references only, so references nested
			' inside other block definitions are not returned.
			Dim idsRefs As ObjectIdCollection = BlTabRec.GetBlockReferenceIds(True, False)
			If idsRefs IsNot Nothing Then
				For Each idTmp As ObjectId In idsRefs
					If Not idcReturn.Contains(idTmp) Then
						' An omitted SpaceID is ObjectId.Null, which is not valid, so every
						' reference is taken without filtering.
						If SpaceID.IsValid Then
							Dim blRef As BlockReference = TryCast(TrAct.GetObject(idTmp, OpenMode.ForRead), BlockReference)
							If blRef IsNot Nothing Then
								'Only Blockrefs from SpaceID wanted ...
								Dim spID As ObjectId = blRef.OwnerId
								' The owner is compared by handle value, so a reference counts
								' only when it sits directly in the given space record.
								If spID.Handle.Value = SpaceID.Handle.Value Then idcReturn.Add(idTmp)
								blRef.Dispose()
							End If
						Else
							'No filtering to SpaceID since SpaceID = Nothing
							idcReturn.Add(idTmp)
						End If
					End If
				Next
			End If

			'DYNBLKs add more BlockReferences with different BlockTableRecord:
			'   BTR-Table     = *T456 (Dynamic-Block TMP-COPY - FLIPSTATE="A")
			'   BTR-Anonymous = *U858 (Dynamic-Block TMP-COPY - FLIPSTATE="B")
			If BlTabRec.IsDynamicBlock Then
				'Get all Block-Refs of Anon-TMP Blocks
				Dim idsAnon As ObjectIdCollection = BlTabRec.GetAnonymousBlockIds
				' Each anonymous copy of a dynamic block has its own references, collected with
				' the same duplicate, validity and space filters as the direct ones.
				For Each idAnon As ObjectId In idsAnon
					Dim btrAnon As BlockTableRecord = TrAct.GetObject(idAnon, OpenMode.ForRead)
					Dim idsRefsAnon As ObjectIdCollection = btrAnon.GetBlockReferenceIds(True, False)
					If idsRefsAnon IsNot Nothing AndAlso idsRefsAnon.Count > 0 Then
						For Each idAnonTmp As ObjectId In idsRefsAnon
							If idAnonTmp.IsValid AndAlso Not idAnonTmp.IsErased AndAlso _
							 Not idcReturn.Contains(idAnonTmp) Then
								If SpaceID.IsValid Then
									Dim blRefAnon As BlockReference = TryCast(TrAct.GetObject(idAnonTmp, OpenMode.ForRead), BlockReference)
									If blRefAnon IsNot Nothing Then
										'Only Blockrefs from SpaceID wanted ...
										Dim spIDanon As ObjectId = blRefAnon.OwnerId
										If spIDanon.Handle.Value = SpaceID.Handle.Value Then idcReturn.Add(idAnonTmp)
										blRefAnon.Dispose()
									End If
								Else
									'No filtering to SpaceID since SpaceID = Nothing
									idcReturn.Add(idAnonTmp)
								End If
							End If
						Next
					End If
					btrAnon.Dispose()
				Next
			End If
		End If

		' An empty result is turned into Nothing, so callers must test for Nothing rather than for
		' Count = 0.
		If idcReturn IsNot Nothing AndAlso idcReturn.Count = 0 Then
			idcReturn.Dispose()
			idcReturn = Nothing
		End If
		Return idcReturn
	End Function


	'///////////////////////////////////////////////////////////////////////////////////////
	Public Shared Function addAttributesFromBlockDef(ByRef TrAct As Transaction, _
	 ByRef BlRefID As ObjectId, ByRef BlDefID As ObjectId) As Boolean
		' Appends one new attribute reference per attribute definition without looking at the
		' attributes the reference already holds, so each call adds a full new set.
		Dim success As Boolean = False

		' An invalid or erased id on either side returns False without a message.
		If TrAct IsNot Nothing AndAlso BlRefID.IsValid AndAlso Not BlRefID.IsErased AndAlso _
		 BlDefID.IsValid AndAlso Not BlDefID.IsErased Then
			Try
				'Add all ATTDEFs from BlockDef to BlockRef
				Dim BTRDef As BlockTableRecord = TrAct.GetObject(BlDefID, OpenMode.ForRead)
				Dim BRef As BlockReference = TrAct.GetObject(BlRefID, OpenMode.ForWrite)
				For Each idEnt As ObjectId In BTRDef
					' ObjectClass.DxfName is read from the id, so only attribute definitions are
					' opened; other entities of the definition are never opened.
					If idEnt.IsValid AndAlso Not idEnt.IsErased AndAlso idEnt.ObjectClass.DxfName = "ATTDEF" Then
						Dim attDefX As AttributeDefinition = TrAct.GetObject(idEnt, OpenMode.ForRead)
						' Add new attribute.
						Dim attX As New AttributeReference
						' SetAttributeFromBlock places the attribute through BlockTransform, so
						' the reference's position, rotation and scale must be final before this
						' call.
						attX.SetAttributeFromBlock(attDefX, BRef.BlockTransform)
						BRef.AttributeCollection.AppendAttribute(attX)
						' Inform transaction of new object.
						TrAct.AddNewlyCreatedDBObject(attX, True)
					End If
				Next idEnt
				success = True
			Catch ex As System.Exception
				' The exception object is not passed on, so the message carries no details of the
				' cause.
				TORTERIOMessaging.MessageAdd2("Error adding attributes from block-defintion to block-reference", Nothing, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
				success = False
			End Try
		End If
		Return success
	End Function

	Public Shared Function updateAttributesFromBlockDef(ByRef TrAct As Transaction, _
	 ByRef BlRef As BlockReference, ByVal AttValuesStr As String) As Boolean
		' Unlike addAttributesFromBlockDef, this reuses attribute references that already carry a
		' tag and creates only the missing ones, so it can be called repeatedly without
		' duplicating attributes.
		Dim success As Boolean = False

		' "Name= Door |||NR=12" becomes NAME→"Door" and NR→"12": keys are uppercased but not
		' trimmed, values are trimmed, the first entry for a key wins, parts without "=" are
		' ignored, and text after a second "=" in one part is dropped.
		Dim attValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
		If Not String.IsNullOrEmpty(AttValuesStr) Then
			Dim attVals() As String = Strings.Split(AttValuesStr, "|||")
			For Each attN As String In attVals
				If attN.Contains("=") Then
					Dim attItem() As String = Strings.Split(attN, "=")
					If Not attValues.ContainsKey(attItem(0).ToUpper) Then
						attValues.Add(attItem(0).ToUpper, attItem(1).Trim)
					End If
				End If
			Next
		End If

		Try
			Dim btr As BlockTableRecord = TrAct.GetObject(BlRef.BlockTableRecord, OpenMode.ForRead)
			For Each idEnt As ObjectId In btr
				If idEnt.IsValid AndAlso Not idEnt.IsErased AndAlso idEnt.ObjectClass.DxfName = "ATTDEF" Then
					Dim attDefX As AttributeDefinition = TrAct.GetObject(idEnt, OpenMode.ForRead)

					' isExisting stays True when the reference already holds an attribute with this
					' tag. False marks one created here that still has to be appended.
					Dim isExisting As Boolean = True

					' Looks up an attribute reference already on BlRef with this definition's tag,
					' opened for write, or gets Nothing.
					Dim attRef As AttributeReference = _
					TORTERIOAcTools.BlockRefGetAttRef(TrAct, BlRef.AttributeCollection, attDefX.Tag, OpenMode.ForWrite)
					If attRef Is Nothing Then
						isExisting = False
						attRef = New AttributeReference
					End If
					' The definition's properties and the block transform are applied to existing
					' and new references alike; the supplied value, if any, is written afterwards
					' so it is not replaced.
					attRef.SetAttributeFromBlock(attDefX, BlRef.BlockTransform)
					If attValues.ContainsKey(attRef.Tag.ToUpper) Then
						attRef.TextString = attValues(attRef.Tag.ToUpper)
					End If

					' Only a reference created here is appended and registered with the
					' transaction; an existing one is already owned by BlRef.
					If Not isExisting Then
						BlRef.AttributeCollection.AppendAttribute(attRef)
						' Inform transaction of new object.
						TrAct.AddNewlyCreatedDBObject(attRef, True)
					End If
				End If
			Next idEnt
			success = True
		Catch ex As System.Exception
			TORTERIOMessaging.MessageAdd2("Error adding attributes from block-defintion to block-reference", Nothing, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
			success = False
		End Try
		Return success

	End Function

	''' <summary>
	''' Works without a transaction on the attribute/definition pairs built in insertBlockJig;
	''' BlockRefJIG.Update calls it after every stage change so the attributes follow the dragged
	''' reference.
	''' </summary>
	Public Shared Function updateAttributesFromBlockDef(ByRef BlRef As BlockReference, _
	ByVal AttValuesStr As String, ByRef AttList As Dictionary(Of AttributeReference, AttributeDefinition)) As Boolean
		Dim success As Boolean = False

		Dim attValues As Dictionary(Of String, String) = New Dictionary(Of String, String)
		If Not String.IsNullOrEmpty(AttValuesStr) Then
			Dim attVals() As String = Strings.Split(AttValuesStr, "|||")
			For Each attN As String In attVals
				If attN.Contains("=") Then
					Dim attItem() As String = Strings.Split(attN, "=")
					If Not attValues.ContainsKey(attItem(0).ToUpper) Then
						attValues.Add(attItem(0).ToUpper, attItem(1).Trim)
					End If
				End If
			Next
		End If
		For Each pair As KeyValuePair(Of AttributeReference, AttributeDefinition) In AttList
			Dim attRef As AttributeReference = pair.Key
			' The pairs may come in opened for read, so each attribute is upgraded before it is
			' changed.
			If Not attRef.IsWriteEnabled Then attRef.UpgradeOpen()

			attRef.SetAttributeFromBlock(pair.Value, BlRef.BlockTransform)
			If attValues.ContainsKey(attRef.Tag.ToUpper) Then
				attRef.TextString = attValues(attRef.Tag.ToUpper)
			End If

			' Attributes not justified BaseLeft are placed by their alignment point, so that point
			' is recomputed from the definition's point and the reference's current transform;
			' otherwise they would stay where the last sample left them.
			If attRef.Justify <> AttachmentPoint.BaseLeft Then
				attRef.AdjustAlignment(BlRef.Database)
				attRef.AlignmentPoint = pair.Value.AlignmentPoint.TransformBy(BlRef.BlockTransform)
			End If

			'If it's an mtext then update the mtext attribute
			If attRef.IsMTextAttribute Then attRef.UpdateMTextAttribute()
		Next
		' There is no failure path here; the result is always True.
		success = True

		Return success

	End Function

	Public Shared Function updateDynamicBlockProperties(ByRef TrAct As Transaction, _
	 ByRef BlRef As BlockReference, ByVal DynBlockValuesStr As String) As Boolean
		' Always returns True. Pairs use the same "|||" and "=" format as the attribute strings,
		' but names and values go to BlockRefSetDynamicPropValue without uppercasing or trimming;
		' non-dynamic references are left untouched.
		Dim success As Boolean = True
		If BlRef.IsDynamicBlock AndAlso Not String.IsNullOrEmpty(DynBlockValuesStr) Then
			Dim attVals() As String = Strings.Split(DynBlockValuesStr, "|||")
			For Each attN As String In attVals
				If attN.Contains("=") Then
					Dim attItem() As String = Strings.Split(attN, "=")
					TORTERIOAcTools.BlockRefSetDynamicPropValue(BlRef, attItem(0), attItem(1), False)
				End If
			Next
		End If
		Return success
	End Function

	Public Shared Function insertBlockJig(ByRef AcadDocED As Bricscad.EditorInput.Editor, _
	 ByRef TrAct As Transaction, ByRef BlDefID As ObjectId, _
	 ByVal Rot As Double, ByVal askForRot As Boolean, _
	 ByVal Scale As Scale3d, ByVal askForScale As Boolean, ByVal LayerID As ObjectId, _
	 Optional ByVal MsgStrINSPNT As String = "Einfügepunkt: ", _
	 Optional ByVal MsgStrROT As String = "Drehung: ", _
	 Optional ByVal MsgStrSCALE As String = "Skalierung: ", _
	 Optional ByVal AttValuesStr As String = "", _
	 Optional ByVal DynBlockValuesStr As String = "") As ObjectId
		' Returns the new reference's ObjectId, or the null id when parameters are invalid, the
		' layer is off or frozen, the jig is cancelled or an error occurs.
		Dim BrefID As ObjectId = ObjectId.Null

		If AcadDocED IsNot Nothing AndAlso BlDefID.IsValid AndAlso Not BlDefID.IsErased Then
			Dim success As Boolean = True
			Dim acCurDb As Database = BlDefID.Database
			Dim TrActX As Transaction = Nothing
			' This flag is never set to True here, so the method neither commits nor disposes
			' TrAct; both remain the caller's job.
			Dim TrActXMustCommit As Boolean = False
			Try
				TrActX = TrAct
				'Check if insertLayer can be used (Exists-ON-THAWED)
				Dim idLay As ObjectId = LayerID
				' An invalid or erased LayerID falls back to the database's current layer.
				If Not idLay.IsValid OrElse idLay.IsErased Then idLay = acCurDb.Clayer
				Dim acLayTrec As LayerTableRecord = TrActX.GetObject(idLay, OpenMode.ForRead)
				' An off or frozen target layer ends the method with a message before any
				' reference is created.
				If acLayTrec.IsOff OrElse acLayTrec.IsFrozen Then
					TORTERIOMessaging.MessageAdd2("Block-Insert/-Drag only works when layer for insertion is ON and THAWED", Nothing, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
					success = False
				End If

				If success Then
					Dim InsPt As Point3d = Point3d.Origin
					Dim idTemp As ObjectId = BlDefID
					' The reference starts at the origin; the jig sets its real position from the
					' picked point.
					Dim blRef As BlockReference = New BlockReference(InsPt, BlDefID)

					'Dynamic Block if .IsDynamicBlock=True:
					'The id within blRef.BlockTableRecord will be another BTR id not
					'BlDefID.
					'The BTR-ID inside BLREF will be unique and temporary.
					'It will get a random or date-hour ID like: *U670.
					'The original BTR-ID (BlDefID) will get the name: *T16014.
					'Normal Block: blRef.BlockTableRecord = BlDefID
					If blRef.IsDynamicBlock Then
						' For a dynamic block the reference goes into model space of the block's
						' database, whatever space is current.
						Dim acSpaceRec As BlockTableRecord = _
						TORTERIOAcTools.getModelSpace(TrActX, idTemp.Database, OpenMode.ForWrite)

						'We must add the Block-Ref to the document and set all dyn-properties
						'*before* goind into jig. Otherwise Lisps like: (entget entlast) will
						'always give the next free random BTR-ID back but not the real ID.
						'Setting idTemp to the final block-id to avoid random ids.
						acSpaceRec.AppendEntity(blRef)
						TrActX.AddNewlyCreatedDBObject(blRef, True)
						updateDynamicBlockProperties(TrActX, blRef, DynBlockValuesStr)
						' After the properties are set, the reference may point at an anonymous
						' copy, so the attribute definitions below are read from the record it now
						' uses.
						idTemp = blRef.BlockTableRecord
					End If

					'Set Layer of Block-Ref do LayerID
					blRef.LayerId = idLay
					' Scale and Rot are only starting values: the jig takes the X scale factor and
					' this rotation as its base.
					blRef.ScaleFactors = Scale
					blRef.Rotation = Rot

					'Add all ATTDEFs from BlockDef to BlockRef
					Dim attRefDic As New Dictionary(Of AttributeReference, AttributeDefinition)
					' Attributes are pre-created only when values are given; appending attributes
					' needs the reference in the database, so it is put into model space here if
					' it is not there yet.
					If Not String.IsNullOrEmpty(AttValuesStr) Then
						Dim acCurDb1 As Database = idTemp.Database
						Dim acBlkTblRec1 As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrActX, acCurDb1, OpenMode.ForWrite)
						If Not blRef.ObjectId.IsValid Then
							acBlkTblRec1.AppendEntity(blRef)
							TrActX.AddNewlyCreatedDBObject(blRef, True)
						End If
						Dim BTRDef As BlockTableRecord = TrActX.GetObject(idTemp, OpenMode.ForRead)
						For Each idEnt As ObjectId In BTRDef
							If idEnt.IsValid AndAlso Not idEnt.IsErased AndAlso idEnt.ObjectClass.DxfName = "ATTDEF" Then
								Dim attDefX As AttributeDefinition = TrActX.GetObject(idEnt, OpenMode.ForRead)
								' Add new attribute.
								Dim attRefX As New AttributeReference
								attRefX.SetAttributeFromBlock(attDefX, blRef.BlockTransform)
								blRef.AttributeCollection.AppendAttribute(attRefX)
								' Inform transaction of new object.
								TrActX.AddNewlyCreatedDBObject(attRefX, True)

								' The pairs let the jig re-place these exact attributes on every
								' update.
								attRefDic.Add(attRefX, attDefX)
							End If
						Next idEnt
					End If

					' doJIG returns True only when the last stage it ran ended with OK, or with
					' Enter at the rotation prompt after an accepted point.
					If BlockRefJIG.doJIG(AcadDocED, blRef, MsgStrINSPNT, MsgStrROT, MsgStrSCALE, askForRot, askForScale, _
					 AttValuesStr, attRefDic) Then
						If Not blRef.ObjectId.IsValid Then
							' Reached only for a non-dynamic block inserted without attribute
							' values; such a reference goes into the current space instead of
							' model space.
							Dim acBlkTblRec As BlockTableRecord = TrActX.GetObject(acCurDb.CurrentSpaceId, OpenMode.ForWrite)

							acBlkTblRec.AppendEntity(blRef)
							TrActX.AddNewlyCreatedDBObject(blRef, True)
						End If

						' This pass adds attributes for any definitions not yet present and writes
						' the values; if it fails, the reference is erased and the null id is
						' returned.
						If updateAttributesFromBlockDef(TrActX, blRef, AttValuesStr) Then
							BrefID = blRef.ObjectId
							If TrActXMustCommit Then TrActX.Commit()
						Else
							blRef.Erase()
						End If
					Else
						' A reference never appended needs no erasing; it just is not added to the
						' database.
						If blRef.ObjectId.IsValid Then
							blRef.Erase()
						End If
					End If
				End If
			Catch ex As System.Exception
				TORTERIOMessaging.MessageAdd2("Unknown error inside JIG", ex, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
				' Assigning Nothing to the ObjectId structure gives the null id.
				BrefID = Nothing
			Finally
				' Because the flag stays False, this Finally leaves the caller's transaction open.
				If TrActXMustCommit AndAlso TrActX IsNot Nothing Then
					TrActX.Dispose()
					TrActX = Nothing
				End If
			End Try
		Else
			TORTERIOMessaging.MessageAdd2("Invalid parameter values to call 'insertBlockJig'", Nothing, TORTERIOMessaging.MsgTypes.OwnError, False, Nothing)
			BrefID = Nothing
		End If
		Return BrefID
	End Function

	''' <summary>
	''' Drag jig for a BlockReference whose stage is held in pJigMode: 1 picks the insertion point,
	''' 2 the rotation, 3 a uniform scale; doJIG moves the stage on between Drag calls.
	''' </summary>
	Private Class BlockRefJIG
		Inherits Bricscad.EditorInput.EntityJig

		''' <summary>
		''' Stage number read by Update and Sampler; doJIG increments it directly, and 4 ends the
		''' jig.
		''' </summary>
		Private pJigMode As Integer = 1
		Private pPos As Point3d
		''' <summary>
		''' pRotBase is the rotation the reference had when the jig started, and pRot the angle
		''' picked at stage 2 that is added to it.
		''' </summary>
		Private pRotBase As Double = 0.0
		Private pRot As Double = 0.0
		Private pScale As Double = 1.0
		Private pPntShowMsg As String = "Einfügepunkt: "
		Private pRotShowMsg As String = "Drehwinkel: "
		Private pScaleShowMsg As String = "Skalierung: "
		Private pAttValStr As String = ""
		''' <summary>
		''' Same dictionary instance as in insertBlockJig, so Update re-places the attributes that
		''' were already appended to the reference.
		''' </summary>
		Private pAttList As Dictionary(Of AttributeReference, AttributeDefinition) = Nothing


		Public Sub New(ByRef BlRef As BlockReference, _
		 Optional ByVal PntShowMsg As String = "", _
		 Optional ByVal RotShowMsg As String = "", _
		 Optional ByVal ScaleShowMsg As String = "", _
		 Optional ByVal AttValuesStr As String = "", _
		 Optional ByRef AttList As Dictionary(Of AttributeReference, AttributeDefinition) = Nothing)
			MyBase.New(BlRef)

			Dim acDoc As Bricscad.ApplicationServices.Document = _
			Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument

			' The reference is moved into the current UCS before dragging, and the base rotation
			' is read only afterwards, so it includes the UCS rotation.
			BlRef.TransformBy(acDoc.Editor.CurrentUserCoordinateSystem)
			pRotBase = BlRef.Rotation
			' Stage 3 sets all three axes to one value, starting from the X factor.
			pScale = BlRef.ScaleFactors.X
			pAttValStr = AttValuesStr
			pAttList = AttList

			' Empty texts keep the default prompts declared on the fields.
			If Not String.IsNullOrEmpty(PntShowMsg) Then
				pPntShowMsg = PntShowMsg
			End If
			If Not String.IsNullOrEmpty(RotShowMsg) Then
				pRotShowMsg = RotShowMsg
			End If
			If Not String.IsNullOrEmpty(ScaleShowMsg) Then
				pScaleShowMsg = ScaleShowMsg
			End If

		End Sub

		''' <summary>
		''' Applies only the value of the current stage: a scale of 0 or less is ignored and the
		''' previous scale stays, and attributes are re-placed only after a change was applied.
		''' </summary>
		Protected Overrides Function Update() As Boolean
			Dim success As Boolean = True
			Dim BlRef As BlockReference = Me.Entity()

			Dim doUPDT As Boolean = False
			Select Case pJigMode
				Case 1
					BlRef.Position = pPos
					doUPDT = True
				Case 2
					BlRef.Rotation = pRotBase + pRot
					doUPDT = True
				Case 3
					If pScale > 0.0 Then
						BlRef.ScaleFactors = New Scale3d(pScale, pScale, pScale)
						doUPDT = True
					End If
				Case Else
					success = False
			End Select
			If doUPDT AndAlso pAttList IsNot Nothing Then
				updateAttributesFromBlockDef(BlRef, pAttValStr, pAttList)
			End If

			Return success
		End Function

		''' <summary>
		''' Returns NoChange when the sampled value equals the stored one, so Update runs only on
		''' real changes; Cancel at any prompt returns Cancel.
		''' </summary>
		Protected Overrides Function Sampler(ByVal prompts As Bricscad.EditorInput.JigPrompts) As Bricscad.EditorInput.SamplerStatus
			Dim pStatus As Bricscad.EditorInput.SamplerStatus = Bricscad.EditorInput.SamplerStatus.NoChange
			Select Case pJigMode
				Case 1
					Dim pOptoin As New Bricscad.EditorInput.JigPromptPointOptions(vbCrLf & pPntShowMsg)
					Dim pRes As Bricscad.EditorInput.PromptPointResult = prompts.AcquirePoint(pOptoin)
					If pRes.Status = Bricscad.EditorInput.PromptStatus.Cancel Then
						pStatus = Bricscad.EditorInput.SamplerStatus.Cancel
					ElseIf pRes.Value.Equals(pPos) Then
						pStatus = Bricscad.EditorInput.SamplerStatus.NoChange
					Else
						pPos = pRes.Value
						pStatus = Bricscad.EditorInput.SamplerStatus.OK
					End If
				Case 2
					Dim pOptoin As New Bricscad.EditorInput.JigPromptAngleOptions(vbCrLf & pRotShowMsg)
					pOptoin.DefaultValue = 0.0
					' Enter at the rotation prompt is accepted and the stored angle is left as it
					' is.
					pOptoin.UserInputControls = Bricscad.EditorInput.UserInputControls.NullResponseAccepted
					pOptoin.BasePoint = pPos
					pOptoin.UseBasePoint = True
					Dim pRes As Bricscad.EditorInput.PromptDoubleResult = prompts.AcquireAngle(pOptoin)
					If pRes.Status = Bricscad.EditorInput.PromptStatus.Cancel Then
						pStatus = Bricscad.EditorInput.SamplerStatus.Cancel
					ElseIf pRes.Value.Equals(pRot) Then
						pStatus = Bricscad.EditorInput.SamplerStatus.NoChange
					Else
						pRot = pRes.Value
						pStatus = Bricscad.EditorInput.SamplerStatus.OK
					End If
				Case 3
					' The distance from the insertion point is used directly as the scale: a
					' cursor 2.5 units away gives scale 2.5.
					Dim pOptoin As New Bricscad.EditorInput.JigPromptDistanceOptions(vbCrLf & pScaleShowMsg)
					pOptoin.BasePoint = pPos
					pOptoin.UseBasePoint = True
					Dim pRes As Bricscad.EditorInput.PromptDoubleResult = prompts.AcquireDistance(pOptoin)
					If pRes.Status = Bricscad.EditorInput.PromptStatus.Cancel Then
						pStatus = Bricscad.EditorInput.SamplerStatus.Cancel
					ElseIf pRes.Value.Equals(pScale) Then
						pStatus = Bricscad.EditorInput.SamplerStatus.NoChange
					Else
						pScale = pRes.Value
						pStatus = Bricscad.EditorInput.SamplerStatus.OK
					End If
				Case Else
					pStatus = Bricscad.EditorInput.SamplerStatus.NoChange
			End Select

			Return pStatus
		End Function

		Public Shared Function doJIG(ByRef AcadDocED As Bricscad.EditorInput.Editor, ByRef BlRef As BlockReference, _
		 ByVal PntShowMsg As String, ByVal RotShowMsg As String, ByVal ScaleShowMsg As String, _
		 Optional ByVal askForRotation As Boolean = True, _
		 Optional ByVal askForScale As Boolean = False, _
		 Optional ByVal AttValuesStr As String = "", _
		 Optional ByRef AttList As Dictionary(Of AttributeReference, AttributeDefinition) = Nothing) As Boolean
			' The constructor below already moves BlRef into the UCS, so the reference changes
			' even if the user cancels at once.
			Dim success As Boolean = False

			Try
				'Create JIG and execute the JIG via DRAG-Command
				Dim BRefJIG As New BlockRefJIG(BlRef, PntShowMsg, RotShowMsg, ScaleShowMsg, AttValuesStr, AttList)
				Dim pRes As Bricscad.EditorInput.PromptResult = Nothing
				Do
					' Each Drag call runs one stage. OK and Other move on to the next stage, and
					' so does None (Enter) at the rotation prompt, which keeps the default;
					' Error, Keyword, None elsewhere and Cancel end the jig with False.
					pRes = AcadDocED.Drag(BRefJIG)
					Select Case pRes.Status
						Case Bricscad.EditorInput.PromptStatus.Error
							success = False
							Exit Do
						Case Bricscad.EditorInput.PromptStatus.Keyword
							success = False
							Exit Do
						Case Bricscad.EditorInput.PromptStatus.None
							If BRefJIG.pJigMode <> 2 Then
								success = False
								Exit Do
							End If
						Case Bricscad.EditorInput.PromptStatus.Other
						Case Bricscad.EditorInput.PromptStatus.OK
							success = True
						Case Bricscad.EditorInput.PromptStatus.Cancel
							success = False
							Exit Do
					End Select
					Dim iMode As Integer = BRefJIG.pJigMode
					' Interlocked.Increment returns the new stage, which is always larger than
					' iMode - 1, so iMode becomes pJigMode + 1; with rotation asked and scale not,
					' the stages run 1→2, then 2→3→4.
					iMode = Math.Max(Threading.Interlocked.Increment(BRefJIG.pJigMode), iMode - 1)
					If iMode = 2 Then 'Rotation
						If Not askForRotation Then
							iMode = Math.Max(Threading.Interlocked.Increment(BRefJIG.pJigMode), iMode - 1)
						End If
					End If
					If iMode = 3 Then 'Scale
						If Not askForScale Then
							iMode = Math.Max(Threading.Interlocked.Increment(BRefJIG.pJigMode), iMode - 1)
						End If
					End If
					' Stage 4 ends the loop; success keeps the value from the last status that set
					' it, since Other and Enter at the rotation prompt leave it unchanged.
					If iMode = 4 Then
						'STOP JIG !
						Exit Do
					End If
				Loop

			Catch ex As System.Exception
				'Do nothing
			End Try

			' An exception inside the loop is swallowed, leaving success at the value the last
			' status gave it.
			Return success
		End Function
	End Class
End Class
