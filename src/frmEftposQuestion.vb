''' <summary>
''' Shows a question from the terminal with one button per response; a click raises
''' QuestionAnswered with that response.
''' </summary>
Public Class frmEftposQuestion
    Inherits Form

    ''' <summary>
    ''' Carries the text of the button that was clicked, which is exactly one of the strings passed
    ''' to the constructor.
    ''' </summary>
    Public Class EftposQuestionResponseEventArgs
        Inherits EventArgs
        Public ReadOnly Property Response As String

        Public Sub New(strResponse As String)
            Response = strResponse
        End Sub
    End Class

    Public Event QuestionAnswered(sender As Object, e As EftposQuestionResponseEventArgs)

    Public Sub New(strQuestion As String, strResponses As String())
        Text = "EFTPOS"
        FormBorderStyle = FormBorderStyle.FixedDialog
        ' Without a control box the title bar has no close button, so the operator is expected to
        ' pick one of the responses.
        ControlBox = False
        ShowInTaskbar = False
        ClientSize = New Size(442, 166)
        Controls.Add(New Label With {.Text = strQuestion, .Location = New Point(12, 12), .Size = New Size(418, 90)})
        For intIndex As Integer = 0 To strResponses.Length - 1
            ' Buttons are placed 100 pixels apart, starting at x=12. Four fit in the 442-pixel
            ' width (the last spans 312 to 402); a fifth would start at 412 and be cut off.
            Dim btnResponse As New Button With {.Text = strResponses(intIndex), .Location = New Point(12 + intIndex * 100, 126), .Size = New Size(90, 28)}
            AddHandler btnResponse.Click, AddressOf btnResponse_Click
            Controls.Add(btnResponse)
        Next
    End Sub

    Private Sub btnResponse_Click(sender As Object, e As EventArgs)
        ' The button's label is sent back as the answer, so it must match what the listener
        ' expects, such as "Yes" or "Authorise".
        RaiseEvent QuestionAnswered(Me, New EftposQuestionResponseEventArgs(DirectCast(sender, Button).Text))
    End Sub
End Class
