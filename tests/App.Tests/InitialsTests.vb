Public Class InitialsTests
    <Fact>
    Public Sub InitialsRequired()
        NewCard()
        Using answers As New DialogAnswers("", DialogResult.Yes)
            Assert.Equal(MsgBoxResult.No, Main.GetInitials())
            Assert.Equal(2, answers.Shown.Count)
            Assert.Contains("valid initials", answers.Shown(1))
        End Using
    End Sub
End Class
