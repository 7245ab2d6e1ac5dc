' Stand-in for the host program's tender control base (IBSPI.ucTenderedGetAuthorisation), which
' can't be had. It holds the controls that the plug-ins' tender controls use, shows their status
' and runs their authorisation and reversal off the UI thread.
Imports J2.Controls

Namespace IBSPI

    Public Class ucTenderedGetAuthorisation
        Inherits UserControl

        Public Enum enumAuthorisationStatus
            Unknown
            Idle
            AwaitingAuthorisation
            Processing
            Approved
            AuthorisationError
            Failed
        End Enum

        Protected Friend PictureBox1 As New PictureBox With {.Name = "PictureBox1", .Location = New Point(4, 4), .Size = New Size(64, 64), .SizeMode = PictureBoxSizeMode.Zoom}
        Protected Friend lblDescription As New Label With {.Name = "lblDescription", .Location = New Point(76, 4), .AutoSize = True}
        Protected Friend lblAmount As New Label With {.Name = "lblAmount", .Text = "Sale", .Location = New Point(76, 32), .AutoSize = True}
        Protected Friend txtTenderedAmount As New NumericTextBox With {.Name = "txtTenderedAmount", .Location = New Point(160, 28)}
        Protected Friend lblCashback As New Label With {.Name = "lblCashback", .Text = "Cashback", .Location = New Point(76, 60), .AutoSize = True}
        Protected Friend txtCashback As New NumericTextBox With {.Name = "txtCashback", .Location = New Point(160, 56)}
        Protected Friend WithEvents btnGetAuthorisation As New Button With {.Name = "btnGetAuthorisation", .Text = "Get Sale", .Location = New Point(4, 88), .Size = New Size(130, 28)}
        Protected Friend WithEvents btnGetReversal As New Button With {.Name = "btnGetReversal", .Text = "Reversal", .Location = New Point(140, 88), .Size = New Size(130, 28)}
        Protected Friend lblStatus As New Label With {.Name = "lblStatus", .Location = New Point(4, 124), .Size = New Size(380, 40)}

        Public Sub New()
            Size = New Size(390, 170)
            Controls.AddRange({PictureBox1, lblDescription, lblAmount, txtTenderedAmount, lblCashback, txtCashback, btnGetAuthorisation, btnGetReversal, lblStatus})
            Status() = enumAuthorisationStatus.Unknown
        End Sub

        Private _Status As enumAuthorisationStatus = enumAuthorisationStatus.Unknown

        ''' <summary>
        ''' Shows the status, or the message with it, on the status label. It may be set from any
        ''' thread: the label is updated on the UI thread without waiting for it.
        ''' </summary>
        Public Property Status(Optional strMessage As String = Nothing) As enumAuthorisationStatus
            Get
                Return _Status
            End Get
            Set(value As enumAuthorisationStatus)
                _Status = value
                Dim strText = If(String.IsNullOrEmpty(strMessage), value.ToString, $"{value}: {strMessage}")
                If lblStatus.InvokeRequired Then
                    lblStatus.BeginInvoke(Sub() lblStatus.Text = strText)
                Else
                    lblStatus.Text = strText
                End If
            End Set
        End Property

        Protected Overridable Sub OnGetAuthorisation()
        End Sub

        Protected Overridable Sub OnGetReversal()
        End Sub

        Protected Overridable Sub OnCancel()
        End Sub

        Public Overridable Sub TakeSnapshot()
        End Sub

        Public Overridable Sub ClearSnapshot()
        End Sub

        Public Overridable Sub RestoreSnapshot()
        End Sub

        Private Sub btnGetAuthorisation_Click(sender As Object, e As EventArgs) Handles btnGetAuthorisation.Click
            Task.Run(AddressOf OnGetAuthorisation)
        End Sub

        Private Sub btnGetReversal_Click(sender As Object, e As EventArgs) Handles btnGetReversal.Click
            Task.Run(AddressOf OnGetReversal)
        End Sub

    End Class

End Namespace
