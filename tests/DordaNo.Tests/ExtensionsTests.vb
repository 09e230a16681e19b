Imports DordaNo.SelteRen
Imports Xunit

Public Class ExtensionsTests
    <Fact>
    Public Sub RoundTo_FloorsToStep()
        Assert.Equal(2.5, 2.7.RoundTo(0.5), 6)
    End Sub
End Class
