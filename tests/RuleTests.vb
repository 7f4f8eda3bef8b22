Imports System.IO
Imports Xunit

' The rules and error paths that the jobs rest on.
Public Class RuleTests
    <Fact>
    Public Sub InstallStopsOnEmptyFolderAndOnMissingFile()
        Dim sDir As String = NewFolder("Apps") & "\EasyTax"
        ServeDefaultProduct()
        ' With this file gone the host answers 404, so the install should stop with one box naming
        ' that file and re-enable the button.
        File.Delete(HostFile("dl2.example/System.Data.SqlClient.dll"))
        Using d As New MainDriver
            ' An empty folder makes the click do nothing visible: no box, button still enabled,
            ' progress bar hidden.
            d.Form.TextBoxPath.Text = ""
            d.Form.Button1.PerformClick()
            Assert.Empty(d.Messages)
            Assert.True(d.Form.Button1.Enabled)
            Assert.False(d.Form.ProgressBar1.Visible)

            d.Form.TextBoxPath.Text = sDir
            d.Form.Button1.PerformClick()
            Assert.Equal({"请确保网络连接以下载软件安装包" & vbCrLf & vbCrLf & "System.Data.SqlClient.dll"}, d.Messages)
            Assert.True(d.Form.Button1.Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub EdgeBrowserFetchesWebView2FileOnlyWhenItsSizeIsOff()
        Dim sDir As String = NewFolder("Apps") & "\eTax365"
        Dim sSys As String = Unix(sDir) & "/Sys/"
        Directory.CreateDirectory(sSys)
        ' Exactly 38 KiB (38912 zero bytes) is expected to be kept, while the Core file of the
        ' wrong size is fetched again.
        File.WriteAllBytes(sSys & "Microsoft.Web.WebView2.WinForms.dll", New Byte(38 * 1024 - 1) {})
        File.WriteAllText(sSys & "Microsoft.Web.WebView2.Core.dll", "off")
        InstallAsProduct12(sDir)
        Assert.Equal(38 * 1024, New FileInfo(sSys & "Microsoft.Web.WebView2.WinForms.dll").Length)
        Assert.Equal("core", File.ReadAllText(sSys & "Microsoft.Web.WebView2.Core.dll"))
    End Sub

    <Fact>
    Public Sub RunningProductStopsStart()
        Dim sProgram As String = Path.Combine(NewFolder("Running"), "EasyTax")
        ' A running process named like the default product's program should make startup warn once
        ' and close the form.
        File.Copy("/bin/sleep", sProgram)
        Using running As Process = Process.Start(sProgram, "60"), d As New MainDriver
            ' Killed only after the driver is built, since the form has already found it running
            ' by then.
            running.Kill()
            Assert.Equal({"当前运行的EasyTax抵扣勾选助理 需要退出，才能继续升级"}, d.Messages)
            Assert.True(d.Form.IsDisposed)
        End Using
    End Sub
End Class
