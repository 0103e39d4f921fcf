Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports Xunit

' xdotool finds windows by name, so one ERacun window at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Runs ERacun.exe as the calling program does: copied into a fresh folder, with the invoice in the
''' provider's folder beside it, started with mono, and clicked with xdotool.
''' </summary>
Public Class ERacunRun
    Implements IDisposable

    Public Const SendButton As String = "^Po.+alji ra.+un$"
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "ERacun-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _providerFolder As String
    Private _process As Process

    ''' <summary>providerFolder is MojERacun or IERacun; the invoice is written there when given.</summary>
    Public Sub New(providerFolder As String, Optional invoiceFileName As String = Nothing, Optional invoice As String = Nothing)
        _providerFolder = Path.Combine(_folder, providerFolder)
        Directory.CreateDirectory(_providerFolder)
        For Each name In {"ERacun.exe", "ERacun.exe.config", "Newtonsoft.Json.dll"}
            File.Copy(Path.Combine(AppContext.BaseDirectory, name), Path.Combine(_folder, name))
        Next
        If invoiceFileName IsNot Nothing Then File.WriteAllText(Path.Combine(_providerFolder, invoiceFileName), invoice)
    End Sub

    Public Sub Start(ParamArray args As String())
        _process = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(_folder, "ERacun.exe") & """ " & String.Join(" ", args)) With {.UseShellExecute = False})
    End Sub

    ''' <summary>Starts ERacun, presses "Pošalji račun", then OK on the message box, then "Zatvori".</summary>
    Public Sub Send(ParamArray args As String())
        Start(args)
        Click(SendButton)
        Click("^OK$")
        Close()
    End Sub

    ''' <summary>Waits until a window whose name matches the pattern shows, then does the xdotool action on it.</summary>
    Public Sub WaitFor(pattern As String, Optional action As String = "")
        Using xdotool = Process.Start(New ProcessStartInfo("timeout", "60 xdotool search --sync --onlyvisible --name """ & pattern & """ " & action) With {.UseShellExecute = False})
            xdotool.WaitForExit()
            Assert.True(xdotool.ExitCode = 0, "no window " & pattern)
        End Using
    End Sub

    Public Sub Click(pattern As String)
        WaitFor(pattern, "mousemove --window %1 5 5 click 1")
    End Sub

    ''' <summary>Presses "Zatvori", which must end ERacun.</summary>
    Public Sub Close()
        Click("^Zatvori$")
        Assert.True(_process.WaitForExit(30000), "ERacun did not end")
    End Sub

    ''' <summary>A file that ERacun left in the provider's folder, or Nothing.</summary>
    Public Function Read(name As String) As String
        Dim filePath = Path.Combine(_providerFolder, name)
        Return If(File.Exists(filePath), File.ReadAllText(filePath), Nothing)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If _process IsNot Nothing AndAlso Not _process.HasExited Then _process.Kill()
    End Sub

    Public Shared Function Invoice(number As String) As String
        Return "<Invoice xmlns:cbc=""urn:cbc""><cbc:ID>" & number & "</cbc:ID><cbc:Note>Račun</cbc:Note></Invoice>"
    End Function

    ''' <summary>ERacun.JSon: the Moj-eRačun request body, its File holding the XML invoice.</summary>
    Public Shared Function MojERacunJson(xml As String) As String
        Return JsonConvert.SerializeObject(New With {.File = xml})
    End Function

    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function
End Class

''' <summary>
''' The ERacunServis stand-in, started as the README starts it, on a free port, with one IE-Računi
''' account.
''' </summary>
Public Class Servis
    Implements IDisposable

    Public Const Username As String = "korisnik", Password As String = "lozinka", OIB As String = "12345678901", Token As String = "tajna"
    Public ReadOnly Url As String
    Private ReadOnly _process As Process

    Public Sub New()
        Dim port = ERacunRun.FreePort()
        Dim args = String.Join(" ", {Path.Combine(AppContext.BaseDirectory, "ERacunServis.exe"), port, Username, Password, OIB, Token})
        _process = Process.Start(New ProcessStartInfo("mono", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' It prints its first line once it listens.
        Assert.NotNull(_process.StandardOutput.ReadLine())
        Url = "http://127.0.0.1:" & port & "/"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _process.Kill()
    End Sub
End Class
