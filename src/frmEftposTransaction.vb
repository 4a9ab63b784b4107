''' <summary>
''' The sale and refund dialog: the operator checks the amount and cash out, marks a MO/TO order
''' and presses Start; the provider then drives the terminal and reports on the status line.
''' </summary>
Public Class frmEftposTransaction
    Inherits frmEftposBase

    Public Event TransactionStart(decAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean)

    Private lblPrompt As New Label With {.Location = New Point(12, 12), .Size = New Size(396, 34)}
    Private txtAmount As New TextBox With {.Name = "txtAmount", .Location = New Point(120, 50), .Width = 110}
    Private txtCashOut As New TextBox With {.Name = "txtCashOut", .Location = New Point(120, 80), .Width = 110}
    Protected chkMoto As New CheckBox With {.Text = "MO/TO", .Location = New Point(250, 50)}
    Private WithEvents btnStart As New Button With {.Text = "Start", .Location = New Point(12, 190), .Size = New Size(90, 28)}

    Private m_blnAllowAmount As Boolean
    Private m_decMaxAmount As Decimal
    Private m_blnAllowCashOut As Boolean
    Private m_decMaxCashOut As Decimal

    ''' <param name="decMaxAmount">The largest amount the operator may enter; 0 for no limit.</param>
    ''' <param name="decMaxCashOut">The largest cash out the operator may enter; 0 for no limit.</param>
    Public Sub New(strPrompt As String, blnAllowAmount As Boolean, decAmount As Decimal, decMaxAmount As Decimal, blnAllowCashOut As Boolean, decMaxCashOut As Decimal, decCashOut As Decimal, blnIsMoto As Boolean)
        m_blnAllowAmount = blnAllowAmount
        m_decMaxAmount = decMaxAmount
        m_blnAllowCashOut = blnAllowCashOut
        m_decMaxCashOut = decMaxCashOut
        lblPrompt.Text = strPrompt
        txtAmount.Text = decAmount.ToString("0.00")
        txtCashOut.Text = decCashOut.ToString("0.00")
        chkMoto.Checked = blnIsMoto
        Controls.AddRange({lblPrompt, New Label With {.Text = "Amount", .Location = New Point(12, 53)}, txtAmount,
                           New Label With {.Text = "Cash out", .Location = New Point(12, 83)}, txtCashOut, chkMoto, btnStart})
        AcceptButton = btnStart
    End Sub

    Protected Overrides Sub UpdateState()
        txtAmount.Enabled = m_blnAllowAmount AndAlso Not StateInTransaction
        txtCashOut.Enabled = m_blnAllowCashOut AndAlso Not StateInTransaction
        chkMoto.Enabled = Not StateInTransaction
        btnStart.Enabled = Not StateInTransaction
    End Sub

    Private Sub btnStart_Click(sender As Object, e As EventArgs) Handles btnStart.Click
        Dim decAmount, decCashOut As Decimal
        If ReadAmount(txtAmount, "Amount", m_decMaxAmount, decAmount) AndAlso ReadAmount(txtCashOut, "Cash out", m_decMaxCashOut, decCashOut) Then
            OnTransactionStart(decAmount, decCashOut)
        End If
    End Sub

    ''' <summary>
    ''' Reads one amount field. An empty, unreadable, negative or too large value shows a Fail
    ''' status saying why and returns False.
    ''' </summary>
    Private Function ReadAmount(txtField As TextBox, strName As String, decMax As Decimal, ByRef decValue As Decimal) As Boolean
        Dim strError As String = Nothing
        If txtField.Text.Trim() = "" Then
            strError = strName & " is empty"
        ElseIf Not Decimal.TryParse(txtField.Text, decValue) Then
            strError = strName & " is not a valid amount"
        ElseIf decValue < 0 Then
            strError = strName & " can not be negative"
        ElseIf decMax > 0 AndAlso decValue > decMax Then
            strError = strName & " can not be more than " & decMax.ToString("0.00")
        End If
        If strError Is Nothing Then Return True
        StatusText = strError
        StatusType = StatusType.Fail
        Return False
    End Function

    Protected Overridable Sub OnTransactionStart(decAmount As Decimal, decCashOut As Decimal)
        RaiseEvent TransactionStart(decAmount, decCashOut, chkMoto.Checked)
    End Sub
End Class
