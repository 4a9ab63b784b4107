''' <summary>
''' What a till calls to take EFTPOS payments, whichever terminal does the work. Each Perform call
''' shows a modal dialog and returns when the operator closes it.
''' </summary>
Public Interface IEftposProvider
    Event PrintReceipt(sender As Object, e As PrintReceiptEventArgs)
    Event TransactionBegin(sender As Object, e As TransactionBeginEventArgs)
    Event TransactionDisplay(sender As Object, e As TransactionDisplayEventArgs)
    Event TransactionComplete(sender As Object, e As TransactionCompleteEventArgs)
    Event TransactionError(sender As Object, e As TransactionErrorEventArgs)

    Property AllowAmount As Boolean
    Property MaxAmount As Decimal
    ReadOnly Property Amount As Decimal
    Property AllowCashOut As Boolean
    Property MaxCashOut As Decimal
    ReadOnly Property CashOut As Decimal
    Property Prompt As String
    ReadOnly Property TransactionReference As String
    ReadOnly Property TransactionAuth As String
    ReadOnly Property Surcharge As Decimal
    ReadOnly Property LastTransactionType As TransactionType

    Function PerformSale(owner As IWin32Window, decSaleAmount As Decimal, decCashOut As Decimal, blnIsMoto As Boolean) As TransactionResult
    Function PerformRefund(owner As IWin32Window, decRefundAmount As Decimal, decCashIn As Decimal, blnIsMoto As Boolean) As TransactionResult
    Function PerformSettlement(owner As IWin32Window) As TransactionResult
    Function PerformPowerFail(owner As IWin32Window, strLastTransactionRef As String) As TransactionResult
    Sub ShowControlPanel(owner As IWin32Window)
End Interface

Public Enum TransactionType
    Sale
    Refund
    Settlement
    TestTerminal
    PowerFail
End Enum

Public Enum TransactionStatus
    Approved
    Declined
    Cancelled
    TransactionError
End Enum

Public Enum ReceiptType
    CustomerCopy
    MerchantCopy
End Enum

''' <summary>
''' How a dialog colours its status line.
''' </summary>
Public Enum StatusType
    Normal
    Success
    Fail
End Enum
