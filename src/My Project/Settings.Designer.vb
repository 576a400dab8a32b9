'------------------------------------------------------------------------------
' Settings of My.Settings, as the settings designer writes them from Settings.settings.
'------------------------------------------------------------------------------
Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ErrDat() As String
            Get
                Return CType(Me("ErrDat"), String)
            End Get
            Set(value As String)
                Me("ErrDat") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property ErrCanSubmit() As Boolean
            Get
                Return CType(Me("ErrCanSubmit"), Boolean)
            End Get
            Set(value As Boolean)
                Me("ErrCanSubmit") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property onshape_upload_as_zip() As Boolean
            Get
                Return CType(Me("onshape_upload_as_zip"), Boolean)
            End Get
            Set(value As Boolean)
                Me("onshape_upload_as_zip") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property Export_OBJ_IncludeColor() As Boolean
            Get
                Return CType(Me("Export_OBJ_IncludeColor"), Boolean)
            End Get
            Set(value As Boolean)
                Me("Export_OBJ_IncludeColor") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ErrFtpUser() As String
            Get
                Return CType(Me("ErrFtpUser"), String)
            End Get
            Set(value As String)
                Me("ErrFtpUser") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property ErrFtpPassword() As String
            Get
                Return CType(Me("ErrFtpPassword"), String)
            End Get
            Set(value As String)
                Me("ErrFtpPassword") = value
            End Set
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.InStep.My.MySettings
            Get
                Return Global.InStep.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
