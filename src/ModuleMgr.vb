''' <summary>
''' Stores and reads per-user settings with SaveSetting and GetSetting under one fixed application
''' name, in a section named "Type" plus iType, so type 2 uses section "Type2" and an unset key
''' reads back as "". Unlock4File removes a file's Zone.Identifier stream with DeleteFileW, ignoring
''' its result and any exception.
''' </summary>
Module ModuleMgr
    Public sAppStart As String = ""
    Public sUserPath As String = ""

    Private Const sSettingsApp As String = "VersionMgt"

    Private Declare Unicode Function DeleteFile Lib "kernel32" Alias "DeleteFileW" (ByVal sName As String) As Boolean

    Public Sub SaveQFSettings(ByVal sKey As String, ByVal sValue As String, ByVal iType As Short)
        SaveSetting(sSettingsApp, "Type" & iType.ToString, sKey, sValue)
    End Sub

    Public Function GetQFSettings(ByVal sKey As String, ByVal iType As Short) As String
        Return GetSetting(sSettingsApp, "Type" & iType.ToString, sKey, "")
    End Function

    Public Sub Unlock4File(ByVal sFile As String)
        '下载的文件带有 Zone.Identifier 标记，删除后启动时不再提示安全警告
        Try
            DeleteFile(sFile & ":Zone.Identifier")
        Catch ex As Exception
        End Try
    End Sub
End Module
