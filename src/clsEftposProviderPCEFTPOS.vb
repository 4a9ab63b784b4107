' Runs card transactions by putting a hidden terminal-driver form (frmPCEFTPOS) behind one modal
' dialog per operation: sale or refund, settlement, or power-fail check. Each Perform method
' records the requested TransactionType, creates the matching dialog and blocks in ShowDialog. It
' reads the dialog's Result once the dialog closes and then disposes it. While the dialog is open,
' the driver's begin, message, question, completion and error events go to whichever dialog
' matches the stored type and are re-raised to callers as this provider's events. The dialogs'
' start, cancel and answer events call back into the driver. The amount, cash-out, reference,
' authorisation and surcharge fields are shared state, overwritten by those events. A dialog field
' must be assigned before the driver reports on its type, because the handlers use it without
' checking for Nothing.
Option Strict On
Option Explicit On

Imports Valtatia.Logging

''' <summary>
''' Owns one driver form, created in New and closed in Dispose, and at most one live instance of
''' each dialog kind, held in the WithEvents fields.
''' </summary>
Public Class clsEftposProviderPCEFTPOS
    Implements IEftposProvider, IDisposable
    ''' <summary>
    ''' m_blnDisposed makes teardown run at most once, so a second Dispose is harmless. blnDisposing
    ''' is never read, so every call that gets past the flag does the same teardown.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal blnDisposing As Boolean)
        If Not m_blnDisposed Then
            m_blnDisposed = True
            Destructor()
        End If
    End Sub
    ''' <summary>
    ''' Suppressing finalization tells the GC not to queue this object for a finalizer once teardown
    ''' has already run.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' All five events are raised with this provider as sender. Four of them pass the driver's own
    ''' event args through unchanged; TransactionDisplay builds new args from the driver's message
    ''' or question text.
    ''' </summary>
    Public Event PrintReceipt(ByVal Sender As Object, ByVal e As PrintReceiptEventArgs) Implements IEftposProvider.PrintReceipt
    Public Event TransactionBegin(ByVal Sender As Object, ByVal E As TransactionBeginEventArgs) Implements IEftposProvider.TransactionBegin
    Public Event TransactionDisplay(Sender As Object, e As TransactionDisplayEventArgs) Implements IEftposProvider.TransactionDisplay
    Public Event TransactionComplete(ByVal Sender As Object, ByVal E As TransactionCompleteEventArgs) Implements IEftposProvider.TransactionComplete
    Public Event TransactionError(ByVal Sender As Object, ByVal e As TransactionErrorEventArgs) Implements IEftposProvider.TransactionError

    ''' <summary>
    ''' The Handles clauses below bind to whatever object these fields hold. Assigning a form
    ''' attaches its events, and setting the field to Nothing detaches them, so each Perform
    ''' method's assignment is what wires its dialog to this class.
    ''' </summary>
    Private WithEvents m_objPCEFTPOS As frmPCEFTPOS
    Private WithEvents m_frmTransaction As frmEftposTransaction
    Private WithEvents m_frmSettle As frmEftposSettle
    Private WithEvents m_frmQuestion As frmEftposQuestion
    Private WithEvents m_frmPowerFail As frmEftposPowerFail
    Private m_blnAllowAmount As Boolean = True ' Allows the user to edit the amount in the transaction screen
    ''' <summary>
    ''' This starts at zero unless it is set. PerformSale and PerformRefund pass it to the
    ''' transaction form as the amount limit.
    ''' </summary>
    Private m_decMaxAmount As Decimal ' Maximum amount allowed to transact
    Private m_decAmount As Decimal ' Amount that has been transacted
    Private m_blnAllowCashOut As Boolean = False ' Allows the user to have some of the transacted amount taken as cash
    Private m_decMaxCashOut As Decimal = 1000 ' Maximum amount allowed for cash out
    Private m_decCashOut As Decimal ' Amount taken as cash out
    Private m_strPrompt As String ' Prompt for transaction screen
    ''' <summary>
    ''' The reference, authorisation and surcharge are cleared at every driver TransactionBegin and
    ''' in PerformSettlement. They are filled in again only when a completion arrives.
    ''' </summary>
    Private m_strTransactionReference As String = "" ' Transaction Reference returned by Eftpos provider
    Private m_strTransactionAuthNo As String = "" ' Transaction authorisation returned by Eftpos provider
    Private m_decSurcharge As Decimal ' Transaction surcharge returned by Eftpos provider
    ''' <summary>
    ''' This selects which dialog receives driver messages, questions and completions. Each Perform
    ''' method sets it before showing its dialog, and a completion replaces it with the type the
    ''' driver reported.
    ''' </summary>
    Private m_intTransactionType As TransactionType ' Last transaction type
    Private m_blnDisposed As Boolean

    Public Property AllowAmount As Boolean Implements IEftposProvider.AllowAmount
        Get
            Return m_blnAllowAmount
        End Get
        Set(value As Boolean)
            m_blnAllowAmount = value
        End Set
    End Property

    Public Property MaxAmount As Decimal Implements IEftposProvider.MaxAmount
        Get
            Return m_decMaxAmount
        End Get
        Set(value As Decimal)
            ' Zero passes this check; only values below zero throw.
            If value < 0 Then Throw New ArgumentOutOfRangeException("MaxAmount", value, "MaxAmount must be a positive value.")
            m_decMaxAmount = value
        End Set
    End Property

    ''' <summary>
    ''' TransactionStart seeds this from the form's entry, and a completion then overwrites it with
    ''' the amount the terminal reported.
    ''' </summary>
    Public ReadOnly Property Amount As Decimal Implements IEftposProvider.Amount
        Get
            Return m_decAmount
        End Get
    End Property

    Public Property AllowCashOut As Boolean Implements IEftposProvider.AllowCashOut
        Get
            Return m_blnAllowCashOut
        End Get
        Set(value As Boolean)
            m_blnAllowCashOut = value
        End Set
    End Property

    Public Property MaxCashOut As Decimal Implements IEftposProvider.MaxCashOut
        Get
            Return m_decMaxCashOut
        End Get
        Set(value As Decimal)
            If value < 0 Then Throw New ArgumentOutOfRangeException("MaxCashOut", value, "MaxCashOut must be a positive value.")
            m_decMaxCashOut = value
        End Set
    End Property

    Public ReadOnly Property CashOut As Decimal Implements IEftposProvider.CashOut
        Get
            Return m_decCashOut
        End Get
    End Property

    Public Property Prompt As String Implements IEftposProvider.Prompt
        Get
            Return m_strPrompt
        End Get
        Set(value As String)
            ' The field starts as Nothing, so until this setter runs the transaction form is built
            ' with a Nothing prompt.
            If value Is Nothing Then Throw New ArgumentNullException("Prompt")
            m_strPrompt = value
        End Set
    End Property

    ''' <summary>
    ''' PerformPowerFail also seeds this with the caller's reference, which the power-fail start
    ''' handler then sends to CheckPowerFail.
    ''' </summary>
    Public ReadOnly Property TransactionReference As String Implements IEftposProvider.TransactionReference
        Get
            Return m_strTransactionReference
        End Get
    End Property

    Public ReadOnly Property TransactionAuth As String Implements IEftposProvider.TransactionAuth
        Get
            Return m_strTransactionAuthNo
        End Get
    End Property

    Public ReadOnly Property Surcharge As Decimal Implements IEftposProvider.Surcharge
        Get
            Return m_decSurcharge
        End Get
    End Property

    ''' <summary>
    ''' This holds the requested type until a completion replaces it with e.Type.
    ''' </summary>
    Public ReadOnly Property LastTransactionType As TransactionType Implements IEftposProvider.LastTransactionType
        Get
            Return m_intTransactionType
        End Get
    End Property

    ''' <summary>
    ''' CreateControl makes the hidden driver form create its handle without showing it, so the form
    ''' is ready before the first Perform call uses it.
    ''' </summary>
    Public Sub New()
        Log.LogDebug("Creating PCEFTPOS form")
        m_objPCEFTPOS = New frmPCEFTPOS
        m_objPCEFTPOS.CreateControl()
    End Sub

    ''' <summary>
    ''' Each dialog that is still open is closed and disposed before the driver form, and each one
    ''' has its own Try, so a failure in one does not stop the rest. Setting each field to Nothing
    ''' also unhooks its WithEvents handlers.
    ''' </summary>
    Private Sub Destructor()
        Log.LogDebug("Destroying PCEFTPOS form")
        If m_frmQuestion IsNot Nothing Then
            ' Make sure question form is closed
            Try
                m_frmQuestion.Close()
                m_frmQuestion.Dispose()
                m_frmQuestion = Nothing
            Catch
                ' Just ignore the exception
            End Try
        End If
        If m_frmTransaction IsNot Nothing Then
            ' Make sure transaction form is closed
            Try
                m_frmTransaction.Close()
                m_frmTransaction.Dispose()
                m_frmTransaction = Nothing
            Catch
                ' Just ignore the exception
            End Try
        End If
        If m_frmSettle IsNot Nothing Then
            ' Make sure settle form is closed
            Try
                m_frmSettle.Close()
                m_frmSettle.Dispose()
                m_frmSettle = Nothing
            Catch
                ' Just ignore the exception
            End Try
        End If
        If m_frmPowerFail IsNot Nothing Then
            ' Make sure power fail form is closed
            Try
                m_frmPowerFail.Close()
                m_frmPowerFail.Dispose()
                m_frmPowerFail = Nothing
            Catch
                ' Just ignore the exception
            End Try
        End If
        If m_objPCEFTPOS IsNot Nothing Then
            Try
                m_objPCEFTPOS.Close()
                m_objPCEFTPOS.Dispose()
                m_objPCEFTPOS = Nothing
            Catch
            End Try
        End If
    End Sub

    Private Sub m_objPCEFTPOS_PrintReceipt(sender As Object, e As PrintReceiptEventArgs) Handles m_objPCEFTPOS.PrintReceipt
        ' The null-conditional operator means a Nothing e is logged as "<null>" instead of
        ' throwing. The args are forwarded unchanged.
        Log.LogDebug($"PrintReceipt({If(e?.Type.ToString(), "<null>")}) in PCEFTPOS provider")
        RaiseEvent PrintReceipt(Me, e)
        Log.LogDebug($"PrintReceipt({If(e?.Type.ToString(), "<null>")}) in PCEFTPOS provider done")
    End Sub

    ''' <summary>
    ''' Clearing the last result here keeps a stale reference, authorisation or surcharge from an
    ''' earlier operation from being reported for this one. The branch uses the driver-reported
    ''' e.Type, not the stored type, and the matching dialog field must be non-Nothing or the
    ''' property writes throw.
    ''' </summary>
    Private Sub m_objPCEFTPOS_TransactionBegin(ByVal Sender As Object, ByVal e As TransactionBeginEventArgs) Handles m_objPCEFTPOS.TransactionBegin
        Log.LogDebug("m_objPCEFTPOS.TransactionBegin")
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        m_decSurcharge = 0
        Select Case e.Type
            Case TransactionType.Sale, TransactionType.Refund
                ' State the sale has started
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True
            Case TransactionType.Settlement
                ' State settlement has started
                m_frmSettle.StateInTransaction = True
                m_frmSettle.StateCancelEnabled = True
            ' Settlement and TestTerminal share m_frmSettle because PerformSettlement runs the
            ' terminal test inside the settle dialog.
            Case TransactionType.TestTerminal
                ' State terminal test has started
                m_frmSettle.StateInTransaction = True
                m_frmSettle.StateCancelEnabled = True
        End Select
        ' A type outside the listed cases, such as PowerFail, still raises TransactionBegin; only
        ' the dialog update is skipped.
        Log.LogDebug($"TransactionBegin({e?.Type})")
        RaiseEvent TransactionBegin(Me, e)
    End Sub

    ''' <summary>
    ''' The results are copied first so that handlers of the public TransactionComplete event can
    ''' already read Amount, CashOut, TransactionReference, TransactionAuth and Surcharge. The
    ''' branch is chosen by the stored type and only then replaced by e.Type, so a completion whose
    ''' type differs from the request moves later messages and completions to the reported type's
    ''' branch. A stored type outside the four cases updates the fields but shows nothing and raises
    ''' no event.
    ''' </summary>
    Private Sub m_objPCEFTPOS_TransactionComplete(ByVal Sender As Object, ByVal e As TransactionCompleteEventArgs) Handles m_objPCEFTPOS.TransactionComplete
        Log.LogDebug("m_objPCEFTPOS.TransactionComplete")
        ' Get eftpos amount and cash out
        m_decAmount = e.Amount
        m_decCashOut = e.CashOut
        ' Get transaction reference
        m_strTransactionReference = e.Reference
        m_strTransactionAuthNo = e.AuthNo
        ' Get surcharge
        m_decSurcharge = e.Surcharge
        ' Display result, complete operation and send result event to user
        Select Case m_intTransactionType
            Case TransactionType.Sale, TransactionType.Refund
                ' Get the transaction type
                m_intTransactionType = e.Type
                If e.Success Then
                    ' The test reads e.CashOut, but the text uses m_decCashOut, which holds the
                    ' same value after the copy above. For example, a CashOut of 20 shows
                    ' "Approved (" plus 20 in the current culture's currency format plus " cash
                    ' out)".
                    If e.CashOut > 0 Then m_frmTransaction.StatusText = "Approved (" + m_decCashOut.ToString("C") + " cash out)" Else m_frmTransaction.StatusText = "Approved"
                    ' Show the user that transaction is okay
                    m_frmTransaction.StatusType = StatusType.Success
                    ' State the sale has ended
                    m_frmTransaction.StateInTransaction = False
                    m_frmTransaction.StateCancelEnabled = False
                    ' Raise event and close form. Wait one second so user can read result on screen
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    ' The public event fires before the dialog is finished. The one-second Sleep
                    ' blocks the thread running this handler. CompleteOperation then records the
                    ' Approved result, and DialogResult OK ends the ShowDialog call in PerformSale
                    ' or PerformRefund.
                    RaiseEvent TransactionComplete(Me, e)
                    Threading.Thread.Sleep(1000)
                    m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut))
                    m_frmTransaction.DialogResult = DialogResult.OK
                Else
                    ' Show the user that something went wrong
                    m_frmTransaction.StatusType = StatusType.Fail
                    ' Transaction has ended so allow the form to be closed
                    m_frmTransaction.StateInTransaction = False
                    ' On a decline no DialogResult is set, so the dialog stays open showing the
                    ' failure with Cancel enabled. The operator can then start again, which clears
                    ' the status, or cancel, which closes the dialog because StateInTransaction is
                    ' now False.
                    m_frmTransaction.StateCancelEnabled = True
                    m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                End If
            Case TransactionType.Settlement
                ' Get the transaction type
                m_intTransactionType = e.Type
                If e.Success Then
                    ' Show the user that transaction is okay
                    m_frmSettle.StatusType = StatusType.Success
                    ' State the sale has ended
                    m_frmSettle.StateInTransaction = False
                    m_frmSettle.StateCancelEnabled = False
                    ' Raise event and close form. Wait one second so user can read result on screen
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                    Threading.Thread.Sleep(1000)
                    m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut))
                    m_frmSettle.DialogResult = DialogResult.OK
                Else
                    ' Show the user that something went wrong
                    m_frmSettle.StatusType = StatusType.Fail
                    ' Transaction has ended so allow the form to be closed
                    m_frmSettle.StateInTransaction = False
                    m_frmSettle.StateCancelEnabled = True
                    m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                End If
            Case TransactionType.TestTerminal
                ' Get the transaction type
                m_intTransactionType = e.Type
                ' A successful test neither raises an event nor closes the dialog. Settlement
                ' carries on only through SettlementReady and the settle form's TransactionStart
                ' handler, which calls DoSettlement.
                If e.Success Then
                    ' Show the user that transaction is okay
                    m_frmSettle.StatusType = StatusType.Success
                    ' State the test has ended
                    m_frmSettle.StateInTransaction = False
                    m_frmSettle.StateCancelEnabled = False
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                Else
                    ' Show the user that something went wrong
                    m_frmSettle.StatusType = StatusType.Fail
                    ' Transaction has ended so allow the form to be closed
                    m_frmSettle.StateInTransaction = False
                    m_frmSettle.StateCancelEnabled = True
                    m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                End If
            ' Here both outcomes close the dialog after a one-second pause: an approval returns OK
            ' and a decline returns Cancel. Each one raises TransactionComplete first.
            Case TransactionType.PowerFail
                ' Get the transaction type
                m_intTransactionType = e.Type
                If e.Success Then
                    If e.CashOut > 0 Then m_frmPowerFail.StatusText = "Approved (" + m_decCashOut.ToString("C") + " cash out)" Else m_frmPowerFail.StatusText = "Approved"
                    ' Show the user that transaction is okay
                    m_frmPowerFail.StatusType = StatusType.Success
                    ' Raise event and close form. Wait one second so user can read result on screen
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                    Threading.Thread.Sleep(1000)
                    m_frmPowerFail.CompleteOperation(New TransactionResult(TransactionStatus.Approved, m_decAmount, m_decCashOut))
                    m_frmPowerFail.DialogResult = DialogResult.OK
                Else
                    ' Show the user that something went wrong
                    m_frmPowerFail.StatusText = "Declined"
                    m_frmPowerFail.StatusType = StatusType.Fail
                    Log.LogDebug($"TransactionComplete({If(e?.Type.ToString(), "<null>")}, {If(e?.Success.ToString(), "<null>")})")
                    RaiseEvent TransactionComplete(Me, e)
                    Threading.Thread.Sleep(1000)
                    m_frmPowerFail.CompleteOperation(New TransactionResult(TransactionStatus.Declined, m_decAmount, m_decCashOut))
                    m_frmPowerFail.DialogResult = DialogResult.Cancel
                End If
        End Select
    End Sub

    ''' <summary>
    ''' Unlike completion, this handler branches on the driver-reported e.Type. The first three
    ''' branches show the error, record a TransactionError result that carries the text, and leave
    ''' the dialog open with Cancel enabled.
    ''' </summary>
    Private Sub m_objPCEFTPOS_TransactionError(ByVal Sender As Object, ByVal e As TransactionErrorEventArgs) Handles m_objPCEFTPOS.TransactionError
        Log.LogDebug("m_objPCEFTPOS.TransactionError")
        Select Case e.Type
            Case TransactionType.Sale, TransactionType.Refund
                ' Show the user that something went wrong
                m_frmTransaction.StatusText = e.ErrorText
                m_frmTransaction.StatusType = StatusType.Fail
                ' Transaction has ended so allow the form to be closed
                m_frmTransaction.StateInTransaction = False
                m_frmTransaction.StateCancelEnabled = True
                m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.TransactionError, e.ErrorText, m_decAmount, m_decCashOut))
                Log.LogDebug($"TransactionError({If(e?.Type.ToString(), "<null>")}, {If(e?.ErrorText, "<null>")})")
                RaiseEvent TransactionError(Me, e)
            Case TransactionType.Settlement
                ' Show the user that something went wrong
                m_frmSettle.StatusText = e.ErrorText
                m_frmSettle.StatusType = StatusType.Fail
                ' Transaction has ended so allow the form to be closed
                m_frmSettle.StateInTransaction = False
                m_frmSettle.StateCancelEnabled = True
                m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.TransactionError, e.ErrorText, m_decAmount, m_decCashOut))
                Log.LogDebug($"TransactionError({If(e?.Type.ToString(), "<null>")}, {If(e?.ErrorText, "<null>")})")
                RaiseEvent TransactionError(Me, e)
            Case TransactionType.TestTerminal
                ' Show the user that something went wrong
                If String.IsNullOrEmpty(e.ErrorText) Then m_frmSettle.StatusText = "Terminal test failed" Else m_frmSettle.StatusText = e.ErrorText
                m_frmSettle.StatusType = StatusType.Fail
                ' Transaction has ended so allow the form to be closed
                m_frmSettle.StateInTransaction = False
                m_frmSettle.StateCancelEnabled = True
                m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.TransactionError, e.ErrorText, m_decAmount, m_decCashOut))
                Log.LogDebug($"TransactionError({If(e?.Type.ToString(), "<null>")}, {If(e?.ErrorText, "<null>")})")
                RaiseEvent TransactionError(Me, e)
            ' The power-fail branch only updates the dialog; it records no result and raises no
            ' TransactionError event.
            Case TransactionType.PowerFail
                ' Transaction has ended so allow the form to be closed
                m_frmPowerFail.StateInTransaction = False
                m_frmPowerFail.StateCancelEnabled = True
                ' Show the user that something went wrong
                m_frmPowerFail.StatusText = e.ErrorText
                m_frmPowerFail.StatusType = StatusType.Fail
        End Select
    End Sub

    ''' <summary>
    ''' The display event is raised before the dialog is touched, so callers see every message even
    ''' when the stored type matches no dialog. The handler reads e.Message directly, so a Nothing e
    ''' throws at that point, even though the log line tolerates it.
    ''' </summary>
    Private Sub m_objPCEFTPOS_MessageUpdated(sender As Object, e As MessageUpdatedEventArgs) Handles m_objPCEFTPOS.MessageUpdated
        Log.LogDebug($"m_objPCEFTPOS.MessageUpdated {If(e?.Message, "<null>")}")
        ' Show message
        RaiseEvent TransactionDisplay(Me, New TransactionDisplayEventArgs(New String() {e.Message}))
        Select Case m_intTransactionType
            Case TransactionType.Sale, TransactionType.Refund
                m_frmTransaction.StatusText = e.Message
            Case TransactionType.Settlement
                m_frmSettle.StatusText = e.Message
            Case TransactionType.TestTerminal
                m_frmSettle.StatusText = e.Message
            Case TransactionType.PowerFail
                m_frmPowerFail.StatusText = e.Message
        End Select
    End Sub

    Private Sub m_objPCEFTPOS_QuestionAsked(sender As Object, e As QuestionAskedEventArgs) Handles m_objPCEFTPOS.QuestionAsked
        Log.LogDebug($"m_objPCEFTPOS.QuestionAsked {If(e?.Question, "<null>")}")
        ' Show question
        RaiseEvent TransactionDisplay(Me, New TransactionDisplayEventArgs(New String() {e.Question, String.Join(", ", e.Responses)}))
        m_frmQuestion = New frmEftposQuestion(e.Question, e.Responses)
        If m_frmTransaction IsNot Nothing Then
            m_frmQuestion.StartPosition = FormStartPosition.Manual
            ' This centres the question over the transaction dialog. For a dialog at X=100 with
            ' Width 600 and a question Width of 450, X = 100 + (600 - 450) / 2 = 175. The /
            ' operator gives a Double, and CInt rounds it back to an integer. The question's size
            ' used here is the one it has before ClientSize is set below.
            m_frmQuestion.Location = New Point(CInt(m_frmTransaction.Location.X + (m_frmTransaction.Size.Width - m_frmQuestion.Size.Width) / 2), CInt(m_frmTransaction.Location.Y + (m_frmTransaction.Size.Height - m_frmQuestion.Size.Height) / 2))
        End If
        ' The fixed client size is applied after the position has been worked out, so it does not
        ' feed into the centring above.
        m_frmQuestion.ClientSize = New Size(442, 166)
        ' Show is modeless, so the owning dialog's ShowDialog loop keeps running while the
        ' question is up. Passing the owner keeps the question above that dialog. Case Else shows
        ' it with no owner.
        Select Case m_intTransactionType
            Case TransactionType.Sale, TransactionType.Refund
                m_frmQuestion.Show(m_frmTransaction)
            Case TransactionType.Settlement
                m_frmQuestion.Show(m_frmSettle)
            Case TransactionType.TestTerminal
                m_frmQuestion.Show(m_frmSettle)
            Case TransactionType.PowerFail
                m_frmQuestion.Show(m_frmPowerFail)
            Case Else
                ' Should never get here, just avoiding the compiler warning
                m_frmQuestion.Show()
        End Select
    End Sub

    ''' <summary>
    ''' Clearing StateInTransaction makes a later cancel on the settle form close the dialog,
    ''' instead of sending CancelTransaction to the terminal. m_frmSettle must be assigned when this
    ''' fires.
    ''' </summary>
    Private Sub m_objPCEFTPOS_SettlementReady() Handles m_objPCEFTPOS.SettlementReady
        m_frmSettle.StateInTransaction = False
        m_frmSettle.StatusText = "Ready to settle"
    End Sub

    ''' <summary>
    ''' The answer goes to the driver before the question form is closed. The field is cleared
    ''' outside the Try, so its handlers are detached even if Close or Dispose throws.
    ''' </summary>
    Private Sub m_frmQuestion_QuestionAnswered(sender As Object, e As frmEftposQuestion.EftposQuestionResponseEventArgs) Handles m_frmQuestion.QuestionAnswered
        Log.LogDebug($"m_frmQuestion.QuestionAnswered {If(e?.Response, "<null>")}")
        ' Send response to eftpos
        m_objPCEFTPOS.AnswerQuestion(e.Response)
        ' Close form
        Try
            m_frmQuestion.Close()
            m_frmQuestion.Dispose()
        Catch
            ' Do Nothing
        End Try
        m_frmQuestion = Nothing
    End Sub

    ''' <summary>
    ''' In the middle of a transaction, this asks the terminal to cancel and records a Cancelled
    ''' result, but sets no DialogResult. A later completion or error from the driver can therefore
    ''' still update the dialog. Outside a transaction, cancel just closes the dialog.
    ''' </summary>
    Private Sub m_frmTransaction_TransactionCancel() Handles m_frmTransaction.TransactionCancel
        Log.LogDebug("m_frmTransaction.TransactionCancel")
        If m_frmTransaction.StateInTransaction Then
            ' Request a cancel transaction if we are currenly processing a sale
            m_objPCEFTPOS.CancelTransaction()
            m_frmTransaction.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
        Else
            ' If not, just cancel the form.
            m_frmTransaction.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' The amounts come from the form, where the operator may have edited them when AllowAmount is
    ''' set. They replace the amounts originally passed to PerformSale or PerformRefund. The status
    ''' is reset, so a retry after a decline starts from a clean status.
    ''' </summary>
    Private Sub m_frmTransaction_TransactionStart(decAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean) Handles m_frmTransaction.TransactionStart
        Log.LogDebug("m_frmTransaction.TransactionStart")
        ' Get amount from form
        m_decAmount = decAmount
        m_decCashOut = decCashOut
        ' Remove any error from previous sale
        m_frmTransaction.StatusText = ""
        m_frmTransaction.StatusType = StatusType.Normal
        Select Case m_intTransactionType
            Case TransactionType.Sale
                ' State the sale has started
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True
                ' Do the sale for amount obtained from TransactionPrompt form
                m_objPCEFTPOS.BeginSale(decAmount, decCashOut, blnIsMoto)
            ' The refund call passes only the amount and the cash-out; blnIsMoto goes no further
            ' than the sale branch.
            Case TransactionType.Refund
                ' State the sale has started
                m_frmTransaction.StateInTransaction = True
                m_frmTransaction.StateCancelEnabled = True
                m_objPCEFTPOS.BeginRefund(m_decAmount, m_decCashOut)
        End Select
    End Sub

    ''' <summary>
    ''' This mirrors the transaction cancel: it asks the terminal to cancel while a settlement or
    ''' test is running, and otherwise closes the dialog with Cancel.
    ''' </summary>
    Private Sub m_frmSettle_TransactionCancel() Handles m_frmSettle.TransactionCancel
        If m_frmSettle.StateInTransaction Then
            ' Cancel anything currently processing
            m_objPCEFTPOS.CancelTransaction()
            m_frmSettle.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
        Else
            m_frmSettle.DialogResult = DialogResult.Cancel
        End If
    End Sub

    ''' <summary>
    ''' Only the in-transaction flag is set here; the status text and cancel state stay as the
    ''' earlier test or SettlementReady left them.
    ''' </summary>
    Private Sub m_frmSettle_TransactionStart() Handles m_frmSettle.TransactionStart
        ' State the settle has started
        m_frmSettle.StateInTransaction = True
        ' Do the settlement
        m_objPCEFTPOS.DoSettlement("S")
    End Sub

    ''' <summary>
    ''' The type is set again here so that messages and the completion for the check go to the
    ''' power-fail dialog. Cancel is disabled while the check runs. The reference passed on is the
    ''' one PerformPowerFail stored.
    ''' </summary>
    Private Sub m_frmPowerFail_TransactionStart() Handles m_frmPowerFail.TransactionStart
        Log.LogDebug("m_frmPowerFail.TransactionStart")
        m_intTransactionType = TransactionType.PowerFail
        ' State the powerfail has started
        m_frmPowerFail.StateInTransaction = True
        m_frmPowerFail.StateCancelEnabled = False
        m_frmPowerFail.StatusText = "Checking last transaction..."
        m_frmPowerFail.StatusType = StatusType.Normal
        ' Check power failure
        m_objPCEFTPOS.CheckPowerFail(m_strTransactionReference)
    End Sub

    ''' <summary>
    ''' Cancel always records a Cancelled result and closes the dialog; no cancel request is sent to
    ''' the terminal.
    ''' </summary>
    Private Sub m_frmPowerFail_TransactionCancel() Handles m_frmPowerFail.TransactionCancel
        Log.LogDebug("m_frmPowerFail.TransactionCancel")
        m_frmPowerFail.CompleteOperation(New TransactionResult(TransactionStatus.Cancelled, m_decAmount, m_decCashOut))
        m_frmPowerFail.DialogResult = DialogResult.Cancel
    End Sub

    ''' <summary>
    ''' decCashIn fills the form's cash-out slot. The call blocks in ShowDialog until a handler sets
    ''' DialogResult or the form closes. Result is read before Close and Dispose. The log line
    ''' tolerates a Nothing result, and the method returns it unchanged.
    ''' </summary>
    Public Function PerformRefund(ByVal owner As IWin32Window, ByVal decRefundAmount As Decimal, ByVal decCashIn As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformRefund
        Log.LogDebug("PerformRefund")
        m_intTransactionType = TransactionType.Refund
        ' The refund amount is the form's starting amount; MaxAmount is its limit.
        m_frmTransaction = New frmEftposTransaction(m_strPrompt, m_blnAllowAmount, decRefundAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashIn, blnIsMoto)
        ' Display refund amount screen
        Dim trResult As TransactionResult
        m_frmTransaction.ShowDialog(owner)
        trResult = m_frmTransaction.Result
        m_frmTransaction.Close()
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing
        Log.LogDebug($"PerformRefund({If(trResult?.Result.ToString(), "<null>")}) done")
        Return trResult
    End Function

    ''' <summary>
    ''' This follows the same flow as PerformRefund, except that Close runs before Result is read;
    ''' Dispose still comes after the read.
    ''' </summary>
    Public Function PerformSale(ByVal owner As IWin32Window, ByVal decSaleAmount As Decimal, ByVal decCashOut As Decimal, ByVal blnIsMoto As Boolean) As TransactionResult Implements IEftposProvider.PerformSale
        Log.LogDebug("PerformSale")
        m_intTransactionType = TransactionType.Sale
        m_frmTransaction = New frmEftposTransaction(m_strPrompt, m_blnAllowAmount, decSaleAmount, m_decMaxAmount, m_blnAllowCashOut, m_decMaxCashOut, decCashOut, blnIsMoto)
        ' Display sale amount screen
        Dim trResult As TransactionResult
        m_frmTransaction.ShowDialog(owner)
        m_frmTransaction.Close()
        trResult = m_frmTransaction.Result
        m_frmTransaction.Dispose()
        m_frmTransaction = Nothing
        Log.LogDebug($"PerformSale({If(trResult?.Result.ToString(), "<null>")}) done")
        Return trResult
    End Function

    ''' <summary>
    ''' The result fields are cleared up front, so a settlement does not report the reference of an
    ''' earlier sale.
    ''' </summary>
    Public Function PerformSettlement(ByVal owner As IWin32Window) As TransactionResult Implements IEftposProvider.PerformSettlement
        Log.LogDebug("PerformSettlement")
        Dim trResult As TransactionResult = Nothing

        m_intTransactionType = TransactionType.Settlement
        m_strTransactionReference = ""
        m_strTransactionAuthNo = ""
        m_decSurcharge = 0

        ' The settle form has its own prompt; the till's Prompt stays for later sales and refunds.
        Log.LogDebug("New frmEftposSettle")
        ' m_frmSettle must be assigned before TestTerminal is called, because the driver's begin,
        ' message and completion handlers for the test write straight to it.
        m_frmSettle = New frmEftposSettle("Please wait...")
        ' State the settle has started
        m_frmSettle.StateInTransaction = True

        ' The test is started before ShowDialog, so its first events may arrive while the dialog
        ' is still being shown.
        Log.LogDebug("TestTerminal")
        ' Test the terminal before settling
        m_objPCEFTPOS.TestTerminal()

        Log.LogDebug("ShowDialog")
        ' Display settlement screen
        m_frmSettle.ShowDialog(owner)
        ' Whatever Result holds when the dialog closes is returned; for a successful test it is
        ' set only if the later settlement reaches CompleteOperation.
        trResult = m_frmSettle.Result
        m_frmSettle.Close()
        m_frmSettle.Dispose()
        m_frmSettle = Nothing
        Log.LogDebug($"PerformSettlement({If(trResult?.Result.ToString(), "<null>")}) done")
        Return trResult
    End Function

    ''' <summary>
    ''' Only the reference is seeded here; the authorisation and surcharge keep their earlier values
    ''' until a TransactionBegin or a completion changes them.
    ''' </summary>
    Public Function PerformPowerFail(ByVal owner As IWin32Window, ByVal strLastTransactionRef As String) As TransactionResult Implements IEftposProvider.PerformPowerFail
        Log.LogDebug("PerformPowerFail")
        Dim trResult As TransactionResult = Nothing

        m_intTransactionType = TransactionType.PowerFail
        m_strTransactionReference = strLastTransactionRef

        ' The check itself starts only when this dialog raises TransactionStart, which is handled
        ' above.
        m_frmPowerFail = New frmEftposPowerFail
        ' Display power fail check screen
        m_frmPowerFail.ShowDialog(owner)
        trResult = m_frmPowerFail.Result
        m_frmPowerFail.Close()
        m_frmPowerFail.Dispose()
        m_frmPowerFail = Nothing
        Log.LogDebug($"PerformPowerFail({If(trResult?.Result.ToString(), "<null>")}) done")
        Return trResult
    End Function

    ''' <summary>
    ''' The owner argument is not used; the driver form shows its own panel.
    ''' </summary>
    Public Sub ShowControlPanel(owner As IWin32Window) Implements IEftposProvider.ShowControlPanel
        Log.LogDebug("ShowControlPanel")
        m_objPCEFTPOS.ShowControlPanel()
    End Sub
End Class
