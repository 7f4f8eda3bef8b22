' Stand-in request maker: named for the prefix "https:" in the program's .exe.config (<system.net><webRequestModules>),
' it sends https://HOST/PATH to the download hosts' stand-in at http://127.0.0.1:PORT/HOST/PATH (PORT: appSettings HostsPort).
Imports System.Configuration
Imports System.Net

Public Class HostsRequestCreator
    Implements IWebRequestCreate

    Public Function Create(ByVal uri As Uri) As WebRequest Implements IWebRequestCreate.Create
        Dim sPort As String = ConfigurationManager.AppSettings("HostsPort")
        Return WebRequest.Create("http://127.0.0.1:" & sPort & "/" & uri.Host & uri.PathAndQuery)
    End Function
End Class
