''' <summary>
''' The settlement dialog: shows the prompt as its status; Settle starts the settlement and Close
''' raises TransactionCancel.
''' </summary>
Public Class frmEftposSettle
    Inherits frmEftposBase

    Public Event TransactionStart()

    Private WithEvents btnSettle As New Button With {.Text = "Settle", .Location = New Point(12, 190), .Size = New Size(90, 28)}

    Public Sub New(strPrompt As String)
        Text = "EFTPOS Settlement"
        StatusText = strPrompt
        btnCancel.Text = "Close"
        Controls.Add(btnSettle)
    End Sub

    Protected Overrides Sub UpdateState()
        btnSettle.Enabled = Not StateInTransaction
    End Sub

    Private Sub btnSettle_Click(sender As Object, e As EventArgs) Handles btnSettle.Click
        RaiseEvent TransactionStart()
    End Sub
End Class
