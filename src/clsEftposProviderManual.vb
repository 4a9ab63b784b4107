Option Strict On
Option Explicit On

Imports PCEFTPOS.EFTClient.IPInterface

''' <summary>
''' Implements the <see cref="IEftposProvider"/> interface for a manual entry fall-back.
''' </summary>
Public Class clsEftposProviderManual
    Implements IEftposProvider, IDisposable

#Region " Event Handlers "

    ''' <summary>
    ''' This event signifies that a receipt has been printed and should be added to I-Series.
    ''' </summary>
    ''' <param name="sender">The object raising this event.</param>
    ''' <param name="e">A <see cref="PrintReceiptEventArgs"/> structure containing the receipt data.</param>
    Public Event PrintReceipt(ByVal sender As Object, ByVal e As PrintReceiptEventArgs) Implements IEftposProvider.PrintReceipt


    ''' <summary>
    ''' This event signifies that a <see cref="TransactionType.Sale"/> or <see cref="TransactionType.Refund"/> was initiated.
    ''' </summary>
    ''' <param name="sender">The object raising this event.</param>
    ''' <param name="e">A <see cref="TransactionBeginEventArgs"/> structure containing the transaction data.</param>
    Public Event TransactionBegin(ByVal sender As Object, ByVal e As TransactionBeginEventArgs) Implements IEftposProvider.TransactionBegin


    ''' <summary>
    ''' This event is raised whenever a string should be displayed to the operator.
    ''' </summary>
    ''' <param name="sender">The object raising this event.</param>
    ''' <param name="e">A <see cref="TransactionDisplayEventArgs"/> structure containing the event data.</param>
    Public Event TransactionDisplay(ByVal sender As Object, ByVal e As TransactionDisplayEventArgs) Implements IEftposProvider.TransactionDisplay


    ''' <summary>
    ''' This event signifies that the transaction was completed, either approved or declined.
    ''' </summary>
    ''' <param name="sender">The object raising this event.</param>
    ''' <param name="e">A <see cref="TransactionCompleteEventArgs"/> structure containing the result.</param>
    Public Event TransactionComplete(ByVal sender As Object, ByVal e As TransactionCompleteEventArgs) Implements IEftposProvider.TransactionComplete


    ''' <summary>
    ''' This event signifies that the transaction has failed due to some unforseen error (communication error, etc).
    ''' </summary>
    ''' <param name="sender">The object raising this event.</param>
    ''' <param name="e">A <see cref="TransactionErrorEventArgs"/> structure containing the data.</param>
    Public Event TransactionError(ByVal sender As Object, ByVal e As TransactionErrorEventArgs) Implements IEftposProvider.TransactionError

#End Region


#Region " Private Variables "

    Private m_blnAllowAmount As Boolean = True
    ''' <summary>
    ''' m_decMaxAmount is passed to the form as the amount limit of both dialogs; zero means no
    ''' limit.
    ''' </summary>
    Private m_decMaxAmount As Decimal

    Private m_decAmount As Decimal

    Private m_blnAllowCashOut As Boolean = False
    ''' <summary>
    ''' This is the value passed to the form as the cash-out limit unless MaxCashOut is changed.
    ''' </summary>
    Private m_decMaxCashOut As Decimal = 1000 'default maximum of $1000

    Private m_decCashOut As Decimal

    ''' <summary>
    ''' This starts as Nothing, so the form receives Nothing unless Prompt has been set first.
    ''' </summary>
    Private m_strPrompt As String

    ''' <summary>
    ''' This provider only ever assigns empty strings here. Every TransactionComplete therefore
    ''' carries an empty reference and auth number.
    ''' </summary>
    Private m_strTransactionReference As String = ""
    Private m_strTransactionAuthNo As String = ""

    Private m_intTransactionType As TransactionType

    ''' <summary>
    ''' WithEvents routes the form's PrintReceipt, TransactionResult, TransactionCancel and
    ''' TransactionStart events to the handlers below. Each Perform call replaces this form.
    ''' </summary>
    Private WithEvents m_frmTransaction As frmEftposTransactionManual

    Private m_blnDisposed As Boolean

#End Region


#Region " Public Properties "

    ''' <summary>
    ''' Determines the ability for an operator to specify a refund amount.
    ''' </summary>
    Property AllowAmount() As Boolean Implements IEftposProvider.AllowAmount
        Get
            Return m_blnAllowAmount
        End Get
        Set(ByVal value As Boolean)
            m_blnAllowAmount = value
        End Set
    End Property


    ''' <summary>
    ''' Gets/Sets the max refund amount allowed by the bank.  This can be set to zero if no restrictions  exist.
    ''' </summary>
    Property MaxAmount() As Decimal Implements IEftposProvider.MaxAmount
        Get
            Return m_decMaxAmount
        End Get
        Set(ByVal value As Decimal)
            ' Only negatives are rejected. Zero is accepted and, per the summary, means no
            ' restriction.
            If value < 0 Then Throw New ArgumentOutOfRangeException("MaxAmount", value, "MaxAmount must be a positive value.")
            m_decMaxAmount = value
        End Set
    End Property


    ''' <summary>
    ''' Gets the refund amount that was agreed to by the operator and the bank.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Amount() As Decimal Implements IEftposProvider.Amount
        Get
            Return m_decAmount
        End Get
    End Property


    ''' <summary>
    ''' Determines the ability for an operator to specify a Cash Out withdrawal.
    ''' </summary>
    Property AllowCashOut() As Boolean Implements IEftposProvider.AllowCashOut
        Get
            Return m_blnAllowCashOut
        End Get
        Set(ByVal value As Boolean)
            m_blnAllowCashOut = value
        End Set
    End Property

    ''' <summary>
    ''' Gets/Sets the max cash out amount allowed by the bank.  This can not be set to zero.
    ''' </summary>
    Property MaxCashOut() As Decimal Implements IEftposProvider.MaxCashOut
        Get
            Return m_decMaxCashOut
        End Get
        Set(ByVal value As Decimal)
            ' Only negatives are rejected. Zero is accepted here despite the summary.
            If value < 0 Then Throw New ArgumentOutOfRangeException("MaxCashOut", value, "MaxCashOut must be a positive value.")
            m_decMaxCashOut = value
        End Set
    End Property

    ''' <summary>
    ''' Gets the cash out amount that was agreed to by the operator and the bank.
    ''' </summary>
    Public ReadOnly Property CashOut() As Decimal Implements IEftposProvider.CashOut
        Get
            Return m_decCashOut
        End Get
    End Property


    ''' <summary>
    ''' The string used when prompting (Yes/No) for an amount.
    ''' </summary>
    Property Prompt() As String Implements IEftposProvider.Prompt
        Get
            Return m_strPrompt
        End Get
        Set(ByVal Value As String)
            ' A null prompt is refused. An empty string is accepted.
            If Value Is Nothing Then Throw New ArgumentNullException("Prompt")
            m_strPrompt = Value
        End Set
    End Property


    ''' <summary>
    ''' Holds a reference returned from the bank.  Extra information about the transaction.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>When performing a refund, this reference should be printed on the I-Series 'Refund Slip'</remarks>
    Public ReadOnly Property TransactionReference() As String Implements IEftposProvider.TransactionReference
        Get
            Return m_strTransactionReference
        End Get
    End Property

    ''' <summary>
    ''' Holds the authorisation code returned from the bank.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks>This authorisation code should be printed on the I-Series 'Refund Slip'</remarks>
    Public ReadOnly Property TransactionAuth() As String Implements IEftposProvider.TransactionAuth
        Get
            Return m_strTransactionAuthNo
        End Get
    End Property


    ''' <summary>
    ''' Gets the Surcharge.  This is only valid after a successful transaction, and only if the banks Surcharge stuff is enabled.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Surcharge() As Decimal Implements IEftposProvider.Surcharge
        Get
            'The manual provider can not support surcharging.
            Return 0
        End Get
    End Property


    ''' <summary>
    ''' Gets the result of the last transaction.
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property LastTransactionType() As TransactionType Implements IEftposProvider.LastTransactionType
        Get
            Return m_intTransactionType
        End Get
    End Property

    ''' <summary>
    ''' A call with blnDisposing False does nothing. The flag makes Destructor run at most once
    ''' however often Dispose is called.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal blnDisposing As Boolean)
        If blnDisposing Then
            If Not m_blnDisposed Then
                m_blnDisposed = True
                Destructor()
            End If
        End If
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

#End Region

    ''' <summary>
    ''' Initializes the <see cref="clsEftposProviderManual"/> class.
    ''' </summary>
    Public Sub New()

    End Sub

    Private Sub Destructor()
        If m_frmTransaction IsNot Nothing Then
            ' Any exception from closing or disposing the form is swallowed, so Dispose does not
            ' throw.
            Try
                m_frmTransaction.Close()
                m_frmTransaction.Dispose()
                m_frmTransaction = Nothing
            Catch
            End Try
        End If
    End Sub


#Region " Event Handlers "

    Private Sub m_frmTransaction_PrintReceipt(ByVal rtType As ReceiptType, ByVal strReceipt As String) Handles m_frmTransaction.PrintReceipt
        RaiseEvent PrintReceipt(Me, New PrintReceiptEventArgs(rtType, strReceipt))
    End Sub

    Private Sub m_frmTransaction_TransactionResult(ByVal strResult As String) Handles m_frmTransaction.TransactionResult
        ' The match is exact and case-sensitive. Any other string falls through with no event, no
        ' status change and the dialog left open.
        Select Case strResult
            Case "APPROVED"
                m_frmTransaction.StatusText = "APPROVED"
                m_frmTransaction.StatusType = StatusType.Success
                m_frmTransaction.StateInTransaction = False
                ' Only an approval disables Cancel. DECLINED and ABORTED leave Cancel enabled.
                m_frmTransaction.StateCancelEnabled = False
                ' Assigning DialogResult on a modal form closes it and returns control from
                ' ShowDialog in PerformSale or PerformRefund. So the till is notified and
                ' CompleteOperation runs before the caller reads Result. The surcharge argument is
                ' always 0, matching the Surcharge property.
                RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, True, TransactionStatus.Approved, m_strTransactionReference, m_strTransactionAuthNo, 0))
                ' This pauses the thread that raised the form's event for 1000 ms before the
                ' dialog result is set, so the dialog stays open with "APPROVED" showing.
                Threading.Thread.Sleep(1000)
                m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut))
                m_frmTransaction.DialogResult = DialogResult.OK
            Case "DECLINED"
                m_frmTransaction.StatusText = "DECLINED"
                m_frmTransaction.StatusType = StatusType.Fail
                m_frmTransaction.StateInTransaction = False
                m_frmTransaction.StateCancelEnabled = True
                RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, False, TransactionStatus.Declined, m_strTransactionReference, m_strTransactionAuthNo, 0))
                m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
                m_frmTransaction.DialogResult = DialogResult.OK
            Case "ABORTED"
                m_frmTransaction.StatusText = "ABORTED"
                m_frmTransaction.StatusType = StatusType.Fail
                m_frmTransaction.StateInTransaction = False
                m_frmTransaction.StateCancelEnabled = True
                RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, False, TransactionStatus.Cancelled, m_strTransactionReference, m_strTransactionAuthNo, 0))
                m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
                m_frmTransaction.DialogResult = DialogResult.OK
        End Select
    End Sub

    Private Sub m_frmTransaction_TransactionCancel() Handles m_frmTransaction.TransactionCancel
        ' A cancel during a transaction reports Cancelled but leaves the dialog open. It also
        ' clears StateInTransaction, so a second cancel reaches the Else branch and closes the
        ' dialog with DialogResult.Cancel.
        If m_frmTransaction.StateInTransaction Then
            m_frmTransaction.StatusText = "Cancelled by operator"
            m_frmTransaction.StatusType = StatusType.Fail
            m_frmTransaction.StateInTransaction = False
            m_frmTransaction.StateCancelEnabled = True
            RaiseEvent TransactionComplete(Me, New TransactionCompleteEventArgs(m_intTransactionType, m_decAmount, m_decCashOut, False, TransactionStatus.Cancelled, m_strTransactionReference, m_strTransactionAuthNo, 0))
            m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
        Else
            m_frmTransaction.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' The amounts entered in the form replace those passed to PerformSale or PerformRefund. Amount
    ''' and CashOut report these values.
    ''' </summary>
    Private Sub m_frmTransaction_TransactionStart(ByVal decAmount As Decimal, ByVal decCashOut As Decimal) Handles m_frmTransaction.TransactionStart
        m_decAmount = decAmount
        m_decCashOut = decCashOut

        m_frmTransaction.StatusText = ""
        m_frmTransaction.StatusType = StatusType.Normal

        ' The Sale and Refund branches are the same. Any other transaction type updates the
        ' amounts and status but raises no TransactionBegin.
        Select Case m_intTransactionType
            Case TransactionType.Sale
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True
                RaiseEvent TransactionBegin(Me, New TransactionBeginEventArgs(m_intTransactionType, m_decAmount, m_decCashOut))

            Case TransactionType.Refund
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True
                RaiseEvent TransactionBegin(Me, New TransactionBeginEventArgs(m_intTransactionType, m_decAmount, m_decCashOut))
        End Select

    End Sub

#End Region


#Region " Public Methods "

    ''' <summary>
    ''' Performs a refund operation.
    ''' </summary>
    ''' <param name="owner">A window that owns this dialog during the operation.</param>
    ''' <param name="decRefundAmount">The amount to refund.</param>
    ''' <param name="decCashIn">Entered from the original sales transaction.</param>
    ''' <param name="blnIsMoto">Should the transaction be processed as a MO/TO.</param>
    ''' <returns>The result of the transaction.</returns>
    ''' <remarks>Will raise events if needed.</remarks>
    Function PerformRefund(ByVal owner As IWin32Window, ByVal decRefundAmount As Decimal, ByVal decCashIn As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformRefund
        Dim objResult As TransactionResult

        m_intTransactionType = TransactionType.Refund
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        m_decAmount = 0
        m_decCashOut = 0

        'create the transaction
        m_frmTransaction = New frmEftposTransactionManual(m_strPrompt, m_blnAllowAmount, decRefundAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashIn)

        'perform the transaction
        m_frmTransaction.ShowDialog(owner)

        'save result
        objResult = m_frmTransaction.Result
        ' Setting the WithEvents field to Nothing also detaches its handlers. A later Dispose then
        ' finds no form and skips Destructor's close.
        m_frmTransaction.Close()
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing

        Return objResult
    End Function

    ''' <summary>
    ''' Performs a sale operation.
    ''' </summary>
    ''' <param name="owner">Window that owns this dialog during the operation.</param>
    ''' <param name="decSaleAmount">The amount to bill.</param>
    ''' <param name="decCashOut">Peforms cash-in.</param>
    ''' <param name="blnIsMoto">Not used by the manual provider.</param>
    ''' <returns>The result of the transaction.</returns>
    ''' <remarks>Will raise events if needed.</remarks>
    Function PerformSale(ByVal owner As IWin32Window, ByVal decSaleAmount As Decimal, ByVal decCashOut As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformSale
        Dim objResult As TransactionResult

        m_intTransactionType = TransactionType.Sale
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        m_decAmount = 0
        m_decCashOut = 0

        'create the transaction
        m_frmTransaction = New frmEftposTransactionManual(m_strPrompt, m_blnAllowAmount, decSaleAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashOut)

        'perform the transaction
        m_frmTransaction.ShowDialog(owner)

        'save result
        objResult = m_frmTransaction.Result
        ' Setting the WithEvents field to Nothing also detaches its handlers. A later Dispose then
        ' finds no form and skips Destructor's close.
        m_frmTransaction.Close()
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing

        Return objResult
    End Function

    ' Not supported on a manual processor
    Function PerformSettlement(owner As IWin32Window) As TransactionResult Implements IEftposProvider.PerformSettlement
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        ' Nothing is shown and no event is raised. The result carries whatever Amount and CashOut
        ' the last transaction left.
        Return New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut)
    End Function

    ' In general, not supported on a manual processor
    Function PerformPowerFail(ByVal owner As IWin32Window, strLastTransactionRef As String) As TransactionResult Implements IEftposProvider.PerformPowerFail
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        ' strLastTransactionRef is ignored. The result is always Cancelled with the last
        ' transaction's amounts.
        Return New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut)
    End Function

    ' Not supported on a manual processor
    Sub ShowControlPanel(ByVal owner As IWin32Window) Implements IEftposProvider.ShowControlPanel
    End Sub

#End Region
End Class
