''' <summary>
''' The power-fail dialog: it starts checking the last transaction when first shown, and Cancel
''' raises TransactionCancel.
''' </summary>
Public Class frmEftposPowerFail
    Inherits frmEftposBase

    Public Event TransactionStart()

    Public Sub New()
        Text = "EFTPOS Power Fail Recovery"
    End Sub

    Protected Overrides Sub OnShown(e As EventArgs)
        MyBase.OnShown(e)
        RaiseEvent TransactionStart()
    End Sub
End Class
