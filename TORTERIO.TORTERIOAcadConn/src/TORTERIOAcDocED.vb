' Notifies subscribers, once the editor is idle, that the selection of one document's editor grew.
' SharedInit finalizes the instance held in the shared field and wires a new one to the document's
' editor. SelectionAdded arms the state field, and EnteringQuiescentState disarms it and raises
' SelectionChanged. Removals are received but raise nothing.
Option Strict On
Option Explicit On
Imports System.Runtime.InteropServices.Marshal
Imports TORTERIO.TORTERIOTools
''' <summary>
''' Raises SelectionChanged once per selection change, when the editor becomes idle.
''' pAcadDocED_SelSet stays hooked until myFinalize; pAcadDocED_State is hooked only while a notification is pending.
''' </summary>
Public Class TORTERIOAcDocED

    Private WithEvents pAcadDocED_SelSet As Bricscad.EditorInput.Editor
    Private WithEvents pAcadDocED_State As Bricscad.EditorInput.Editor

    Private pEnableEvents As Boolean = True
    Private pIsFinalized As Boolean = False

    ''' <summary>
    ''' Set by every constructor and cleared by myFinalize; SharedInit and SharedExit finalize
    ''' whatever instance it holds.
    ''' </summary>
    Private Shared pRunningInstance As TORTERIOAcDocED = Nothing

    Public Sub New()
        pRunningInstance = Me
    End Sub

    ''' <summary>
    ''' Detaches both editor fields, so the editor keeps no handler of this instance, and
    ''' pIsFinalized stops it from raising anything.
    ''' </summary>
    Public Sub myFinalize()
        AcadDocED = Nothing
        pRunningInstance = Nothing
        pIsFinalized = True
    End Sub

#Region "Events"


    Public Event SelectionChanged()


#End Region

    Public Property AcadDocED() As Bricscad.EditorInput.Editor
        Get
            AcadDocED = pAcadDocED_SelSet
        End Get
        Set(ByVal Value As Bricscad.EditorInput.Editor)
            ' Clearing pAcadDocED_State drops any pending notification, and assigning
            ' pAcadDocED_SelSet moves the selection handlers to the new editor.
            If Not pAcadDocED_State Is Nothing Then
                pAcadDocED_State = Nothing
            End If
            If Not pAcadDocED_SelSet Is Nothing Then
                pAcadDocED_SelSet = Nothing
            End If
            pAcadDocED_SelSet = Value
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

    Private Sub pAcadDocED_SelSet_SelectionAdded(ByVal sender As Object, ByVal e As Bricscad.EditorInput.SelectionAddedEventArgs) Handles pAcadDocED_SelSet.SelectionAdded
        If pEnableEvents AndAlso Not pIsFinalized Then
            ' The state field is re-armed only when it is unset or points at another document's
            ' editor, compared by document name. Further additions while the editor is busy leave
            ' it unchanged, so three additions in one command yield one SelectionChanged.
            If (pAcadDocED_State Is Nothing) OrElse (pAcadDocED_SelSet Is Nothing) OrElse (Not pAcadDocED_State.Document.Name = pAcadDocED_SelSet.Document.Name) Then
                pAcadDocED_State = pAcadDocED_SelSet
            End If
            ' When the editor is already idle, the handler is called directly, so the notification
            ' goes out at once instead of waiting for a state change.
            If pAcadDocED_State.IsQuiescent Then
                Call pAcadDocED_State_EnteringQuiescentState(Nothing, Nothing)
            End If
        End If
    End Sub
    Private Sub pAcadDocED_SelSet_SelectionRemoved(ByVal sender As Object, ByVal e As Bricscad.EditorInput.SelectionRemovedEventArgs) Handles pAcadDocED_SelSet.SelectionRemoved
        ' Das Ereignis 'pAcadDocED_SelSet_SelectionRemoved' wird ausgelöst, wenn Objekte aus der Auswahl entfernt werden
    End Sub

    Private Sub pAcadDocED_State_EnteringQuiescentState(ByVal sender As Object, ByVal e As System.EventArgs) Handles pAcadDocED_State.EnteringQuiescentState
        ' Disarming comes first and happens even with events disabled, so a change pending while
        ' disabled is dropped rather than delayed.
        pAcadDocED_State = Nothing
        If pEnableEvents AndAlso Not pIsFinalized Then
            RaiseEvent SelectionChanged()
        End If
    End Sub

#End Region

#Region "Programmability"

    Public Shared ReadOnly Property RunningInstance() As TORTERIOAcDocED
        Get
            Return pRunningInstance
        End Get
    End Property

    ''' <summary>
    ''' The previous instance is finalized even when AcadDoc is Nothing, which then returns Nothing;
    ''' errors while wiring the editor are reported through TORTERIOMessaging.
    ''' </summary>
    Public Shared Function SharedInit(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As TORTERIOAcDocED
        Dim RetTORTERIOAcDocED As TORTERIOAcDocED = Nothing
        If Not RunningInstance Is Nothing Then
            RunningInstance.myFinalize()
        End If

        If Not AcadDoc Is Nothing Then
            Try
                RetTORTERIOAcDocED = New TORTERIOAcDocED
                RetTORTERIOAcDocED.AcadDocED = AcadDoc.Editor
            Catch ex As Exception
                TORTERIOMessaging.MessageAdd2("Initialisierung des EventHandlers 'TORTERIOAcDocED' fehlerhaft", ex, TORTERIOMessaging.MsgTypes.Ende, False, Nothing)
            End Try
        End If
        Return RetTORTERIOAcDocED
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
