' STAND-IN: a plain replacement for Tyro's .NET integration library (Tyro.Integ) and the terminal
' behind it, which no package registry serves. It holds only what clsEftposProviderTyro uses and
' acts as a bank test host would, taking the cents of the amount asked for as the answer:
' .08 signature needed (question "SIGNATURE OK?", Yes approves, No declines), .51 declined,
' .91 communication error, anything else approved. It first waits briefly for the card, and
' AttemptCancel in that wait cancels the transaction.
Imports System.Threading
Imports System.Threading.Tasks

Namespace Global.Tyro.Integ

    ''' <summary>
    ''' Identifies the till software to the terminal.
    ''' </summary>
    Public Class POSInformation
        Public ReadOnly Property Vendor As String
        Public ReadOnly Property Product As String
        Public ReadOnly Property Version As String

        Public Sub New(strVendor As String, strProduct As String, strVersion As String)
            Vendor = strVendor
            Product = strProduct
            Version = strVersion
        End Sub
    End Class

    ''' <summary>
    ''' The terminal that every adapter talks to: what it approved since the last settlement.
    ''' </summary>
    Public MustInherit Class TerminalAdapterBase
        Protected Shared s_intApprovedCount As Integer
        Protected Shared s_intApprovedCents As Integer
    End Class

    ''' <summary>
    ''' Runs purchases and refunds. Its events are raised one step at a time on the
    ''' SynchronizationContext of the thread that started the transaction, never inside a call.
    ''' </summary>
    Public Class TerminalAdapterHeadless
        Inherits TerminalAdapterBase

        Public Event NewMessage(message As String)
        Public Event QuestionAsked(question As Domain.Question)
        Public Event ReceiptReturned(receipt As Domain.Receipt)
        Public Event TransactionCompleted(transaction As Domain.Transaction)
        Public Event ErrorOccured([error] As Domain.Error)

        Private Enum TerminalState
            Idle
            WaitingForCard
            WaitingForAnswer
        End Enum

        Private Shared s_rndCodes As New Random()
        Private Shared s_intNextReference As Integer = s_rndCodes.Next(100000, 800000)
        Private ReadOnly m_piInfo As POSInformation
        Private m_objContext As SynchronizationContext
        Private m_intState As TerminalState
        Private m_intTransaction As Integer
        Private m_intAskedCents As Integer
        Private m_intTotalCents As Integer
        Private m_strReceipt As String
        Private m_strReference As String
        Private m_strAuthorisation As String

        Public Sub New(piInfo As POSInformation)
            m_piInfo = piInfo
        End Sub

        Public Sub Purchase(intAmountCents As Integer, intCashOutCents As Integer)
            Start(intAmountCents, intAmountCents + intCashOutCents, "PURCHASE  " & Money(intAmountCents) & vbCrLf & "CASH OUT  " & Money(intCashOutCents))
        End Sub

        Public Sub Refund(intAmountCents As Integer)
            Start(intAmountCents, -intAmountCents, "REFUND    " & Money(intAmountCents))
        End Sub

        Public Sub AnswerQuestion(strAnswer As String)
            If m_intState = TerminalState.WaitingForAnswer Then
                m_intState = TerminalState.Idle
                Later(0, m_intTransaction, Sub() Complete(If(strAnswer = "Yes", "APPROVED", "DECLINED")))
            End If
        End Sub

        Public Sub AttemptCancel()
            If m_intState <> TerminalState.Idle Then
                m_intState = TerminalState.Idle
                Later(0, m_intTransaction, Sub() Complete("CANCELLED"))
            End If
        End Sub

        Private Sub Start(intAskedCents As Integer, intTotalCents As Integer, strLines As String)
            m_objContext = If(SynchronizationContext.Current, New SynchronizationContext())
            m_intTransaction += 1
            m_intState = TerminalState.WaitingForCard
            m_intAskedCents = intAskedCents
            m_intTotalCents = intTotalCents
            s_intNextReference += 1
            m_strReference = s_intNextReference.ToString()
            m_strAuthorisation = s_rndCodes.Next(100000, 1000000).ToString()
            m_strReceipt = m_piInfo.Product & vbCrLf & strLines & vbCrLf & "TOTAL     " & Money(Math.Abs(intTotalCents)) & vbCrLf &
                           "REF " & m_strReference & "  AUTH " & m_strAuthorisation
            Later(0, m_intTransaction, Sub() RaiseEvent NewMessage("PRESENT CARD"))
            Later(1500, m_intTransaction, AddressOf CardPresented)
        End Sub

        ''' <summary>
        ''' Runs fncStep on the caller's context after intDelay ms, unless another transaction has
        ''' started by then.
        ''' </summary>
        Private Sub Later(intDelay As Integer, intTransaction As Integer, fncStep As Action)
            Dim objContext = m_objContext
            Task.Delay(intDelay).ContinueWith(Sub(t) objContext.Post(Sub(o)
                                                                        If intTransaction = m_intTransaction Then fncStep()
                                                                    End Sub, Nothing))
        End Sub

        Private Sub CardPresented()
            If m_intState <> TerminalState.WaitingForCard Then Return
            RaiseEvent NewMessage("PROCESSING")
            Select Case m_intAskedCents Mod 100
                Case 8
                    m_intState = TerminalState.WaitingForAnswer
                    RaiseEvent ReceiptReturned(New Domain.Receipt(m_strReceipt, True))
                    RaiseEvent QuestionAsked(New Domain.Question("SIGNATURE OK?", {"Yes", "No"}))
                Case 51
                    Complete("DECLINED")
                Case 91
                    m_intState = TerminalState.Idle
                    RaiseEvent ErrorOccured(New Domain.Error("Communication with the bank failed"))
                Case Else
                    RaiseEvent ReceiptReturned(New Domain.Receipt(m_strReceipt, False))
                    Complete("APPROVED")
            End Select
        End Sub

        Private Sub Complete(strResult As String)
            m_intState = TerminalState.Idle
            If strResult = "APPROVED" Then
                s_intApprovedCount += 1
                s_intApprovedCents += m_intTotalCents
            End If
            RaiseEvent TransactionCompleted(New Domain.Transaction(strResult, m_strReference, If(strResult = "APPROVED", m_strAuthorisation, "")))
        End Sub

        Private Shared Function Money(intCents As Integer) As String
            Return (intCents / 100D).ToString("0.00")
        End Function
    End Class

    ''' <summary>
    ''' Settles the terminal: totals what it approved since the last settlement.
    ''' </summary>
    Public Class TerminalAdapterSettlement
        Inherits TerminalAdapterBase

        Public Function ManuallySettle() As ISettlementResult
            If s_intApprovedCount = 0 Then Return New SettlementResult(Nothing, New SettlementError("There are no transactions to settle"))
            Dim objResult As New SettlementResult(String.Format("Settled {0} transactions, total {1:0.00}", s_intApprovedCount, s_intApprovedCents / 100D), Nothing)
            s_intApprovedCount = 0
            s_intApprovedCents = 0
            Return objResult
        End Function
    End Class

    Public Interface ISettlementResult
        Function ErrorOccurred() As Boolean
        Function GetMessage() As String
        Function GetError() As SettlementError
    End Interface

    Public Class SettlementError
        Private ReadOnly m_strMessage As String

        Public Sub New(strMessage As String)
            m_strMessage = strMessage
        End Sub

        Public Function GetErrorMessage() As String
            Return m_strMessage
        End Function
    End Class

    Friend Class SettlementResult
        Implements ISettlementResult
        Private ReadOnly m_strMessage As String
        Private ReadOnly m_objError As SettlementError

        Public Sub New(strMessage As String, objError As SettlementError)
            m_strMessage = strMessage
            m_objError = objError
        End Sub

        Public Function ErrorOccurred() As Boolean Implements ISettlementResult.ErrorOccurred
            Return m_objError IsNot Nothing
        End Function

        Public Function GetMessage() As String Implements ISettlementResult.GetMessage
            Return m_strMessage
        End Function

        Public Function GetError() As SettlementError Implements ISettlementResult.GetError
            Return m_objError
        End Function
    End Class
End Namespace

Namespace Global.Tyro.Integ.Domain
    Public Class Receipt
        Public ReadOnly Property Text As String
        Public ReadOnly Property SignatureRequired As Boolean

        Public Sub New(strText As String, blnSignatureRequired As Boolean)
            Text = strText
            SignatureRequired = blnSignatureRequired
        End Sub
    End Class

    Public Class Question
        Public ReadOnly Property Text As String
        Public ReadOnly Property Answers As String()

        Public Sub New(strText As String, strAnswers As String())
            Text = strText
            Answers = strAnswers
        End Sub
    End Class

    Public Class Transaction
        Public ReadOnly Property Result As String
        Public ReadOnly Property ReferenceNumber As String
        Public ReadOnly Property AuthorisationCode As String

        Public Sub New(strResult As String, strReferenceNumber As String, strAuthorisationCode As String)
            Result = strResult
            ReferenceNumber = strReferenceNumber
            AuthorisationCode = strAuthorisationCode
        End Sub
    End Class

    Public Class [Error]
        Public ReadOnly Property ErrorMessage As String

        Public Sub New(strErrorMessage As String)
            ErrorMessage = strErrorMessage
        End Sub
    End Class
End Namespace
