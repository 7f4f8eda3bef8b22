' Stand-in for a downloaded product program (Sys\<type>.exe, <type>0.exe, TaxBrowser.exe): when started it writes
' beside itself <name>.run.txt with its own path, its arguments and its working folder, one a line, then exits.
Imports System.IO

Module ProductStub
    Sub Main(ByVal args As String())
        Dim sSelf As String = GetType(ProductStub).Assembly.Location
        File.WriteAllText(Path.ChangeExtension(sSelf, ".run.txt"),
                          sSelf & vbLf & String.Join(" ", args) & vbLf & Environment.CurrentDirectory & vbLf)
    End Sub
End Module
