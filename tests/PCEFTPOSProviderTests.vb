Imports Op = BradaNor.Tests.DialogOperator

''' <summary>
''' Several tests reuse one provider for a run of transactions, so later steps depend on state that
''' earlier ones left behind, such as the last sale's reference or what is waiting to settle. Using
''' disposes the provider at the end of each test.
''' </summary>
Public Class PCEFTPOSProviderTests
    ''' <summary>An approved MO/TO sale with cash out prints both receipts and keeps the
    ''' reference and auth code.</summary>
    <Fact>
    Public Sub MotoSaleWithCashOutApproved()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Sale"}
            ' The scripted steps are built before PerformSale is called because the assertions
            ' afterwards read events recorded during that call. Here MO/TO is ticked before Start.
            Dim objOperator As New Op(objProvider, Op.Check("MO/TO"), Op.Click("Start"))
            Dim objResult = objProvider.PerformSale(Nothing, 10D, 5D, False)
            Assert.Equal(TransactionStatus.Approved, objResult.Result)
            ' The first three events fix the order: Begin with the amount and cash out at two
            ' decimal places, then the terminal's PRESENT CARD and PROCESSING displays.
            Assert.Equal({"Begin Sale 10.00 5.00", "Display PRESENT CARD", "Display PROCESSING"}, objOperator.Events.Take(3))
            ' Events(3) is the customer copy and Events(4) the merchant copy, so on this approved
            ' path the customer copy prints first. The MO/TO tick shows up as the MAIL/TELEPHONE
            ' ORDER line.
            Assert.StartsWith("Receipt CustomerCopy CUSTOMER COPY" & vbCrLf & "MAIL/TELEPHONE ORDER", objOperator.Events(3))
            ' The total is the purchase plus the cash out: 10.00 + 5.00 = 15.00, printed on the
            ' line after CASH.
            Assert.Contains("CASH     5.00" & vbCrLf & "TOTAL    15.00", objOperator.Events(3))
            Assert.StartsWith("Receipt MerchantCopy MERCHANT COPY", objOperator.Events(4))
            Assert.Equal("Display APPROVED", objOperator.Events(5))
            ' Complete carries the amount, the cash out, a success flag, the status, a 15-digit
            ' reference, a 6-digit auth code and a surcharge of 0.
            Assert.Matches("^Complete Sale 10.00 5.00 True Approved \d{15} \d{6} 0$", objOperator.Events(6))
            ' The same event is checked against the provider's properties, so
            ' TransactionReference, TransactionAuth and Surcharge must still hold the reported
            ' values after PerformSale returns.
            Assert.Equal(String.Format("Complete Sale 10.00 5.00 True Approved {0} {1} {2}", objProvider.TransactionReference, objProvider.TransactionAuth, objProvider.Surcharge), objOperator.Events(6))
        End Using
    End Sub

    ''' <summary>A refund.</summary>
    <Fact>
    Public Sub RefundApproved()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Refund"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"))
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformRefund(Nothing, 4D, 0D, False).Result)
            ' With no cash out, the Begin line still prints the cash-out amount as 0.00.
            Assert.Equal("Begin Refund 4.00 0.00", objOperator.Events(0))
            ' As in the sale test, Events(3) is the first receipt, and it shows the refunded
            ' amount.
            Assert.Contains("REFUND   4.00", objOperator.Events(3))
            Assert.StartsWith("Complete Refund 4.00 0.00 True Approved", objOperator.Events.Last())
        End Using
    End Sub

    ''' <summary>The terminal's signature question is answered through frmEftposQuestion;
    ''' Yes approves and No declines.</summary>
    <Fact>
    Public Sub QuestionAnswered()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Sale"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.Click("Yes"))
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformSale(Nothing, 20.08D, 0D, False).Result)
            ' When a signature is needed, the order changes from an approved sale without a
            ' question: the merchant copy comes first and ends in SIGNATURE, then the question
            ' appears with its buttons after the bar, and the customer copy prints only after Yes.
            Assert.StartsWith("Receipt MerchantCopy", objOperator.Events(3))
            Assert.EndsWith("SIGNATURE", objOperator.Events(3))
            Assert.Equal("Display SIGNATURE OK? | Yes, No", objOperator.Events(4))
            Assert.StartsWith("Receipt CustomerCopy", objOperator.Events(5))

            ' This is a fresh script on the same provider. After No, the dialog stays open until
            ' Complete has been recorded, and Cancel then closes it.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.Click("No"), Op.WaitEvent("Complete"), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformSale(Nothing, 20.08D, 0D, False).Result)
            ' A declined sale reports False with a reference but an empty auth code, which is why
            ' two spaces come before the surcharge of 0.
            Assert.Matches("^Complete Sale 20.08 0.00 False Declined \d{15}  0$", objOperator.Events.Last())
        End Using
    End Sub

    ''' <summary>A decline, a cancel at PRESENT CARD and a dropped connection; the next
    ''' transaction connects again.</summary>
    <Fact>
    Public Sub DeclinedCancelledAndCommunicationError()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Sale"}
            ' ReadStatus after Complete captures the status text while the dialog is still open.
            ' The final Cancel is what lets PerformSale return.
            Dim objOperator As New Op(objProvider, Op.Click("Start"), Op.WaitEvent("Complete"), Op.ReadStatus(), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformSale(Nothing, 10.51D, 0D, False).Result)
            ' StatusSeen holds one entry for each ReadStatus step; here it shows the failure text.
            Assert.Equal({"Fail DECLINED"}, objOperator.StatusSeen)

            ' This Cancel is clicked while the terminal is showing PRESENT CARD.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.Click("Cancel"), Op.WaitEvent("Complete"), Op.Click("Cancel"))
            objProvider.PerformSale(Nothing, 10D, 0D, False)
            ' Skip(1) passes over the Begin event, so the cancel message comes straight after
            ' PRESENT CARD.
            Assert.Equal({"Display PRESENT CARD", "Display OPERATOR CANCELLED"}, objOperator.Events.Skip(1).Take(2))
            Assert.StartsWith("Complete Sale 10.00 0.00 False", objOperator.Events.Last())

            ' The sale of 10.91 is expected to end in an Error event rather than Complete, and the
            ' script waits for that event.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.WaitEvent("Error"), Op.Click("Cancel"))
            Dim objResult = objProvider.PerformSale(Nothing, 10.91D, 0D, False)
            Assert.Equal(TransactionStatus.TransactionError, objResult.Result)
            ' The Error event names the operation and then gives the message.
            Assert.Equal("Error Sale The connection to the EFT-Client was lost", objOperator.Events.Last())

            ' An approved sale on the same provider after the lost connection shows that it
            ' connects again.
            objOperator = New Op(objProvider, Op.Click("Start"))
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformSale(Nothing, 1D, 0D, False).Result)
        End Using
    End Sub

    ''' <summary>Settlement tests the terminal and shows "Ready to settle" with Settle and
    ''' Close enabled; Close there ends with no result, Settle settles what was approved, and with
    ''' nothing approved it fails.</summary>
    <Fact>
    Public Sub SettlementAfterTerminalTest()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Sale"}
            ' PerformSettlement first runs TestTerminal. The script waits for Ready to settle,
            ' records the enabled buttons, then chooses Close.
            Dim objOperator As New Op(objProvider, Op.WaitStatus("Ready to settle"), Op.ReadButtons(), Op.Click("Close"))
            ' Closing at that stage returns Nothing rather than a result object.
            Assert.Null(objProvider.PerformSettlement(Nothing))
            Assert.Equal({"Enabled Close, Settle"}, objOperator.StatusSeen)
            ' Only the TestTerminal Begin is recorded, so no settlement started. Its amounts print
            ' as 0, not 0.00.
            Assert.Equal({"Begin TestTerminal 0 0"}, objOperator.Events)

            ' The approved 2.00 sale gives the next settlement something to settle.
            objOperator = New Op(objProvider, Op.Click("Start"))
            objProvider.PerformSale(Nothing, 2D, 0D, False)

            objOperator = New Op(objProvider, Op.WaitStatus("Ready to settle"), Op.Click("Settle"))
            Assert.Equal(TransactionStatus.Approved, objProvider.PerformSettlement(Nothing).Result)
            Assert.Equal({"Begin TestTerminal 0 0", "Begin Settlement 0 0"}, objOperator.Events.Take(2))
            Assert.Matches("^Display SETTLED \d+ TXNS", objOperator.Events(2))
            ' A settlement's Complete has an empty reference and auth code, hence three spaces
            ' before the surcharge.
            Assert.Equal("Complete Settlement 0 0 True Approved   0", objOperator.Events(3))

            ' Coming straight after a successful settlement, this one has nothing left to settle.
            ' Its failure status is read after Complete, before Close.
            objOperator = New Op(objProvider, Op.WaitStatus("Ready to settle"), Op.Click("Settle"), Op.WaitEvent("Complete"), Op.ReadStatus(), Op.Click("Close"))
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformSettlement(Nothing).Result)
            Assert.Equal({"Fail NO TRANSACTIONS TO SETTLE"}, objOperator.StatusSeen)
        End Using
    End Sub

    ''' <summary>Power-fail recovery finds the last transaction by its reference, approved or
    ''' declined; an unknown reference leaves the dialog showing why until it is cancelled.</summary>
    <Fact>
    Public Sub PowerFailChecksLastTransaction()
        Using objProvider As New clsEftposProviderPCEFTPOS With {.Prompt = "Sale"}
            Dim objOperator As New Op(objProvider, Op.Click("Start"))
            objProvider.PerformSale(Nothing, 3D, 1D, False)
            ' The reference and auth code are saved before the next script is built, so the
            ' recovery can be checked against them.
            Dim strReference = objProvider.TransactionReference
            Dim strAuth = objProvider.TransactionAuth
            ' The script has no steps, because recovering a known transaction needs no operator
            ' input.
            objOperator = New Op(objProvider)
            Dim objResult = objProvider.PerformPowerFail(Nothing, strReference)
            Assert.Equal(TransactionStatus.Approved, objResult.Result)
            ' The recovered result keeps the original sale's cash out of 1.00.
            Assert.Equal(1D, objResult.CashOut)
            ' The only event is Complete, labelled PowerFail and carrying the original sale's
            ' amounts, reference and auth code.
            Assert.Equal({String.Format("Complete PowerFail 3.00 1.00 True Approved {0} {1} 0", strReference, strAuth)}, objOperator.Events)

            ' The sale of 3.51 is expected to be declined, and its reference is then looked up.
            objOperator = New Op(objProvider, Op.Click("Start"), Op.WaitEvent("Complete"), Op.Click("Cancel"))
            objProvider.PerformSale(Nothing, 3.51D, 0D, False)
            Assert.Equal(TransactionStatus.Declined, objProvider.PerformPowerFail(Nothing, objProvider.TransactionReference).Result)

            ' For an unknown reference, the script waits for the NO MATCHING TRANSACTION status
            ' before cancelling, so the result is Cancelled and no event is recorded.
            objOperator = New Op(objProvider, Op.WaitStatus("NO MATCHING TRANSACTION"), Op.Click("Cancel"))
            Assert.Equal(TransactionStatus.Cancelled, objProvider.PerformPowerFail(Nothing, "unknown").Result)
            Assert.Empty(objOperator.Events)
        End Using
    End Sub

    ''' <summary>The control panel is the EFT-Client's own window.</summary>
    <Fact>
    Public Sub ControlPanelOpens()
        Using objProvider As New clsEftposProviderPCEFTPOS
            objProvider.ShowControlPanel(Nothing)
            Dim frmPanel As Form = Nothing
            ' The check polls up to 50 times at 100 ms, about five seconds, because the window may
            ' not be open yet when ShowControlPanel returns.
            For intTry As Integer = 1 To 50
                frmPanel = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Text = "EFT-Client Control Panel")
                If frmPanel IsNot Nothing Then Exit For
                Threading.Thread.Sleep(100)
            Next
            Assert.NotNull(frmPanel)
            ' Invoke runs Close on the thread that owns the form's handle, as Windows Forms
            ' requires.
            frmPanel.Invoke(New MethodInvoker(AddressOf frmPanel.Close))
        End Using
    End Sub
End Class
