' Relays events of one drawing's database and of the application to subscribers through its own
' ObjectModified, ObjectAppended and SysVarChanged events. Appended entities are passed on at
' once. Ids of modified entities are gathered and handed over in one batch when the editor becomes
' quiescent. SysVarChanged is raised from both the database's and the application's
' system-variable events. SharedInit finalizes the instance held in the shared field before
' building one for a new document, and SharedExit finalizes it.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports TORTERIO.TORTERIOTools

Public Class TORTERIOAcDocDB

    Private pAcadDoc As Bricscad.ApplicationServices.Document
    Private pAcadAppHandlerActive As Boolean

    ''' <summary>
    ''' Assigning this WithEvents field hooks the database handlers below, and setting it to Nothing
    ''' unhooks them.
    ''' </summary>
    Private WithEvents pAcadDocDB_Event As Teigha.DatabaseServices.Database
    ''' <summary>
    ''' Hooked only while modified ids are pending. Each collected modification sets it to the
    ''' document's editor, and EnteringQuiescentState clears it, so each batch is flushed once.
    ''' </summary>
    Private WithEvents pAcadDocED_State As Bricscad.EditorInput.Editor

    Private pEnableEvents As Boolean = True
    Private pIsFinalized As Boolean = False

    ''' <summary>
    ''' Set by every constructor and cleared by myFinalize; SharedInit and SharedExit finalize
    ''' whatever instance it holds.
    ''' </summary>
    Private Shared pRunningInstance As TORTERIOAcDocDB = Nothing

    ''' <summary>
    ''' Nothing until the first modification, and Nothing again after each flush or cleanObjColl.
    ''' </summary>
    Private pObjsModified As Teigha.DatabaseServices.ObjectIdCollection

    Public Sub New()
        pRunningInstance = Me
    End Sub

    Public Sub myFinalize()
        ' Test, ob Run ist und dann ggf entfernen
        If pAcadAppHandlerActive Then
            Try
                RemoveHandler Bricscad.ApplicationServices.Application.SystemVariableChanged, AddressOf pAcadApp_SysvarChanged
                pAcadAppHandlerActive = False
            Catch ex As Exception

            End Try
        End If
        pAcadDocDB_Event = Nothing
        pAcadDocED_State = Nothing
        pRunningInstance = Nothing
        pIsFinalized = True
    End Sub

#Region "Events"

    Public Event ObjectModified(ByRef ObjIDs As ICollection)
    Public Event ObjectAppended(ByRef DBObj As Teigha.DatabaseServices.DBObject)
    Public Event SysVarChanged(ByRef SysvarName As String)

#End Region

    Public Property AcadDoc() As Bricscad.ApplicationServices.Document
        Get
            AcadDoc = pAcadDoc
        End Get
        Set(ByVal Value As Bricscad.ApplicationServices.Document)
            ' Clearing both fields first detaches the previous database and drops any pending
            ' quiescent hook; ids already gathered stay in pObjsModified.
            If Not pAcadDocED_State Is Nothing Then
                pAcadDocED_State = Nothing
            End If
            If Not pAcadDocDB_Event Is Nothing Then
                pAcadDocDB_Event = Nothing
            End If
            pAcadDoc = Value
            If Not pAcadDoc Is Nothing Then
                pAcadDocDB_Event = Value.Database
            End If
            ' The application-level handler is attached once per instance, even when Value is
            ' Nothing, and is detached only by myFinalize.
            If Not pAcadAppHandlerActive Then
                AddHandler Bricscad.ApplicationServices.Application.SystemVariableChanged, AddressOf pAcadApp_SysvarChanged
                pAcadAppHandlerActive = True
            End If
        End Set
    End Property

    Public Property EnableEvents() As Boolean
        Get
            EnableEvents = pEnableEvents
        End Get
        Set(ByVal Value As Boolean)
            pEnableEvents = Value
        End Set
    End Property

#Region "Eventprocessing"

    Private Sub pAcadDocDB_Event_ObjectModified(ByVal sender As Object, ByVal e As Teigha.DatabaseServices.ObjectEventArgs) Handles pAcadDocDB_Event.ObjectModified
        ' Das Ereignis 'pAcadDocDB_Event_ObjectModified' wird ausgelöst, wenn Objekte modifiziert werden
        ' Es werden (einfach) die modifizierten Objekt-IDs gesammelt und dann wird abschließend ein ObjectModified-Ereignis ausgelöst, das dann alle modifizierten 'AcadEntities' enthält
        If pEnableEvents AndAlso Not pIsFinalized Then
            ' Only Entity objects are gathered; for example, three entities changed by one command
            ' add three ids, which are raised together once the command ends.
            If Not pAcadDoc.IsDisposed Then
                If TypeOf e.DBObject Is Teigha.DatabaseServices.Entity Then
                    If pObjsModified Is Nothing Then
                        pObjsModified = New Teigha.DatabaseServices.ObjectIdCollection
                    End If
                    Try
                        pObjsModified.Add(e.DBObject.ObjectId)
                        ' Reassigning the same editor through WithEvents still leaves one hook,
                        ' however many objects change before idle.
                        pAcadDocED_State = pAcadDoc.Editor
                    Catch ex As Exception
                    End Try
                End If
            End If
        End If
    End Sub

    Private Sub pAcadDocDB_Event_ObjectAppended(ByVal sender As Object, ByVal e As Teigha.DatabaseServices.ObjectEventArgs) Handles pAcadDocDB_Event.ObjectAppended
        ' Das Ereignis 'AcadDocDB_Event_ObjectAppended' wird ausgelöst, wenn eine Objekte erzeugt/hinzugefügt wird
        ' Die Objekte 'direkt' auslösen
        If pEnableEvents AndAlso Not e.DBObject.IsErased Then
            If TypeOf e.DBObject Is Teigha.DatabaseServices.Entity Then
                RaiseEvent ObjectAppended(e.DBObject)
            End If
        End If
    End Sub

    Private Sub pAcadDocDB_SysvarChanged(ByVal sender As Object, ByVal e As Teigha.DatabaseServices.SystemVariableChangedEventArgs) Handles pAcadDocDB_Event.SystemVariableChanged
        ' Das Ereignis 'pAcadDocDB_SysvarChanged' wird ausgelöst, wenn eine SystemVariable geändert wird
        If pEnableEvents Then
            RaiseEvent SysVarChanged(e.Name)
        End If
    End Sub
    ' Verwendung von ::DRUCK::
    Private Sub pAcadApp_SysvarChanged(ByVal sender As Object, ByVal e As Bricscad.ApplicationServices.SystemVariableChangedEventArgs)
        ' Das Ereignis 'pAcadApp_SysvarChanged', wird ausgelöst, wenn eine von 'AcadApplication' beobachtete SystemVariable geändert wird
        If pEnableEvents Then
            RaiseEvent SysVarChanged(e.Name)
        End If
    End Sub

    Private Sub pAcadDocED_State_EnteringQuiescentState(ByVal sender As Object, ByVal e As System.EventArgs) Handles pAcadDocED_State.EnteringQuiescentState
        ' Das Ereignis 'pAcadDocED_State_EnteringQuiescentState' wird ausgelöst, wenn activer Befehl, ... beendet wird 
        ' Wird nur als Abschluss für ObjectModified benötigt
        pAcadDocED_State = Nothing
        ' The hook is dropped even while events are disabled, but the ids stay pending until a
        ' later collected modification rehooks the editor.
        If pEnableEvents AndAlso Not pIsFinalized Then
            If Not pObjsModified Is Nothing AndAlso pObjsModified.Count > 0 Then
                ' The batch is detached before raising, so objects modified by subscribers start a
                ' new collection and hook instead of altering the delivered list.
                Dim ObjIDs As ICollection = pObjsModified
                pObjsModified = Nothing
                RaiseEvent ObjectModified(ObjIDs)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Discards pending ids without raising them, so the next quiescent state finds nothing to
    ''' deliver.
    ''' </summary>
    Public Sub cleanObjColl()
        If Not pObjsModified Is Nothing Then
            pObjsModified.Dispose() : pObjsModified = Nothing
        End If

    End Sub

#End Region

#Region "Programmability"

    Public Shared ReadOnly Property RunningInstance() As TORTERIOAcDocDB
        Get
            Return pRunningInstance
        End Get
    End Property

    ''' <summary>
    ''' The previous instance is finalized even when AcadDoc is Nothing, and Nothing is then
    ''' returned; an exception while wiring the document is reported through TORTERIOMessaging.
    ''' </summary>
    Public Shared Function SharedInit(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As TORTERIOAcDocDB
        Dim RetTORTERIOAcDBev As TORTERIOAcDocDB = Nothing
        If Not RunningInstance Is Nothing Then
            RunningInstance.myFinalize()
        End If

        If Not AcadDoc Is Nothing Then
            Try
                RetTORTERIOAcDBev = New TORTERIOAcDocDB
                RetTORTERIOAcDBev.AcadDoc = AcadDoc
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Initialisierung des EventHandlers 'TORTERIOAcDocDB' fehlerhaft", ex, TORTERIOMessaging.MsgTypes.Ende, False, Nothing)
            End Try
        End If
        Return RetTORTERIOAcDBev
    End Function

    ''' <summary>
    ''' Always returns True, whether or not an instance was running.
    ''' </summary>
    Public Shared Function SharedExit() As Boolean
        If Not RunningInstance Is Nothing Then
            RunningInstance.myFinalize()
        End If
        Return True
    End Function

#End Region

End Class
