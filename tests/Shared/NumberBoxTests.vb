''' <summary>The number and angle boxes of 001 and 005, whose copies answer alike: linked into both test projects.</summary>
Public Class NumberBoxTests

    <Fact>
    Public Sub NumberBox_ShowsTextsAndUnit_ClampsTypedText_RaisesOnlyForUser()
        Dim byUser As Integer = 0
        ' DisplayUnitText is appended after a space, so 12 shows as "12 mm".
        Dim box As New Tk_NUDwithMinMax With {.Minimum = 0, .Maximum = 100, .DisplayUnitText = "mm"}
        AddHandler box.ValueChangedByUser, Sub() byUser += 1
        box.SetValue(12)
        Assert.Equal("12 mm", box.Text)
        ' SetValue and the Various/Unset statuses change only the display: none of them raises
        ' ValueChangedByUser, which is still 0 at the next check.
        box.SetStatus_Various()
        Assert.Equal("Various", box.Text)
        box.SetStatus_Unset()
        Assert.Equal("Unset", box.Text)
        Assert.Equal(0, byUser)
        ' Typed text is clamped to Maximum, so 150 gives 100. It raises the user event exactly
        ' once, and the text still reads "Various" afterwards.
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
        ' Full turns wrap to zero in both directions: 360 and -360 each give a Value of 0.
        box.SetValue(360)
        Assert.Equal(0D, box.Value)
        box.SetValue(-360)
        Assert.Equal(0D, box.Value)
        ' Value keeps the signed -90 for display, while Angle normalises it to 270 (-90 + 360).
        box.SetValue(-90)
        Assert.Equal("-90 °", box.Text)
        Assert.Equal(270.0, box.Angle)
        ' Both sentinel statuses make Angle NaN instead of leaving the last value in place.
        box.SetStatus_Various()
        Assert.True(Double.IsNaN(box.Angle))
        box.SetStatus_Unset()
        Assert.True(Double.IsNaN(box.Angle))
        Assert.Equal(0, byUser)
        ' Unlike SetValue, assigning Value counts as a user change. Setting 360 still wraps to 0.
        box.Value = 10
        Assert.Equal(1, byUser)
        box.Value = 360
        Assert.Equal(0D, box.Value)
    End Sub

End Class
