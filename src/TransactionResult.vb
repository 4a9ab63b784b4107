''' <summary>
''' The outcome of one Perform call, with the amounts it was for.
''' </summary>
Public Class TransactionResult
    Public ReadOnly Property Result As TransactionStatus
    Public ReadOnly Property ErrorText As String
    Public ReadOnly Property Amount As Decimal
    Public ReadOnly Property CashOut As Decimal

    Public Sub New(intResult As TransactionStatus, decAmount As Decimal, decCashOut As Decimal)
        Me.New(intResult, "", decAmount, decCashOut)
    End Sub

    Public Sub New(intResult As TransactionStatus, strErrorText As String, decAmount As Decimal, decCashOut As Decimal)
        Result = intResult
        ErrorText = strErrorText
        Amount = decAmount
        CashOut = decCashOut
    End Sub
End Class
