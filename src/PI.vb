' Card-payment plugin class that hooks into a host through several interfaces. It describes itself
' (names, logo, version, a fixed UID), hands out tendered-option user controls and manages its own
' settings. Settings are never read from storage here: the class raises SettingsAction with a
' GetSettingValue request, expects a handler to fill SettingValue with XML, then deserializes that
' into clsTrustXPayPluginSettings. GetSettings caches the result in _Settings for SortOrder and
' Enabled, while EditSettings fetches its own copy, shows it through PropertyGridSettings and
' raises SettingsAction again to save it.
Imports System.Net.Http
Imports System.Reflection
Imports J2
Imports J2.StringExtensions
Imports J2BasePI

Public Class PI
    Implements IBSPI.IIBSPI
    Implements IBSPI.ILogToEventViewer
    Implements IBSPI.ITenderedOption
    Implements J2BasePI.iUserControl
    Implements J2BasePI.iJ2BaseSettingsPI

    ''' <summary>
    ''' The initializer reads AboutDescription while the instance is being built, so the source name
    ''' starts as the same text the plugin uses to describe itself.
    ''' </summary>
    Public Property EventViewerSource As String = AboutDescription Implements IBSPI.ILogToEventViewer.EventViewerSource
    ''' <summary>
    ''' These delegates stay Nothing until something assigns them, so any caller must check before
    ''' invoking.
    ''' </summary>
    Public Property LogErrorToEventViewer As Action(Of Exception) Implements IBSPI.ILogToEventViewer.LogErrorToEventViewer
    Public Property LogInfoToEventViewer As Action(Of String) Implements IBSPI.ILogToEventViewer.LogInfoToEventViewer
    Public Property LogWarningToEventViewer As Action(Of String) Implements IBSPI.ILogToEventViewer.LogWarningToEventViewer

    Sub PluginInitialized() Implements iJ2BasePI.PluginInitialized

    End Sub


    ''' <summary>
    ''' Reading this, or Enabled, calls GetSettings first, so the first read can raise
    ''' SettingsAction or throw if no settings XML comes back.
    ''' </summary>
    Public ReadOnly Property SortOrder As Byte Implements J2BasePI.iJ2BaseSettingsPI.SortOrder
        Get
            Call GetSettings()
            Return _Settings.SortOrder
        End Get
    End Property

    ReadOnly Property Enabled As Boolean Implements J2BasePI.iJ2BaseSettingsPI.Enabled
        Get
            Call GetSettings()
            Return _Settings.Enabled
        End Get
    End Property


    Public ReadOnly Property AboutAuthor As String Implements J2BasePI.iJ2BasePI.AboutAuthor
        Get
            Return "Example Software Ltd"
        End Get
    End Property
    Public ReadOnly Property AboutCopyright As String Implements J2BasePI.iJ2BasePI.AboutCopyright
        Get
            Return "© Example Software Ltd"
        End Get
    End Property

    Public ReadOnly Property AboutDescription As String Implements J2BasePI.iJ2BasePI.AboutDescription
        Get
            Return "Card Payments: Trust"
        End Get
    End Property

    Public ReadOnly Property AboutFullName As String Implements J2BasePI.iJ2BasePI.AboutFullName
        Get
            Return "Card Payments: Trust"
        End Get
    End Property

    Public ReadOnly Property AboutDate As Date Implements J2BasePI.iJ2BasePI.AboutDate
        Get
            Return Assembly.GetExecutingAssembly.LastWriteTime()
        End Get
    End Property

    Public ReadOnly Property AboutVersion As Version Implements J2BasePI.iJ2BasePI.AboutVersion
        Get
            Return Assembly.GetExecutingAssembly.AssemblyVersion()
        End Get
    End Property

    Public ReadOnly Property DLLFile As String Implements J2BasePI.iJ2BasePI.DLLFile
        Get
            Return New IO.FileInfo(Assembly.GetExecutingAssembly.Location).FullName
        End Get
    End Property

    Dim _ContextMenuStrip As System.Windows.Forms.ContextMenuStrip = Nothing

    Public ReadOnly Property ContextMenuStrip As System.Windows.Forms.ContextMenuStrip Implements J2BasePI.iJ2BasePI.ContextMenuStrip
        Get
            ' The menu is built once and then reused, so its single "Settings" item, wired to
            ' EditSettings, is never added twice.
            If _ContextMenuStrip Is Nothing Then
                _ContextMenuStrip = New System.Windows.Forms.ContextMenuStrip
                _ContextMenuStrip.Items.Add("Settings", Nothing, AddressOf EditSettings)
            End If
            Return _ContextMenuStrip
        End Get
    End Property

    Public ReadOnly Property ToolTipText As String Implements IBSPI.IIBSPI.ToolTipText
        Get
            Return "Card Payments: Trust"
        End Get
    End Property

    Public ReadOnly Property UID As Guid Implements J2BasePI.iJ2BasePI.UID
        Get
            ' The GUID text is constant, so every call parses to the same identifier.
            Return Guid.Parse("fac51080-1afb-4180-9ff1-0ea3e02e6e7a")
        End Get
    End Property


    Public ReadOnly Property Logo As System.Drawing.Image Implements J2BasePI.iJ2BasePI.Logo, J2BasePI.iUserControl.Logo
        Get
            Return My.Resources.Resources.Tendered___Cards___Trust
        End Get
    End Property

    ''' <summary>
    ''' Rasied when a base plugin Setting Action occurs.
    ''' </summary>
    ''' <remarks></remarks>
    Public Event SettingsAction As J2BasePI.PluginSettingsEventHandler Implements J2BasePI.iJ2BaseSettingsPI.SettingsAction
    ''' <summary>
    ''' Handlers report back by setting fields on e, such as SettingValue, which the callers then
    ''' read after the event returns.
    ''' </summary>
    Friend Sub RaiseSettingAction(ByRef e As PluginSettingsEventArgs) Implements iJ2BaseSettingsPI.RaiseSettingAction
        RaiseEvent SettingsAction(Me, e)
    End Sub
    Public Event PropertyGridSettings(obj As Object, e As System.ComponentModel.CancelEventArgs) Implements J2BasePI.iJ2BaseSettingsPI.PropertyGridSettings
    ''' <summary>
    ''' Defaults to PIXML, which matches the XML round trip done in GetSettings and EditSettings.
    ''' </summary>
    Property enuSettingsType As J2BasePI.App_Library.enumPluginSettingsType = App_Library.enumPluginSettingsType.PIXML Implements J2BasePI.iJ2BaseSettingsPI.enuSettingsType

    ''' <summary>
    ''' This goes through the host event instead of _Settings, so it always edits the currently
    ''' stored settings. If no value comes back, it does nothing and does not throw.
    ''' </summary>
    Public Sub EditSettings() Implements J2BasePI.iJ2BaseSettingsPI.EditSettings
        Dim objSettings As clsTrustXPayPluginSettings = Nothing
        Dim eSettings As New PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSettingValue, .Plugin = Me, .SettingName = "General"}
        RaiseSettingAction(eSettings)

        If eSettings.SettingValue IsNot Nothing Then

            objSettings = clsTrustXPayPluginSettings.DeserializeFromXML(eSettings.SettingValue)

            ' Cancel starts as True, so nothing is saved unless a PropertyGridSettings handler
            ' sets it to False. This also covers the case where no handler is attached.
            Dim eCancel As New System.ComponentModel.CancelEventArgs With {.Cancel = True} 'Assume True to start with
            RaiseEvent PropertyGridSettings(objSettings, eCancel)

            If eCancel.Cancel = False Then

                ' The same args object is reused, keeping Plugin and SettingName "General", and
                ' only the value and the action change before the save request.
                eSettings.SettingValue = objSettings.SerializeToXML
                eSettings.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.SaveSettingValue
                RaiseSettingAction(eSettings)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Holds the cached settings. Nothing means they have not been loaded yet.
    ''' </summary>
    Friend _Settings As clsTrustXPayPluginSettings = Nothing
    Friend Sub GetSettings() Implements iJ2BaseSettingsPI.GetSettings
        ' The load happens only once. Later calls return at once and keep whatever was first
        ' loaded.
        If _Settings Is Nothing Then
            Dim e As New J2BasePI.PluginSettingsEventArgs With {.SettingAction = J2BasePI.PluginSettingsEventArgs.enumSettingAction.GetSettingValue, .Plugin = Me, .SettingName = "General"}
            RaiseSettingAction(e)
            If e.SettingValue IsNot Nothing Then
                _Settings = clsTrustXPayPluginSettings.DeserializeFromXML(e.SettingValue)
            Else
                ' A Nothing value means no handler supplied settings, so the exception stops
                ' SortOrder and Enabled from reading a Nothing _Settings.
                Throw New Exception("Could not get Settigns for this Plugin!") 'DB has potentially not got a settings row = They may have not ran the overall Settigns beore first use.
            End If
        End If
    End Sub
    ''' <summary>
    ''' Set to the machine name when the instance is created, and it can be reassigned afterwards.
    ''' </summary>
    Property GetSuffixName As String = My.Computer.Name Implements J2BasePI.iJ2BaseSettingsPI.GetSuffixName





    Public ReadOnly Property Name As String Implements IBSPI.IIBSPI.Name
        Get
            Return "Card Payments: Trust"
        End Get
    End Property
    Public ReadOnly Property ButtonImage As System.Drawing.Image Implements IBSPI.IIBSPI.ButtonImage
        Get
            Return My.Resources.Resources.Card_Terminal_Trust_100x100
        End Get
    End Property
    Public ReadOnly Property ButtonText As String Implements IBSPI.IIBSPI.ButtonText
        Get
            Return "Trust"
        End Get
    End Property

    ''' <summary>
    ''' Each call returns a new control that holds a reference back to this plugin through
    ''' TenderedOption.
    ''' </summary>
    Public Function NewTenderedUserControl() As IBSPI.ITenderedOptionControl Implements IBSPI.ITenderedOption.NewTenderedUserControl
        Dim uc As New ucCardTendered
        uc.TenderedOption = Me
        Return uc
    End Function


    ''' <summary>
    ''' Fixed value that does not depend on settings, unlike SortOrder.
    ''' </summary>
    Public ReadOnly Property Order As Short Implements IBSPI.ITenderedOption.Order
        Get
            Return 200
        End Get
    End Property

End Class
