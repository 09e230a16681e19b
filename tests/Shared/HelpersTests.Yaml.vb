''' <summary>The XML and YAML serialization of 001 and 004, whose copies answer alike: linked into both test projects.</summary>
Partial Public Class HelpersTests

    <Fact>
    Public Sub Serialize_XmlAndYamlRoundTrip_SilentFailureGivesNothing()
        Dim data As New List(Of String) From {"x", "y"}
        For Each mode In {SerializationType.xml, SerializationType.yaml}
            Assert.Equal(data, data.Serialize(mode).Deserialize(Of List(Of String))(mode:=mode))
            Assert.Null("[: not {valid".Deserialize(Of List(Of String))(Silent:=True, mode:=mode))
        Next
    End Sub

End Class
