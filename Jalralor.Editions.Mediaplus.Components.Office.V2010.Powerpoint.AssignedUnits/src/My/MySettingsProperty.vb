Option Strict On
Option Explicit On

Namespace My

    ''' <summary>
    ''' My.Settings: the project's settings class (MySettings.Designer.vb) under its usual name.
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        ''' <summary>
        ''' The help keyword links this property to the "My.Settings" help topic, matching how
        ''' HideModuleName lets callers write My.Settings without the module name.
        ''' </summary>
        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.MySettings
            Get
                ' Each read goes straight to MySettings.Default with no caching here, so
                ' My.Settings and MySettings.Default always give the same object.
                Return Global.Jalralor.Editions.Mediaplus.Components.Office.V2010.Powerpoint.AssignedUnits.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
