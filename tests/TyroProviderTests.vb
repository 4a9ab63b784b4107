Imports Op = BradaNor.Tests.DialogOperator

''' <summary>
''' These tests mirror the PC-EFTPOS ones, with these differences: receipt labels are spaced
''' differently, the reference has no fixed length, a refund's cash-in is added to the amount asked
''' for, and settlement returns Nothing.
''' </summary>
Public Class TyroProviderTests
    ''' <summary>An approved sale with cash out prints both copies and keeps the codes.</summary>
    <Fact>
    Public Sub SaleWithCashOutApproved()
        Using objProvider As New clsEftposProviderTyro With {.Prompt = "Sale"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"))
            Dim objResult = objProvider.PerformSale(Nothing, 10D, 5D, False)
            Assert.Equal(TransactionStatus.Approved, objResult.Result)
            ' The result echoes the requested cash out of 5.
            Assert.Equal(5D, objResult.CashOut)
            Assert.Equal({"Begin Sale 10.00 5.00", "Display PRESENT CARD", "Display PROCESSING"}, objOperator.Events.Take(3))
            Assert.StartsWith("Receipt CustomerCopy CUSTOMER COPY", objOperator.Events(3))
            ' The total is 10.00 + 5.00 = 15.00, printed under a CASH OUT label.
            Assert.Contains("CASH OUT  5.00" & vbCrLf & "TOTAL     15.00", objOperator.Events(3))
            Assert.StartsWith("Receipt MerchantCopy MERCHANT COPY", objOperator.Events(4))
            ' Complete is Events(5), directly after the two receipts, with no APPROVED display in
            ' between.
            Assert.Matches("^Complete Sale 10.00 5.00 True Approved \d+ \d{6} 0$", objOperator.Events(5))
            ' The reference and auth code in the event must match the provider's properties after
            ' the call.
            Assert.EndsWith(objProvider.TransactionReference & " " & objProvider.TransactionAuth & " 0", objOperator.Events(5))
        End Using
    End Sub

    ''' <summary>A refund asks the terminal for the refund and cash-in together.</summary>
    <Fact>
    Public Sub RefundAsksForTheSum()
        Using objProvider As New clsEftposProviderTyro With {.Prompt = "Refund"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"))
            Dim objResult = objProvider.PerformRefund(Nothing, 4D, 2D, False)
            Assert.Equal(TransactionStatus.Approved, objResult.Result)
            ' The terminal is asked for 4.00 + 2.00 = 6.00, while Complete still reports 4.00 and
            ' 2.00 separately.
            Assert.Contains("REFUND    6.00", objOperator.Events(3))
            Assert.StartsWith("Complete Refund 4.00 2.00 True Approved", objOperator.Events.Last())
        End Using
    End Sub

    ''' <summary>A signature prints the merchant copy to sign and asks; Yes approves and
    ''' prints the customer copy, No declines.</summary>
    <Fact>
    Public Sub SignatureYesApprovesNoDeclines()
        Using objProvider As New clsEftposProviderTyro With {.Prompt = "Sale"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.Click("Yes"))
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformSale(Nothing, 20.08D, 0D, False).Result)
            Assert.StartsWith("Receipt MerchantCopy", objOperator.Events(3))
            ' Receipt text here ends with a line feed after SIGNATURE.
            Assert.EndsWith("SIGNATURE" & vbLf, objOperator.Events(3))
            Assert.Equal("Display SIGNATURE OK? | Yes, No", objOperator.Events(4))
            Assert.StartsWith("Receipt CustomerCopy", objOperator.Events(5))

            ' After No, the script waits for the DECLINED status before closing, rather than for
            ' the Complete event.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.Click("No"), Op.WaitStatus("DECLINED"), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformSale(Nothing, 20.08D, 0D, False).Result)
            ' The declined sale has an empty auth code, hence the two spaces before 0.
            Assert.Matches("^Complete Sale 20.08 0.00 False Declined \d+  0$", objOperator.Events.Last())
        End Using
    End Sub

    ''' <summary>A decline, a cancel while the terminal waits for the card, and an error each
    ''' leave the dialog open until the operator closes it.</summary>
    <Fact>
    Public Sub DeclinedCancelledAndError()
        Using objProvider As New clsEftposProviderTyro With {.Prompt = "Sale"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.WaitStatus("DECLINED"), Op.ReadStatus(), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformSale(Nothing, 10.51D, 0D, False).Result)
            Assert.Equal({"Fail DECLINED"}, objOperator.StatusSeen)

            ' Cancel is clicked while the terminal waits for the card. The status reads CANCELLED,
            ' and PROCESSING is never displayed.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.Click("Cancel"), Op.WaitStatus("CANCELLED"), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformSale(Nothing, 10D, 0D, False).Result)
            Assert.DoesNotContain("Display PROCESSING", objOperator.Events)

            objOperator = New Op(objProvider, Op.Click("Start"), Op.WaitStatus("failed"), Op.Click("Cancel"))
            Dim objResult = objProvider.PerformSale(Nothing, 10.91D, 0D, False)
            ' The error message appears both in ErrorText and in the Error event after the
            ' operation name.
            Assert.Equal(TransactionStatus.TransactionError, objResult.Result)
            Assert.Equal("Communication with the bank failed", objResult.ErrorText)
            Assert.Equal("Error Sale Communication with the bank failed", objOperator.Events.Last())
        End Using
    End Sub

    ''' <summary>A settlement closes its dialog; with nothing left to settle it shows why.</summary>
    <Fact>
    Public Sub SettlementClosesOrShowsFailure()
        Using objProvider As New clsEftposProviderTyro With {.Prompt = "Sale"}
            ' No new script is built between the sale and the settlement, so the Settle step
            ' remains for PerformSettlement after Start has been used by the sale.
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.Click("Settle"))
            objProvider.PerformSale(Nothing, 1D, 0D, False)
            ' Even after settling the approved sale, PerformSettlement returns Nothing.
            Assert.Null(objProvider.PerformSettlement(Nothing))

            ' The second settlement has nothing to settle. Its failure text is read before Close,
            ' and the call still returns Nothing.
            objOperator = New Op(objProvider, Op.Click("Settle"), Op.ReadStatus(), Op.Click("Close"))
            Assert.Null(objProvider.PerformSettlement(Nothing))
            Assert.Equal({"Fail There are no transactions to settle"}, objOperator.StatusSeen)
        End Using
    End Sub

    ''' <summary>Power-fail answers Cancelled without asking the terminal.</summary>
    <Fact>
    Public Sub PowerFailIsCancelled()
        Using objProvider As New clsEftposProviderTyro
            Dim objOperator As New Op(objProvider)
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformPowerFail(Nothing, "1").Result)
            ' The empty script and empty event list show that nothing was recorded during the
            ' call.
            Assert.Empty(objOperator.Events)
        End Using
    End Sub
End Class
