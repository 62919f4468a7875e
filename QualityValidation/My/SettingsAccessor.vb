' Exposes one process-wide settings object, built on ApplicationSettingsBase, whose typed
' properties read and write user-scoped values by string key. Callers reach it through
' My.Settings, which returns MySettings.Default. In a WindowsForms build, the first read of
' Default subscribes a handler to application Shutdown, so changed values are saved on exit when
' SaveMySettingsOnExit is set. Each property casts the stored object to its declared type, and an
' attribute supplies the default when no user value is stored.
Option Strict On
Option Explicit On

Namespace My
    
    <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")>  _
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        ''' <summary>
        ''' Synchronized wraps the instance so that reads and writes through the indexer take a
        ''' lock, letting threads share this one object; it is created once, during type
        ''' initialization.
        ''' </summary>
        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()),MySettings)
        
#Region "My.Settings Auto-Save Functionality"
#If _MyType = "WindowsForms" Then
    ''' <summary>
    ''' Records that the shutdown handler is attached, so later reads of Default do not subscribe it
    ''' again.
    ''' </summary>
    Private Shared addedHandler As Boolean

    Private Shared addedHandlerLockObject As New Object

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
    Private Shared Sub AutoSaveSettings(ByVal sender As Global.System.Object, ByVal e As Global.System.EventArgs)
        ' Save runs only when the application has SaveMySettingsOnExit turned on, so an
        ' application can switch off saving on exit.
        If My.Application.SaveMySettingsOnExit Then
            Global.My.MySettingsProperty.Settings.Save()
        End If
    End Sub
#End If
#End Region
        
        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                
#If _MyType = "WindowsForms" Then
               ' Double-checked locking: the outer check skips the lock on every read after the
               ' first, and the inner check stops two threads that both saw False from each adding
               ' the handler, which would run Save twice at shutdown.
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
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property SettingsUpgraded() As Boolean
            Get
                ' The string key must match the name of the property that carries the settings
                ' attributes; renaming one without the other breaks the lookup.
                Return CType(Me("SettingsUpgraded"),Boolean)
            End Get
            Set
                ' Setting a value changes only the in-memory copy; it persists only after Save,
                ' for example through the shutdown handler.
                Me("SettingsUpgraded") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("VszE3PyWU0sG/AwIowG+JPE7SRSE1dmElTzA26m7uJo=")>  _
        Public Property InstalledResourceCode() As String
            Get
                Return CType(Me("InstalledResourceCode"),String)
            End Get
            Set
                Me("InstalledResourceCode") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("RG900-0444")>  _
        Public Property RG900_SerialNumber() As String
            Get
                Return CType(Me("RG900_SerialNumber"),String)
            End Get
            Set
                Me("RG900_SerialNumber") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("12")>  _
        Public Property RG900_TxPower_dBm() As Double
            Get
                ' When no user value is stored, the attribute text "12" is converted to the Double
                ' 12.0 before this cast.
                Return CType(Me("RG900_TxPower_dBm"),Double)
            End Get
            Set
                Me("RG900_TxPower_dBm") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property VerboseLoggingEnabled() As Boolean
            Get
                Return CType(Me("VerboseLoggingEnabled"),Boolean)
            End Get
            Set
                Me("VerboseLoggingEnabled") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0, 0")>  _
        Public Property Location() As Drawing.Point
            Get
                ' With no stored value, the default text "0, 0" becomes Point(0, 0), so the window
                ' position starts at the origin.
                Return CType(Me("Location"),Drawing.Point)
            End Get
            Set
                Me("Location") = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("Normal")>  _
        Public Property WindowState() As Windows.Forms.FormWindowState
            Get
                ' The default text "Normal" is converted to FormWindowState.Normal, so the cast to
                ' the enum succeeds on first run.
                Return CType(Me("WindowState"),Windows.Forms.FormWindowState)
            End Get
            Set
                Me("WindowState") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My
    
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Module MySettingsProperty
        
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>  _
        Friend ReadOnly Property Settings() As Global.My.MySettings
            Get
                ' Going through Default rather than the shared field means the first use of
                ' My.Settings also attaches the save-on-shutdown handler.
                Return Global.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
