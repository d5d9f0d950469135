Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts the web service stand-in once for the test run, on a free loopback port, over a data
''' folder the tests write, and points the readers' address settings at it.
''' </summary>
Public Class WebServer
    Public ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "ca-web-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Root As String

    Public Sub New()
        Directory.CreateDirectory(Data)
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Root = "http://127.0.0.1:" & port
        Dim server As New Thread(Sub() WebServices.Program.Main({port.ToString, Data})) With {.IsBackground = True}
        server.Start()
        Environment.SetEnvironmentVariable("BLS_CSV_ROOT", Root & "/bls/")
        Environment.SetEnvironmentVariable("BEA_HOST", Root)
        Environment.SetEnvironmentVariable("NSI_LINKS_URL", Root & "/fwlink/?linkid=1&type=string")
        Environment.SetEnvironmentVariable("NSI_PROBE_HOST", "localhost")
        ' wait until it answers
        For i = 1 To 100
            Try
                Using wc As New WebClient
                    wc.DownloadString(Root & "/fwlink/")
                End Using
                Exit For
            Catch ex As WebException
                Thread.Sleep(50)
            End Try
        Next
    End Sub

    ''' <summary>Writes a data file under the data folder; rows are joined with CR LF.</summary>
    Public Sub Write(relativePath As String, ParamArray rows() As String)
        Dim file As String = Path.Combine(Data, relativePath.Replace("/", Path.DirectorySeparatorChar))
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        IO.File.WriteAllText(file, String.Join(vbCrLf, rows) & vbCrLf)
    End Sub
End Class

<CollectionDefinition("web")>
Public Class WebCollection
    Implements ICollectionFixture(Of WebServer)
End Class
