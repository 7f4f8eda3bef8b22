Imports System.IO
Imports System.Net
Imports System.Threading

Public Class Main
    ''' <summary>
    ''' Set to 1 when the command line holds a "|" after its first character and to 0 otherwise; in
    ''' the 1 case LoadInitial does nothing more, so iLoaded stays 0 and the form closes on
    ''' activation.
    ''' </summary>
    Private iJob As Short = 0
    Private iProductType As Short = 0
    Private nUB As Integer = 0
    ''' <summary>
    ''' Load state shared by LoadInitial and Mgr_Activated: -1 means not yet initialised, 0 means
    ''' initialising or finished with nothing to show (the form then closes), 1 means the install
    ''' form must be filled in, and 2 means it has been filled in.
    ''' </summary>
    Private iLoaded As Integer = -1
    Private sTarget As String = ""
    Private iUpgrade As Short = 0
    Private iStart As Integer = 0
    Private sProd As String = ""
    Private sVer As String = ""
    Private nCounter As Integer = 0
    ''' <summary>
    ''' These three defaults are replaced in LoadInitial once the launcher's own file name has been
    ''' matched to a product.
    ''' </summary>
    Private sAppType As String = "EasyTax"
    Private sAppName As String = "EasyTax抵扣勾选助理"
    Private sAppFolder As String = "EasyTax"
    Private sAppURL As String = ""
    ''' <summary>
    ''' Receives a process id from FindExistingProcess or ListProcesses; nothing in this class reads
    ''' it back.
    ''' </summary>
    Private iProcessID As Integer = 0
    Private sDesk As String = ""
    Private sPath4DB As String
    ''' <summary>
    ''' 1 when a data folder was found next to the launcher, or next to the saved install, meaning
    ''' the product is already installed there; RunMyAPP then starts the program instead of offering
    ''' an install.
    ''' </summary>
    Private iTogether As Short = 0
    ''' <summary>
    ''' Where the launcher runs from, set in LoadInitial: 7 when inside a ".zip\" path, 1 on the
    ''' desktop, 9 on a drive that is not a fixed disk, 0 otherwise. Code 9 makes the started
    ''' program receive the launcher's folder as its argument.
    ''' </summary>
    Private iFromType As Short = 0
    ''' <summary>
    ''' Set to 1 when drive D is a fixed disk and was suggested as the default; ButtonFolder_Click
    ''' then accepts drive letters up to D instead of only C.
    ''' </summary>
    Private iWithD As Short = 0
    ''' <summary>
    ''' 1 for the product types that also need the shared 365 runtime installed through
    ''' DownloadEdgeBrowser during Button1_Click.
    ''' </summary>
    Private iWith365 As Short = 0
    ''' <summary>
    ''' Records how far DownloadEdgeBrowser or Download4eTax365 got (2 to 6, and 15 once the large
    ''' file exists); nothing in this class reads it.
    ''' </summary>
    Private iStep As Integer = 0
    ''' <summary>
    ''' Drive letters of fixed disks only, e.g. "CD", filled by GetFixedDrivesList and tested with
    ''' Contains.
    ''' </summary>
    Private sFixedDrives As String = ""
    ''' <summary>
    ''' Returns 1 when at least one process has the sAppType name and 0 otherwise, so LoadInitial
    ''' can refuse to upgrade while the program runs.
    ''' </summary>
    Private Function FindExistingProcess() As Short
        Dim vProcessList As Process() = Process.GetProcessesByName(sAppType)
        Dim nCount As Integer = vProcessList.Length
        Dim i As Integer

        If nCount < 1 Then
            Return 0
        End If

        ' Every match overwrites iProcessID, so the id kept is that of the last process in the
        ' returned array.
        For i = 0 To nCount - 1
            iProcessID = vProcessList(i).Id
        Next

        Return 1
    End Function

    ''' <summary>
    ''' Stores the id of the first running process whose name starts with sKeyName and stops there;
    ''' if nothing matches, iProcessID keeps its old value.
    ''' </summary>
    Private Sub ListProcesses(ByVal sKeyName As String)
        Dim vProcessList As Process() = Process.GetProcesses

        For i = 0 To vProcessList.Length - 1
            Dim sProcess As String = vProcessList(i).ProcessName
            If sProcess.StartsWith(sKeyName) Then
                iProcessID = vProcessList(i).Id
                Exit Sub
            End If
        Next


    End Sub
    ''' <summary>
    ''' Fetches a small text resource and returns its whole body, or "" when the request fails or
    ''' times out; callers treat "" as "no version known".
    ''' </summary>
    Private Function GetVersionNum(ByVal sURL As String) As String
        Dim request As System.Net.HttpWebRequest = System.Net.WebRequest.Create(sURL)
        request.UserAgent = ".NET Framework Test Client"
        ' The 1.5 second timeout keeps a slow server from freezing the form, because this runs on
        ' the UI thread.
        request.Timeout = 1500

        Dim response As System.Net.HttpWebResponse
        Dim sRtn As String = ""
        Dim i As Short = 0
        Try

            response = request.GetResponse()
            ' i marks that a response was obtained, so the Finally block only closes a response
            ' that exists.
            i = 1

            ' Encoding.Default is the system ANSI code page on .NET Framework, which is enough for
            ' a plain numeric version string.
            Dim reader As System.IO.StreamReader = New System.IO.StreamReader(response.GetResponseStream(), System.Text.Encoding.Default)
            sRtn = reader.ReadToEnd()
        Catch ex As Exception
        Finally
            If i > 0 Then response.Close()
        End Try
        Return sRtn
    End Function
    ''' <summary>
    ''' Compares the local Ver&lt;type&gt;.txt with the server copy and, when the server is newer,
    ''' replaces the main program through a .bak staging file. Returns 0 when skipped or up to date,
    ''' 5 when replaced, 7 when the move failed, and other codes for partial failures.
    ''' </summary>
    Private Function Check2Upgrade() As Short
        Dim s4Ver As String = sPath4DB & "\Ver" & iProductType.ToString & ".txt"
        ' This local sVer hides the field of the same name. "1.1" is the version assumed when no
        ' local version file exists.
        Dim sVer As String = "1.1"
        Dim iAuto As Short = 1

        If My.Computer.FileSystem.FileExists(s4Ver) Then
            sVer = My.Computer.FileSystem.ReadAllText(s4Ver)
            Dim info As IO.FileInfo
            info = My.Computer.FileSystem.GetFileInfo(s4Ver)
            Dim d As Date = info.LastWriteTime
            Dim d1 As Date = Now()
            Dim d3 = d1.Subtract(d)
            Dim i As Integer = d3.Days
            ' The server is asked at most once every three days. Example: a version file written
            ' two days ago gives d3.Days = 2, so iAuto becomes 0 and the method returns 0 with no
            ' network call.
            If i < 3 Then
                iAuto = 0
            End If
        End If

        If iAuto = 0 Then Return iAuto

        Dim sVerURL As String = "https://dl1.example/Ver" & iProductType.ToString & ".txt"
        Dim sRtn As String = GetVersionNum(sVerURL)

        If String.IsNullOrEmpty(sRtn) Then
            Return 0
        End If

        ' A non-numeric body, such as an error page, ends the check so that CDbl below cannot
        ' throw.
        If Not IsNumeric(sRtn) Then
            Return 0
        End If

        If sVer = sRtn Then Return 0

        ' The versions are compared as numbers, e.g. local "1.1" against server "1.2" goes on to
        ' the upgrade, while server "1.0" returns 0.
        If CDbl(sRtn) < CDbl(sVer) Then
            Return 0
        End If
        ' Status code for the replace steps: 10 means the old staging file could not be deleted, 3
        ' means it is ready to receive the download, 5 means the move succeeded and 7 means the
        ' move failed.
        Dim i2 As Short = 0

        With My.Computer.FileSystem
            If .FileExists(sTarget) Then
                Try
                    ' The read-only attribute is cleared first, so that the overwrite in MoveFile
                    ' below is not refused because of it.
                    File.SetAttributes(sTarget, FileAttributes.Normal)
                Catch ex2 As Exception
                End Try
                ' The new program is downloaded beside the data under a "<sAppType>0.bak" name and
                ' only then moved over the target, so a broken download never leaves the target
                ' half-written.
                Dim s4Old As String = sPath4DB & "\" & sAppType & "0.bak"
                If .FileExists(s4Old) Then
                    Try
                        .DeleteFile(s4Old)
                    Catch ex As Exception
                        i2 = 10
                    End Try
                    If i2 = 10 Then
                        Try
                            File.SetAttributes(s4Old, FileAttributes.Normal)
                        Catch ex2 As Exception
                        End Try
                        ' After the attributes are reset, a short pause gives any process still
                        ' holding the file time to let go before the second delete attempt.
                        Thread.Sleep(200)
                        Try
                            .DeleteFile(s4Old)
                            i2 = 1
                        Catch ex As Exception
                            MsgBox("需要手动删除以下文件以升级更新:" & vbCrLf & vbCrLf & sTarget, MsgBoxStyle.Critical)

                        End Try
                    End If
                Else
                    i2 = 3
                End If
                ' Only values below 10 reach the download, so a staging file that could not be
                ' removed blocks the upgrade.
                If i2 < 10 Then
                    Try
                        My.Computer.Network.DownloadFile(sAppURL & sAppType & ".exe", s4Old)
                        i2 = 3
                    Catch ex As Exception

                        MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)

                    End Try
                    If i2 = 3 Then
                        Try
                            ' MoveFile is called with overwrite True, replacing the running target
                            ' in one step.
                            .MoveFile(s4Old, sTarget, True)
                            i2 = 5
                        Catch ex As Exception
                            i2 = 7
                        End Try
                    End If
                End If
            Else
                ' When no target exists yet, the program is downloaded straight to its final path
                ' with no staging.
                Try
                    My.Computer.Network.DownloadFile(sAppURL & sAppType & ".exe", sTarget)
                    i2 = 5
                Catch ex As Exception

                    MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)
                    Label1.Text = "请确保网络连接以进行更新升级"

                End Try
            End If

        End With

        ' The local version file is rewritten only after a successful replace, so a failed upgrade
        ' is tried again on the next run.
        If i2 = 5 Then
            Unlock4File(sTarget)
            My.Computer.FileSystem.WriteAllText(s4Ver, sRtn, False)
        End If
        Return i2

    End Function
    ''' <summary>
    ''' Works out the install folder and program path from sTarget or sAppStart and either starts
    ''' the installed program, or sets up the form (path box, button caption, iLoaded = 1) for a
    ''' fresh install or reinstall.
    ''' </summary>
    Private Sub RunMyAPP()
        Dim iRun As Short
        ' Both branches set iRun to 1, so the branches below always take the layout where the
        ' program lives in a "Sys" subfolder.
        If iWith365 > 0 Then
            iRun = 1
        Else
            iRun = 1
        End If

        Dim sPath4Sys As String = ""

        ' With no local install detected, the path comes from sTarget, which LoadInitial filled
        ' from the saved setting.
        If iTogether = 0 Then

            Dim sPath As String = ""

            ' Example: "D:\App\Sys\X.exe" gives sPath "D:\App\Sys"; a folder value such as
            ' "D:\App\" loses its trailing backslash instead.
            If sTarget.EndsWith(".exe") Then
                Dim i As Integer = sTarget.LastIndexOf("\")
                sPath = sTarget.Substring(0, i)

            Else
                sPath = sTarget

                If sPath.EndsWith("\") Then
                    Dim i As Integer = sPath.Length - 1

                    sPath = sPath.Substring(0, i)

                End If

            End If

            ' When the saved folder is gone, the form offers a reinstall into sAppStart.
            If Not My.Computer.FileSystem.DirectoryExists(sPath) Then
                TextBoxPath.Text = sAppStart
                Button1.Text = "重新安装"
                iLoaded = 1
                Exit Sub
            End If

            ' A path ending in "\Sys" is the program folder, so its parent becomes the install
            ' root sAppStart; e.g. "D:\App\Sys" gives sAppStart "D:\App".
            If sPath.EndsWith("\Sys") Then
                sPath4Sys = sPath
                Dim i As Integer = sPath.LastIndexOf("\")
                sAppStart = sPath.Substring(0, i)
                If iRun < 1 Then iRun = 1

            Else
                sAppStart = sPath
                If iRun > 0 Then
                    sPath4Sys = sPath & "\Sys"
                    If Not My.Computer.FileSystem.DirectoryExists(sPath4Sys) Then
                        My.Computer.FileSystem.CreateDirectory(sPath4Sys)
                    End If
                Else
                    sPath4Sys = sPath
                End If

            End If

            ' Rebuilds sTarget as <root>\Sys\<sAppType>.exe from either form of the saved path.
            If iRun > 0 Then
                If sPath.EndsWith("\Sys") Then
                    sTarget = sPath & "\" & sAppType & ".exe"
                Else
                    sTarget = sPath & "\Sys\" & sAppType & ".exe"
                End If

            Else
                sTarget = sPath & "\" & sAppType & ".exe"
            End If


            ' The data folder marks an install. Product types 2 and 12 keep it under Sys\locales
            ' instead of db.
            sPath4DB = sAppStart & "\db"
            If iProductType = 2 Or iProductType = 12 Then
                sPath4DB = sAppStart & "\Sys\locales"
            End If


            ' When the launcher runs from the desktop and not as an upgrade, an existing data
            ' folder at the saved location counts as installed, so the program is started.
            If iFromType = 1 And iUpgrade < 1 Then

                If My.Computer.FileSystem.DirectoryExists(sPath4DB) Then
                    iTogether = 1

                End If

            End If

        End If

        ' Still not installed: the form is shown with a caption that says download-and-install
        ' when the program file is missing, or upgrade when it is present.
        If iTogether = 0 Then
            TextBoxPath.Text = sAppStart


            If Not My.Computer.FileSystem.FileExists(sTarget) Then
                Button1.Text = "下载安装"
            Else
                Button1.Text = "升级更新"

            End If
            iLoaded = 1

            Exit Sub

        End If

        ' From here on the product is known to be installed under sAppStart; the Sys folder is
        ' created if needed and sTarget is rebuilt from the root.
        If iRun > 0 Then
            sPath4Sys = sAppStart & "\Sys"
            If Not My.Computer.FileSystem.DirectoryExists(sPath4Sys) Then
                My.Computer.FileSystem.CreateDirectory(sPath4Sys)
            End If
            sTarget = sAppStart & "\Sys\" & sAppType & ".exe"
        Else
            sPath4Sys = sAppStart
            sTarget = sAppStart & "\" & sAppType & ".exe"
        End If


        ' The data folder exists but the program file does not, so the user is offered a download.
        If Not My.Computer.FileSystem.FileExists(sTarget) Then
            TextBoxPath.Text = sAppStart
            Button1.Text = "下载安装"
            iLoaded = 1

            Exit Sub
        End If

        ' The upgrade check runs before the launch; its return value is not used, so the program
        ' starts even when the upgrade fails.
        If iTogether = 1 Then
            Check2Upgrade()
        End If
        Dim p As New Process
        With p.StartInfo
            .FileName = sTarget
            ' A launcher running from a non-fixed drive passes its own folder to the program as
            ' the only argument.
            If iFromType = 9 Then
                .Arguments = Application.StartupPath
            End If
            ' The working directory is the Sys folder, where the downloaded runtime DLLs sit.
            .WorkingDirectory = sPath4Sys
            .WindowStyle = ProcessWindowStyle.Normal
        End With
        p.Start()

    End Sub
    ''' <summary>
    ''' Returns the first letter of each fixed disk's root name in enumeration order, e.g. "CD" for
    ''' fixed C: and D: with a removable E:.
    ''' </summary>
    Private Function GetFixedDrivesList() As String
        Dim sDrives As String = ""
        With My.Computer.FileSystem
            Dim vDrives As ObjectModel.ReadOnlyCollection(Of IO.DriveInfo) = .Drives

            For i = 0 To vDrives.Count - 1
                If vDrives.Item(i).DriveType = IO.DriveType.Fixed Then
                    sDrives = sDrives & vDrives.Item(i).Name.Substring(0, 1)
                End If
            Next

        End With

        Return sDrives

    End Function
    Private Sub UnzipDll()
        Dim wc As New System.Net.WebClient

    End Sub
    ''' <summary>
    ''' Drives the form on each activation: it runs LoadInitial the first time, closes the form when
    ''' nothing needs showing, and on the first activation with iLoaded = 1 fills the title and
    ''' suggests an install folder.
    ''' </summary>
    Private Sub Mgr_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        Dim iPosit As Integer

        ' The iLoaded < 0 test makes LoadInitial run only once, although Activated fires every
        ' time the form gains focus.
        If iLoaded < 0 Then
            LoadInitial()
        End If
        If iLoaded = 0 Then

            ' iLoaded = 0 after LoadInitial means the program was started, an upgrade was refused,
            ' or a "|" command line was seen; in each case the launcher just closes.
            Me.Close()
            Me.Dispose()
            Exit Sub

        ElseIf iLoaded = 1 Then
            ' Set to 2 at once, so later activations skip this block and keep any path the user
            ' has typed.
            iLoaded = 2
            ' The title strips ".exe", e.g. a name ending in "助理.exe" is shown without the
            ' extension; a name with no ".exe" is shown as it is.
            iPosit = sAppName.LastIndexOf(".exe")
            If iPosit > 0 Then
                LabelTitle.Text = sAppName.Substring(0, iPosit)
            Else
                LabelTitle.Text = sAppName
            End If

            Dim sPath As String = ""

            ' The saved install path is looked up by sAppType, except that the "QuickTax" type
            ' shares the "QuickHR" setting and folder, and "InputVAT" never looks one up.
            If sAppType <> "InputVAT" Then
                If sAppType = "QuickTax" Then
                    sPath = GetQFSettings("QuickHR", 2)
                    sAppFolder = "QuickHR"
                Else
                    sPath = GetQFSettings(sAppType, 2)
                End If
            End If

            If iProductType = 2 Then
                If Not String.IsNullOrEmpty(sPath) Then
                    ' Asc gives the code of the first character, 68 being "D"; for product type 2
                    ' a saved path on any drive after D is dropped so that a default is offered
                    ' instead.
                    If Asc(sPath) > 68 Then
                        sPath = ""
                    End If
                End If
            End If

            ' With no saved path, the suggestion is <drive>\<sAppFolder>, or the shared 365 folder
            ' for products with iWith365. The drive is D: when D is a fixed disk (this also sets
            ' iWithD), otherwise C:.
            If String.IsNullOrEmpty(sPath) Then
                Dim sDrive As String = "C:"
                If sFixedDrives.Contains("D") Then
                    sDrive = "D:"
                    iWithD = 1
                End If

                If iWith365 > 0 Then
                    TextBoxPath.Text = sDrive & "\eTax365"

                Else
                    TextBoxPath.Text = sDrive & "\" & sAppFolder

                End If

                Exit Sub

            End If


            ' The saved value may be the program file or its Sys folder; both are cut back to the
            ' install root, e.g. "D:\App\Sys\X.exe" becomes "D:\App".
            If sPath.EndsWith(".exe") Then
                iPosit = sPath.LastIndexOf("\")
                sPath = sPath.Substring(0, iPosit)
            End If
            If sPath.EndsWith("\Sys") Then
                iPosit = sPath.LastIndexOf("\")
                sPath = sPath.Substring(0, iPosit)
            End If
            TextBoxPath.Text = sPath

        End If

    End Sub

    ''' <summary>
    ''' Runs LoadInitial only when iLoaded is already 0.
    ''' </summary>
    Private Sub Mgr_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If iLoaded = 0 Then
            LoadInitial()
        End If

    End Sub

    ''' <summary>
    ''' Classifies how and as which product the launcher was started, from its own path and file
    ''' name, sets the download base URL and display names, and then either starts an installed
    ''' program through RunMyAPP or leaves iLoaded = 1 so that the form asks for an install folder.
    ''' </summary>
    Private Sub LoadInitial()
        ProgressBar1.Visible = False

        ' iLoaded = 0 is the default outcome; only the branches that need the form set it to 1
        ' again (here or in RunMyAPP).
        iLoaded = 0
        Dim sCMD As String = Environment.CommandLine()

        ' USERPROFILE is preferred, and APPDATA is used when it is empty.
        sUserPath = Environ("USERPROFILE")
        If String.IsNullOrEmpty(sUserPath) Then
            sUserPath = Environ("APPDATA")
        End If

        If String.IsNullOrEmpty(sDesk) Then
            sDesk = My.Computer.FileSystem.SpecialDirectories.Desktop
        End If
        Dim sPath As String = Application.ExecutablePath
        sFixedDrives = GetFixedDrivesList()

        ' The order matters: a path inside ".zip\" is treated as an upgrade even if it also lies
        ' on the desktop, and the fixed-drive test only runs for paths matching none of the
        ' earlier tests.
        If sPath.Contains(".zip\") Then
            iFromType = 7
            iUpgrade = 1

        ElseIf sPath.Contains("Upgrade") Then
            iUpgrade = 1

        ElseIf sPath.Contains("upgrade") Then
            iUpgrade = 1

        ElseIf sPath.StartsWith(sDesk) Then
            iFromType = 1

        ElseIf Not sFixedDrives.Contains(sPath.Substring(0, 1)) Then
            iFromType = 9

        End If

        ' A path containing "Upgrade2" raises the upgrade level to 2; the lowercase "upgrade" test
        ' above does not reach this.
        If iUpgrade = 1 Then
            If sPath.Contains("Upgrade2") Then
                iUpgrade = 2
            End If
        End If

        ' From here on sPath holds only the launcher's file name, which selects the product.
        Dim iPosit As Integer = sPath.LastIndexOf(Path.DirectorySeparatorChar)
        sPath = sPath.Substring(iPosit + 1)

        iWith365 = 0

        ' The first matching file-name test wins, so a name containing "Auto" is classed by that
        ' test even if it would also match a later prefix; a name matching none keeps the field
        ' defaults with iProductType 0.
        If sPath.Contains("Auto") Then

            sAppType = "AutoInvoice"
            iProductType = 1
            iWith365 = 1

        ElseIf sPath.StartsWith("EasyVAT") Then

            sAppType = "EasyVAT"
            iProductType = 11
            iWith365 = 1

        ElseIf sPath.StartsWith("etax", StringComparison.OrdinalIgnoreCase) Then
            sAppType = "TaxBrowser"
            iProductType = 12
            TextBoxPath.ReadOnly = True

        ElseIf sPath.Contains("Browser") Then
            sAppType = "TaxBrowser"
            iProductType = 12
            TextBoxPath.ReadOnly = True

        ElseIf sPath.StartsWith("EasyTax") Then
            sAppType = "EasyTax"
            iProductType = 3

            iWith365 = 1

        ElseIf sPath.Contains("进项") Then
            iProductType = 5
            sAppType = "TaxInvoices"

        ElseIf sPath.Contains("销项") Then
            iProductType = 6
            sAppType = "SalesInvoices"

        ElseIf sPath.StartsWith("e-Invoice") Then
            sAppType = "e-Invoice"
            iProductType = 7

        ElseIf sPath.StartsWith("EasyADM") Then
            sAppType = "EasyADM"
            iProductType = 8

        ElseIf sPath.StartsWith("Expense") Then
            sAppType = "ExpenseBook"
            iProductType = 15

        ElseIf sPath.StartsWith("QuickTax") Then
            sAppType = "QuickTax"
            iProductType = 16

        ElseIf sPath.StartsWith("QuickHR") Then
            sAppType = "QuickHR"
            iProductType = 17

        End If

        ' The non-fixed-drive mode (9) is kept only for products with iWith365; the others fall
        ' back to 0 and get no folder argument at launch.
        If iWith365 = 0 Then
            If iFromType = 9 Then
                iFromType = 0
            End If
        End If

        ' Default download base, replaced for some product types below. sAppName is the file name
        ' the launcher copies itself to and the title shown on the form.
        sAppURL = "https://dl2.example/"
        Select Case iProductType
            Case 11
                sAppURL = "https://dl3.example/"
                sAppFolder = sAppType
                sAppName = "EasyVAT批量开票助理.exe"
            Case 1
                sAppURL = "https://dl3.example/"
                sAppFolder = sAppType
                sAppName = "AutoInvoice批量开票助手.exe"
            Case 2
                sAppName = "eTax365税局专用浏览器.exe"
                sAppFolder = "eTax365"
                ButtonFolder.Visible = False
            Case 3
                sAppName = "EasyTax进项税的批量勾选认证.exe"
                sAppFolder = "EasyTax"
            Case 5
                sAppName = "eTax365进项发票归档管理.exe"
            Case 6
                sAppName = "eTax365销项数电票归档与发送.exe"
                sAppFolder = "eTax365"
            Case 7
                sAppName = "e-Invoice 电子发票归档系统.exe"
                sAppFolder = "e-Invoice"
                sAppURL = "https://dl4.example/"
            Case 8
                sAppName = "EasyADM 电子发票归档与报销.exe"
                sAppFolder = "e-Invoice"
                sAppURL = "https://dl4.example/"
            Case 12
                sAppName = "eTax365税局专用浏览器.exe"
                sAppFolder = "eTax365"
                ButtonFolder.Visible = False
            Case 15
                sAppName = "ExpenseBook 快捷报销登记系统.exe"
                sAppFolder = "ExpenseBook"
                sAppURL = "https://dl4.example/"
            Case 16
                sAppName = "QuickTax薪资管理系统.exe"
                sAppFolder = "QuickHR"
                sAppURL = "https://dl5.example/"
            Case 17
                sAppName = "QuickHR薪资管理系统.exe"
                sAppFolder = "QuickHR"
                sAppURL = "https://dl5.example/"

        End Select

        ' The upgrade stops while the program is running, because its executable could not be
        ' replaced; iLoaded stays 0, so the form closes on activation.
        Dim i As Integer = FindExistingProcess()
        If i > 0 Then
            MsgBox("当前运行的" & sAppName & " 需要退出，才能继续升级", MsgBoxStyle.Information, "软件升级")
            Exit Sub
        End If

        sAppStart = Application.StartupPath

        ' A build run from a folder ending in "Debug" is redirected to a fixed root on D:.
        If sAppStart.EndsWith("Debug") Then
            sAppStart = "D:\eTax365"
        End If

        ' A "|" in the command line (after its first character) marks a job call; only the normal
        ' path below detects an install and starts the program.
        iPosit = sCMD.IndexOf("|")
        If iPosit < 1 Then
            iJob = 0

            ' A data folder next to the launcher means the launcher sits in the install root; for
            ' product type 12 a plain "locales" folder in the root also counts.
            If iProductType = 12 Or iProductType = 2 Then
                sPath4DB = sAppStart & "\Sys\locales"
            Else
                sPath4DB = sAppStart & "\db"

            End If

            If My.Computer.FileSystem.DirectoryExists(sPath4DB) Then
                iTogether = 1
            ElseIf iProductType = 12 Then
                sPath4DB = sAppStart & "\locales"
                If My.Computer.FileSystem.DirectoryExists(sPath4DB) Then
                    iTogether = 1

                End If
            End If

            If iTogether = 1 Then
                ' A launcher on a non-fixed drive with product type 2 or 12 starts the copy
                ' installed on a fixed disk: the saved browser path when it is on C or D and still
                ' exists, otherwise a default root on D: or C:.
                If iFromType = 9 Then
                    Select Case iProductType
                        Case 2, 12
                            Dim sSavedPath As String = GetQFSettings("TaxBrowser", 2)
                            If Not String.IsNullOrEmpty(sSavedPath) Then
                                ' Example: a saved "E:\X\Sys\a.exe" starts with code 69, so it is
                                ' dropped and the default root is used.
                                If Asc(sSavedPath) > 68 Then
                                    sSavedPath = ""
                                Else
                                    If sSavedPath.EndsWith(".exe") Then
                                        Dim i3 As Integer = sSavedPath.LastIndexOf("\")
                                        sSavedPath = sSavedPath.Substring(0, i3)
                                    End If
                                    If sSavedPath.EndsWith("\Sys") Then
                                        Dim i3 As Integer = sSavedPath.LastIndexOf("\")
                                        sSavedPath = sSavedPath.Substring(0, i3)
                                    End If
                                    If Not My.Computer.FileSystem.DirectoryExists(sSavedPath) Then
                                        sSavedPath = ""
                                    End If
                                End If

                            End If

                            If String.IsNullOrEmpty(sSavedPath) Then
                                If sFixedDrives.Contains("D") Then
                                    sSavedPath = "D:\eTax365"
                                Else
                                    sSavedPath = "C:\eTax365"
                                End If
                            End If

                            sAppStart = sSavedPath
                    End Select
                End If

                ' RunMyAPP receives iTogether = 1, so it skips its saved-path analysis and starts
                ' <sAppStart>\Sys\<sAppType>.exe, or falls back to the install form when that file
                ' is missing.
                RunMyAPP()

                Exit Sub

            End If

            ' No local data folder: the saved program path decides. With none saved, the form asks
            ' for a folder (iLoaded = 1); otherwise RunMyAPP checks that path.
            sTarget = GetQFSettings(sAppType, 2)

            If String.IsNullOrEmpty(sTarget) Then
                iLoaded = 1
                Exit Sub
            End If

            RunMyAPP()

        Else
            iJob = 1
        End If


    End Sub

    ''' <summary>
    ''' Installs into the folder in the text box: it creates the folders, copies the launcher there,
    ''' downloads the runtime and support files, replaces the launcher copy with the server version,
    ''' installs the main program through a .bak staging file, then adds a desktop shortcut, starts
    ''' the program and closes. Each failure re-enables the button and returns.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As Object, ByVal e As EventArgs) Handles Button1.Click
        If String.IsNullOrEmpty(TextBoxPath.Text) Then
            TextBoxPath.Focus()
            Exit Sub
        End If

        Button1.Enabled = False

        Dim sPath As String = TextBoxPath.Text.Trim
        Dim i As Integer = sPath.Length

        ' Trailing "\" and "\Sys" are removed, and i tracks the length; e.g. "D:\Apps\Sys\"
        ' becomes "D:\Apps" with i = 7.
        If sPath.EndsWith("\") Then
            sPath = sPath.Substring(0, i - 1)
            i = i - 1
        End If
        If sPath.EndsWith("\Sys") Then
            i = i - 4
            sPath = sPath.Substring(0, i)

        End If

        ProgressBar1.Visible = True
        With ProgressBar1
            .Maximum = 32
            .Value = 1
        End With
        Application.DoEvents()


        ' sTop is the parent folder, created first. A bare drive such as "D:" has no backslash, so
        ' sTop becomes the whole string.
        Dim i2 As Integer = sPath.LastIndexOf("\")
        If i2 < 0 Then i2 = sPath.Length
        Dim [sTop] As String = sPath.Substring(0, i2)
        Dim i1 As Short = 0

        Try
            With My.Computer.FileSystem
                If Not .DirectoryExists([sTop]) Then
                    .CreateDirectory([sTop])
                End If
                If Not .DirectoryExists(sPath) Then
                    .CreateDirectory(sPath)
                End If

                ' Very short paths (under 7 characters, e.g. "D:" or "D:\Tax") get a <sAppType>
                ' subfolder, so files are not dropped into a drive root.
                If i < 7 Then
                    sPath = sPath & "\" & sAppType
                    If Not .DirectoryExists(sPath) Then
                        .CreateDirectory(sPath)
                    End If
                End If


            End With
            i1 = 1

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try

        If i1 = 0 Then
            Button1.Enabled = True
            Exit Sub
        End If

        Dim sPath365 As String = ""

        ' Products that need the shared 365 runtime get a folder for it: the chosen folder itself
        ' if its name already ends with the shared folder's name, C:'s fixed folder when
        ' installing on C:, otherwise the fixed folder on D: when D is a fixed disk, else C:.
        If (iProductType = 2 Or iProductType = 12 Or iWith365 > 0) Then
            If sPath.EndsWith("eTax365") Then
                sPath365 = sPath
            ElseIf sPath.StartsWith("C:") Then
                sPath365 = "C:\eTax365"
            Else
                Dim sDrive As String = "C:"

                If GetFixedDrivesList().Contains("D") Then
                    sDrive = "D:"
                End If

                sPath365 = sDrive & "\eTax365"
            End If

            With My.Computer.FileSystem
                If Not .DirectoryExists(sPath365) Then
                    .CreateDirectory(sPath365)

                End If

            End With
        End If

        ProgressBar1.Value = 2
        Application.DoEvents()

        ' The launcher copies itself into the install folder under sAppName, adding ".exe" if
        ' missing; an existing copy is left as it is here and replaced further down.
        If sAppName.EndsWith(".exe", StringComparison.OrdinalIgnoreCase) Then
            sTarget = sPath & "\" & sAppName
        Else
            sTarget = sPath & "\" & sAppName & ".exe"
        End If

        With My.Computer.FileSystem
            If Not .FileExists(sTarget) Then
                .CopyFile(Application.ExecutablePath, sTarget)
            End If

        End With

        Dim i3 As Short = 0
        Dim sPath4Sys As String = sPath & "\Sys"
        sPath4DB = sPath & "\db"
        If (iProductType = 2 Or iProductType = 12) Then
            sPath4DB = sPath4Sys & "\locales"
        End If

        ' The saved setting always points at <folder>\Sys\<sAppType>.exe, the form that
        ' LoadInitial and RunMyAPP later parse.
        sTarget = sPath4Sys & "\" & sAppType & ".exe"
        SaveQFSettings(sAppType, sTarget, 2)

        ' Folder creation errors are ignored here; a missing folder then shows up as a failed
        ' download below.
        Try
            With My.Computer.FileSystem
                If Not .DirectoryExists(sPath4DB) Then
                    .CreateDirectory(sPath4DB)
                End If

                If Not .DirectoryExists(sPath4Sys) Then
                    .CreateDirectory(sPath4Sys)
                End If


            End With

        Catch ex As Exception
        End Try

        ' Browser products (2 and 12) install only their browser runtime here and stop unless it
        ' returns 5.
        If iProductType = 2 Then
            If Download4eTax365(sPath365) < 5 Then
                Button1.Enabled = True
                Exit Sub
            End If


        ElseIf iProductType = 12 Then
            If DownloadEdgeBrowser(sPath365) < 5 Then
                Button1.Enabled = True
                Exit Sub
            End If
        End If

        ' Any failed download in this block jumps to the catch, and sTarget still names the file
        ' being fetched, which the message below shows.
        Try

            With My.Computer.FileSystem
                If Not (iProductType = 2 Or iProductType = 12) Then
                    If iWith365 > 0 Then
                        Label1.Text = "第一步，下载与安装eTax365..."

                        ' Products with iWith365 install the shared 365 runtime first; type 1 also
                        ' gets two data tables into its db folder.
                        If DownloadEdgeBrowser(sPath365) < 5 Then
                            Button1.Enabled = True
                            Exit Sub
                        End If

                        Label1.Text = "恭喜，即将完成下载与安装..."
                        If iProductType = 1 Then
                            sTarget = sPath4DB & "\s2ndPY.qdb"
                            If Not .FileExists(sTarget) Then
                                My.Computer.Network.DownloadFile(sAppURL & "s2ndPY.qdb", sTarget)

                            End If
                            sTarget = sPath4DB & "\SPBM.tbl"
                            If Not .FileExists(sTarget) Then
                                My.Computer.Network.DownloadFile(sAppURL & "SPBM.tbl", sTarget)

                            End If
                        End If

                    End If

                    ' Support files go into Sys and are fetched only when missing, so rerunning
                    ' the install resumes after a failure; zxing.dll is added only for app types
                    ' whose name contains "Invoice".
                    sTarget = sPath4Sys & "\s2ndPY.qdb"
                    If Not .FileExists(sTarget) Then
                        My.Computer.Network.DownloadFile("https://dl5.example/s2ndPY.qdb", sTarget)

                    End If

                    sTarget = sPath4Sys & "\System.Data.SqlClient.dll"
                    If Not .FileExists(sTarget) Then
                        My.Computer.Network.DownloadFile("https://dl2.example/System.Data.SqlClient.dll", sTarget)

                    End If

                    If sAppType.Contains("Invoice") Then
                        sTarget = sPath4Sys & "\zxing.dll"
                        If Not .FileExists(sTarget) Then
                            My.Computer.Network.DownloadFile("https://dl4.example/zxing.dll", sTarget)
                        End If
                    End If

                    If iWith365 = 0 Then
                        ProgressBar1.Value = 5

                    End If
                    Application.DoEvents()

                End If

            End With

            i3 = 1
        Catch ex As Exception

            i3 = 0

        End Try

        ' The failing file's name is cut from sTarget after its last backslash and shown to the
        ' user.
        If i3 = 0 Then

            i = sTarget.LastIndexOf("\")
            If i > 0 Then
                MsgBox("请确保网络连接以下载软件安装包" & vbCrLf & vbCrLf & sTarget.Substring(i + 1), MsgBoxStyle.Critical)
            Else

                MsgBox("请确保网络连接以下载软件安装包", MsgBoxStyle.Critical)

            End If

            Button1.Enabled = True
            Exit Sub

        End If

        Dim i8 As Short = 0

        ' The launcher copy made above is now replaced with the server's "<sAppType>0.exe" build.
        sTarget = sPath & "\" & sAppName

        If My.Computer.FileSystem.FileExists(sTarget) Then

            ' An existing copy is replaced through a temporary myApp.zip in the data folder. A
            ' leftover temp file that cannot be deleted stops the install.
            Dim s4Zip As String = sPath4DB & "\myApp.zip"

            If My.Computer.FileSystem.FileExists(s4Zip) Then
                Try
                    File.SetAttributes(s4Zip, FileAttributes.Normal)
                Catch ex2 As Exception
                End Try

                Thread.Sleep(200)

                Try
                    My.Computer.FileSystem.DeleteFile(s4Zip)
                Catch ex As Exception
                    i3 = 0

                    MsgBox("请手动删除以下文件以进行更新:" & vbCrLf & vbCrLf & sTarget, MsgBoxStyle.Critical)

                End Try

                If i3 = 0 Then
                    Button1.Enabled = True
                    Exit Sub
                End If

            End If

            Try
                ' The temp file is moved over the launcher copy only after the whole download
                ' succeeded; i8 becomes 1 only when the move worked.
                My.Computer.Network.DownloadFile("https://dl1.example/" & sAppType & "0.exe", s4Zip)
                i3 = 2
                My.Computer.FileSystem.MoveFile(s4Zip, sTarget, True)
                i8 = 1

            Catch ex As Exception

            End Try

        Else
            Try
                My.Computer.Network.DownloadFile("https://dl1.example/" & sAppType & "0.exe", sTarget)
                i8 = 1
            Catch ex As Exception

            End Try

        End If


        ' A short pause after a new file is written, before Unlock4File is called on it.
        If i8 > 0 Then
            Thread.Sleep(300)
        End If
        Unlock4File(sTarget)

        i3 = 0

        If iProductType = 2 Then
            i8 = 0
        End If


        ' Non-browser products also get their version file and ini.tbl when missing (errors
        ' ignored) and the SQL Server Compact DLLs through Check4SqlCE.
        If Not (iProductType = 2 Or iProductType = 12) Then
            If iWith365 = 0 Then
                ProgressBar1.Value = 6
            End If
            Application.DoEvents()

            sTarget = sPath4DB & "\Ver" & iProductType.ToString & ".txt"

            Try
                If Not My.Computer.FileSystem.FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile("https://dl1.example/Ver" & iProductType.ToString & ".txt", sTarget)

                End If
            Catch ex As Exception
            End Try

            sTarget = sPath4DB & "\ini.tbl"
            Try
                If Not My.Computer.FileSystem.FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sAppURL & "ini.tbl", sTarget)

                End If
            Catch ex As Exception
            End Try

            If Check4SqlCE(sPath4Sys) > 0 Then
                If iWith365 = 0 Then
                    ProgressBar1.Value = 31

                End If
            End If
        End If

        Timer1.Enabled = False

        ' Installs the main program in Sys with the same .bak staging as Check2Upgrade, but staged
        ' as "<sAppType>.bak" and with up to five move attempts.
        sTarget = sPath4Sys & "\" & sAppType & ".exe"
        With My.Computer.FileSystem
            If .FileExists(sTarget) Then
                Try
                    File.SetAttributes(sTarget, FileAttributes.Normal)
                Catch ex2 As Exception
                End Try

                Dim s4Old As String = sPath4DB & "\" & sAppType & ".bak"
                If .FileExists(s4Old) Then
                    Try
                        .DeleteFile(s4Old)
                        Thread.Sleep(200)
                    Catch ex As Exception
                        i3 = 10
                    End Try
                    If i3 = 10 Then
                        Try
                            File.SetAttributes(s4Old, FileAttributes.Normal)
                        Catch ex2 As Exception
                        End Try
                        Thread.Sleep(200)
                        Try
                            .DeleteFile(s4Old)
                            i3 = 1
                        Catch ex As Exception
                            MsgBox("请手动删除以下文件以进行更新:" & vbCrLf & vbCrLf & sTarget, MsgBoxStyle.Critical)

                        End Try
                    End If
                Else
                    ' No old staging file, so the download can go straight to the .bak path.
                    i3 = 3
                End If
                If i3 < 10 Then
                    Try
                        My.Computer.Network.DownloadFile(sAppURL & sAppType & ".exe", s4Old)

                        Label1.Text = "恭喜，已完成相关软件的下载"
                        i3 = 3

                    Catch ex As Exception

                        MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)
                        Label1.Text = "请确保网络连接以进行更新升级"

                    End Try
                    Thread.Sleep(300)
                    If i3 = 3 Then
                        ' The move is tried up to five times, 200 ms apart, because the target may
                        ' still be held open for a moment; i3 = 5 ends the loop early.
                        For i7 = 1 To 5
                            Try
                                .MoveFile(s4Old, sTarget, True)
                                Label1.Text = "恭喜，已完成相关软件的下载与安装"
                                i3 = 5
                            Catch ex As Exception
                                i3 = 7
                            End Try
                            If i3 = 5 Then
                                Exit For
                            End If
                            Thread.Sleep(200)
                        Next
                        If i3 = 7 Then
                            MsgBox("目标文件无法替换更新，可能正在使用，需要退出" & vbCrLf & vbCrLf & sTarget, MsgBoxStyle.Information)
                        End If
                    End If
                End If
            Else
                Try
                    My.Computer.Network.DownloadFile(sAppURL & sAppType & ".exe", sTarget)
                    Label1.Text = "恭喜，已完成相关软件的下载与安装"
                    i3 = 5
                Catch ex As Exception

                    MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)
                    Label1.Text = "请确保网络连接以进行更新升级"

                End Try

            End If
        End With

        Unlock4File(sTarget)

        ' Only a successful install (i3 = 5) adds the shortcut, starts the program and closes the
        ' launcher; any other result leaves the form open with the button enabled.
        If i3 = 5 Then
            CreateMyShortcut(sTarget)

            ProgressBar1.Value = 32

            Application.DoEvents()


            MsgBox("恭喜，已经顺利下载软件包，您可以开始使用了！", MsgBoxStyle.Information)

            Dim p As New Process

            With p.StartInfo
                .FileName = sTarget
                ' Same launch rules as RunMyAPP: the folder argument only for mode 9, and Sys as
                ' working directory.
                If iFromType = 9 Then
                    .Arguments = Application.StartupPath

                End If
                .WorkingDirectory = sPath4Sys
                .WindowStyle = ProcessWindowStyle.Normal
            End With

            p.Start()
            Me.Close()
            Me.Dispose()

            Exit Sub

        End If

        Button1.Enabled = True


    End Sub
    ''' <summary>
    ''' Makes sure the seven SQL Server Compact 4.0 DLLs are in the Sys folder, downloading only the
    ''' missing ones. Returns 1 when all are present or fetched, and -1 after the first failed
    ''' download, which also stops the loop and shows one message.
    ''' </summary>
    Private Function Check4SqlCE(sPath4Sys As String) As Short
        ' VB array bounds are inclusive, so s4DLLs(6) has seven slots, indexes 0 to 6, matching
        ' the loop below.
        Dim s4DLLs(6) As String

        s4DLLs(0) = "sqlceca40"
        s4DLLs(1) = "sqlcecompact40"
        s4DLLs(2) = "sqlceer40EN"
        s4DLLs(3) = "sqlceme40"
        s4DLLs(4) = "sqlceqp40"
        s4DLLs(5) = "sqlcese40"
        s4DLLs(6) = "System.Data.SqlServerCe"

        Dim iFlag As Short = 1
        Dim s4DLL As String

        Dim s4URL As String = "https://dl4.example/SQLCE4.0/"

        With My.Computer.FileSystem
            For i = 0 To 6
                s4DLL = sPath4Sys & "\" & s4DLLs(i) & ".dll"
                If Not .FileExists(s4DLL) Then
                    Try
                        My.Computer.Network.DownloadFile(s4URL & s4DLLs(i) & ".dll", s4DLL)
                    Catch ex As Exception
                        iFlag = -1
                    End Try
                    If iFlag < 0 Then Exit For

                End If
            Next


        End With

        If iFlag < 0 Then
            MsgBox("请保证网络连接，需要下载必要的数据库组件程序以管理本地数据", MsgBoxStyle.Critical)
        End If

        Return iFlag

    End Function

    ''' <summary>
    ''' Installs the shared browser runtime (the WebView2 WinForms and Core DLLs, the SQL client DLL
    ''' and TaxBrowser.exe) under sPath365\Sys and saves that Sys path. Returns 5 on success and 0
    ''' on any failure, the value the callers test against 5.
    ''' </summary>
    Private Function DownloadEdgeBrowser(sPath365 As String) As Short
        Button1.Enabled = False

        With ProgressBar1
            .Maximum = 32
            .Value = 1
            .Visible = True

        End With

        Application.DoEvents()

        Dim i365 As Integer = sPath365.Length

        If sPath365.EndsWith("\") Then
            sPath365 = sPath365.Substring(0, i365 - 1)
            i365 = i365 - 1
        End If

        Dim i2 As Integer = sPath365.LastIndexOf("\")
        If i2 < 0 Then i2 = sPath365.Length
        Dim [sTop] As String = sPath365.Substring(0, i2)
        Dim i1 As Short = 0

        Try
            With My.Computer.FileSystem
                If Not .DirectoryExists([sTop]) Then
                    .CreateDirectory([sTop])
                End If
                If Not .DirectoryExists(sPath365) Then
                    .CreateDirectory(sPath365)
                End If

                ' As in Button1_Click, a bare root such as "D:" (length 2, under 5) gets the
                ' shared folder appended, so nothing is installed into a drive root.
                If i365 < 5 Then
                    sPath365 = sPath365 & "\eTax365"
                    If Not .DirectoryExists(sPath365) Then
                        .CreateDirectory(sPath365)
                    End If

                End If

            End With
            i1 = 1

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try

        ' Exit Function returns the Short default 0, which callers read as failure.
        If i1 = 0 Then Exit Function

        iStep = 2

        i1 = 0
        Dim sPath4Sys As String = sPath365 & "\Sys"

        Dim s4DB As String = sPath4Sys & "\locales"


        sTarget = sPath4Sys & "\TaxBrowser.exe"
        SaveQFSettings("eTax365", sPath4Sys, 2)

        Dim sURL As String = "https://dl2.example/"

        Try

            With My.Computer.FileSystem
                If Not .DirectoryExists(s4DB) Then
                    .CreateDirectory(s4DB)
                End If

                iStep = 3

                ProgressBar1.Value = 3
                Application.DoEvents()

                sTarget = sPath4Sys & "\Microsoft.Web.WebView2.WinForms.dll"

                If .FileExists(sTarget) Then
                    ' An existing DLL is kept only if its size rounded up to whole KB is within 1
                    ' of the expected 38 KB, e.g. 38,500 bytes gives 38 and is kept, while 50,000
                    ' bytes gives 49 and is deleted and downloaded again.
                    If Math.Abs(CInt(Math.Ceiling(.GetFileInfo(sTarget).Length / 1024)) - 38) > 1 Then
                        .DeleteFile(sTarget)
                        Thread.Sleep(100)
                        My.Computer.Network.DownloadFile(sURL & "WebView2WinForms.dll", sTarget)

                    End If

                Else
                    My.Computer.Network.DownloadFile(sURL & "WebView2WinForms.dll", sTarget)

                End If

                iStep = 4
                ProgressBar1.Value = 4

                Application.DoEvents()

                sTarget = sPath4Sys & "\Microsoft.Web.WebView2.Core.dll"

                If .FileExists(sTarget) Then
                    ' Same size check for the Core DLL against 490 KB, e.g. 501,000 bytes gives
                    ' 490 (kept) and 520,000 gives 508 (replaced).
                    If Math.Abs(CInt(Math.Ceiling(.GetFileInfo(sTarget).Length / 1024)) - 490) > 1 Then
                        .DeleteFile(sTarget)
                        Thread.Sleep(100)
                        My.Computer.Network.DownloadFile(sURL & "WebView2Core.dll", sTarget)

                    End If
                Else
                    My.Computer.Network.DownloadFile(sURL & "WebView2Core.dll", sTarget)

                End If

                iStep = 5
                ProgressBar1.Value = 5
                Application.DoEvents()

                sTarget = sPath4Sys & "\System.Data.SqlClient.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "System.Data.SqlClient.dll", sTarget)

                End If

                iStep = 6
                ProgressBar1.Value = 6

                Label1.Text = "下载进行中，请耐心等待..."

                Application.DoEvents()

            End With

            i1 = 1

        Catch ex As Exception

            i1 = 0

        End Try

        If i1 = 0 Then

            i365 = sTarget.LastIndexOf("\")
            If i365 > 0 Then
                MsgBox("请确保网络连接以下载软件安装包" & vbCrLf & vbCrLf & sTarget.Substring(i365 + 1), MsgBoxStyle.Critical)
            Else

                MsgBox("请确保网络连接以下载软件安装包", MsgBoxStyle.Critical)

            End If


            Exit Function

        End If


        ' An existing browser executable counts as installed; it is not checked for size or
        ' version.
        sTarget = sPath4Sys & "\TaxBrowser.exe"

        If My.Computer.FileSystem.FileExists(sTarget) Then
            i1 = 5
        Else
            Try
                My.Computer.Network.DownloadFile(sURL & "TaxBrowser.exe", sTarget)

                Label1.Text = "恭喜，已完成TaxBrowser专用浏览器的下载与安装"

                i1 = 5

            Catch ex As Exception

                MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)
                Label1.Text = "请确保网络连接以进行更新升级"

            End Try

        End If

        If i1 = 5 Then
            Unlock4File(sTarget)

            ProgressBar1.Value = 30

            Application.DoEvents()

            ' The version file goes into the field sPath4DB set by the caller, not into the local
            ' s4DB, and a failure here does not change the 5 result.
            sTarget = sPath4DB & "\Ver" & iProductType.ToString & ".txt"
            Try
                If Not My.Computer.FileSystem.FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile("https://dl1.example/Ver" & iProductType.ToString & ".txt", sTarget)

                End If
            Catch ex As Exception
            End Try

        Else
            Return i1
        End If

        Return i1


    End Function
    ''' <summary>
    ''' Installs the CefSharp-based browser runtime into sPath365\Sys (version file, Chromium data
    ''' files, CefSharp DLLs, locale packs, then the large libcef.dll in resumable chunks, then
    ''' eTax365.exe). Returns 5 on success and 0 on failure.
    ''' </summary>
    Private Function Download4eTax365(sPath365 As String) As Short
        Button1.Enabled = False

        With ProgressBar1
            .Maximum = 32
            .Value = 1
            .Visible = True

        End With

        Application.DoEvents()

        Dim i365 As Integer = sPath365.Length

        If sPath365.EndsWith("\") Then
            sPath365 = sPath365.Substring(0, i365 - 1)
            i365 = i365 - 1
        End If

        Dim i2 As Integer = sPath365.LastIndexOf("\")
        If i2 < 0 Then i2 = sPath365.Length
        Dim [sTop] As String = sPath365.Substring(0, i2)
        Dim i1 As Short = 0

        Try
            With My.Computer.FileSystem
                If Not .DirectoryExists([sTop]) Then
                    .CreateDirectory([sTop])
                End If
                If Not .DirectoryExists(sPath365) Then
                    .CreateDirectory(sPath365)
                End If

                If i365 < 5 Then
                    sPath365 = sPath365 & "\eTax365"
                    If Not .DirectoryExists(sPath365) Then
                        .CreateDirectory(sPath365)
                    End If

                End If

            End With
            i1 = 1

        Catch ex As Exception
            MsgBox(ex.Message, MsgBoxStyle.Critical)

        End Try

        If i1 = 0 Then Exit Function

        iStep = 2

        i1 = 0
        Dim sPath4Sys As String = sPath365 & "\Sys"

        Dim s4DB As String = sPath4Sys & "\locales"


        sTarget = sPath4Sys & "\eTax365.exe"
        SaveQFSettings("eTax365", sPath4Sys, 2)

        Dim sURL As String = "https://dl2.example/"

        Try

            With My.Computer.FileSystem
                If Not .DirectoryExists(s4DB) Then
                    .CreateDirectory(s4DB)
                End If


                ' The version file for this product is kept in Sys\locales, which LoadInitial and
                ' RunMyAPP treat as the data folder for product types 2 and 12.
                sTarget = s4DB & "\Ver" & iProductType.ToString & ".txt"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile("https://dl1.example/Ver" & iProductType.ToString & ".txt", sTarget)

                End If

                sTarget = sPath4Sys & "\v8_context_snapshot.bin"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "v8_context_snapshot.bin", sTarget)

                End If
                sTarget = sPath4Sys & "\snapshot_blob.bin"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "snapshot_blob.bin", sTarget)

                End If

                sTarget = sPath4Sys & "\resources.pak"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "resources.pak", sTarget)

                End If

                iStep = 3
                ProgressBar1.Value = 3
                Application.DoEvents()

                sTarget = sPath4Sys & "\icudtl.dat"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "icudtl.dat", sTarget)

                End If

                sTarget = sPath4Sys & "\chrome_elf.dll"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "chrome_elf.dll", sTarget)

                End If

                sTarget = sPath4Sys & "\chrome_200_percent.pak"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "chrome_200_percent.pak", sTarget)

                End If

                sTarget = sPath4Sys & "\chrome_100_percent.pak"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "chrome_100_percent.pak", sTarget)

                End If

                iStep = 4
                ProgressBar1.Value = 4
                Application.DoEvents()

                sTarget = sPath4Sys & "\CefSharp.WinForms.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.WinForms.dll", sTarget)

                End If

                sTarget = sPath4Sys & "\CefSharp.OffScreen.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.OffScreen.dll", sTarget)

                End If

                sTarget = sPath4Sys & "\CefSharp.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.dll", sTarget)

                End If


                sTarget = sPath4Sys & "\CefSharp.BrowserSubprocess.exe"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.BrowserSubprocess.exe", sTarget)

                End If

                sTarget = sPath4Sys & "\CefSharp.BrowserSubprocess.Core.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.BrowserSubprocess.Core.dll", sTarget)

                End If

                sTarget = sPath4Sys & "\System.Data.SqlClient.dll"
                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "System.Data.SqlClient.dll", sTarget)

                End If

                iStep = 5
                ProgressBar1.Value = 5
                Application.DoEvents()

                sTarget = sPath4Sys & "\CefSharp.Core.Runtime.dll"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.Core.Runtime.dll", sTarget)

                End If

                sTarget = sPath4Sys & "\CefSharp.Core.dll"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "CefSharp.Core.dll", sTarget)

                End If


                ' The locale packs go into the locales folder created above; en-US and zh-CN are
                ' the only ones fetched.
                sTarget = sPath4Sys & "\locales\en-US.pak"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "en-US.pak", sTarget)

                End If

                sTarget = sPath4Sys & "\locales\zh-CN.pak"

                If Not .FileExists(sTarget) Then
                    My.Computer.Network.DownloadFile(sURL & "zh-CN.pak", sTarget)

                End If

                iStep = 6
                ProgressBar1.Value = 6

                Label1.Text = "下载进行中，请耐心等待..."

                Application.DoEvents()

            End With

            i1 = 1

        Catch ex As Exception

            i1 = 0

        End Try

        If i1 = 0 Then

            i365 = sTarget.LastIndexOf("\")
            If i365 > 0 Then
                MsgBox("请确保网络连接以下载软件安装包" & vbCrLf & vbCrLf & sTarget.Substring(i365 + 1), MsgBoxStyle.Critical)
            Else

                MsgBox("请确保网络连接以下载软件安装包", MsgBoxStyle.Critical)

            End If


            Exit Function

        End If

        ' libcef.dll is fetched with DownloadBigFile, which resumes partial files; after a first
        ' failure up to eleven more calls are made, each continuing from the bytes already saved.
        sTarget = sPath4Sys & "\libcef.dll"
        If Not My.Computer.FileSystem.FileExists(sTarget) Then
            Label1.Text = "下载的文件比较大，请耐心等候..."
            Application.DoEvents()

            ' 185765 is the minimum size in KB that DownloadBigFile needs before it accepts the
            ' file.
            If DownloadBigFile(sURL & "libcef.dll", sTarget, 185765) < 1 Then
                Label1.Text = "下载的文件比较大，请确保网络连接通畅..."
                Application.DoEvents()
                For i2 = 0 To 10
                    If DownloadBigFile(sURL & "libcef.dll", sTarget, 185765) > 0 Then
                        Exit For
                    End If

                Next

            End If

        End If

        ' Success is judged only by whether the final file exists, since DownloadBigFile renames
        ' its part file only once it is complete.
        If My.Computer.FileSystem.FileExists(sTarget) Then
            i1 = 2
            iStep = 15

            ProgressBar1.Value = 31
            Application.DoEvents()
            Label1.Text = "恭喜，即将完成下载与安装"
            Application.DoEvents()

        Else

            Label1.Text = "网络连接不流畅，无法顺利下载 libcef.dll"
            Application.DoEvents()

            i1 = 0

        End If

        If i1 = 0 Then Exit Function

        ' The main executable is downloaded last, only after the runtime is complete; an existing
        ' copy is kept.
        sTarget = sPath4Sys & "\eTax365.exe"

        If My.Computer.FileSystem.FileExists(sTarget) Then
            i1 = 5
        Else
            Try
                My.Computer.Network.DownloadFile(sURL & "eTax365.exe", sTarget)

                Label1.Text = "恭喜，已完成电子税局助手的下载与安装"

                i1 = 5

            Catch ex As Exception

                MsgBox("请确保网络连接以完成软件下载与升级更新", MsgBoxStyle.Critical)
                Label1.Text = "请确保网络连接以进行更新升级"

            End Try

        End If

        If i1 = 5 Then
            ProgressBar1.Value = 30
            Application.DoEvents()

            Unlock4File(sTarget)

        Else
            Return i1

        End If

        Return i1

    End Function

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick


    End Sub

    ''' <summary>
    ''' Lets the user browse for an install folder. For product type 2 the folder must be on C:, or
    ''' on C: or D: when iWithD is 1, judged by the first character's code (67 is "C").
    ''' </summary>
    Private Sub ButtonFolder_Click(sender As Object, e As EventArgs) Handles ButtonFolder.Click
        Dim sPath As String = ""

        With FolderBrowserDialog1

            .RootFolder = Environment.SpecialFolder.MyComputer
            .ShowNewFolderButton = True
            .ShowDialog()
            sPath = .SelectedPath

            .Dispose()


        End With
        If Not String.IsNullOrEmpty(sPath) Then
            If iProductType = 2 Then
                ' Example: "D:\Tax" has code 68; with iWithD = 0 the limit is 67, so it is
                ' refused, and with iWithD = 1 the limit is 68, so it is accepted.
                If Asc(sPath) > 67 + iWithD Then
                    If iWithD > 0 Then
                        MsgBox("需要安装到本地磁盘，建议D盘", MsgBoxStyle.Information)
                    Else
                        MsgBox("需要安装到本地磁盘，建议C盘", MsgBoxStyle.Information)
                    End If
                    Exit Sub
                End If
            End If
            TextBoxPath.Text = sPath

        End If


    End Sub

    ''' <summary>
    ''' Creates a desktop shortcut named after sAppName without ".exe" that points at the installed
    ''' program, with sAppStart as its working directory, through the WScript.Shell COM object; an
    ''' existing shortcut is left alone.
    ''' </summary>
    Private Sub CreateMyShortcut(sTargetApp As String)

        If String.IsNullOrEmpty(sDesk) Then
            sDesk = My.Computer.FileSystem.SpecialDirectories.Desktop
        End If

        ' No shortcut is made when the launcher itself runs from the desktop.
        If Application.ExecutablePath.StartsWith(sDesk) Then Exit Sub

        Dim sName As String = sAppName
        If sAppName.EndsWith(".exe") Then
            Dim iLen As Integer = sAppName.Length
            sName = sAppName.Substring(0, iLen - 4)
        End If

        Dim sShortcutFile As String = sDesk & "\" & sName & ".lnk"

        If Not My.Computer.FileSystem.FileExists(sShortcutFile) Then

            Dim oShell As Object = CreateObject("WScript.Shell")

            ' Any COM error while creating or saving the shortcut jumps to the end, so a failed
            ' shortcut never stops the install.
            On Error GoTo exit_Proc
            With oShell.CreateShortcut(sDesk & "\" & sName & ".lnk")
                .TargetPath = sTargetApp
                .WorkingDirectory = sAppStart
                .Save()
            End With

        End If
exit_Proc:

    End Sub
    ''' <summary>
    ''' Downloads sUrl to fileName through a part file named fileName &amp; "0", resuming with an
    ''' HTTP Range request when a part file exists, and moving the progress bar from 7 to 31.
    ''' Returns 2 if the final file already exists, 1 when complete and renamed, 0 when the data
    ''' falls short of nSize KB (the part file is kept for the next call) and -1 on error.
    ''' </summary>
    Private Function DownloadBigFile(ByVal sUrl As String, ByVal fileName As String, nSize As Integer) As Short
        Dim iFlag As Short = 0

        If File.Exists(fileName) Then
            iFlag = 2

            Return 2

        End If

        Dim iCount As Integer = 0
        Dim iPosit As Integer = 0
        ' Reads per progress step, for 24 steps over the whole file: with nSize 185765 this is
        ' 185765 / 2.5 / 24 + 2, about 3098 reads of 2560 bytes, roughly 7.9 MB or one
        ' twenty-fourth of the file.
        Dim iLoops As Integer = (nSize / 2.5 / 24) + 2

        Dim fileNameX As String = fileName & "0"

        ' New Byte(2560) makes 2561 elements; reads fill at most the first 2560.
        Dim stream As FileStream, btArr() As Byte = New Byte(2560) {}
        Dim size As Integer = 0
        Dim myUri As Uri = New Uri(sUrl)

        If File.Exists(fileNameX) Then
            Dim stream0 As FileStream = File.OpenRead(fileNameX)
            Dim iFile As Integer = stream0.Length
            stream0.Close()
            ' iLen2 is one step's size in bytes, (185765 / 24) * 1024 + 1, about 7,926,294, so a
            ' 20,000,000-byte part file gives iCount 2 and the bar resumes at 8.
            Dim iLen2 As Integer = (nSize / 24) * 1024 + 1

            iCount = iFile \ iLen2

            If iCount > 0 Then
                If iCount < 26 Then
                    ProgressBar1.Value = 6 + iCount

                End If
                Application.DoEvents()

            End If

            stream = File.OpenWrite(fileNameX)

            Dim request2 As HttpWebRequest = WebRequest.Create(myUri)
            ' The Range request asks the server for bytes from the part file's current length
            ' onward.
            request2.AddRange(iFile)

            Dim response2 As HttpWebResponse = Nothing

            ' OpenWrite starts at position 0, so seeking iFile bytes from the current position
            ' moves to the end of the existing data before appending.
            stream.Seek(iFile, SeekOrigin.Current)
            Try
                response2 = request2.GetResponse
                size = response2.GetResponseStream().Read(btArr, 0, 2560)

                While size > 0
                    stream.Write(btArr, 0, size)
                    size = response2.GetResponseStream().Read(btArr, 0, 2560)
                    iPosit = iPosit + 1
                    ' Every iLoops reads, the bar moves one step; values stop changing above 31
                    ' because only counts under 26 are written.
                    If iPosit = iLoops Then
                        iCount = iCount + 1
                        If iCount < 26 Then
                            ProgressBar1.Value = 6 + iCount

                        End If
                        Application.DoEvents()
                        iPosit = 0

                    End If

                End While
                stream.Close()
                response2.GetResponseStream.Close()

                iFlag = 1

            Catch
                ' On a network or file error the part file is closed and kept, so the next call
                ' resumes from its length.
                stream.Close()
                If response2 IsNot Nothing Then response2.Close()
                iFlag = -1

            End Try

        Else
            ' No part file yet: the download starts from byte 0 with a plain request.
            stream = File.Create(fileNameX)

            Dim request As HttpWebRequest = WebRequest.Create(myUri), response As HttpWebResponse = Nothing
            Try
                response = request.GetResponse
                size = response.GetResponseStream().Read(btArr, 0, 2560)

                While size > 0
                    stream.Write(btArr, 0, size)
                    size = response.GetResponseStream().Read(btArr, 0, 2560)
                    iPosit = iPosit + 1
                    If iPosit = iLoops Then
                        iCount = iCount + 1
                        If iCount < 26 Then
                            ProgressBar1.Value = 6 + iCount

                        End If
                        Application.DoEvents()
                        iPosit = 0

                    End If

                End While
                stream.Close()
                response.GetResponseStream.Close()

                iFlag = 1

            Catch
                stream.Close()
                If response IsNot Nothing Then response.Close()
                iFlag = -1

            End Try

        End If

        If iFlag > 0 Then
            Dim nFileKB As Integer = 0

            Try
                nFileKB = CInt(Math.Ceiling(My.Computer.FileSystem.GetFileInfo(fileNameX).Length / 1024))

            Catch ex As Exception

            End Try

            ' The size is rounded up to whole KB and compared with nSize; if the file size cannot
            ' be read it stays 0, so the result is 0 and the part file is not renamed.
            If nFileKB < nSize Then
                Return 0
            End If

            Dim ipos1 As Integer = fileName.LastIndexOf("\")
            Dim fileName1 As String = fileName.Substring(ipos1 + 1)

            ' RenameFile takes only the new file name, so fileName1 is the part after the last
            ' backslash and the file stays in its folder.
            My.Computer.FileSystem.RenameFile(fileNameX, fileName1)
            ProgressBar1.Value = 31
            Application.DoEvents()

        End If

        Return iFlag

    End Function
End Class
