'------------------------------------------------------------------------------
' My.Settings for VELLENO (from Settings.settings).
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
        Private Shared addedHandler As Boolean

        Private Shared addedHandlerLockObject As New Object

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
        Private Shared Sub AutoSaveSettings(sender As Global.System.Object, e As Global.System.EventArgs)
            If My.Application.SaveMySettingsOnExit Then
                My.Settings.Save()
            End If
        End Sub
#End If
#End Region

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
#If _MyType = "WindowsForms" Then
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

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property SelectedColumns() As Global.System.Data.DataTable
            Get
                Return CType(Me("SelectedColumns"), Global.System.Data.DataTable)
            End Get
            Set(value As Global.System.Data.DataTable)
                Me("SelectedColumns") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property LoadRecentFile() As Boolean
            Get
                Return CType(Me("LoadRecentFile"), Boolean)
            End Get
            Set(value As Boolean)
                Me("LoadRecentFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property CalTempDegC() As Boolean
            Get
                Return CType(Me("CalTempDegC"), Boolean)
            End Get
            Set(value As Boolean)
                Me("CalTempDegC") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property comUSB() As Boolean
            Get
                Return CType(Me("comUSB"), Boolean)
            End Get
            Set(value As Boolean)
                Me("comUSB") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastOpenedFile() As String
            Get
                Return CType(Me("lastOpenedFile"), String)
            End Get
            Set(value As String)
                Me("lastOpenedFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastImageFile() As String
            Get
                Return CType(Me("lastImageFile"), String)
            End Get
            Set(value As String)
                Me("lastImageFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ipAddress() As String
            Get
                Return CType(Me("ipAddress"), String)
            End Get
            Set(value As String)
                Me("ipAddress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property CalSetPassword() As String
            Get
                Return CType(Me("CalSetPassword"), String)
            End Get
            Set(value As String)
                Me("CalSetPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property TemperatureUnits() As Integer
            Get
                Return CType(Me("TemperatureUnits"), Integer)
            End Get
            Set(value As Integer)
                Me("TemperatureUnits") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute()>
        Public Property RTChartSetup() As Global.ClassLibrary.ChartSetup
            Get
                Return CType(Me("RTChartSetup"), Global.ClassLibrary.ChartSetup)
            End Get
            Set(value As Global.ClassLibrary.ChartSetup)
                Me("RTChartSetup") = value
            End Set
        End Property

        ''' <summary>
        ''' Host of the remote diagnostics server (RemoteCommon). It points at this machine unless
        ''' set otherwise. Mono saves a setting left at its default as empty, so empty reads as
        ''' this machine too.
        ''' </summary>
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property RemoteServerName() As String
            Get
                Dim name As String = CType(Me("RemoteServerName"), String)
                Return If(name = "", "127.0.0.1", name)
            End Get
            Set(value As String)
                Me("RemoteServerName") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.VELLENO.My.MySettings
            Get
                Return Global.VELLENO.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
