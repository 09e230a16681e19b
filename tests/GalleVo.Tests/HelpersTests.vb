Partial Public Class HelpersTests

    <Fact>
    Public Sub AboutMessage_HeaderLinesApiAndChangelogExtract()
        ' The header's version comes from this assembly, so the expected text is built from the
        ' same AssemblyInfo.
        Dim info As New ApplicationServices.AssemblyInfo(GetType(HelpersTests).Assembly)
        Dim log = IO.Path.GetTempFileName()
        IO.File.WriteAllText(log, "old" & vbCrLf & ">------- v2: fixed -------<" & vbCrLf & "older")
        Dim msg = GetAboutMessage("Plug", "Up to date", "Valid", log, info)
        Assert.StartsWith("GalleVo.Tests  -  v" & info.Version.ToString & vbCrLf & vbCrLf & "Commercial Name:    Plug" & Environment.NewLine & "Update Status:      Up to date", msg)
        Assert.Contains("License status:     Valid", msg)
        Assert.Contains("API:", msg)
        ' The extract must begin right after the heading with the framed marker line, not with the
        ' "old" text written before it.
        Assert.Contains("CHANGELOG:" & Environment.NewLine & ">------- v2: fixed -------<" & Environment.NewLine, msg)
        IO.File.WriteAllText(log, "no marker")
        ' Without AssemblyInfo the API part is left out, and a log with no marker line is reported
        ' as missing.
        msg = GetAboutMessage("Plug", "", "", log, Nothing)
        Assert.DoesNotContain("API:", msg)
        Assert.Contains("CHANGELOG:          Missing!!!", msg)
        IO.File.Delete(log)
        ' Once the file is gone, no CHANGELOG part is written at all.
        Assert.DoesNotContain("CHANGELOG", GetAboutMessage("Plug", "", "", log, info))
    End Sub

End Class
