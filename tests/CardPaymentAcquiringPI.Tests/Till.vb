Imports System.IO
Imports IBSPI
Imports Till
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The example's host part around one plug-in, with its settings in a folder of the test's own and
''' its tender control in a shown window, as the example's window shows it.
''' </summary>
Public Class TillUnderTest
    Implements IDisposable

    ''' <summary>
    ''' Each instance gets its own randomly named folder under the temp path, which Dispose deletes
    ''' with everything in it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath, Path.GetRandomFileName)
    Public ReadOnly Host As PluginHost
    ''' <summary>
    ''' Lines from the host's Logged event are added under a lock on this list, and LogText reads it
    ''' under the same lock.
    ''' </summary>
    Public ReadOnly Log As New List(Of String)
    ''' <summary>
    ''' Every text that lblStatus shows is added in order, and Click counts only the entries added
    ''' after its click.
    ''' </summary>
    Public ReadOnly StatusTexts As New List(Of String)
    Public ReadOnly Window As New Form
    Public Plugin As ITenderedOption
    Public Tender As ucTenderedGetAuthorisation

    Public Sub New(strPluginClass As String, strSettingsXml As String)
        Directory.CreateDirectory(Folder)
        ' The settings file is named after the plugin class and must exist before PluginHost is
        ' built over the folder; for example, class "Card" gives Card.xml.
        File.WriteAllText(Path.Combine(Folder, strPluginClass & ".xml"), strSettingsXml)
        J2.Project_Public.oApp = New J2.clsApp With {.AppName = "Tests"}
        Host = New PluginHost(Folder)
        AddHandler Host.Logged, Sub(strLine)
                                    SyncLock Log
                                        Log.Add(strLine)
                                    End SyncLock
                                End Sub
    End Sub

    Public ReadOnly Property LogText As String
        Get
            SyncLock Log
                Return String.Join(Environment.NewLine, Log)
            End SyncLock
        End Get
    End Property

    Public Function ShowTender(oPlugin As ITenderedOption, decShortAmount As Decimal, lReturns As Boolean) As ITenderedOptionControl
        Plugin = Host.Join(oPlugin)
        Dim oControl = Plugin.NewTenderedUserControl
        oControl.ShortAmount = decShortAmount
        oControl.Returns = lReturns
        ' This cast throws unless the plugin's control is a ucTenderedGetAuthorisation.
        Tender = CType(oControl, ucTenderedGetAuthorisation)
        ' The handler is attached before the window is shown, so statuses set while the control
        ' first appears are recorded too.
        AddHandler Find(Of Label)("lblStatus").TextChanged, Sub(sender, e) StatusTexts.Add(CType(sender, Label).Text)
        Window.Controls.Add(Tender)
        Window.Show()
        Application.DoEvents()
        Return oControl
    End Function

    Public Function Find(Of T As Control)(strName As String) As T
        ' Nested controls are searched, and Single throws if the name matches no control or
        ' several.
        Return CType(Tender.Controls.Find(strName, True).Single, T)
    End Function

    ''' <summary>Clicks the button and pumps the window until it shows one of the statuses given.</summary>
    Public Sub Click(strButton As String, ParamArray untilStatus() As ucTenderedGetAuthorisation.enumAuthorisationStatus)
        ' Remembering the count keeps a status that was already shown before the click from ending
        ' the wait.
        Dim iSeen = StatusTexts.Count
        Find(Of Button)(strButton).PerformClick()
        ' Only the text before the first colon is compared with the enum names, so "X: details"
        ' matches member X.
        WaitFor(Function() StatusTexts.Skip(iSeen).Any(Function(strText) untilStatus.Any(Function(u) strText.Split(":"c)(0) = u.ToString)))
    End Sub

    ''' <summary>
    ''' Pumps the window until the condition holds. A dialogue that opens meanwhile is answered with
    ''' the button whose text is given, or closed.
    ''' </summary>
    Public Sub WaitFor(condition As Func(Of Boolean), Optional strAnswer As String = Nothing)
        ' After 30 seconds the loop throws, reporting the current Status and every recorded status
        ' text joined by " | ".
        Dim dtEnd = Now.AddSeconds(30)
        Do Until condition()
            If Now > dtEnd Then Throw New TimeoutException($"Status {Tender.Status}: {String.Join(" | ", StatusTexts)}")
            ' ToList takes a copy of OpenForms, because closing a dialogue changes that
            ' collection.
            For Each oDialogue In Application.OpenForms.Cast(Of Form).Where(Function(f) f IsNot Window).ToList
                If Not oDialogue.IsHandleCreated Then Continue For
                Dim oButton = Descendants(oDialogue).OfType(Of Button).FirstOrDefault(Function(b) b.Text = strAnswer)
                ' The click or close is queued and runs in the next DoEvents, not inside this
                ' loop.
                oDialogue.BeginInvoke(Sub() If oButton Is Nothing Then oDialogue.Close() Else oButton.PerformClick())
            Next
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
        Application.DoEvents()
    End Sub

    Private Shared Function Descendants(oControl As Control) As IEnumerable(Of Control)
        ' Each child comes before its own descendants, so FirstOrDefault picks the first match in
        ' depth-first order.
        Return oControl.Controls.Cast(Of Control).SelectMany(Function(c) {c}.Concat(Descendants(c)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Window.Dispose()
        Directory.Delete(Folder, True)
    End Sub
End Class
