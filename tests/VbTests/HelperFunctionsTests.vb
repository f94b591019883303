Imports System.IO
Imports HelperFunctions.Win

Public Class HelperFunctionsTests

    <Fact>
    Public Sub IniReadAndWriteThroughTheStandIn()
        Dim strFile As String = Path.GetTempFileName()
        File.WriteAllText(strFile, "[General]" & vbLf & "Name = Drive" & vbLf)
        Assert.Equal("Drive", cWindows.ReadIniValue("general", "NAME", strFile, "x"))
        Assert.Equal(1, cWindows.WriteIniValueIntIfDiffers("Limits", "Speed", 1500, strFile))
        Assert.Equal(1500, cWindows.ReadIniValueInt("Limits", "Speed", strFile))
        Assert.Equal(-1, cWindows.WriteIniValueIntIfDiffers("Limits", "Speed", 1500, strFile))
        Assert.Equal("x", cWindows.ReadIniValue("General", "Missing", strFile, "x"))
    End Sub

End Class
