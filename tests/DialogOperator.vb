Imports System.Threading

''' <summary>
''' Operates the dialogs a provider opens, as an operator would. Started before the Perform call,
''' its WinForms timer runs each step in turn once the step can act on an open form. After 30
''' seconds without progress it closes every open form, so a broken job fails instead of hanging.
''' A new operator retires the one before it.
''' </summary>
Public Class DialogOperator
    Private Shared s_opCurrent As DialogOperator
    Private ReadOnly m_queSteps As New Queue(Of Func(Of Boolean))
    Private WithEvents m_tmrTick As New Windows.Forms.Timer With {.Interval = 100}
    Private m_dtmProgress As DateTime = DateTime.Now
    ''' <summary>The lines read by <see cref="ReadStatus"/> and <see cref="ReadButtons"/>.</summary>
    Public ReadOnly StatusSeen As New List(Of String)
    ''' <summary>Every event the provider raised, one line each.</summary>
    Public ReadOnly Events As New List(Of String)

    Public Sub New(objProvider As IEftposProvider, ParamArray fncSteps As Func(Of DialogOperator, Boolean)())
        SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
        For Each fncStep In fncSteps
            m_queSteps.Enqueue(Function() fncStep(Me))
        Next
        AddHandler objProvider.PrintReceipt, Sub(s, e) Events.Add("Receipt " & e.Type.ToString() & " " & e.Receipt)
        AddHandler objProvider.TransactionBegin, Sub(s, e) Events.Add(String.Format("Begin {0} {1} {2}", e.Type, e.Amount, e.CashOut))
        AddHandler objProvider.TransactionDisplay, Sub(s, e) Events.Add("Display " & String.Join(" | ", e.Lines))
        AddHandler objProvider.TransactionComplete, Sub(s, e) Events.Add(String.Format("Complete {0} {1} {2} {3} {4} {5} {6} {7}", e.Type, e.Amount, e.CashOut, e.Success, e.Status, e.Reference, e.AuthNo, e.Surcharge))
        AddHandler objProvider.TransactionError, Sub(s, e) Events.Add(String.Format("Error {0} {1}", e.Type, e.ErrorText))
        If s_opCurrent IsNot Nothing Then s_opCurrent.m_tmrTick.Stop()
        s_opCurrent = Me
        m_tmrTick.Start()
    End Sub

    Private Sub m_tmrTick_Tick(sender As Object, e As EventArgs) Handles m_tmrTick.Tick
        If m_queSteps.Count > 0 AndAlso m_queSteps.Peek()() Then
            m_queSteps.Dequeue()
            m_dtmProgress = DateTime.Now
        ElseIf (DateTime.Now - m_dtmProgress).TotalSeconds > 30 Then
            For Each frmOpen As Form In Application.OpenForms.Cast(Of Form)().ToArray()
                frmOpen.DialogResult = DialogResult.Abort
            Next
        End If
    End Sub

    Private Shared Function Find(Of T As Control)(fncMatch As Func(Of T, Boolean)) As T
        Dim colControls As New Queue(Of Control)(Application.OpenForms.Cast(Of Control)())
        While colControls.Count > 0
            Dim ctlNext As Control = colControls.Dequeue()
            If TypeOf ctlNext Is T AndAlso ctlNext.Visible AndAlso fncMatch(DirectCast(ctlNext, T)) Then Return DirectCast(ctlNext, T)
            For Each ctlChild As Control In ctlNext.Controls
                colControls.Enqueue(ctlChild)
            Next
        End While
        Return Nothing
    End Function

    ''' <summary>Clicks the enabled button with this text once one is shown.</summary>
    Public Shared Function Click(strText As String) As Func(Of DialogOperator, Boolean)
        Return Function(op)
                   Dim btnFound = Find(Of Button)(Function(b) b.Text = strText AndAlso b.Enabled)
                   If btnFound Is Nothing Then Return False
                   btnFound.PerformClick()
                   Return True
               End Function
    End Function

    ''' <summary>Types a value into the named field.</summary>
    Public Shared Function Enter(strField As String, strValue As String) As Func(Of DialogOperator, Boolean)
        Return Function(op)
                   Dim txtFound = Find(Of TextBox)(Function(t) t.Name = strField)
                   If txtFound IsNot Nothing Then txtFound.Text = strValue
                   Return txtFound IsNot Nothing
               End Function
    End Function

    ''' <summary>Ticks the check box with this text.</summary>
    Public Shared Function Check(strText As String) As Func(Of DialogOperator, Boolean)
        Return Function(op)
                   Dim chkFound = Find(Of CheckBox)(Function(c) c.Text = strText)
                   If chkFound IsNot Nothing Then chkFound.Checked = True
                   Return chkFound IsNot Nothing
               End Function
    End Function

    ''' <summary>Waits for a dialog whose status line holds this text.</summary>
    Public Shared Function WaitStatus(strText As String) As Func(Of DialogOperator, Boolean)
        Return Function(op) Application.OpenForms.OfType(Of frmEftposBase)().Any(Function(f) f.StatusText.Contains(strText))
    End Function

    ''' <summary>Waits for an event whose line starts with this text.</summary>
    Public Shared Function WaitEvent(strStart As String) As Func(Of DialogOperator, Boolean)
        Return Function(op) op.Events.Any(Function(strEvent) strEvent.StartsWith(strStart))
    End Function

    ''' <summary>Records the status line and its colour of the open dialog.</summary>
    Public Shared Function ReadStatus() As Func(Of DialogOperator, Boolean)
        Return Function(op)
                   Dim frmOpen = Application.OpenForms.OfType(Of frmEftposBase)().First()
                   op.StatusSeen.Add(frmOpen.StatusType.ToString() & " " & frmOpen.StatusText)
                   Return True
               End Function
    End Function

    ''' <summary>Records the enabled buttons of the open dialog.</summary>
    Public Shared Function ReadButtons() As Func(Of DialogOperator, Boolean)
        Return Function(op)
                   Dim frmOpen = Application.OpenForms.OfType(Of frmEftposBase)().First()
                   op.StatusSeen.Add("Enabled " & String.Join(", ", frmOpen.Controls.OfType(Of Button)().Where(Function(b) b.Enabled).Select(Function(b) b.Text)))
                   Return True
               End Function
    End Function
End Class
