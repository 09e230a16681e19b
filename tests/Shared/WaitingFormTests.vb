''' <summary>The waiting form of 001 and 004, whose copies answer alike: linked into both test projects.</summary>
Public Class WaitingFormTests

    <Fact>
    Public Sub WaitingForm_EachStepAdvancesTheBar()
        ' The last argument, 2, is the number of further steps. The first name shows with the bar
        ' at 0, and each new name advances the bar by one. A name past the count throws
        ' ArgumentException.
        Using form As New SelteRenWaitingForm(Nothing, "Working", "first", 2)
            form.Show()
            Dim bar = form.Controls.OfType(Of ProgressBar).Single()
            Assert.Equal("Working", form.Text)
            Assert.Equal("first", form.DisplayStepName)
            Assert.Equal(0, bar.Value)
            form.DisplayStepName = "second"
            form.DisplayStepName = "third"
            Assert.Equal("third", form.DisplayStepName)
            Assert.Equal(2, bar.Value)
            Assert.ThrowsAny(Of ArgumentException)(Sub() form.DisplayStepName = "one too many")
        End Using
    End Sub

End Class
