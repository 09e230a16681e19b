<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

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
        Assert.Equal("No Attribute Selected", form.SelectedItem)
        Assert.False(form.ValidResult)
    End Sub

    <Fact>
    Public Sub NumberBox_ShowsTextsAndUnit_ClampsTypedText_RaisesOnlyForUser()
        Dim byUser As Integer = 0
        Dim box As New Tk_NUDwithMinMax With {.Minimum = 0, .Maximum = 100, .DisplayUnitText = "mm"}
        AddHandler box.ValueChangedByUser, Sub() byUser += 1
        box.SetValue(12)
        Assert.Equal("12 mm", box.Text)
        box.SetStatus_Various()
        Assert.Equal("Various", box.Text)
        box.SetStatus_Unset()
        Assert.Equal("Unset", box.Text)
        Assert.Equal(0, byUser)
        box.Text = "150"
        Assert.Equal(100D, box.Value)
        Assert.Equal("Various", box.Text)
        Assert.Equal(1, byUser)
    End Sub

    <Fact>
    Public Sub AngleBox_WrapsFullTurns_AngleIsPositive_NaNForSentinels()
        Dim byUser As Integer = 0
        Dim box As New Tk_AngleUDWithMinMax()
        AddHandler box.ValueChangedByUser, Sub() byUser += 1
        box.SetValue(360)
        Assert.Equal(0D, box.Value)
        box.SetValue(-360)
        Assert.Equal(0D, box.Value)
        box.SetValue(-90)
        Assert.Equal("-90 °", box.Text)
        Assert.Equal(270.0, box.Angle)
        box.SetStatus_Various()
        Assert.True(Double.IsNaN(box.Angle))
        box.SetStatus_Unset()
        Assert.True(Double.IsNaN(box.Angle))
        Assert.Equal(0, byUser)
        box.Value = 10
        Assert.Equal(1, byUser)
        box.Value = 360
        Assert.Equal(0D, box.Value)
    End Sub

End Class
