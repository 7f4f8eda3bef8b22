Imports System.IO
Imports Xunit

' One test a job, through the program as it is joined.
Public Class JobTests
    Private ReadOnly sShortcut As String = Path.Combine(sHome, "Desktop", "EasyTax抵扣勾选助理.lnk")

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(sHome, "Desktop"))
        SaveQFSettings("EasyTax", "", 2)
    End Sub

    <Fact>
    Public Sub StartShowsTitleAndRememberedFolder()
        Using d As New MainDriver
            Assert.Equal("EasyTax抵扣勾选助理", d.Form.LabelTitle.Text)
            Assert.Equal("C:\EasyTax", d.Form.TextBoxPath.Text)
        End Using
        Dim sDir As String = NewFolder("Remembered")
        SaveQFSettings("EasyTax", sDir & "\Sys\EasyTax.exe", 2)
        Using d As New MainDriver
            Assert.Equal(sDir, d.Form.TextBoxPath.Text)
        End Using
    End Sub
End Class
