' STAND-IN: a plain replacement for the PCEFTPOS.EFTClient.IPInterface package, the EFT-Client
' and its pinpad, which no package registry serves. It holds only what frmPCEFTPOS uses and
' raises its events from a background thread, as the real client does. Like a bank test host it
' takes the cents of the purchase or refund amount as the answer: .08 signature needed
' ("SIGNATURE OK?" with Yes/No keys, No declines), .51 declined, .91 the connection drops,
' anything else approved. It first shows PRESENT CARD with the cancel key and waits briefly; the
' cancel key in that wait ends the transaction unsuccessful.
Imports System.Collections.Concurrent
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Windows.Forms

Namespace Global.PCEFTPOS.EFTClient.IPInterface

    Public Enum EFTPOSKey
        OkCancel
        YesAccept
        NoDecline
        Authorise
    End Enum

    Public Class EFTEventArgs(Of T)
        Inherits EventArgs
        Public ReadOnly Property Response As T

        Public Sub New(objResponse As T)
            Response = objResponse
        End Sub
    End Class

    ''' <summary>A purchase ("P"c, with cash out) or refund ("R"c).</summary>
    Public Class EFTTransactionRequest
        Public Property TxnType As Char
        Public Property TxnRef As String
        Public Property AmtPurchase As Decimal
        Public Property AmtCash As Decimal
        ''' <summary>A mail or telephone order: the card is not present.</summary>
        Public Property Moto As Boolean
    End Class

    Public Class EFTStatusRequest
    End Class

    Public Class EFTSettlementRequest
        Public Property SettlementType As Char
    End Class

    Public Class EFTGetLastTransactionRequest
        Public Property TxnRef As String
    End Class

    Public Class EFTSendKeyRequest
        Public Property Key As EFTPOSKey
    End Class

    Public Class EFTControlPanelRequest
    End Class

    ''' <summary>What the pinpad shows, and the keys it offers.</summary>
    Public Class EFTDisplayResponse
        Public Property DisplayText As String()
        Public Property CancelKeyFlag As Boolean
        Public Property AcceptYesKeyFlag As Boolean
        Public Property DeclineNoKeyFlag As Boolean
        Public Property AuthoriseKeyFlag As Boolean
        Public Property OKKeyFlag As Boolean
    End Class

    ''' <summary>A receipt: Type "C"c for the customer's copy, "M"c for the merchant's.</summary>
    Public Class EFTReceiptResponse
        Public Property Type As Char
        Public Property ReceiptText As String()
    End Class

    Public Class EFTResponse
        Public Property Success As Boolean
        Public Property ResponseText As String = ""
    End Class

    Public Class EFTStatusResponse
        Inherits EFTResponse
    End Class

    Public Class EFTSettlementResponse
        Inherits EFTResponse
    End Class

    Public Class EFTTransactionResponse
        Inherits EFTResponse
        Public Property TxnRef As String = ""
        Public Property AuthCode As String = ""
        Public Property AmtPurchase As Decimal
        Public Property AmtCash As Decimal
        Public Property AmtSurcharge As Decimal
    End Class

    ''' <summary>Success: the transaction was found; LastTransactionSuccess: it was approved.</summary>
    Public Class EFTGetLastTransactionResponse
        Inherits EFTTransactionResponse
        Public Property LastTransactionSuccess As Boolean
    End Class

    Public Class EFTClientIP
        Public Property HostName As String
        Public Property HostPort As Integer
        Public ReadOnly Property IsConnected As Boolean
            Get
                Return m_blnConnected
            End Get
        End Property

        Public Event OnDisplay As EventHandler(Of EFTEventArgs(Of EFTDisplayResponse))
        Public Event OnReceipt As EventHandler(Of EFTEventArgs(Of EFTReceiptResponse))
        Public Event OnTransaction As EventHandler(Of EFTEventArgs(Of EFTTransactionResponse))
        Public Event OnStatus As EventHandler(Of EFTEventArgs(Of EFTStatusResponse))
        Public Event OnSettlement As EventHandler(Of EFTEventArgs(Of EFTSettlementResponse))
        Public Event OnGetLastTransaction As EventHandler(Of EFTEventArgs(Of EFTGetLastTransactionResponse))
        ''' <summary>The connection to the EFT-Client was lost.</summary>
        Public Event OnTerminated As EventHandler

        ' The pinpad's memory outlives a client, as it does when the till restarts.
        Private Shared s_objLastTransaction As EFTTransactionResponse
        Private Shared s_intApprovedCount As Integer
        Private Shared s_decApprovedTotal As Decimal
        Private Shared ReadOnly s_rndCodes As New Random()
        Private ReadOnly m_colKeys As New BlockingCollection(Of EFTPOSKey)
        Private m_blnConnected As Boolean

        Public Function Connect() As Boolean
            ' No socket is opened here; the stub only checks that HostName is set and HostPort is
            ' positive. The real client opens a TCP connection to the EFT-Client at that address
            ' and fails if nothing is listening.
            m_blnConnected = Not String.IsNullOrEmpty(HostName) AndAlso HostPort > 0
            Return m_blnConnected
        End Function

        Public Function DoTransaction(objRequest As EFTTransactionRequest) As Boolean
            Return Run(Sub() Transact(objRequest))
        End Function

        Public Function DoStatus(objRequest As EFTStatusRequest) As Boolean
            Return Run(Sub() RaiseEvent OnStatus(Me, New EFTEventArgs(Of EFTStatusResponse)(New EFTStatusResponse With {.Success = True, .ResponseText = "READY"})))
        End Function

        Public Function DoSettlement(objRequest As EFTSettlementRequest) As Boolean
            Return Run(AddressOf Settle)
        End Function

        Public Function DoGetLastTransaction(objRequest As EFTGetLastTransactionRequest) As Boolean
            Return Run(Sub()
                           Dim objLast = s_objLastTransaction
                           Dim objResponse As New EFTGetLastTransactionResponse With {.TxnRef = objRequest.TxnRef, .ResponseText = "NO MATCHING TRANSACTION"}
                           If objLast IsNot Nothing AndAlso objLast.TxnRef = objRequest.TxnRef Then
                               objResponse = New EFTGetLastTransactionResponse With {.Success = True, .LastTransactionSuccess = objLast.Success, .ResponseText = objLast.ResponseText,
                                   .TxnRef = objLast.TxnRef, .AuthCode = objLast.AuthCode, .AmtPurchase = objLast.AmtPurchase, .AmtCash = objLast.AmtCash, .AmtSurcharge = objLast.AmtSurcharge}
                           End If
                           RaiseEvent OnGetLastTransaction(Me, New EFTEventArgs(Of EFTGetLastTransactionResponse)(objResponse))
                       End Sub)
        End Function

        Public Function DoSendKey(objRequest As EFTSendKeyRequest) As Boolean
            m_colKeys.Add(objRequest.Key)
            Return m_blnConnected
        End Function

        ''' <summary>Opens the EFT-Client's control panel, a window of its own.</summary>
        Public Function DoDisplayControlPanel(objRequest As EFTControlPanelRequest) As Boolean
            Dim thrPanel As New Thread(Sub() Application.Run(New Form With {.Text = "EFT-Client Control Panel", .ClientSize = New Drawing.Size(320, 200)})) With {.IsBackground = True}
            thrPanel.SetApartmentState(ApartmentState.STA)
            thrPanel.Start()
            Return m_blnConnected
        End Function

        Private Function Run(actRequest As Action) As Boolean
            If Not m_blnConnected Then Return False
            Dim intStaleKey As EFTPOSKey
            While m_colKeys.TryTake(intStaleKey)
            End While
            ' The real client sends the request to the EFT-Client over its connection. Here the
            ' answer is produced in-process on a thread-pool task.
            Task.Run(actRequest)
            Return True
        End Function

        Private Sub Transact(objRequest As EFTTransactionRequest)
            Dim objResponse As New EFTTransactionResponse With {.TxnRef = objRequest.TxnRef, .AmtPurchase = objRequest.AmtPurchase, .AmtCash = objRequest.AmtCash}
            Dim decTotal As Decimal = objRequest.AmtPurchase + objRequest.AmtCash
            Dim strLines As New List(Of String) From {If(objRequest.TxnType = "R"c, "REFUND   ", "PURCHASE ") & objRequest.AmtPurchase.ToString("0.00"),
                                                      "CASH     " & objRequest.AmtCash.ToString("0.00"), "TOTAL    " & decTotal.ToString("0.00"), "REF " & objRequest.TxnRef}
            If objRequest.Moto Then strLines.Insert(0, "MAIL/TELEPHONE ORDER")
            Dim intKey As EFTPOSKey
            Display("PRESENT CARD", blnCancel:=True)
            If m_colKeys.TryTake(intKey, 1500) Then
                Finish(objResponse, "OPERATOR CANCELLED")
                Return
            End If
            Display("PROCESSING")
            Dim blnMerchantPrinted As Boolean
            Select Case CInt(objRequest.AmtPurchase * 100) Mod 100
                Case 8
                    Receipt("M"c, strLines.Concat({"", "", "X__________________", "SIGNATURE"}))
                    blnMerchantPrinted = True
                    Display("SIGNATURE OK?", blnYesNo:=True)
                    If Not m_colKeys.TryTake(intKey, 60000) OrElse intKey <> EFTPOSKey.YesAccept Then
                        Finish(objResponse, If(intKey = EFTPOSKey.OkCancel, "OPERATOR CANCELLED", "SIGNATURE DECLINED"))
                        Return
                    End If
                Case 51
                    Finish(objResponse, "DECLINED")
                    Return
                Case 91
                    m_blnConnected = False
                    RaiseEvent OnTerminated(Me, EventArgs.Empty)
                    Return
            End Select
            objResponse.Success = True
            objResponse.AuthCode = s_rndCodes.Next(100000, 1000000).ToString()
            s_intApprovedCount += 1
            s_decApprovedTotal += If(objRequest.TxnType = "R"c, -decTotal, decTotal)
            strLines.Add("AUTH " & objResponse.AuthCode & "  APPROVED")
            Receipt("C"c, strLines)
            If Not blnMerchantPrinted Then Receipt("M"c, strLines)
            Finish(objResponse, "APPROVED")
        End Sub

        Private Sub Settle()
            Dim objResponse As New EFTSettlementResponse With {.ResponseText = "NO TRANSACTIONS TO SETTLE"}
            If s_intApprovedCount > 0 Then
                objResponse = New EFTSettlementResponse With {.Success = True, .ResponseText = String.Format("SETTLED {0} TXNS {1:0.00}", s_intApprovedCount, s_decApprovedTotal)}
                s_intApprovedCount = 0
                s_decApprovedTotal = 0
            End If
            Display(objResponse.ResponseText)
            RaiseEvent OnSettlement(Me, New EFTEventArgs(Of EFTSettlementResponse)(objResponse))
        End Sub

        Private Sub Finish(objResponse As EFTTransactionResponse, strText As String)
            objResponse.ResponseText = strText
            s_objLastTransaction = objResponse
            Display(strText)
            RaiseEvent OnTransaction(Me, New EFTEventArgs(Of EFTTransactionResponse)(objResponse))
        End Sub

        Private Sub Display(strText As String, Optional blnCancel As Boolean = False, Optional blnYesNo As Boolean = False)
            RaiseEvent OnDisplay(Me, New EFTEventArgs(Of EFTDisplayResponse)(New EFTDisplayResponse With {.DisplayText = {strText, ""}, .CancelKeyFlag = blnCancel, .AcceptYesKeyFlag = blnYesNo, .DeclineNoKeyFlag = blnYesNo}))
        End Sub

        Private Sub Receipt(chrType As Char, strLines As IEnumerable(Of String))
            Dim strHeader As String = If(chrType = "C"c, "CUSTOMER COPY", "MERCHANT COPY")
            RaiseEvent OnReceipt(Me, New EFTEventArgs(Of EFTReceiptResponse)(New EFTReceiptResponse With {.Type = chrType, .ReceiptText = {strHeader}.Concat(strLines).ToArray()}))
        End Sub
    End Class
End Namespace
