''' <summary>
''' What the EFTPOS dialogs share: a status line coloured by <see cref="StatusType"/>, a Cancel
''' button that raises TransactionCancel, the transaction state the provider sets and the result
''' it records with CompleteOperation.
''' </summary>
Public Class frmEftposBase
    Inherits Form

    Public Event TransactionCancel()

    Protected lblStatus As New Label With {.Location = New Point(12, 112), .Size = New Size(396, 34)}
    Protected WithEvents btnCancel As New Button With {.Text = "Cancel", .Location = New Point(318, 190), .Size = New Size(90, 28)}

    Private m_blnInTransaction As Boolean
    Private m_intStatusType As StatusType
    Private m_objResult As TransactionResult

    Public Sub New()
        Text = "EFTPOS"
        FormBorderStyle = FormBorderStyle.FixedDialog
        MaximizeBox = False
        MinimizeBox = False
        StartPosition = FormStartPosition.CenterScreen
        ClientSize = New Size(420, 230)
        Controls.AddRange({lblStatus, btnCancel})
    End Sub

    Public Property StatusText As String
        Get
            Return lblStatus.Text
        End Get
        Set(value As String)
            lblStatus.Text = value
        End Set
    End Property

    Public Property StatusType As StatusType
        Get
            Return m_intStatusType
        End Get
        Set(value As StatusType)
            m_intStatusType = value
            lblStatus.ForeColor = If(value = StatusType.Success, Color.Green, If(value = StatusType.Fail, Color.Red, SystemColors.ControlText))
        End Set
    End Property

    ''' <summary>
    ''' True while the terminal is working; each dialog enables its own controls from it.
    ''' </summary>
    Public Property StateInTransaction As Boolean
        Get
            Return m_blnInTransaction
        End Get
        Set(value As Boolean)
            m_blnInTransaction = value
            UpdateState()
        End Set
    End Property

    Public Property StateCancelEnabled As Boolean
        Get
            Return btnCancel.Enabled
        End Get
        Set(value As Boolean)
            btnCancel.Enabled = value
        End Set
    End Property

    ''' <summary>
    ''' The last result handed to CompleteOperation; Nothing before that.
    ''' </summary>
    Public ReadOnly Property Result As TransactionResult
        Get
            Return m_objResult
        End Get
    End Property

    Public Sub CompleteOperation(objResult As TransactionResult)
        m_objResult = objResult
    End Sub

    ''' <summary>
    ''' Enables the dialog's controls for the current StateInTransaction. It first runs on Load,
    ''' once the derived dialog has made its controls.
    ''' </summary>
    Protected Overridable Sub UpdateState()
    End Sub

    Protected Overrides Sub OnLoad(e As EventArgs)
        UpdateState()
        MyBase.OnLoad(e)
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As EventArgs) Handles btnCancel.Click
        RaiseEvent TransactionCancel()
    End Sub
End Class
