Partial Public Class HelpersTests

    <Fact>
    Public Sub Serialize_XmlRoundTrip_SilentFailureGivesNothing()
        Dim data As New List(Of String) From {"x", "y"}
        ' Serializing to XML and back gives an equal list.
        Assert.Equal(data, Deserialize(Of List(Of String))(Serialize(data)))
        ' With Silent, text that is not XML gives Nothing.
        Assert.Null(Deserialize(Of List(Of String))("not xml", Silent:=True))
    End Sub

End Class
