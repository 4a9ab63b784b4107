Imports System.Globalization
Imports BradaNor

''' <summary>
''' An example till: creates the provider named first on the command line, runs the operations
''' that follow in order and prints every event and result.
''' Usage: ExampleTill.exe manual|tyro|pceftpos [sale AMOUNT [CASH]] [refund AMOUNT [CASH]] [settle] [powerfail] [panel]
''' </summary>
Module Till
    Private WithEvents m_objProvider As IEftposProvider

    ''' <summary>
    ''' WinForms dialogs must run on a single-threaded apartment thread, and each Perform call below
    ''' shows a modal dialog.
    ''' </summary>
    <STAThread>
    Sub Main(args As String())
        ' The first argument picks the provider. An unknown name prints a message and ends the
        ' program before any provider is created.
        Select Case args(0)
            Case "manual" : m_objProvider = New clsEftposProviderManual
            Case "tyro" : m_objProvider = New clsEftposProviderTyro
            Case "pceftpos" : m_objProvider = New clsEftposProviderPCEFTPOS
            Case Else
                Console.WriteLine("Unknown provider " & args(0))
                Return
        End Select
        ' The prompt is set once, before any operation, so every dialog opened below shows the
        ' same text.
        m_objProvider.Prompt = "Please check the amount"

        ' Each pass reads one operation word and, for sale or refund, its amount and optional
        ' cash. For "manual sale 10.00 2.00 settle": i=1 is "sale", 10.00 is read at i=2, 2.00
        ' parses as cash at i=3, and i=4 is "settle".
        Dim i As Integer = 1
        While i < args.Length
            Dim strOperation As String = args(i)
            Dim decAmount, decCash As Decimal
            Dim objResult As TransactionResult = Nothing
            i += 1
            If strOperation = "sale" OrElse strOperation = "refund" Then
                decAmount = Decimal.Parse(args(i), CultureInfo.InvariantCulture)
                i += 1
                ' Cash is taken only when the next word parses as a number, so in "sale 10 settle"
                ' the word "settle" stays the next operation. The invariant culture means "2.00"
                ' is read with a dot in every locale.
                If i < args.Length AndAlso Decimal.TryParse(args(i), NumberStyles.Number, CultureInfo.InvariantCulture, decCash) Then i += 1
            End If
            Console.WriteLine("== " & strOperation)
            Select Case strOperation
                ' Passing Nothing as the owner leaves the dialog without an owner window, and
                ' MO/TO is always off here.
                Case "sale" : objResult = m_objProvider.PerformSale(Nothing, decAmount, decCash, False)
                Case "refund" : objResult = m_objProvider.PerformRefund(Nothing, decAmount, decCash, False)
                Case "settle" : objResult = m_objProvider.PerformSettlement(Nothing)
                ' The provider's own TransactionReference, from its most recent transaction, is
                ' the reference that gets checked.
                Case "powerfail" : objResult = m_objProvider.PerformPowerFail(Nothing, m_objProvider.TransactionReference)
                ' The panel gives no result, so "Result: none" is printed after it, as it is for
                ' an unknown operation.
                Case "panel" : m_objProvider.ShowControlPanel(Nothing)
                Case Else : Console.WriteLine("Unknown operation " & strOperation)
            End Select
            If objResult Is Nothing Then
                Console.WriteLine("Result: none")
            Else
                Console.WriteLine("Result: {0} {1} amount={2} cashout={3}", objResult.Result, objResult.ErrorText, objResult.Amount, objResult.CashOut)
            End If
            ' The provider's properties are printed after every operation, so the state it keeps
            ' between calls can be seen.
            Console.WriteLine("Provider: Amount={0} CashOut={1} TransactionReference={2} TransactionAuth={3} Surcharge={4}",
                              m_objProvider.Amount, m_objProvider.CashOut, m_objProvider.TransactionReference, m_objProvider.TransactionAuth, m_objProvider.Surcharge)
        End While
        ' IEftposProvider does not inherit IDisposable, so the cast is needed; a provider that
        ' does not implement it would throw InvalidCastException here.
        CType(m_objProvider, IDisposable).Dispose()
    End Sub

    ''' <summary>
    ''' These handlers only print. They fire while a Perform call's dialog is open, so their output
    ''' appears between "== operation" and "Result:".
    ''' </summary>
    Private Sub OnPrintReceipt(sender As Object, e As PrintReceiptEventArgs) Handles m_objProvider.PrintReceipt
        Console.WriteLine("PrintReceipt {0}:{1}{2}", e.Type, vbLf, e.Receipt)
    End Sub

    Private Sub OnTransactionBegin(sender As Object, e As TransactionBeginEventArgs) Handles m_objProvider.TransactionBegin
        Console.WriteLine("TransactionBegin {0} amount={1} cashout={2}", e.Type, e.Amount, e.CashOut)
    End Sub

    Private Sub OnTransactionDisplay(sender As Object, e As TransactionDisplayEventArgs) Handles m_objProvider.TransactionDisplay
        Console.WriteLine("TransactionDisplay " & String.Join(" | ", e.Lines))
    End Sub

    Private Sub OnTransactionComplete(sender As Object, e As TransactionCompleteEventArgs) Handles m_objProvider.TransactionComplete
        Console.WriteLine("TransactionComplete {0} amount={1} cashout={2} success={3} status={4} reference={5} auth={6} surcharge={7}",
                          e.Type, e.Amount, e.CashOut, e.Success, e.Status, e.Reference, e.AuthNo, e.Surcharge)
    End Sub

    Private Sub OnTransactionError(sender As Object, e As TransactionErrorEventArgs) Handles m_objProvider.TransactionError
        Console.WriteLine("TransactionError {0} amount={1} cashout={2}: {3}", e.Type, e.Amount, e.CashOut, e.ErrorText)
    End Sub
End Module
