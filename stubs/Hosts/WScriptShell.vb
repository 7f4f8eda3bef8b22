' Stand-in for the shell's shortcut maker, CreateObject("WScript.Shell"): there is no COM here.
' CreateShortcut(path).Save() writes a text file at that path naming the target and the working folder.
Imports System.IO
Imports System.Runtime.InteropServices

<ProgId("WScript.Shell")>
Public Class WScriptShell
    Public Function CreateShortcut(ByVal sPath As String) As WshShortcut
        Return New WshShortcut With {.FullName = sPath}
    End Function
End Class

Public Class WshShortcut
    Public Property FullName As String
    Public Property TargetPath As String
    Public Property WorkingDirectory As String

    Public Sub Save()
        File.WriteAllText(FullName, "TargetPath=" & TargetPath & vbLf & "WorkingDirectory=" & WorkingDirectory & vbLf)
    End Sub
End Class
