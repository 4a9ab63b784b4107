Imports Tyro.Integ
Imports Tyro.Integ.TerminalAdapterHeadless
Imports Tyro.Integ.TerminalAdapterBase
Imports Tyro.Integ.TerminalAdapterSettlement
Imports Tyro.Integ.Domain

''' <summary>
''' Runs sales, refunds and settlement through the Tyro adapters. Each Perform call shows a modal
''' form, and that form's events drive the terminal.
''' </summary>
Public Class clsEftposProviderTyro
    Implements IEftposProvider
    Implements IDisposable

    'Events
    Public Event PrintReceipt(sender As Object, e As PrintReceiptEventArgs) Implements IEftposProvider.PrintReceipt
    Public Event TransactionBegin(sender As Object, e As TransactionBeginEventArgs) Implements IEftposProvider.TransactionBegin
    Public Event TransactionDisplay(sender As Object, e As TransactionDisplayEventArgs) Implements IEftposProvider.TransactionDisplay
    Public Event TransactionComplete(sender As Object, e As TransactionCompleteEventArgs) Implements IEftposProvider.TransactionComplete
    Public Event TransactionError(sender As Object, e As TransactionErrorEventArgs) Implements IEftposProvider.TransactionError

    'Variables
    Private m_blnAllowAmount As Boolean = True
    Private m_decMaxAmount As Decimal
    Private m_decAmount As Decimal
    Private m_blnAllowCashOut As Boolean = False
    ''' <summary>
    ''' This is the default cash-out limit passed to each transaction form. Cash out stays off
    ''' unless AllowCashOut is set.
    ''' </summary>
    Private m_decMaxCashOut As Decimal = 1000D
    Private m_decCashOut As Decimal
    Private m_strPrompt As String
    Private m_strTransactionReference As String = ""
    Private m_strTransactionAuthNo As String = ""
    Private m_intTransactionType As TransactionType
    Private WithEvents m_taAdapter As TerminalAdapterHeadless
    Private WithEvents m_taAdapterSettle As TerminalAdapterSettlement
    Private m_piInfo As POSInformation
    ''' <summary>
    ''' With WithEvents, assigning a new form in PerformSale, PerformRefund or PerformSettlement
    ''' hooks up its handlers, and setting Nothing unhooks them.
    ''' </summary>
    Private WithEvents m_frmTransaction As frmEftposTransaction
    Private WithEvents m_frmSettle As frmEftposSettle
    Private WithEvents m_frmQuestion As frmEftposQuestion
    Private m_blnDisposed As Boolean
    Protected Overridable Overloads Sub Dispose(disposing As Boolean)
        ' The flag makes repeated Dispose calls release the forms only once.
        If Not m_blnDisposed Then
            m_blnDisposed = True
            Destructor()
        End If
    End Sub

    ' Do not change this code. Put clean-up code in Dispose(disposing As Boolean) above.
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    'Properties
    Public Property AllowAmount() As Boolean Implements IEftposProvider.AllowAmount
        Get
            Return m_blnAllowAmount
        End Get
        Set(value As Boolean)
            m_blnAllowAmount = value
        End Set
    End Property

    Public Property MaxAmount() As Decimal Implements IEftposProvider.MaxAmount
        Get
            Return m_decMaxAmount
        End Get
        Set(value As Decimal)
            ' Zero is accepted. Only negative values throw.
            If value < 0D Then Throw New ArgumentOutOfRangeException("MaxAmount", value, "MaxAmount must be a positive value.")
            m_decMaxAmount = value
        End Set
    End Property

    Public ReadOnly Property Amount() As Decimal Implements IEftposProvider.Amount
        Get
            Return m_decAmount
        End Get
    End Property

    Public Property AllowCashOut() As Boolean Implements IEftposProvider.AllowCashOut
        Get
            Return m_blnAllowCashOut
        End Get
        Set(value As Boolean)
            m_blnAllowCashOut = value
        End Set
    End Property

    Public Property MaxCashOut() As Decimal Implements IEftposProvider.MaxCashOut
        Get
            Return m_decMaxCashOut
        End Get
        Set(value As Decimal)
            ' Zero is accepted. Only negative values throw.
            If value < 0D Then Throw New ArgumentOutOfRangeException("MaxCashOut", value, "MaxCashOut must be a positive value.")
            m_decMaxCashOut = value
        End Set
    End Property

    Public ReadOnly Property CashOut() As Decimal Implements IEftposProvider.CashOut
        Get
            Return m_decCashOut
        End Get
    End Property

    Public Property Prompt() As String Implements IEftposProvider.Prompt
        Get
            Return m_strPrompt
        End Get
        Set(value As String)
            ' Nothing is rejected, but an empty string is accepted.
            If value Is Nothing Then Throw New ArgumentNullException("Prompt")
            m_strPrompt = value
        End Set
    End Property

    Public ReadOnly Property TransactionReference() As String Implements IEftposProvider.TransactionReference
        Get
            Return m_strTransactionReference
        End Get
    End Property

    Public ReadOnly Property TransactionAuth() As String Implements IEftposProvider.TransactionAuth
        Get
            Return m_strTransactionAuthNo
        End Get
    End Property

    ''' <summary>
    ''' The terminal's surcharge is never read, so this is always zero.
    ''' </summary>
    Public ReadOnly Property Surcharge() As Decimal Implements IEftposProvider.Surcharge
        Get
            Return 0D
        End Get
    End Property

    Public ReadOnly Property LastTransactionType() As TransactionType Implements IEftposProvider.LastTransactionType
        Get
            Return m_intTransactionType
        End Get
    End Property

    'Constructor
    Public Sub New()
        'create the information required by tyro to identify the instance and 
        'the caller to tyro in the event they need to troubleshoot a problem.
        m_piInfo = New POSInformation("Valtatia Pty Ltd", "BradaNor Interface", "1.0.0")
        'Create the adapter
        m_taAdapter = New TerminalAdapterHeadless(m_piInfo)
        m_taAdapterSettle = New TerminalAdapterSettlement()
    End Sub

    ''' <summary>
    ''' Each form is closed in its own Try, so a failure on one does not stop the others. A form
    ''' whose Close throws is not set to Nothing.
    ''' </summary>
    Private Sub Destructor()
        'Release and delete references/objects
        If m_frmQuestion IsNot Nothing Then
            'If the question form is loaded, close it
            Try
                m_frmQuestion.Close()
                m_frmQuestion.Dispose()
                m_frmQuestion = Nothing
            Catch
            End Try
        End If

        If m_frmTransaction IsNot Nothing Then
            'If the transaction form is loaded, close it
            Try
                m_frmTransaction.Close()
                m_frmTransaction.Dispose()
                m_frmTransaction = Nothing
            Catch
            End Try
        End If

        If m_frmSettle IsNot Nothing Then
            'If the settle form is loaded, close it
            Try
                m_frmSettle.Close()
                m_frmSettle.Dispose()
                m_frmSettle = Nothing
            Catch
            End Try
        End If

    End Sub


    'Transaction Hosting Events
    Private m_blnMerchantReceiptNeedsPrinting As Boolean
    Private m_blnCustomerReceiptNeedsPrinting As Boolean
    Private m_strReceiptBaseContent As String

    'When the transaction object returns a receipt, this method will be called
    Private Sub m_taAdapter_ReceiptReturned(receipt As Receipt) Handles m_taAdapter.ReceiptReturned
        'Save the receipt
        m_strReceiptBaseContent = receipt.Text
        'Print the receipt
        If (receipt.SignatureRequired) Then
            'Print only one copy for signature
            m_blnMerchantReceiptNeedsPrinting = False
            m_blnCustomerReceiptNeedsPrinting = True
            RaiseEvent PrintReceipt(Me, New PrintReceiptEventArgs(ReceiptType.MerchantCopy, "MERCHANT COPY" & vbCrLf & vbCrLf & receipt.Text & vbCrLf & vbLf & vbLf & vbLf & "___________________________" & vbCrLf & "SIGNATURE" & vbLf))
        Else
            'Print two copies
            m_blnMerchantReceiptNeedsPrinting = True
            m_blnCustomerReceiptNeedsPrinting = False
            RaiseEvent PrintReceipt(Me, New PrintReceiptEventArgs(ReceiptType.CustomerCopy, "CUSTOMER COPY" & vbCrLf & vbCrLf & receipt.Text))
        End If
    End Sub

    'When an error occurs, this method will be called
    Private Sub m_taAdapter_ErrorOccured(e As [Error]) Handles m_taAdapter.ErrorOccured
        'Set the error message
        Select Case m_intTransactionType
            ' The transaction form exists only during a sale or refund. Other types skip the form,
            ' but TransactionError is still raised for every type.
            Case TransactionType.Sale, TransactionType.Refund
                m_frmTransaction.StatusText = e.ErrorMessage
                m_frmTransaction.StatusType = StatusType.Fail
                m_frmTransaction.StateInTransaction = False
                m_frmTransaction.StateCancelEnabled = True

                'Complete the operation
                m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.TransactionError, e.ErrorMessage, m_decAmount, m_decCashOut))
        End Select

        RaiseEvent TransactionError(Me, New TransactionErrorEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, e.ErrorMessage))
    End Sub

    'While a transaction is processing, there will be various informational messages - these will be displayed
    Private Sub m_taAdapter_NewMessage(message As String) Handles m_taAdapter.NewMessage
        ' Messages are only shown while a sale or refund form is open.
        Select Case m_intTransactionType
            Case TransactionType.Sale, TransactionType.Refund
                m_frmTransaction.StatusText = message
                RaiseEvent TransactionDisplay(Me, New TransactionDisplayEventArgs({message}))
        End Select
    End Sub

    'Handles when a question is asked by the Tyro Terminal
    Private Sub m_taAdapter_QuestionAsked(question As Question) Handles m_taAdapter.QuestionAsked
        ' Only one question form is open at a time. A new question replaces any earlier one.
        If m_frmQuestion IsNot Nothing Then
            'If the question form is loaded, close it
            Try
                m_frmQuestion.Close()
                m_frmQuestion.Dispose()
            Catch
            End Try
            m_frmQuestion = Nothing
        End If

        'Before asking this question, we can display a line or two on the transaction window (like the question itself)
        RaiseEvent TransactionDisplay(Me, New TransactionDisplayEventArgs({question.Text, String.Join(", ", question.Answers)}))

        'Prompt the user for the answer. We use a form here.
        m_frmQuestion = New frmEftposQuestion(question.Text, question.Answers)
        m_frmQuestion.StartPosition = FormStartPosition.Manual
        ' This centres the question over the transaction form, for example X = 100 + (600 - 450) /
        ' 2 = 175. It uses the question form's size before ClientSize is changed below, and needs
        ' m_frmTransaction to be set.
        m_frmQuestion.Location = New Point(CInt(m_frmTransaction.Location.X + (m_frmTransaction.Size.Width - m_frmQuestion.Size.Width) / 2), CInt(m_frmTransaction.Location.Y + (m_frmTransaction.Size.Height - m_frmQuestion.Size.Height) / 2))
        m_frmQuestion.ClientSize = New Size(442, 166)
        ' Show is not modal, so adapter events keep arriving while the question is open. The owner
        ' keeps it above the transaction form.
        m_frmQuestion.Show(m_frmTransaction)
    End Sub

    'When the question is answered, this method is called. This simply takes the answer and passes it back to the terminal adapter object.
    Private Sub m_frmQuestion_QuestionAnswered(sender As Object, e As frmEftposQuestion.EftposQuestionResponseEventArgs) Handles m_frmQuestion.QuestionAnswered
        ' The answer goes to the terminal before the form closes, so closing the form cannot stop
        ' the answer being sent.
        m_taAdapter.AnswerQuestion(e.Response)
        Try
            m_frmQuestion.Close()
            m_frmQuestion.Dispose()
        Catch
        End Try
        m_frmQuestion = Nothing
    End Sub


    'When the transaction object returns a transaction, this method will be called
    Private Sub m_taAdapter_TransactionCompleted(transaction As Transaction) Handles m_taAdapter.TransactionCompleted
        m_strTransactionReference = transaction.ReferenceNumber
        m_strTransactionAuthNo = transaction.AuthorisationCode

        ' Once the transaction has finished, the terminal no longer waits for an answer, so any
        ' open question is closed.
        If m_frmQuestion IsNot Nothing Then
            'If the question form is loaded, close it
            Try
                m_frmQuestion.Close()
                m_frmQuestion.Dispose()
            Catch
            End Try
            m_frmQuestion = Nothing
        End If


        ' The result strings are compared exactly and are case-sensitive. REVERSAL_FAILED is
        ' handled as an approval, so it prints receipts and reports success.
        If transaction.Result = "APPROVED" Or transaction.Result = "REVERSAL_FAILED" Then
            If m_blnMerchantReceiptNeedsPrinting Then
                RaiseEvent PrintReceipt(Me, New PrintReceiptEventArgs(ReceiptType.MerchantCopy, "MERCHANT COPY" & vbCrLf & vbCrLf & m_strReceiptBaseContent))
            End If
            If m_blnCustomerReceiptNeedsPrinting Then
                RaiseEvent PrintReceipt(Me, New PrintReceiptEventArgs(ReceiptType.CustomerCopy, "CUSTOMER COPY" & vbCrLf & vbCrLf & m_strReceiptBaseContent))
            End If

            ' The cash-out amount is formatted as currency in the current culture.
            If m_decCashOut > 0D Then
                m_frmTransaction.StatusText = "Approved (" & m_decCashOut.ToString("C") & " cash out)"
                m_frmTransaction.StatusType = StatusType.Success
            Else
                m_frmTransaction.StatusText = "Approved"
                m_frmTransaction.StatusType = StatusType.Success
            End If
            m_frmTransaction.StateInTransaction = False
            m_frmTransaction.StateCancelEnabled = False

            RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, True, TransactionStatus.Approved, m_strTransactionReference, m_strTransactionAuthNo, 0D))

            ' TransactionComplete has already been raised, so the caller learns of the approval
            ' before this one-second pause.
            Threading.Thread.Sleep(1000)
            m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut))
            ' Only an approval closes the modal form from here. After a cancel, decline or error,
            ' the form stays open with cancel enabled, and the operator closes it through
            ' TransactionCancel.
            m_frmTransaction.DialogResult = DialogResult.OK

        ElseIf transaction.Result = "CANCELLED" Then

            m_frmTransaction.StatusText = transaction.Result
            m_frmTransaction.StatusType = StatusType.Fail
            m_frmTransaction.StateInTransaction = False
            m_frmTransaction.StateCancelEnabled = True

            ' Cancelled and declined results are still reported through TransactionComplete, with
            ' success set to False.
            RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, False, TransactionStatus.Cancelled, m_strTransactionReference, m_strTransactionAuthNo, 0D))

            m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
        Else

            m_frmTransaction.StatusText = transaction.Result
            m_frmTransaction.StatusType = StatusType.Fail
            m_frmTransaction.StateInTransaction = False
            m_frmTransaction.StateCancelEnabled = True

            RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, False, TransactionStatus.Declined, m_strTransactionReference, m_strTransactionAuthNo, 0D))

            m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
        End If

    End Sub


    'Command Processing. Handles sending commands to the terminal, and receiving responses.
    'These events are called from the transaction form in response to user events.

    'Attempts to cancel a transaction
    Private Sub m_frmTransaction_TransactionCancel() Handles m_frmTransaction.TransactionCancel
        ' During a transaction, cancel only asks the terminal to cancel. The outcome still arrives
        ' through TransactionCompleted or ErrorOccured. Outside a transaction, the same button
        ' closes the form.
        If m_frmTransaction.StateInTransaction Then
            m_taAdapter.AttemptCancel()
        Else
            m_frmTransaction.DialogResult = DialogResult.Cancel
        End If
    End Sub

    'Starts the transaction
    Private Sub m_frmTransaction_TransactionStart(decAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean) Handles m_frmTransaction.TransactionStart
        ' The amounts are stored first, so the begin, complete and error events all report the
        ' values entered on the form.
        m_decAmount = decAmount
        m_decCashOut = decCashOut

        m_frmTransaction.StatusText = ""
        m_frmTransaction.StatusType = StatusType.Normal

        Select Case m_intTransactionType
            Case TransactionType.Sale
                'Starts the transaction
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True

                RaiseEvent TransactionBegin(Me, New TransactionBeginEventArgs(m_intTransactionType, m_decAmount, m_decCashOut))

                ' Amounts go to the terminal in whole cents, and Int rounds down, so 12.345
                ' becomes 1234. Amounts of Integer.MaxValue cents (21,474,836.47) or more make
                ' CInt throw OverflowException.
                m_taAdapter.Purchase(CInt(Int(m_decAmount * 100)), CInt(Int(m_decCashOut * 100)))

            Case TransactionType.Refund
                'Starts the transaction
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True

                RaiseEvent TransactionBegin(Me, New TransactionBeginEventArgs(m_intTransactionType, m_decAmount, m_decCashOut))

                ' A refund sends the refund and cash-in as one total, so a refund of 10.00 with
                ' 5.00 cash-in sends 1500 cents.
                m_taAdapter.Refund(CInt(Int(decAmount * 100) + Int(m_decCashOut * 100)))
        End Select

    End Sub

    'Handles the event when the close button is pressed on the settle form
    Private Sub m_frmSettle_TransactionCancel() Handles m_frmSettle.TransactionCancel
        m_frmSettle.DialogResult = DialogResult.Cancel
    End Sub

    'Starts the settlement
    Private Sub m_frmSettle_TransactionStart() Handles m_frmSettle.TransactionStart
        'Start the Settlement
        m_frmSettle.StatusText = "Settlement in progress..."
        m_frmSettle.StatusType = StatusType.Normal
        m_frmSettle.StateCancelEnabled = False
        m_frmSettle.StateInTransaction = True

        ' ManuallySettle returns its result directly. The form state is set before the call and
        ' restored after it.
        Dim re As ISettlementResult = m_taAdapterSettle.ManuallySettle()

        m_frmSettle.StateInTransaction = False
        m_frmSettle.StateCancelEnabled = True

        ' On failure the form stays open with close enabled, so the operator can read the error.
        If re.ErrorOccurred() Then
            m_frmSettle.StatusType = StatusType.Fail
            m_frmSettle.StatusText = re.GetError().GetErrorMessage()
        Else
            m_frmSettle.StatusType = StatusType.Success
            m_frmSettle.StatusText = re.GetMessage()
            'Wait just a little longer so the user gets to see the result before the form closes
            Threading.Thread.Sleep(1000)
            m_frmSettle.DialogResult = DialogResult.OK
        End If
    End Sub


    'Methods
    Public Function PerformRefund(ByVal owner As IWin32Window, ByVal decRefundAmount As Decimal, ByVal decCashIn As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformRefund

        ' The type must be set before the form opens, because every adapter and form handler
        ' branches on it.
        m_intTransactionType = TransactionType.Refund
        ' Clearing the reference and auth here leaves both empty if the transaction does not
        ' complete.
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""

        'Display the refund form
        m_frmTransaction = New frmEftposTransaction(m_strPrompt, m_blnAllowAmount, decRefundAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashIn, blnIsMoto)
        m_frmTransaction.ShowDialog(owner)

        'Retrieve the result from the form
        Dim result As TransactionResult
        ' The result is read before Dispose, while the form can still be used.
        result = m_frmTransaction.Result

        'Close the form
        m_frmTransaction.Close()
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing

        'Return the result
        Return result

    End Function

    Public Function PerformSale(ByVal owner As IWin32Window, ByVal decSaleAmount As Decimal, ByVal decCashOut As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformSale

        ' The type must be set before the form opens, because every adapter and form handler
        ' branches on it.
        m_intTransactionType = TransactionType.Sale
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""

        'Display the sale form
        m_frmTransaction = New frmEftposTransaction(m_strPrompt, m_blnAllowAmount, decSaleAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashOut, blnIsMoto)
        m_frmTransaction.ShowDialog(owner)

        'Retrieve the result from the form
        Dim result As TransactionResult
        result = m_frmTransaction.Result

        'Close the form
        m_frmTransaction.Close()
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing

        'Return the result
        Return result
    End Function


    Public Function PerformSettlement(ByVal owner As IWin32Window) As TransactionResult Implements IEftposProvider.PerformSettlement
        m_intTransactionType = TransactionType.Settlement
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""

        'Display the settle form
        ' The settle form has its own prompt; the till's Prompt stays for later sales and refunds.
        m_frmSettle = New frmEftposSettle("Ready to settle")
        m_frmSettle.ShowDialog(owner)

        'Retrieve the result from the form
        Dim result As TransactionResult
        result = m_frmSettle.Result

        'Close the form
        m_frmSettle.Close()
        m_frmSettle.Dispose()
        m_frmSettle = Nothing

        'Return the result
        Return result
    End Function

    ''' <summary>
    ''' The terminal is not queried here. The result is always Cancelled, with the amounts of the
    ''' last sale or refund.
    ''' </summary>
    Public Function PerformPowerFail(owner As IWin32Window, strLastTransactionRef As String) As TransactionResult Implements IEftposProvider.PerformPowerFail

        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""

        Return New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut)
    End Function

    Public Sub ShowControlPanel(owner As IWin32Window) Implements IEftposProvider.ShowControlPanel

    End Sub

End Class
