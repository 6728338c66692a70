' Holds user-scoped settings for a DWG query form: where a layer-name list and a directory name
' are kept, and switches for excluding xrefs, excluding objects at elevation 0 and scaling by
' units. Each property reads and writes its value by string key in the ApplicationSettingsBase
' store, and the attribute default is used when nothing has been saved. One synchronized instance
' is created when the type initializes and is exposed through Default. In a WindowsForms build,
' the first read of Default also hooks application shutdown so that settings can be saved on exit.
Imports TORTERIO.TORTERIOAcadConn
Imports System.Configuration

Namespace Global.TORTERIO
<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "12.0.0.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    ''' <summary>
    ''' Synchronized wraps the instance so that reads and writes from several threads are
    ''' serialized; every caller of Default shares this one object.
    ''' </summary>
    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Becomes True once the Shutdown handler is attached, so the handler is attached only once.
    ''' </summary>
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        ' Saves only when the application's save-on-exit option is on; otherwise changes since the
        ' last Save are not written.
        If My.Application.SaveMySettingsOnExit Then
            My.Settings.Save()
        End If
    End Sub
#End If
#End Region

    Public Shared ReadOnly Property [Default]() As MySettings
        Get

#If _MyType = "WindowsForms" Then
                   ' Double-checked locking: the outer test skips the lock on later calls, and the
                   ' inner test stops two threads that both passed the outer test from attaching
                   ' the handler twice.
                   If Not addedHandler Then
                        SyncLock addedHandlerLockObject
                            If Not addedHandler Then
                                AddHandler My.Application.Shutdown, AddressOf AutoSaveSettings
                                addedHandler = True
                            End If
                        End SyncLock
                    End If
#End If
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property AppForm_DwgQuery_DirName() As String
        Get
            ' The key must match a defined setting name, because the base indexer looks the
            ' setting up by that name; the stored object is cast to the property's type.
            Return CType(Me("AppForm_DwgQuery_DirName"), String)
        End Get
        Set(ByVal value As String)
            ' Assignment changes only the in-memory value, which is persisted when Save runs.
            Me("AppForm_DwgQuery_DirName") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property AppForm_DwgQuery_excludeDxfNames() As String
        Get
            Return CType(Me("AppForm_DwgQuery_excludeDxfNames"), String)
        End Get
        Set(ByVal value As String)
            Me("AppForm_DwgQuery_excludeDxfNames") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
        Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
        Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property AppForm_DwgQuery_excludeXRefs() As Boolean
        Get
            ' The default text "False" is converted to Boolean when no saved value exists, so this
            ' starts as False.
            Return CType(Me("AppForm_DwgQuery_excludeXRefs"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AppForm_DwgQuery_excludeXRefs") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
       Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
       Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property AppForm_DwgQuery_scaleByUnits() As Boolean
        Get
            ' Unlike the other switches, this one starts as True through its "True" default.
            Return CType(Me("AppForm_DwgQuery_scaleByUnits"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AppForm_DwgQuery_scaleByUnits") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
        Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
        Global.System.Configuration.DefaultSettingValueAttribute("")> _
    Public Property AppForm_DwgQuery_LayerNames() As String
        Get
            ' The empty default means a fresh profile returns "" here rather than Nothing.
            Return CType(Me("AppForm_DwgQuery_LayerNames"), String)
        End Get
        Set(ByVal value As String)
            Me("AppForm_DwgQuery_LayerNames") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
      Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
      Global.System.Configuration.DefaultSettingValueAttribute("False")> _
    Public Property AppForm_DwgQuery_exludeObjElev0() As Boolean
        Get
            ' The key string is spelled exactly like the property name; changing only one of them
            ' breaks the lookup.
            Return CType(Me("AppForm_DwgQuery_exludeObjElev0"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("AppForm_DwgQuery_exludeObjElev0") = value
        End Set
    End Property
End Class
End Namespace
