' Adds a card payment option to the host as a settings plugin, an about-info plugin, a tender
' button and a user control with a menu. Settings are kept by the host. GetSettings and
' EditSettings raise SettingsAction asking for the value named "General" and read the XML the host
' puts in SettingValue. EditSettings then sends a SaveSettingValue request with the edited XML.
' SortOrder and Enabled load the settings into the shared _Settings cache on first read. The
' tender button builds a new payment control on each call, and that control refers back to this
' plugin.
Imports J2
Imports J2.Base.clsJRISKJ2Base
Imports System.ComponentModel
Imports J2BasePI
Imports J2BasePI.App_Library
Imports System.Xml.Serialization
Imports IBSPI
Imports System.Windows.Forms
Imports J2BasePI.clsIBSPIJ2BasePlugins

Public Class PITRULink
    Implements iJ2BaseSettingsPI, IIBSPI, ITenderedOption, iUserControl, ILogToEventViewer

    ''' <summary>
    ''' Property initializers run when an instance is built, so the event viewer source starts as
    ''' the fixed description text, and the host can reassign it later.
    ''' </summary>
    Public Property EventViewerSource As String = AboutDescription Implements ILogToEventViewer.EventViewerSource
    Public Property LogErrorToEventViewer As Action(Of Exception) Implements ILogToEventViewer.LogErrorToEventViewer
    Public Property LogInfoToEventViewer As Action(Of String) Implements ILogToEventViewer.LogInfoToEventViewer
    Public Property LogWarningToEventViewer As Action(Of String) Implements ILogToEventViewer.LogWarningToEventViewer

    Private Sub PluginInitialized() Implements iJ2BaseSettingsPI.PluginInitialized

    End Sub

    ''' <summary>
    ''' This goes through GetSettings, which loads only once, so later reads return the cached
    ''' value. If the host supplies no settings, the getter throws instead of returning a default.
    ''' </summary>
    Public ReadOnly Property SortOrder As Byte Implements iJ2BasePI.SortOrder
        Get
            GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    Public ReadOnly Property Enabled As Boolean Implements IIBSPI.Enabled
        Get
            ' Same lazy load as SortOrder, so a missing settings value makes this getter throw
            ' too.
            GetSettings()
            Return _Settings.Enabled
        End Get
    End Property

    ReadOnly Property AboutAuthor As String Implements IIBSPI.AboutAuthor
        Get
            Return "Contoso Limited"
        End Get
    End Property

    ReadOnly Property AboutCopyright As String Implements IIBSPI.AboutCopyright
        Get
            Return "© Contoso Limited"
        End Get
    End Property

    ReadOnly Property AboutDescription As String Implements IIBSPI.AboutDescription
        Get
            Return "Card Payments: Trust TRU Link"
        End Get
    End Property

    ReadOnly Property AboutFullName As String Implements IIBSPI.AboutFullName
        Get
            Return "Card Payments: Trust TRU Link"
        End Get
    End Property

    ReadOnly Property AboutDate As Date Implements IIBSPI.AboutDate
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.LastWriteTime
        End Get
    End Property

    ReadOnly Property AboutVersion As Version Implements IIBSPI.AboutVersion
        Get
            Return System.Reflection.Assembly.GetExecutingAssembly.AssemblyVersion
        End Get
    End Property

    ReadOnly Property DLLFile As String Implements IIBSPI.DLLFile
        Get
            Return New IO.FileInfo(System.Reflection.Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Private _ContextMenuStrip As ContextMenuStrip = Nothing

    ReadOnly Property ContextMenuStrip As ContextMenuStrip Implements iUserControl.ContextMenuStrip
        Get
            ' The menu is built on first access and then reused, so its single Settings item,
            ' which opens EditSettings, is wired only once.
            If _ContextMenuStrip Is Nothing Then

                _ContextMenuStrip = New ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, Sub() EditSettings())

            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements iUserControl.ToolTipText
        Get
            Return "Card Payments: Trust TRU Link"
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements iUserControl.UID
        Get
            ' {96B9A4AE-986B-46EC-AFC9-2D7EAA443852}
            Return New Guid("{96B9A4AE-986B-46EC-AFC9-2D7EAA443852}")
        End Get
    End Property

    ReadOnly Property Logo As Image Implements iUserControl.Logo, iJ2BasePI.Logo
        Get
            Return My.Resources.Tendered___Cards___Trust_TRU_Link
        End Get
    End Property

#Region "Settings Stuff"

    Public Event SettingsAction As J2BasePI.PluginSettingsEventHandler Implements iJ2BasePI.SettingsAction

    Public Event PropertyGridSettings(obj As Object, e As CancelEventArgs) Implements iJ2BasePI.PropertyGridSettings

    Public Property enuSettingsType As enumPluginSettingsType = enumPluginSettingsType.User Implements iJ2BasePI.enuSettingsType

    ''' <summary>
    ''' Defaults to the machine name, read when the instance is created.
    ''' </summary>
    Public Property GetSuffixName As String = My.Computer.Name Implements iJ2BasePI.GetSuffixName

    ''' <summary>
    ''' Cache filled by GetSettings. It is Friend so other code in this assembly can read the loaded
    ''' settings.
    ''' </summary>
    Friend _Settings As clsTrustTRULinkPluginSettings = Nothing

    ''' <summary>
    ''' ByRef lets one args object carry the request out and bring the host's SettingValue back.
    ''' EditSettings reuses one instance for both the get and the save.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As J2BasePI.PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.RaiseSettingAction
        RaiseEvent SettingsAction(Me, e)
    End Sub

#End Region

#Region "User Settings Information"

    Public ReadOnly Property Name As String Implements iJ2BasePI.Name
        Get
            Return "Card Payments: Trust TRU Link"
        End Get
    End Property

    ReadOnly Property ButtonImage As Image Implements ITenderedOption.ButtonImage
        Get
            Return My.Resources.Card_Terminal_Trust_100x100
        End Get
    End Property

    ReadOnly Property ButtonText As String Implements ITenderedOption.ButtonText
        Get
            Return "Trust TRU Link"
        End Get
    End Property

    ''' <summary>
    ''' A new control is made on every call and given this plugin as its TenderedOption, so it can
    ''' reach this instance and its settings.
    ''' </summary>
    Public Function NewTenderedUserControl() As ITenderedOptionControl Implements ITenderedOption.NewTenderedUserControl
        Dim oucTrustCardTendered As New ucCardTenderedTRULink
        oucTrustCardTendered.TenderedOption = Me
        Return oucTrustCardTendered
    End Function

    Public ReadOnly Property Order As Short Implements ITenderedOption.Order
        Get
            Return 200
        End Get
    End Property

    Public Sub EditSettings() Implements iJ2BasePI.EditSettings
        Dim oSettings As clsTrustTRULinkPluginSettings = Nothing
        Dim oPSEA As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSettingValue, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(oPSEA)
        ' If the host returns no value, nothing is shown and nothing is saved; unlike GetSettings,
        ' this does not throw.
        If oPSEA.SettingValue IsNot Nothing Then
            ' Edits a freshly deserialized copy, so the cached _Settings read by SortOrder and
            ' Enabled is not replaced here.
            oSettings = clsTrustTRULinkPluginSettings.DeserializeFromXML(oPSEA.SettingValue)
            ' Cancel starts as True, so the edit is saved only when a PropertyGridSettings handler
            ' sets it to False. With no handler attached, nothing is ever saved.
            Dim oCancel As New System.ComponentModel.CancelEventArgs With {.Cancel = True}
            RaiseEvent PropertyGridSettings(oSettings, oCancel)
            If Not oCancel.Cancel Then
                ' The same args object is reused: Plugin and SettingName stay as they were for the
                ' get, and only the value and action change.
                oPSEA.SettingValue = oSettings.SerializeToXML
                oPSEA.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SaveSettingValue
                RaiseSettingAction(oPSEA)
            End If
        End If
    End Sub

    Friend Sub GetSettings() Implements iJ2BaseSettingsPI.GetSettings
        ' Loads once; later calls do nothing even if the host's stored settings change.
        If _Settings Is Nothing Then
            Dim oPSEA As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSettingValue, .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(oPSEA)
            If oPSEA.SettingValue Is Nothing Then
                ' This exception surfaces through the SortOrder and Enabled getters.
                Throw New Exception("Could not get Settigns for this Plugin!")
            Else
                _Settings = clsTrustTRULinkPluginSettings.DeserializeFromXML(oPSEA.SettingValue)
            End If
        End If
    End Sub

#End Region

End Class
