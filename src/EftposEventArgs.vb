''' <summary>
''' A receipt to print, and which copy it is.
''' </summary>
Public Class PrintReceiptEventArgs
    Inherits EventArgs
    Public ReadOnly Property Type As ReceiptType
    Public ReadOnly Property Receipt As String

    Public Sub New(rtType As ReceiptType, strReceipt As String)
        Type = rtType
        Receipt = strReceipt
    End Sub
End Class

''' <summary>
''' A transaction has started on the terminal.
''' </summary>
Public Class TransactionBeginEventArgs
    Inherits EventArgs
    Public ReadOnly Property Type As TransactionType
    Public ReadOnly Property Amount As Decimal
    Public ReadOnly Property CashOut As Decimal

    Public Sub New(intType As TransactionType, decAmount As Decimal, decCashOut As Decimal)
        Type = intType
        Amount = decAmount
        CashOut = decCashOut
    End Sub
End Class

''' <summary>
''' Lines the till should show to the operator.
''' </summary>
Public Class TransactionDisplayEventArgs
    Inherits EventArgs
    Public ReadOnly Property Lines As String()

    Public Sub New(strLines As String())
        Lines = strLines
    End Sub
End Class

''' <summary>
''' A transaction has ended, approved or not.
''' </summary>
Public Class TransactionCompleteEventArgs
    Inherits EventArgs
    Public ReadOnly Property Type As TransactionType
    Public ReadOnly Property Amount As Decimal
    Public ReadOnly Property CashOut As Decimal
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property Status As TransactionStatus
    Public ReadOnly Property Reference As String
    Public ReadOnly Property AuthNo As String
    Public ReadOnly Property Surcharge As Decimal

    Public Sub New(intType As TransactionType, decAmount As Decimal, decCashOut As Decimal, blnSuccess As Boolean, intStatus As TransactionStatus, strReference As String, strAuthNo As String, decSurcharge As Decimal)
        Type = intType
        Amount = decAmount
        CashOut = decCashOut
        Success = blnSuccess
        Status = intStatus
        Reference = strReference
        AuthNo = strAuthNo
        Surcharge = decSurcharge
    End Sub
End Class

''' <summary>
''' A transaction failed for some reason other than the bank's answer.
''' </summary>
Public Class TransactionErrorEventArgs
    Inherits EventArgs
    Public ReadOnly Property Type As TransactionType
    Public ReadOnly Property Amount As Decimal
    Public ReadOnly Property CashOut As Decimal
    Public ReadOnly Property ErrorText As String

    Public Sub New(intType As TransactionType, decAmount As Decimal, decCashOut As Decimal, strErrorText As String)
        Type = intType
        Amount = decAmount
        CashOut = decCashOut
        ErrorText = strErrorText
    End Sub
End Class

''' <summary>
''' A line the EFT-Client shows that needs no answer.
''' </summary>
Public Class MessageUpdatedEventArgs
    Inherits EventArgs
    Public ReadOnly Property Message As String

    Public Sub New(strMessage As String)
        Message = strMessage
    End Sub
End Class

''' <summary>
''' A question the EFT-Client asks, and the answers it offers.
''' </summary>
Public Class QuestionAskedEventArgs
    Inherits EventArgs
    Public ReadOnly Property Question As String
    Public ReadOnly Property Responses As String()

    Public Sub New(strQuestion As String, strResponses As String())
        Question = strQuestion
        Responses = strResponses
    End Sub
End Class
