Imports System.Configuration
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What the tests share: the scratch HOME, the hosts' stand-in and the files it serves, copies of the built program.
Public Module Harness
    ''' <summary>
    ''' Read once when the module is first used; every scratch folder, the served file tree and the
    ''' desktop shortcut live under it, so HOME must name a writable folder.
    ''' </summary>
    Public ReadOnly sHome As String = Environment.GetEnvironmentVariable("HOME")
    Public ReadOnly sBin As String = AppDomain.CurrentDomain.BaseDirectory
    ''' <summary>
    ''' Read once, these bytes are served as every downloaded program and compared against installed
    ''' files; tests append one byte to make a distinct old or new copy.
    ''' </summary>
    Public ReadOnly ProductBytes As Byte() = File.ReadAllBytes(Path.Combine(sBin, "ProductStub.exe"))
    ''' <summary>
    ''' ServeDefaultProduct serves each name as a .dll under the SQLCE4.0 path on the fourth host,
    ''' with the name itself as the content, and the install test expects each one in Sys.
    ''' </summary>
    Public ReadOnly sSqlCeFiles As String() = {"sqlceca40", "sqlcecompact40", "sqlceer40EN", "sqlceme40", "sqlceqp40", "sqlcese40", "System.Data.SqlServerCe"}
    ''' <summary>
    ''' Must stay ahead of the listener field, because module fields initialize top to bottom and
    ''' the server is started on this folder; a URL path "host/file" maps to sHosts/host/file.
    ''' </summary>
    Private ReadOnly sHosts As String = Path.Combine(sHome, "hosts")
    ' the hosts' stand-in, started with this module on the config's HostsPort
    Private ReadOnly hostsListener As Net.HttpListener = VersionMgtStubs.HostsServer.Start(CInt(ConfigurationManager.AppSettings("HostsPort")), sHosts)

    Public Function HostFile(ByVal sUrlPath As String) As String
        Return Path.Combine(sHosts, sUrlPath)
    End Function

    ''' <summary>
    ''' The host's folder is created first so the write cannot fail on a missing folder; a String is
    ''' written as text, and any other content is converted to a byte array at run time.
    ''' </summary>
    Public Sub Serve(ByVal sUrlPath As String, ByVal content As Object)
        Directory.CreateDirectory(Path.GetDirectoryName(HostFile(sUrlPath)))
        If TypeOf content Is String Then
            File.WriteAllText(HostFile(sUrlPath), content)
        Else
            File.WriteAllBytes(HostFile(sUrlPath), content)
        End If
    End Sub

    ' what the default product's install fetches
    Public Sub ServeDefaultProduct()
        ' Each call overwrites what earlier tests left at these paths, so a test can then delete
        ' or replace one file (as the missing-file and upgrade tests do) and change only that
        ' file.
        Serve("dl5.example/s2ndPY.qdb", "qdb")
        Serve("dl2.example/System.Data.SqlClient.dll", "sqlclient")
        Serve("dl1.example/EasyTax0.exe", ProductBytes)
        Serve("dl1.example/Ver0.txt", "2.0")
        Serve("dl2.example/ini.tbl", "ini")
        For Each sDll As String In sSqlCeFiles
            Serve("dl4.example/SQLCE4.0/" & sDll & ".dll", sDll)
        Next
        Serve("dl2.example/EasyTax.exe", ProductBytes)
    End Sub

    ''' <summary>
    ''' Any earlier folder of this name is deleted with its contents, so each test starts empty even
    ''' though names such as "Apps" are reused across tests.
    ''' </summary>
    Public Function NewFolder(ByVal sName As String) As String
        Dim sDir As String = Path.Combine(sHome, sName)
        If Directory.Exists(sDir) Then Directory.Delete(sDir, True)
        Directory.CreateDirectory(sDir)
        Return sDir
    End Function

    Public Function Unix(ByVal sPath As String) As String
        ' Paths the program builds with "\" become usable here, so "a\Sys\b.exe" opens and
        ' compares as "a/Sys/b.exe".
        Return sPath.Replace("\", "/")
    End Function

    ' the lines that the product stand-in wrote when it was started: its path, its arguments, its working folder
    Public Function WaitForRun(ByVal sExe As String) As String()
        ' Matches the name the product program writes beside itself: the exe path with its
        ' extension changed to .run.txt.
        Dim sRun As String = Path.ChangeExtension(Unix(sExe), ".run.txt")
        Dim deadline As Date = Now.AddSeconds(20)
        While Not File.Exists(sRun) OrElse New FileInfo(sRun).Length = 0
            If Now > deadline Then Throw New TimeoutException("not started: " & sExe)
            Thread.Sleep(100)
        End While
        Thread.Sleep(300)
        Return File.ReadAllLines(sRun)
    End Function

    ' starts a copy of the built program named sName in sFolder, as users start it, until it ends;
    ' with bPress, presses Return now and then (its focused install button, then its message boxes)
    Public Sub RunCopy(ByVal sFolder As String, ByVal sName As String, Optional ByVal bPress As Boolean = False)
        Dim sExe As String = Path.Combine(sFolder, sName)
        ' The copy's file name is what the tests use to pick the product, so the built program is
        ' copied under sName rather than run in place.
        File.Copy(Path.Combine(sBin, "VersionMgt.exe"), sExe, True)
        ' Placed as <exe>.config so the copy loads the config holding the https request module and
        ' HostsPort.
        File.Copy(Path.Combine(sBin, "stubs", "VersionMgt.exe.config"), sExe & ".config", True)
        For Each sFile As String In {"VersionMgtStubs.exe", "System.Resources.Extensions.dll", "System.Memory.dll", "System.Buffers.dll",
                                     "System.Numerics.Vectors.dll", "System.Runtime.CompilerServices.Unsafe.dll"}
            ' Copied beside the copy so it can load them from its own folder.
            File.Copy(Path.Combine(sBin, sFile), Path.Combine(sFolder, sFile), True)
        Next
        ' The quoted path keeps folder and file names with spaces or non-ASCII characters one
        ' argument to mono.
        Using p As Process = Process.Start(New ProcessStartInfo("mono", """" & sExe & """") With {.UseShellExecute = False})
            Dim deadline As Date = Now.AddSeconds(30)
            ' Polls once a second; after 30 seconds the process is killed and the test fails
            ' instead of hanging on an unanswered window.
            While Not p.WaitForExit(1000)
                If Now > deadline Then
                    p.Kill()
                    Throw New TimeoutException(sName & " did not end")
                End If
                ' Each press goes to whatever window has focus, and xdotool is awaited so presses
                ' never overlap.
                If bPress Then Process.Start("xdotool", "key Return").WaitForExit()
            End While
        End Using
    End Sub

    ' the copy named for product 12 ("etax" rule), started from a setup folder, installs into sDir as the remembered folder
    Public Sub InstallAsProduct12(ByVal sDir As String, Optional ByVal bServeVer As Boolean = True)
        Serve("dl2.example/WebView2WinForms.dll", "winforms")
        Serve("dl2.example/WebView2Core.dll", "core")
        Serve("dl2.example/System.Data.SqlClient.dll", "sqlclient")
        Serve("dl2.example/TaxBrowser.exe", ProductBytes)
        ' Deleting the file makes the host answer 404 for it, the case in which the install is
        ' expected to finish without it.
        If bServeVer Then Serve("dl1.example/Ver12.txt", "2.0") Else File.Delete(HostFile("dl1.example/Ver12.txt"))
        ' The remembered path is the full exe path under Sys with backslashes, as the program
        ' would store it.
        SaveQFSettings("TaxBrowser", sDir & "\Sys\TaxBrowser.exe", 2)
        ' A fresh Setup folder each time, and Return pressed to start the install and close its
        ' message boxes.
        RunCopy(NewFolder("Setup"), "eTax365税局专用浏览器.exe", bPress:=True)
    End Sub
End Module

' The real Main form in this process, shown as the program shows it; its message boxes and folder dialog are answered.
Public Class MainDriver
    Implements IDisposable

    ''' <summary>
    ''' Created on the test's thread, which is the thread that must pump its messages.
    ''' </summary>
    Public ReadOnly Form As New Main
    ''' <summary>
    ''' Message texts in the order the boxes appeared; it still holds them after Dispose.
    ''' </summary>
    Public ReadOnly Messages As New List(Of String)
    ''' <summary>
    ''' Must be set before anything opens the folder dialog, since the timer answers it as soon as
    ''' it appears.
    ''' </summary>
    Public FolderAnswer As String
    ''' <summary>
    ''' A Windows Forms timer ticks only while messages are pumped, which happens in PumpUntil and
    ''' inside any modal loop, so dialogs are answered even while a PerformClick is blocked on one.
    ''' </summary>
    Private WithEvents Answerer As New Windows.Forms.Timer With {.Interval = 100}

    Public Sub New()
        Answerer.Start()
        Form.Show()
        ' Startup counts as done once the form has closed itself (as when the product is found
        ' running) or has filled in its folder; 30 seconds is the limit.
        PumpUntil(Function() Form.IsDisposed OrElse Form.TextBoxPath.Text <> "")
    End Sub

    Private Sub PumpUntil(ByVal done As Func(Of Boolean))
        Dim deadline As Date = Now.AddSeconds(30)
        While Not done()
            If Now > deadline Then Throw New TimeoutException
            Application.DoEvents()
            Thread.Sleep(10)
        End While
    End Sub

    Private Sub Answer(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        ' A snapshot, because closing a dialog changes OpenForms while it is being walked.
        For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
            If dialog Is Form Then Continue For
            ' A form whose type has a private msgbox_text field is taken as a message box; any
            ' other form besides Main is taken as the folder dialog.
            Dim text As FieldInfo = dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
            If text IsNot Nothing Then
                Messages.Add(text.GetValue(dialog))
                dialog.Close()
            Else
                ' Setting SelectedPath before pressing OK makes the dialog return FolderAnswer to
                ' Main.
                Form.FolderBrowserDialog1.SelectedPath = FolderAnswer
                FindOK(dialog).PerformClick()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Searches nested controls depth-first for a Button whose caption is exactly "OK", returning
    ''' Nothing when there is none.
    ''' </summary>
    Private Shared Function FindOK(ByVal parent As Control) As Button
        For Each child As Control In parent.Controls
            If TypeOf child Is Button AndAlso child.Text = "OK" Then Return child
            Dim found As Button = FindOK(child)
            If found IsNot Nothing Then Return found
        Next
        Return Nothing
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer is stopped first so no tick answers dialogs for a form being torn down; Form
        ' is disposed only if the program has not already closed it.
        Answerer.Dispose()
        If Not Form.IsDisposed Then Form.Dispose()
    End Sub
End Class
