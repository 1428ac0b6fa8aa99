Option Strict On
Option Explicit On

Imports Voyage
Namespace Global.App.Settings

    ''' <summary>
    ''' My.Settings にあたる入口。AppSettings の終了時保存 (AutoSaveSettings) が使う。
    ''' </summary>
    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module SettingsHolder

        Friend ReadOnly Property Settings() As AppSettings
            Get
                Return AppSettings.Default
            End Get
        End Property
    End Module
End Namespace
