Imports PCEFTPOS.EFTClient.IPInterface

''' <summary>
''' A form that is never shown. It owns the connection to the PC-EFTPOS EFT-Client on this
''' machine, turns the provider's calls into EFT-Client requests, and raises the client's answers,
''' which arrive on another thread, as its own events on the thread that made it.
''' </summary>
Public Class frmPCEFTPOS
    Inherits Form

    Public Event PrintReceipt(sender As Object, e As PrintReceiptEventArgs)
    Public Event TransactionBegin(sender As Object, e As TransactionBeginEventArgs)
    Public Event TransactionComplete(sender As Object, e As TransactionCompleteEventArgs)
    Public Event TransactionError(sender As Object, e As TransactionErrorEventArgs)
    Public Event MessageUpdated(sender As Object, e As MessageUpdatedEventArgs)
    Public Event QuestionAsked(sender As Object, e As QuestionAskedEventArgs)
    ''' <summary>
    ''' Raised when a terminal status check succeeds, so a listener can go on to start the
    ''' settlement.
    ''' </summary>
    Public Event SettlementReady()

    ''' <summary>
    ''' The EFT-Client is expected on this machine at port 2011. WithEvents wires the Handles
    ''' methods below to its events.
    ''' </summary>
    Private WithEvents m_objEFTClient As New EFTClientIP With {.HostName = "127.0.0.1", .HostPort = 2011}
    ''' <summary>
    ''' The type and amounts of the request most recently passed to Send. Fail and OnTransaction
    ''' read them because the client's answers do not carry them. Each Send overwrites them, so only
    ''' one request can be tracked at a time.
    ''' </summary>
    Private m_intTransactionType As TransactionType
    Private m_decAmount As Decimal
    Private m_decCashOut As Decimal

    Public Sub New()
        ' BeginInvoke needs the window handle before the first answer arrives.
        CreateHandle()
    End Sub

    Public Sub BeginSale(decAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean)
        BeginTransaction(TransactionType.Sale, "P"c, decAmount, decCashOut, blnIsMoto)
    End Sub

    Public Sub BeginRefund(decAmount As Decimal, decCashOut As Decimal)
        BeginTransaction(TransactionType.Refund, "R"c, decAmount, decCashOut, False)
    End Sub

    ''' <summary>
    ''' Sends a purchase ("P"c) or refund ("R"c) request with a new TxnRef.
    ''' </summary>
    Private Sub BeginTransaction(intType As TransactionType, chrTxnType As Char, decAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean)
        ' The lambda runs only after Send has a connection. The TxnRef is the current time to the
        ' millisecond in 15 digits, so two requests in the same millisecond would share one
        ' reference.
        Send(intType, decAmount, decCashOut, Function() m_objEFTClient.DoTransaction(New EFTTransactionRequest With {
            .TxnType = chrTxnType, .TxnRef = DateTime.Now.ToString("yyMMddHHmmssfff"), .AmtPurchase = decAmount, .AmtCash = decCashOut, .Moto = blnIsMoto}))
    End Sub

    Public Sub TestTerminal()
        ' A status request tests the terminal. A successful answer raises SettlementReady rather
        ' than TransactionComplete.
        Send(TransactionType.TestTerminal, 0, 0, Function() m_objEFTClient.DoStatus(New EFTStatusRequest))
    End Sub

    Public Sub DoSettlement(strType As String)
        Send(TransactionType.Settlement, 0, 0, Function() m_objEFTClient.DoSettlement(New EFTSettlementRequest With {.SettlementType = CChar(strType)}))
    End Sub

    Public Sub CheckPowerFail(strReference As String)
        ' The client looks up the last transaction by this reference, which was set when that
        ' transaction was sent.
        Send(TransactionType.PowerFail, 0, 0, Function() m_objEFTClient.DoGetLastTransaction(New EFTGetLastTransactionRequest With {.TxnRef = strReference}))
    End Sub

    ''' <summary>
    ''' "OK", and any response not listed here, is sent as OkCancel. The names match the labels
    ''' built in OnDisplay.
    ''' </summary>
    Public Sub AnswerQuestion(strResponse As String)
        Dim intKey As EFTPOSKey = EFTPOSKey.OkCancel
        If strResponse = "Yes" Then intKey = EFTPOSKey.YesAccept
        If strResponse = "No" Then intKey = EFTPOSKey.NoDecline
        If strResponse = "Authorise" Then intKey = EFTPOSKey.Authorise
        m_objEFTClient.DoSendKey(New EFTSendKeyRequest With {.Key = intKey})
    End Sub

    Public Sub CancelTransaction()
        ' Cancelling sends the same key as answering OK.
        m_objEFTClient.DoSendKey(New EFTSendKeyRequest With {.Key = EFTPOSKey.OkCancel})
    End Sub

    Public Sub ShowControlPanel()
        ' Connects on demand. If the connect fails, nothing is shown and no event is raised.
        If m_objEFTClient.IsConnected OrElse m_objEFTClient.Connect() Then m_objEFTClient.DoDisplayControlPanel(New EFTControlPanelRequest)
    End Sub

    ''' <summary>
    ''' Sends one request; a power-fail check raises no TransactionBegin. A failed connect or a
    ''' refused request raises TransactionError.
    ''' </summary>
    Private Sub Send(intType As TransactionType, decAmount As Decimal, decCashOut As Decimal, fncRequest As Func(Of Boolean))
        ' The request is recorded before anything can fail, so a later Fail or OnTransaction
        ' reports this request.
        m_intTransactionType = intType
        m_decAmount = decAmount
        m_decCashOut = decCashOut
        ' TransactionBegin comes before the connect, so a failed connect raises TransactionBegin
        ' and then TransactionError, both on the caller's thread and before Send returns.
        If intType <> TransactionType.PowerFail Then RaiseEvent TransactionBegin(Me, New TransactionBeginEventArgs(intType, decAmount, decCashOut))
        If Not m_objEFTClient.IsConnected AndAlso Not m_objEFTClient.Connect() Then
            RaiseEvent TransactionError(Me, New TransactionErrorEventArgs(intType, decAmount, decCashOut, "Can not connect to the EFT-Client"))
        ElseIf Not fncRequest() Then
            RaiseEvent TransactionError(Me, New TransactionErrorEventArgs(intType, decAmount, decCashOut, "The EFT-Client refused the request"))
        End If
    End Sub

    ''' <summary>
    ''' Raises TransactionComplete on this form's thread.
    ''' </summary>
    Private Sub Complete(intType As TransactionType, blnSuccess As Boolean, objResponse As EFTTransactionResponse)
        ' The status is always Approved or Declined here. Cancelled is never produced, and errors
        ' go through Fail instead.
        Dim objArgs As New TransactionCompleteEventArgs(intType, objResponse.AmtPurchase, objResponse.AmtCash, blnSuccess, If(blnSuccess, TransactionStatus.Approved, TransactionStatus.Declined),
                                                        objResponse.TxnRef, objResponse.AuthCode, objResponse.AmtSurcharge)
        ' The arguments are built on the client's thread. BeginInvoke queues the raise for this
        ' form's thread and returns at once, so the event runs when that thread's message loop,
        ' such as a modal dialog's, next pumps.
        BeginInvoke(New MethodInvoker(Sub() RaiseEvent TransactionComplete(Me, objArgs)))
    End Sub

    Private Sub Fail(strReason As String)
        ' The error describes the last request sent, not the one the answer came from.
        Dim objArgs As New TransactionErrorEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, strReason)
        BeginInvoke(New MethodInvoker(Sub() RaiseEvent TransactionError(Me, objArgs)))
    End Sub

    Private Sub m_objEFTClient_OnTransaction(sender As Object, e As EFTEventArgs(Of EFTTransactionResponse)) Handles m_objEFTClient.OnTransaction
        ' The response does not say whether it was a sale or a refund, so the type saved by Send
        ' is used.
        Complete(m_intTransactionType, e.Response.Success, e.Response)
    End Sub

    ''' <summary>
    ''' A terminal that passes its test is ready to settle; one that fails it raises
    ''' TransactionError with its answer.
    ''' </summary>
    Private Sub m_objEFTClient_OnStatus(sender As Object, e As EFTEventArgs(Of EFTStatusResponse)) Handles m_objEFTClient.OnStatus
        If e.Response.Success Then
            BeginInvoke(New MethodInvoker(Sub() RaiseEvent SettlementReady()))
        Else
            Fail(e.Response.ResponseText)
        End If
    End Sub

    Private Sub m_objEFTClient_OnSettlement(sender As Object, e As EFTEventArgs(Of EFTSettlementResponse)) Handles m_objEFTClient.OnSettlement
        ' A settlement answer has no amounts or reference, so an empty transaction response is
        ' passed. The event then carries zero amounts and the response class's default strings,
        ' and the settlement's ResponseText is dropped.
        Complete(TransactionType.Settlement, e.Response.Success, New EFTTransactionResponse)
    End Sub

    Private Sub m_objEFTClient_OnGetLastTransaction(sender As Object, e As EFTEventArgs(Of EFTGetLastTransactionResponse)) Handles m_objEFTClient.OnGetLastTransaction
        ' Success means the reference was found. LastTransactionSuccess, whether it was approved,
        ' becomes the completion's success. A reference that is not found becomes TransactionError
        ' with the client's text.
        If e.Response.Success Then
            Complete(TransactionType.PowerFail, e.Response.LastTransactionSuccess, e.Response)
        Else
            Fail(e.Response.ResponseText)
        End If
    End Sub

    Private Sub m_objEFTClient_OnTerminated(sender As Object, e As EventArgs) Handles m_objEFTClient.OnTerminated
        Fail("The connection to the EFT-Client was lost")
    End Sub

    ''' <summary>
    ''' A display that offers Yes/No, OK or Authorise keys is a question; any other is a message.
    ''' </summary>
    Private Sub m_objEFTClient_OnDisplay(sender As Object, e As EFTEventArgs(Of EFTDisplayResponse)) Handles m_objEFTClient.OnDisplay
        Dim objDisplay = e.Response
        ' The display lines are joined with spaces and trimmed; for example, {"PRESENT CARD", ""}
        ' becomes "PRESENT CARD".
        Dim strText As String = String.Join(" ", objDisplay.DisplayText).Trim()
        Dim lstKeys As New List(Of String)
        ' The cancel key flag is not checked, so a display that offers only cancel is raised as a
        ' message.
        If objDisplay.AcceptYesKeyFlag Then lstKeys.Add("Yes")
        If objDisplay.DeclineNoKeyFlag Then lstKeys.Add("No")
        If objDisplay.OKKeyFlag Then lstKeys.Add("OK")
        If objDisplay.AuthoriseKeyFlag Then lstKeys.Add("Authorise")
        BeginInvoke(New MethodInvoker(Sub()
                                          If lstKeys.Count > 0 Then
                                              RaiseEvent QuestionAsked(Me, New QuestionAskedEventArgs(strText, lstKeys.ToArray()))
                                          Else
                                              RaiseEvent MessageUpdated(Me, New MessageUpdatedEventArgs(strText))
                                          End If
                                      End Sub))
    End Sub

    Private Sub m_objEFTClient_OnReceipt(sender As Object, e As EFTEventArgs(Of EFTReceiptResponse)) Handles m_objEFTClient.OnReceipt
        ' "M"c gives the merchant copy and any other type the customer copy. The receipt lines are
        ' joined with CRLF.
        Dim objArgs As New PrintReceiptEventArgs(If(e.Response.Type = "M"c, ReceiptType.MerchantCopy, ReceiptType.CustomerCopy), String.Join(vbCrLf, e.Response.ReceiptText))
        BeginInvoke(New MethodInvoker(Sub() RaiseEvent PrintReceipt(Me, objArgs)))
    End Sub
End Class
