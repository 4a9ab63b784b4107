''' <summary>
''' The manual dialog: the amounts are entered as in <see cref="frmEftposTransaction"/>, and once
''' started the operator records what the stand-alone terminal showed.
''' </summary>
Public Class frmEftposTransactionManual
    Inherits frmEftposTransaction

    ''' <summary>
    ''' The result is reported as the text "APPROVED", "DECLINED" or "ABORTED". Only an approval
    ''' also raises PrintReceipt.
    ''' </summary>
    Public Event PrintReceipt(rtType As ReceiptType, strReceipt As String)
    Public Event TransactionResult(strResult As String)
    ''' <summary>
    ''' This shadows the base event with one that has no MO/TO flag. The override below never raises
    ''' the base event, so a listener must subscribe through a frmEftposTransactionManual reference.
    ''' </summary>
    Public Shadows Event TransactionStart(decAmount As Decimal, decCashOut As Decimal)

    Private WithEvents btnApproved As New Button With {.Text = "Approved", .Location = New Point(12, 150), .Size = New Size(90, 28)}
    Private WithEvents btnDeclined As New Button With {.Text = "Declined", .Location = New Point(112, 150), .Size = New Size(90, 28)}
    Private WithEvents btnAborted As New Button With {.Text = "Aborted", .Location = New Point(212, 150), .Size = New Size(90, 28)}

    ''' <summary>
    ''' These are the amounts that passed the base class's checks when Start was pressed. The
    ''' approval receipt prints them.
    ''' </summary>
    Private m_decAmount As Decimal
    Private m_decCashOut As Decimal

    Public Sub New(strPrompt As String, blnAllowAmount As Boolean, decAmount As Decimal, decMaxAmount As Decimal, blnAllowCashOut As Boolean, decMaxCashOut As Decimal, decCashOut As Decimal)
        ' MO/TO is passed as False and its box is hidden, so it can never be checked.
        MyBase.New(strPrompt, blnAllowAmount, decAmount, decMaxAmount, blnAllowCashOut, decMaxCashOut, decCashOut, False)
        chkMoto.Visible = False
        Controls.AddRange({btnApproved, btnDeclined, btnAborted})
    End Sub

    ''' <summary>
    ''' The result buttons are enabled only while a transaction is running, which is the reverse of
    ''' the amount fields and Start in the base class.
    ''' </summary>
    Protected Overrides Sub UpdateState()
        MyBase.UpdateState()
        btnApproved.Enabled = StateInTransaction
        btnDeclined.Enabled = StateInTransaction
        btnAborted.Enabled = StateInTransaction
    End Sub

    ''' <summary>
    ''' MyBase is not called, so only the shadowing TransactionStart is raised, and without chkMoto.
    ''' </summary>
    Protected Overrides Sub OnTransactionStart(decAmount As Decimal, decCashOut As Decimal)
        m_decAmount = decAmount
        m_decCashOut = decCashOut
        RaiseEvent TransactionStart(decAmount, decCashOut)
    End Sub

    Private Sub btnApproved_Click(sender As Object, e As EventArgs) Handles btnApproved.Click
        ' A merchant copy is built locally, for example "AMOUNT:   10.00" and "CASH OUT: 0.00"
        ' under a short date and time. No customer copy is raised.
        RaiseEvent PrintReceipt(ReceiptType.MerchantCopy, "MANUAL EFTPOS APPROVAL" & vbCrLf & DateTime.Now.ToString("g") & vbCrLf &
                                "AMOUNT:   " & m_decAmount.ToString("0.00") & vbCrLf & "CASH OUT: " & m_decCashOut.ToString("0.00"))
        RaiseEvent TransactionResult("APPROVED")
    End Sub

    Private Sub btnDeclined_Click(sender As Object, e As EventArgs) Handles btnDeclined.Click
        RaiseEvent TransactionResult("DECLINED")
    End Sub

    Private Sub btnAborted_Click(sender As Object, e As EventArgs) Handles btnAborted.Click
        RaiseEvent TransactionResult("ABORTED")
    End Sub
End Class
