' Composes the plain-text About message. It aligns labels to 20 characters and adds the host
' assembly's name and version when a different assembly's info is passed. It ends with a changelog
' excerpt read from a file beside that assembly.
Namespace SelteRen
Public Module Selteren_Utilities

    Public Function GetAboutMessage(PluginCommercialName As String, UpdateStatus As String, PluginLicenseStatus As String, PluginChangelogName As String, ApplicationInfo As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo) As String
        ' A null ApplicationInfo falls back to this assembly's own info, so the API line below is
        ' then skipped.
        If ApplicationInfo Is Nothing Then
            ApplicationInfo = My.Application.Info
        End If

        Dim Result As New System.Text.StringBuilder(ApplicationInfo.AssemblyName & "  -  v" & ApplicationInfo.Version.ToString & vbCrLf & vbCrLf)
        Result.AppendLine("Commercial Name:".PadRight(20, " "c) & PluginCommercialName)
        Result.AppendLine("Update Status:".PadRight(20, " "c) & UpdateStatus)
        Result.AppendLine("Editor:".PadRight(20, " "c) & ApplicationInfo.Trademark)
        Result.AppendLine("Copyright:".PadRight(20, " "c) & ApplicationInfo.Copyright)
        If ApplicationInfo.AssemblyName <> My.Application.Info.AssemblyName Then
            Result.AppendLine("API:".PadRight(20, " "c) & My.Application.Info.AssemblyName & "  -  v" & My.Application.Info.Version.ToString)
        End If
        Result.AppendLine()
        Result.AppendLine("License status:".PadRight(20, " "c) & PluginLicenseStatus)
        Result.AppendLine("Computer ID:".PadRight(20, " "c) & Selteren_WebAndCryptography.GetComputerUniqueID())
        Result.AppendLine()

        ' An empty changelog name skips the section entirely, and a missing file does too.
        Dim ChangelogPath As String = If(String.IsNullOrEmpty(PluginChangelogName), String.Empty, IO.Path.Combine(ApplicationInfo.DirectoryPath, PluginChangelogName))
        If Not String.IsNullOrEmpty(PluginChangelogName) AndAlso IO.File.Exists(ChangelogPath) Then
            Try
                Dim Changelog As String = IO.File.ReadAllText(ChangelogPath)
                ' The excerpt runs from the first ">-------" through the end of the first
                ' "-------<", and the 8 is that marker's length. With the markers at 10 and 100,
                ' the length is 98, covering characters 10 to 107. If either marker is absent or
                ' they are out of order, Substring throws, and "Missing!!!" is shown instead.
                Changelog = Changelog.Substring(Changelog.IndexOf(">-------"), Changelog.IndexOf("-------<") + 8 - Changelog.IndexOf(">-------"))
                Result.AppendLine("CHANGELOG:")
                Result.AppendLine(Changelog)
            Catch ex As Exception
                Result.AppendLine("CHANGELOG:".PadRight(20, " "c) & "Missing!!!")
            End Try
        End If

        Return Result.ToString
    End Function

End Module
End Namespace
