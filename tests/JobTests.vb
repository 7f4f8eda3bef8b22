Imports System.IO
Imports Xunit

' One test a job, through the program as it is joined.
Public Class JobTests
    ''' <summary>
    ''' Deleted before the install test, so its later contents show that the install wrote it.
    ''' </summary>
    Private ReadOnly sShortcut As String = Path.Combine(sHome, "Desktop", "EasyTax抵扣勾选助理.lnk")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(sHome, "Desktop"))
        ' xUnit builds a new instance for each test, so every test starts with the default
        ' product's remembered path cleared and sees the built-in default folder.
        SaveQFSettings("EasyTax", "", 2)
    End Sub

    <Fact>
    Public Sub StartShowsTitleAndRememberedFolder()
        Using d As New MainDriver
            Assert.Equal("EasyTax抵扣勾选助理", d.Form.LabelTitle.Text)
            Assert.Equal("C:\EasyTax", d.Form.TextBoxPath.Text)
        End Using
        Dim sDir As String = NewFolder("Remembered")
        ' The setting holds the exe path under Sys; the form should show the folder two levels up,
        ' so ".../Remembered\Sys\EasyTax.exe" gives ".../Remembered".
        SaveQFSettings("EasyTax", sDir & "\Sys\EasyTax.exe", 2)
        Using d As New MainDriver
            Assert.Equal(sDir, d.Form.TextBoxPath.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChooseFolderFillsTextBox()
        Using d As New MainDriver
            d.FolderAnswer = NewFolder("Chosen")
            ' The click blocks in the dialog's modal loop until the timer presses OK with
            ' FolderAnswer selected.
            d.Form.ButtonFolder.PerformClick()
            Assert.Equal(d.FolderAnswer, d.Form.TextBoxPath.Text)
        End Using
    End Sub

    Private Function Install(ByVal sDir As String) As List(Of String)
        Using d As New MainDriver
            d.Form.TextBoxPath.Text = sDir
            d.Form.Button1.PerformClick()
            ' The list is returned after Using disposes the driver; disposal does not clear it.
            Return d.Messages
        End Using
    End Function

    ' a folder with no backslash left in it, as a bare drive root leaves one, is taken too
    <Theory>
    <InlineData("\EasyTax")>
    <InlineData("/EasyTax")>
    Public Sub InstallDefaultProduct(ByVal sSub As String)
        Dim sDir As String = NewFolder("Apps") & sSub
        ServeDefaultProduct()
        File.Delete(sShortcut)
        ' Exactly one box is expected, the success message, so any extra warning fails the test.
        Assert.Equal({"恭喜，已经顺利下载软件包，您可以开始使用了！"}, Install(sDir))
        sDir = Unix(sDir)
        Assert.True(File.Exists(sDir & "/EasyTax抵扣勾选助理.exe"))
        Assert.Equal(ProductBytes, File.ReadAllBytes(sDir & "/Sys/EasyTax.exe"))
        Assert.Equal("2.0", File.ReadAllText(sDir & "/db/Ver0.txt"))
        Assert.Equal("ini", File.ReadAllText(sDir & "/db/ini.tbl"))
        Assert.All(sSqlCeFiles, Sub(sDll) Assert.True(File.Exists(sDir & "/Sys/" & sDll & ".dll")))
        Assert.Equal(sDir & "/Sys/EasyTax.exe", Unix(GetQFSettings("EasyTax", 2)))
        Assert.Contains("TargetPath=" & sDir & "/Sys/EasyTax.exe", Unix(File.ReadAllText(sShortcut)))
        Assert.Equal(sDir & "/Sys", Unix(WaitForRun(sDir & "/Sys/EasyTax.exe")(2)))
    End Sub

    <Fact>
    Public Sub UpgradeOverInstall()
        Dim sDir As String = NewFolder("Apps") & "\EasyTax"
        ServeDefaultProduct()
        Install(sDir)
        ' Lets the program started by the first install write its run file and finish before the
        ' second install begins.
        WaitForRun(sDir & "\Sys\EasyTax.exe")
        ' One appended byte makes the new download differ from the first install's file.
        Dim newExe As Byte() = ProductBytes.Concat({CByte(1)}).ToArray()
        Serve("dl2.example/EasyTax.exe", newExe)
        ' A leftover backup in db that the reinstall is expected to remove.
        File.WriteAllText(sDir & "\db\EasyTax.bak", "stale")
        Install(sDir)
        Assert.Equal(newExe, File.ReadAllBytes(sDir & "\Sys\EasyTax.exe"))
        Assert.False(File.Exists(sDir & "\db\EasyTax.bak"))
    End Sub

    ' a copy named for product 17 ("QuickHR" StartsWith rule) in that product's installed folder, Ver17.txt 5 days old
    <Theory>
    <InlineData("3.0", True)>
    <InlineData("2.0", False)>
    <InlineData("1.5", False)>
    Public Sub LaunchFromInstalledFolder(ByVal sHostVer As String, ByVal bFetch As Boolean)
        Dim sDir As String = NewFolder("QuickHR")
        Directory.CreateDirectory(sDir & "/db")
        Directory.CreateDirectory(sDir & "/Sys")
        File.WriteAllText(sDir & "/db/Ver17.txt", "2.0")
        ' Dated five days back so the program checks the hosts' version; 3.0 is newer and is
        ' fetched, while an equal 2.0 and an older 1.5 leave the local files alone.
        File.SetLastWriteTime(sDir & "/db/Ver17.txt", Now.AddDays(-5))
        ' Byte 0 appended keeps this copy distinct from the served one; it is still expected to
        ' start when it is not replaced.
        Dim oldExe As Byte() = ProductBytes.Concat({CByte(0)}).ToArray()
        File.WriteAllBytes(sDir & "/Sys/QuickHR.exe", oldExe)
        Serve("dl1.example/Ver17.txt", sHostVer)
        Serve("dl5.example/QuickHR.exe", ProductBytes)
        ' No key presses: starting from an installed folder is expected to need no dialog.
        RunCopy(sDir, "QuickHR薪资管理系统.exe")
        Assert.Equal(sDir & "/Sys", Unix(WaitForRun(sDir & "/Sys/QuickHR.exe")(2)))
        Assert.Equal(If(bFetch, ProductBytes, oldExe), File.ReadAllBytes(sDir & "/Sys/QuickHR.exe"))
        Assert.Equal(If(bFetch, sHostVer, "2.0"), File.ReadAllText(sDir & "/db/Ver17.txt"))
    End Sub

    ' a folder with no backslash in it is taken too; the version file is fetched when the hosts have it, and the install ends without it
    <Theory>
    <InlineData("\eTax365", True)>
    <InlineData("/eTax365", True)>
    <InlineData("\eTax365", False)>
    Public Sub InstallProduct12(ByVal sSub As String, ByVal bVer As Boolean)
        Dim sDir As String = NewFolder("Apps") & sSub
        InstallAsProduct12(sDir, bVer)
        sDir = Unix(sDir)
        ' The version file lands in Sys/locales only when the host serves it; the rest of the
        ' install is expected either way.
        Assert.Equal(bVer, File.Exists(sDir & "/Sys/locales/Ver12.txt"))
        ' Served names differ from installed names: WebView2WinForms.dll is saved as
        ' Microsoft.Web.WebView2.WinForms.dll.
        Assert.Equal("winforms", File.ReadAllText(sDir & "/Sys/Microsoft.Web.WebView2.WinForms.dll"))
        Assert.Equal("core", File.ReadAllText(sDir & "/Sys/Microsoft.Web.WebView2.Core.dll"))
        Assert.Equal("sqlclient", File.ReadAllText(sDir & "/Sys/System.Data.SqlClient.dll"))
        ' Unlike the default product, this product's setting holds the Sys folder rather than the
        ' exe path.
        Assert.Equal(sDir & "/Sys", Unix(GetQFSettings("eTax365", 2)))
        Assert.Equal(sDir & "/Sys", Unix(WaitForRun(sDir & "/Sys/TaxBrowser.exe")(2)))
    End Sub
End Class
