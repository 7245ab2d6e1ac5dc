' Stand-in for the host framework's dialogues (J2.J2Dialogue), which can't be had.

Namespace J2.J2Dialogue

    Public Class myDialogueMessage
        Public Property MessageText As String = ""
        Public Property Icon As modDialogues.DialogueIcon = modDialogues.DialogueIcon.None
        ''' <summary>The buttons to show, each with its text; none shows a single OK.</summary>
        Public ReadOnly Property ButtonsCustomText As New Dictionary(Of modDialogues.DialogueButtons, String)
    End Class

    Public Module modDialogues

        <Flags>
        Public Enum DialogueButtons
            None = 0
            OK = 1
            Cancel = 2
            Yes = 4
            No = 8
            Retry = 16
            Ignore = 32
            Abort = 64
            [Continue] = 128
        End Enum

        Public Enum DialogueIcon
            None
            Information
            Question
            Warning
            [Error]
        End Enum

        ''' <summary>
        ''' Shows the message as a modal dialogue on the calling thread, with its buttons in the order
        ''' of their values. Returns the place of the button clicked, counted from 1, or 0 when the
        ''' dialogue is closed or its time-out (in ms, 0 for none) runs out first.
        ''' </summary>
        Public Function GenDialogue(oMessage As myDialogueMessage, oOwner As IWin32Window, Optional TimeOut As Integer = 0) As Integer
            Dim iChoice = 0
            Dim oIcon = {Nothing, SystemIcons.Information, SystemIcons.Question, SystemIcons.Warning, SystemIcons.Error}(oMessage.Icon)
            Using oForm As New Form With {.Text = oMessage.Icon.ToString, .FormBorderStyle = FormBorderStyle.FixedDialog, .StartPosition = FormStartPosition.CenterScreen, .Size = New Size(420, 200), .TopMost = True}
                Dim oPanel As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 40}
                oForm.Controls.Add(New Label With {.Text = oMessage.MessageText, .Dock = DockStyle.Fill, .Padding = New Padding(8)})
                If oIcon IsNot Nothing Then oForm.Controls.Add(New PictureBox With {.Image = oIcon.ToBitmap, .Dock = DockStyle.Left, .Width = 48, .SizeMode = PictureBoxSizeMode.CenterImage})
                oForm.Controls.Add(oPanel)
                Dim buttons = If(oMessage.ButtonsCustomText.Any, oMessage.ButtonsCustomText.OrderBy(Function(kv) kv.Key).Select(Function(kv) kv.Value).ToList, {"OK"}.ToList)
                For i = 1 To buttons.Count
                    Dim iButton = i
                    Dim oButton As New Button With {.Text = buttons(i - 1), .AutoSize = True}
                    AddHandler oButton.Click, Sub()
                                                  iChoice = iButton
                                                  oForm.Close()
                                              End Sub
                    oPanel.Controls.Add(oButton)
                Next
                Dim oTimer As New Timer With {.Interval = Math.Max(TimeOut, 1), .Enabled = TimeOut > 0}
                AddHandler oTimer.Tick, Sub() oForm.Close()
                oForm.ShowDialog(oOwner)
                oTimer.Dispose()
            End Using
            Return iChoice
        End Function

        Public Sub ErrorMsg(strMessage As String, Optional strTitle As String = "", Optional oOwner As IWin32Window = Nothing, Optional Icon As DialogueIcon = DialogueIcon.Error)
            GenDialogue(New myDialogueMessage With {.MessageText = strMessage, .Icon = Icon}, oOwner)
        End Sub

    End Module

End Namespace
