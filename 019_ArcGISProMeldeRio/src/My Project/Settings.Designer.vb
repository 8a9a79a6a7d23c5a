' Settings of the add-in (My Project/Settings.settings): field names and sizes, temp folder, portal
' account and the last paths and choices of the windows.
Option Strict On
Option Explicit On

Namespace My

    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Public NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("SUPERFICIE")>
        Public Property FieldArea() As String
            Get
                Return CType(Me("FieldArea"), String)
            End Get
            Set(ByVal value As String)
                Me("FieldArea") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("12")>
        Public Property FieldAreaLen() As Integer
            Get
                Return CType(Me("FieldAreaLen"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldAreaLen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("3")>
        Public Property FieldAreaPreci() As Integer
            Get
                Return CType(Me("FieldAreaPreci"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldAreaPreci") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("LONGUEUR")>
        Public Property FieldLength() As String
            Get
                Return CType(Me("FieldLength"), String)
            End Get
            Set(ByVal value As String)
                Me("FieldLength") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("12")>
        Public Property FieldLengthLen() As Integer
            Get
                Return CType(Me("FieldLengthLen"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldLengthLen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("3")>
        Public Property FieldLengthPreci() As Integer
            Get
                Return CType(Me("FieldLengthPreci"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldLengthPreci") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("PERIMETRE")>
        Public Property FieldPerimeter() As String
            Get
                Return CType(Me("FieldPerimeter"), String)
            End Get
            Set(ByVal value As String)
                Me("FieldPerimeter") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("12")>
        Public Property FieldPerimeterLen() As Integer
            Get
                Return CType(Me("FieldPerimeterLen"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldPerimeterLen") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("3")>
        Public Property FieldPerimeterPreci() As Integer
            Get
                Return CType(Me("FieldPerimeterPreci"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FieldPerimeterPreci") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property LastSymOutputPath() As String
            Get
                Return CType(Me("LastSymOutputPath"), String)
            End Get
            Set(ByVal value As String)
                Me("LastSymOutputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property isCustomTemp() As Boolean
            Get
                Return CType(Me("isCustomTemp"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("isCustomTemp") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property isPortailDev() As Boolean
            Get
                Return CType(Me("isPortailDev"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("isPortailDev") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastExportAndroidOutputPath() As String
            Get
                Return CType(Me("lastExportAndroidOutputPath"), String)
            End Get
            Set(ByVal value As String)
                Me("lastExportAndroidOutputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastImportAndOutputPath() As String
            Get
                Return CType(Me("lastImportAndOutputPath"), String)
            End Get
            Set(ByVal value As String)
                Me("lastImportAndOutputPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastImportVALVOBEXMobile() As String
            Get
                Return CType(Me("lastImportVALVOBEXMobile"), String)
            End Get
            Set(ByVal value As String)
                Me("lastImportVALVOBEXMobile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastImportWaypointPath() As String
            Get
                Return CType(Me("lastImportWaypointPath"), String)
            End Get
            Set(ByVal value As String)
                Me("lastImportWaypointPath") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property lastTuilesAndroid() As String
            Get
                Return CType(Me("lastTuilesAndroid"), String)
            End Get
            Set(ByVal value As String)
                Me("lastTuilesAndroid") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property lastTypeGPSImport() As Integer
            Get
                Return CType(Me("lastTypeGPSImport"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("lastTypeGPSImport") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property lastVALVOBEXMobileImportType() As Integer
            Get
                Return CType(Me("lastVALVOBEXMobileImportType"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("lastVALVOBEXMobileImportType") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property portailVALVOBEXPassword() As String
            Get
                Return CType(Me("portailVALVOBEXPassword"), String)
            End Get
            Set(ByVal value As String)
                Me("portailVALVOBEXPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property portailVALVOBEXUsername() As String
            Get
                Return CType(Me("portailVALVOBEXUsername"), String)
            End Get
            Set(ByVal value As String)
                Me("portailVALVOBEXUsername") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property tempFolder() As String
            Get
                Return CType(Me("tempFolder"), String)
            End Get
            Set(ByVal value As String)
                Me("tempFolder") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("False")>
        Public Property useDefQueryForFeatureCount() As Boolean
            Get
                Return CType(Me("useDefQueryForFeatureCount"), Boolean)
            End Get
            Set(ByVal value As Boolean)
                Me("useDefQueryForFeatureCount") = value
            End Set
        End Property
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8645")>
        Public Property portailVALVOBEXAddress() As String
            Get
                Return CType(Me("portailVALVOBEXAddress"), String)
            End Get
            Set(ByVal value As String)
                Me("portailVALVOBEXAddress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8645")>
        Public Property portailVALVOBEXDevAddress() As String
            Get
                Return CType(Me("portailVALVOBEXDevAddress"), String)
            End Get
            Set(ByVal value As String)
                Me("portailVALVOBEXDevAddress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("localhost")>
        Public Property FTPHost() As String
            Get
                Return CType(Me("FTPHost"), String)
            End Get
            Set(ByVal value As String)
                Me("FTPHost") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("8646")>
        Public Property FTPPort() As Integer
            Get
                Return CType(Me("FTPPort"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("FTPPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property FTPUser() As String
            Get
                Return CType(Me("FTPUser"), String)
            End Get
            Set(ByVal value As String)
                Me("FTPUser") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property FTPKeyFile() As String
            Get
                Return CType(Me("FTPKeyFile"), String)
            End Get
            Set(ByVal value As String)
                Me("FTPKeyFile") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8647/wms")>
        Public Property WMSAddress() As String
            Get
                Return CType(Me("WMSAddress"), String)
            End Get
            Set(ByVal value As String)
                Me("WMSAddress") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property portailCategoryID() As Integer
            Get
                Return CType(Me("portailCategoryID"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("portailCategoryID") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public Property portailSectorID() As Integer
            Get
                Return CType(Me("portailSectorID"), Integer)
            End Get
            Set(ByVal value As Integer)
                Me("portailSectorID") = value
            End Set
        End Property

    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.ArcGISPro_MeldeRio.My.MySettings
            Get
                Return Global.ArcGISPro_MeldeRio.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
