Imports Op = BradaNor.Tests.DialogOperator

Public Class ManualProviderTests
    ''' <summary>The operator edits both amounts, starts and records APPROVED.</summary>
    <Fact>
    Public Sub SaleApprovedWithEditedAmounts()
        ' The Using block disposes the provider even when an assertion fails, and AllowCashOut is
        ' set so that the txtCashOut edit below has a field to act on.
        Using objProvider As New clsEftposProviderManual With {.Prompt = "Sale", .AllowCashOut = True}
            ' The operator must exist before PerformSale, because its timer runs the steps while
            ' the call waits on the dialog. Each step keeps retrying until its control is found.
            Dim objOperator As New Op(objProvider, Op.Enter("txtAmount", "8.50"), Op.Enter("txtCashOut", "20"), Op.Click("Start"), Op.Click("Approved"))
            ' The 10.00 asked for here is replaced by the operator's 8.50. The result and the
            ' provider both report the edited values, not the requested ones.
            Dim objResult = objProvider.PerformSale(Nothing, 10D, 0D, False)
            Assert.Equal(TransactionStatus.Approved, objResult.Result)
            ' Decimal equality ignores scale, so 8.5D matches the parsed 8.50. The event lines
            ' below show the scale, so "20" typed stays "20" there.
            Assert.Equal(8.5D, objResult.Amount)
            Assert.Equal(20D, objResult.CashOut)
            Assert.Equal(8.5D, objProvider.Amount)
            Assert.Equal(20D, objProvider.CashOut)
            ' Exactly Begin, the merchant receipt and Complete are expected, so a Display or any
            ' other extra event would fail the count.
            Assert.Equal(3, objOperator.Events.Count)
            Assert.Equal("Begin Sale 8.50 20", objOperator.Events(0))
            Assert.StartsWith("Receipt MerchantCopy MANUAL EFTPOS APPROVAL", objOperator.Events(1))
            Assert.Contains("8.50", objOperator.Events(1))
            ' The fields are Type, Amount, CashOut, Success, Status, Reference, AuthNo and
            ' Surcharge. The three spaces after Approved come from an empty Reference and an empty
            ' AuthNo, and the final 0 is the surcharge.
            Assert.Equal("Complete Sale 8.50 20 True Approved   0", objOperator.Events(2))
        End Using
    End Sub

    ''' <summary>A refund recorded as DECLINED.</summary>
    <Fact>
    Public Sub RefundDeclined()
        Using objProvider As New clsEftposProviderManual With {.Prompt = "Refund"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.Click("Declined"))
            Dim objResult = objProvider.PerformRefund(Nothing, 12.3D, 0D, False)
            Assert.Equal(TransactionStatus.Declined, objResult.Result)
            ' Comparing the whole list also proves that no receipt event is raised for a declined
            ' refund.
            Assert.Equal({"Begin Refund 12.30 0.00", "Complete Refund 12.30 0.00 False Declined   0"}, objOperator.Events)
        End Using
    End Sub

    ''' <summary>ABORTED gives Cancelled; Cancel during a transaction reports Cancelled and a
    ''' second Cancel closes the dialog.</summary>
    <Fact>
    Public Sub AbortedAndCancelled()
        Using objProvider As New clsEftposProviderManual With {.Prompt = ""}
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.Click("Aborted"))
            ' Choosing Aborted in the dialog maps to TransactionStatus.Cancelled, not to a status
            ' of its own.
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformSale(Nothing, 5D, 0D, False).Result)
            Assert.Equal("Complete Sale 5.00 0.00 False Cancelled   0", objOperator.Events.Last())

            ' Creating this operator stops the previous one's timer. Its first Cancel ends the
            ' running transaction, ReadStatus records the resulting line, and the second Cancel
            ' closes the dialog.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.Click("Cancel"), Op.ReadStatus(), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformSale(Nothing, 6D, 0D, False).Result)
            ' ReadStatus writes the status type before the text, so "Fail" is the status colour.
            Assert.Equal({"Fail Cancelled by operator"}, objOperator.StatusSeen)
            Assert.Equal({"Begin Sale 6.00 0.00", "Complete Sale 6.00 0.00 False Cancelled   0"}, objOperator.Events)
        End Using
    End Sub

    ''' <summary>Settlement, power-fail and the control panel give their fixed answers
    ''' without a dialog.</summary>
    <Fact>
    Public Sub SettlementPowerFailAndControlPanel()
        Using objProvider As New clsEftposProviderManual
            ' An operator with no steps still subscribes to every event, so an empty Events list
            ' proves that none of these calls raised one.
            Dim objOperator As New Op(objProvider)
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformSettlement(Nothing).Result)
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformPowerFail(Nothing, "123").Result)
            objProvider.ShowControlPanel(Nothing)
            Assert.Empty(objOperator.Events)
            ' No form left open shows that none of the three calls opened a dialog.
            Assert.Equal(0, Application.OpenForms.Count)
        End Using
    End Sub

    ''' <summary>An empty, unreadable, negative or too large amount starts nothing and says
    ''' why; the provider refuses a missing prompt and negative limits.</summary>
    <Fact>
    Public Sub ChecksRefuseBadValues()
        Using objProvider As New clsEftposProviderManual With {.Prompt = "Sale", .AllowCashOut = True, .MaxAmount = 10D}
            ' Each amount is typed, Start is clicked and the status is read before the next
            ' attempt. The amount "10" equals MaxAmount and passes, which lets the cash-out check
            ' be reached.
            Dim objOperator As New Op(objProvider,
                             Op.Enter("txtAmount", ""), Op.Click("Start"), Op.ReadStatus(),
                             Op.Enter("txtAmount", "ten"), Op.Click("Start"), Op.ReadStatus(),
                             Op.Enter("txtAmount", "-1"), Op.Click("Start"), Op.ReadStatus(),
                             Op.Enter("txtAmount", "10.01"), Op.Click("Start"), Op.ReadStatus(),
                             Op.Enter("txtAmount", "10"), Op.Enter("txtCashOut", "1000.01"), Op.Click("Start"), Op.ReadStatus(),
                             Op.Click("Cancel"))
            ' Cancelling before any transaction has started makes PerformSale return Nothing
            ' instead of a result.
            Assert.Null(objProvider.PerformSale(Nothing, 10D, 0D, False))
            ' The 1000.00 limit applies even though MaxCashOut is never set here.
            Assert.Equal({"Fail Amount is empty", "Fail Amount is not a valid amount", "Fail Amount can not be negative",
                          "Fail Amount can not be more than 10.00", "Fail Cash out can not be more than 1000.00"}, objOperator.StatusSeen)
            Assert.Empty(objOperator.Events)
            Assert.Throws(Of ArgumentNullException)(Sub() objProvider.Prompt = Nothing)
            ' Negative limits throw, and -0.01 on the next line shows that even a single cent
            ' below zero is refused.
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() objProvider.MaxAmount = -1D)
            Assert.Throws(Of ArgumentOutOfRangeException)(Sub() objProvider.MaxCashOut = -0.01D)
        End Using
    End Sub
End Class
