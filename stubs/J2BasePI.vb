' Stand-in for the host program's J2BasePI assembly: the contracts of a plug-in and of its settings,
' which the host keeps for it through the SettingsAction event.
Namespace J2BasePI

    Namespace App_Library
        Public Enum enumPluginSettingsType
            None
        End Enum
    End Namespace

    Public Class PluginSettingsEventArgs
        Inherits EventArgs

        Public Enum enumSettingAction
            Read
            Update
        End Enum

        Public Property SettingAction As enumSettingAction
        Public Property Plugin As iJ2BasePI
        Public Property SettingName As String
        Public Property SettingValue As String
    End Class

    Public Delegate Sub PluginSettingsEventHandler(sender As Object, e As PluginSettingsEventArgs)

    Public Interface iJ2BasePI
        Event PropertyGridSettings As ComponentModel.CancelEventHandler
        Event SettingsAction As PluginSettingsEventHandler
        Sub PluginInitialized()
        ReadOnly Property Name As String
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
        ReadOnly Property ToolTipText As String
        ReadOnly Property UID As Guid
        ReadOnly Property Logo As Drawing.Image
        Property enuSettingsType As App_Library.enumPluginSettingsType
        Property GetSuffixName As String
    End Interface

    Public Interface iJ2BaseSettingsPI
    End Interface

End Namespace
