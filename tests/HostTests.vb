Imports System.IO
Imports Xunit

' Job A4: server facts for the client.
Public Class HostTests
    <Fact>
    Public Sub FindMACAddressAnswersAnEthernetAddressOrNothing()
        Dim mac = Soap.Text("FindMACAddress")
        ' Twelve upper-case hex digits with no separators, or an empty answer; the optional group
        ' is what lets the empty case match.
        Assert.Matches("^([0-9A-F]{12})?$", mac)
    End Sub

    <Fact>
    Public Sub GetUpdatedExeDateReadsTheClientUpdate()
        Dim folder = Path.Combine(Soap.SrcDir, "TargetUpdate")
        Dim exe = Path.Combine(folder, "TARGET.exe")
        ' Checked before the folder is made: without the update file, the answer must not begin
        ' like a year-month-day timestamp.
        Assert.DoesNotMatch("^\d{4}-\d\d-\d\d", Soap.Text("GetUpdatedExeDate"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(exe, "update")
        File.SetLastWriteTime(exe, New DateTime(2026, 3, 4, 5, 6, 7))
        Try
            Assert.StartsWith("2026-03-04T05:06:07", Soap.Text("GetUpdatedExeDate"))
        Finally
            ' Deleting the folder in Finally brings back the state the first assertion relies on,
            ' even when the date check fails.
            Directory.Delete(folder, True)
        End Try
    End Sub

    <Fact>
    Public Sub ReturnConStringAnswersTheConfiguredConnection()
        Assert.Contains("Initial Catalog=TARGET", Soap.Text("ReturnConString"))
    End Sub

    <Fact>
    Public Sub GetDirMapsAVirtualPathIntoTheApplication()
        Assert.Equal(Path.Combine(Soap.SrcDir, "Public") & "/", Soap.Text("GetDir", "Str", "~/Public/"))
    End Sub
End Class
