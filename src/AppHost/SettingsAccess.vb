' Exposes the project's settings object as a Settings property, always returning the shared
' My.MySettings.Default instance.
Imports System.ComponentModel.Design

Namespace AppHost
    <HideModuleName()>
    <DebuggerNonUserCode()>
    Friend Module SettingsAccess
        <HelpKeyword("My.Settings")>
        Friend ReadOnly Property Settings() As My.MySettings
            Get
                Return My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
