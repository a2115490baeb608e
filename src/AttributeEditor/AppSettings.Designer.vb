Option Strict On
Option Explicit On


Namespace AttributeEditor
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.12.0.0")>  _
    Friend NotInheritable Class AppSettings
        Inherits Global.System.Configuration.ApplicationSettingsBase
        
        Private Shared defaultInstance As AppSettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New AppSettings()),AppSettings)
        
        Public Shared ReadOnly Property [Default]() As AppSettings
            Get
                Return defaultInstance
            End Get
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("0.000")>  _
        Public Property NumberFormat() As String
            Get
                Return CType(Me(ResourceStrings.Bv()),String)
            End Get
            Set
                Me(ResourceStrings.Bv()) = value
            End Set
        End Property
        
        <Global.System.Configuration.UserScopedSettingAttribute(),  _
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.Configuration.DefaultSettingValueAttribute("False")>  _
        Public Property RememberChoice() As Boolean
            Get
                Return CType(Me(ResourceStrings.BW()),Boolean)
            End Get
            Set
                Me(ResourceStrings.BW()) = value
            End Set
        End Property
    End Class
End Namespace
