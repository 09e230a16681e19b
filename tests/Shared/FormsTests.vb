''' <summary>
''' The ListBoxForm of 001 and 005: linked into both test projects. The copies differ only in the
''' text left when the form closes with nothing selected (DORDANO is defined in 001's test project).
''' </summary>
Public Class FormsTests

    <Fact>
    Public Sub ListBoxForm_DoubleClickPicksAndCloses()
        Dim picked As Integer = 0
        Dim form As New ListBoxForm(New List(Of String) From {"a", "b", "c"}, "Pick one", True)
        AddHandler form.ListBoxAttr_DblClick, Sub() picked += 1
        form.Show()
        Dim list = form.Controls.OfType(Of ListBox).Single()
        Assert.Equal("Pick one", form.Text)
        Assert.Equal({"a", "b", "c"}, list.Items.Cast(Of String)())
        list.SelectedIndex = 1
        form.ListBoxAttr_DoubleClick(list, EventArgs.Empty)
        Assert.Equal(1, picked)
        Assert.True(form.IsDisposed)
        Assert.Equal("b", form.SelectedItem)
        Assert.True(form.ValidResult)
    End Sub

    <Fact>
    Public Sub ListBoxForm_StaysOpenWithoutCloseAfterSelection_NoSelectionIsNotValid()
        Dim form As New ListBoxForm(New List(Of String) From {"a"}, "", False)
        form.Show()
        form.ListBoxAttr_DoubleClick(Nothing, EventArgs.Empty)
        Assert.False(form.IsDisposed)
        form.Close()
#If DORDANO Then
        Assert.Equal("", form.SelectedItem)
#Else
        Assert.Equal("No Attribute Selected", form.SelectedItem)
#End If
        Assert.False(form.ValidResult)
    End Sub

End Class
