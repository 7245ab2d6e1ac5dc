' The host's part, as a point-of-sale program plays it: it loads both card plug-ins, answers their
' settings from one XML file each, writes their log to the console and shows a tender button for
' each enabled plug-in. Run it beside the stand-ins in stubs/ (see the README).
Imports System.ComponentModel
Imports System.IO
Imports Card_Payment_Acquiring_PI
Imports IBSPI
Imports J2BasePI

''' <summary>Joins a plug-in to the host: its settings file, its log and its start.</summary>
Public Class PluginHost
    ''' <summary>
    ''' OnSettingsAction joins this folder with each plug-in's class name to find its settings file.
    ''' Nothing here creates the folder, so a save into a folder that does not exist throws from
    ''' File.WriteAllText.
    ''' </summary>
    Public ReadOnly Property SettingsFolder As String
    Public Event Logged(strLine As String)

    Public Sub New(strSettingsFolder As String)
        SettingsFolder = strSettingsFolder
    End Sub

    ''' <summary>
    ''' The settings handler and the three log delegates are attached before PluginInitialized, so a
    ''' plug-in that reads settings or logs while starting already reaches the host. The cast throws
    ''' InvalidCastException for a plug-in without ILogToEventViewer. The same plug-in is returned
    ''' so that calls can be chained.
    ''' </summary>
    Public Function Join(oPlugin As ITenderedOption) As ITenderedOption
        AddHandler oPlugin.SettingsAction, AddressOf OnSettingsAction
        With CType(oPlugin, ILogToEventViewer)
            ' The source is read once and captured by the lambdas, so a later change to
            ' EventViewerSource does not change the prefix of the log lines.
            Dim strSource = .EventViewerSource
            .LogErrorToEventViewer = Sub(ex) WriteLog($"{strSource} error: {ex.Message}")
            .LogInfoToEventViewer = Sub(strMessage) WriteLog($"{strSource}: {strMessage}")
            .LogWarningToEventViewer = Sub(strMessage) WriteLog($"{strSource} warning: {strMessage}")
        End With
        oPlugin.PluginInitialized()
        Return oPlugin
    End Function

    ''' <summary>
    ''' The console gets the line first, then any Logged handlers, on whatever thread the plug-in
    ''' logged from.
    ''' </summary>
    Private Sub WriteLog(strLine As String)
        Console.WriteLine(strLine)
        RaiseEvent Logged(strLine)
    End Sub

    ''' <summary>Each plug-in's settings are the file named after its class; no file, no value.</summary>
    Private Sub OnSettingsAction(sender As Object, e As PluginSettingsEventArgs)
        ' For a plug-in of class PI, the file is PI.xml in SettingsFolder. SettingName is not
        ' used, so every setting of one plug-in reads and writes that one file.
        Dim strFile = Path.Combine(SettingsFolder, sender.GetType.Name & ".xml")
        ' Any action other than SaveSettingValue is handled as a read.
        If e.SettingAction = PluginSettingsEventArgs.enumSettingAction.SaveSettingValue Then
            File.WriteAllText(strFile, e.SettingValue)
        Else
            e.SettingValue = If(File.Exists(strFile), File.ReadAllText(strFile), Nothing)
        End If
    End Sub
End Class

Public Class TillForm
    Inherits Form

    Private ReadOnly txtAmountDue As New TextBox With {.Name = "txtAmountDue", .Text = "12.50", .Location = New Point(100, 12)}
    Private ReadOnly chkReturn As New CheckBox With {.Name = "chkReturn", .Text = "Return", .Location = New Point(220, 10)}
    Private ReadOnly pnlButtons As New FlowLayoutPanel With {.Location = New Point(8, 44), .Size = New Size(800, 140)}
    Private ReadOnly pnlTender As New Panel With {.Location = New Point(8, 190), .Size = New Size(400, 180), .BorderStyle = BorderStyle.FixedSingle}
    Private ReadOnly txtSlip As New TextBox With {.Location = New Point(416, 190), .Size = New Size(390, 180), .Multiline = True, .ReadOnly = True, .Font = New Font(FontFamily.GenericMonospace, 9)}
    Private ReadOnly oToolTip As New ToolTip

    Public Sub New(oHost As PluginHost)
        Text = "Example till"
        ClientSize = New Size(816, 380)
        Controls.AddRange({New Label With {.Text = "Amount due", .Location = New Point(8, 15), .AutoSize = True}, txtAmountDue, chkReturn, pnlButtons, pnlTender, txtSlip})
        ' Both plug-ins are joined, and so have run PluginInitialized, before Enabled, Order or
        ' any button property is read.
        Dim plugins = {oHost.Join(New PI), oHost.Join(New PITRULink)}
        ' OrderBy is stable, so plug-ins with equal Order keep the array's order, PI before
        ' PITRULink.
        For Each oPlugin In plugins.OrderBy(Function(p) p.Order)
            ' This is attached outside the Try and before the Enabled check, so it is added for
            ' disabled plug-ins too, and even when building the button fails.
            AddHandler oPlugin.PropertyGridSettings, AddressOf EditInPropertyGrid
            Try
                If Not oPlugin.Enabled Then Continue For
                Dim btnTender As New Button With {.Image = oPlugin.ButtonImage, .Text = oPlugin.ButtonText, .TextImageRelation = TextImageRelation.ImageAboveText, .Size = New Size(130, 130), .ContextMenuStrip = oPlugin.ContextMenuStrip}
                oToolTip.SetToolTip(btnTender, oPlugin.ToolTipText)
                ' In VB, each For Each pass has its own oPlugin, so each button opens its own
                ' plug-in.
                AddHandler btnTender.Click, Sub() ShowTender(oPlugin)
                pnlButtons.Controls.Add(btnTender)
            Catch ex As Exception
                ' A plug-in whose properties throw gets this label in place of its button, and the
                ' other plug-ins still get theirs.
                pnlButtons.Controls.Add(New Label With {.Text = $"{oPlugin.Name}: {ex.Message}", .AutoSize = True})
            End Try
        Next
    End Sub

    ''' <summary>
    ''' Each click asks the plug-in for a fresh control and replaces the previous one in pnlTender.
    ''' </summary>
    Private Sub ShowTender(oPlugin As ITenderedOption)
        Dim oControl = oPlugin.NewTenderedUserControl
        Dim decDue As Decimal
        ' Text that does not parse, such as "abc", leaves decDue at 0.
        Decimal.TryParse(txtAmountDue.Text, decDue)
        oControl.ShortAmount = decDue
        oControl.Returns = chkReturn.Checked
        ' BeginInvoke queues ShowSlip on the form's UI thread, whichever thread raises the event,
        ' and the raiser does not wait for it.
        AddHandler oControl.TenderedAmountChanged, Sub(sender, e) BeginInvoke(Sub() ShowSlip(sender))
        pnlTender.Controls.Clear()
        ' The plug-in's control must be a Windows Forms Control, or this cast throws.
        pnlTender.Controls.Add(CType(oControl, Control))
        txtSlip.Clear()
    End Sub

    Private Sub ShowSlip(oControl As ITenderedOptionControl)
        ' The slip text for 40 characters per line comes first, then one line per breakdown entry.
        ' For example, an amount of 12.5 shows as "CreditDebitCard <description> 12.50".
        txtSlip.Lines = {oControl.SlipPrinterTenderedText(40)}.Concat(
            oControl.GetTenderedPaymentBreakdownList.Select(Function(b) $"{b.PaymentType} {b.PaymentDescription} {b.PaymentAmount:0.00}")).ToArray
    End Sub

    ''' <summary>The plug-in's Settings menu item: OK keeps the edit, Cancel drops it.</summary>
    Private Sub EditInPropertyGrid(obj As Object, e As CancelEventArgs)
        Using oForm As New Form With {.Text = "Settings", .ClientSize = New Size(400, 400), .StartPosition = FormStartPosition.CenterParent}
            Dim btnOK As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            Dim btnCancel As New Button With {.Text = "Cancel", .DialogResult = DialogResult.Cancel}
            Dim pnlOKCancel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
            ' The panel flows right to left, so Cancel, added first, sits at the right with OK to
            ' its left.
            pnlOKCancel.Controls.AddRange({btnCancel, btnOK})
            oForm.Controls.AddRange({New PropertyGrid With {.Dock = DockStyle.Fill, .SelectedObject = obj}, pnlOKCancel})
            oForm.AcceptButton = btnOK
            oForm.CancelButton = btnCancel
            ' The PropertyGrid writes into obj as the user edits, so Cancel only sets e.Cancel.
            ' Closing the dialog by its title bar also returns Cancel.
            e.Cancel = oForm.ShowDialog(Me) <> DialogResult.OK
        End Using
    End Sub
End Class

Module Program
    <STAThread>
    Sub Main()
        ' This must be set before TillForm is built, because the plug-ins are joined and started
        ' in its constructor.
        J2.Project_Public.oApp = New J2.clsApp With {.AppName = "Example till"}
        Application.EnableVisualStyles()
        ' The settings files live in a "settings" folder under the program's own folder.
        Application.Run(New TillForm(New PluginHost(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "settings"))))
    End Sub
End Module
