' Stand-in for the host program's plug-in base library (J2BasePI), which can't be had.
' Only the members that the plug-ins call or implement.
Imports System.ComponentModel

Namespace J2BasePI

    Public Interface iJ2BasePI
        Sub PluginInitialized()
        ReadOnly Property SortOrder As Byte
        ReadOnly Property Enabled As Boolean
        ReadOnly Property AboutAuthor As String
        ReadOnly Property AboutCopyright As String
        ReadOnly Property AboutDescription As String
        ReadOnly Property AboutFullName As String
        ReadOnly Property AboutDate As Date
        ReadOnly Property AboutVersion As Version
        ReadOnly Property DLLFile As String
        ReadOnly Property ContextMenuStrip As ContextMenuStrip
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Image
        ReadOnly Property Name As String
        Event SettingsAction As PluginSettingsEventHandler
        Event PropertyGridSettings(obj As Object, e As CancelEventArgs)
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Sub EditSettings()
        Property GetSuffixName As String
    End Interface

    Public Interface iJ2BaseSettingsPI
        Inherits iJ2BasePI
        Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs)
        Sub GetSettings()
    End Interface

    Public Interface iUserControl
        Inherits iJ2BasePI
        ReadOnly Property ToolTipText As String
        Shadows ReadOnly Property Logo As Image
    End Interface

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    ''' <summary>
    ''' A plug-in raises this to read (GetSettingValue) or write (SaveSettingValue) a named
    ''' setting; the host's handler fills or stores SettingValue.
    ''' </summary>
    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            GetSettingValue
            SaveSettingValue
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

    Namespace App_Library
        Public Enum enumPluginSettingsType
            PIXML
            User
        End Enum
    End Namespace

End Namespace
