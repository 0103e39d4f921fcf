Imports Xunit

Public Class LoadTests
    <Fact>
    Public Sub WithoutInvoiceFileSendStaysDisabled()
        Using run As New ERacunRun("MojERacun")
            run.Start("http://127.0.0.1:" & ERacunRun.FreePort() & "/moj-eracun/")
            ' With no invoice file the button stays disabled, so this click sends nothing and no
            ' status file is written.
            run.Click(ERacunRun.SendButton)
            run.Close()
            Assert.Null(run.Read("status.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub InvalidInvoiceIsLoggedAndSendStaysDisabled()
        ' "nije XML" makes LoadXml throw while loading, so ERacun logs EXCEPTION and never enables
        ' sending.
        Using run As New ERacunRun("MojERacun", "ERacun.JSon", ERacunRun.MojERacunJson("nije XML"))
            run.Start("http://127.0.0.1:" & ERacunRun.FreePort() & "/moj-eracun/")
            run.Click(ERacunRun.SendButton)
            run.Close()
            Assert.Null(run.Read("status.txt"))
            Assert.Contains("EXCEPTION", run.Read("sendLog.txt"))
        End Using
    End Sub
End Class

Public Class MojERacunTests
    <Fact>
    Public Sub FailedConnectionIsCommunicationError()
        Using run As New ERacunRun("MojERacun", "ERacun.JSon", ERacunRun.MojERacunJson(ERacunRun.Invoice("7-1-1")))
            ' The connection error goes through the send handler's catch, which writes "0" plus
            ' the number.
            run.Send("http://127.0.0.1:" & ERacunRun.FreePort() & "/moj-eracun/")
            Assert.Equal("0 7-1-1", run.Read("status.txt"))
            Dim log = run.Read("sendLog.txt")
            Assert.Contains("Moj-eRačun: Slanje računa broj: 7-1-1", log)
            Assert.Contains("EXCEPTION", log)
        End Using
    End Sub

    <Fact>
    Public Sub InvoiceIsAcceptedOnceThenRefused()
        Using servis As New Servis()
            Using run As New ERacunRun("MojERacun", "ERacun.JSon", ERacunRun.MojERacunJson(ERacunRun.Invoice("8-1-1")))
                run.Start(servis.Url & "moj-eracun/demo")
                ' The path contains "demo", so loading appends " DEMO" to the window title.
                run.WaitFor("^ERacun v3.1 DEMO$")
                run.Click(ERacunRun.SendButton)
                run.Click("^OK$")
                run.Close()
                Assert.Equal("1 8-1-1", run.Read("status.txt"))
                Assert.Contains("""StatusId"":1", run.Read("sendLog.txt"))
            End Using
            ' This is the same number in the same Servis, so the reply has Messages and the status
            ' is "0".
            Using run As New ERacunRun("MojERacun", "ERacun.JSon", ERacunRun.MojERacunJson(ERacunRun.Invoice("8-1-1")))
                run.Send(servis.Url & "moj-eracun/demo")
                Assert.Equal("0 8-1-1", run.Read("status.txt"))
            End Using
        End Using
    End Sub
End Class

Public Class IERacuniTests
    <Fact>
    Public Sub InvoiceIsAcceptedOnceThenRefusedAtTheInvoice()
        Using servis As New Servis()
            ' The second send keeps top-level success true but gets data.success false.
            For Each status In {"1 Č-9-1", "0 Č-9-1"}
                Using run As New ERacunRun("IERacun", "ERacun.xml", ERacunRun.Invoice("Č-9-1"))
                    ' The arguments follow the order ERacun reads: URL, OIB, token, username,
                    ' password.
                    run.Send(servis.Url & "ie-racuni", Servis.OIB, Servis.Token, Servis.Username, Servis.Password)
                    Assert.Equal(status, run.Read("status.txt"))
                    ' The stand-in names the number it read from the Base64 of the XML's UTF-8 bytes.
                    Assert.Contains("Račun Č-9-1 je", run.Read("sendLog.txt"))
                End Using
            Next
        End Using
    End Sub

    <Fact>
    Public Sub WrongTokenIsRefusedAtTheRequest()
        Using servis As New Servis()
            Using run As New ERacunRun("IERacun", "ERacun.xml", ERacunRun.Invoice("10-1-1"))
                ' A wrong token gives top-level success false, which is the request-failure
                ' branch.
                run.Send(servis.Url & "ie-racuni", Servis.OIB, "kriva", Servis.Username, Servis.Password)
                Assert.Equal("0 10-1-1", run.Read("status.txt"))
            End Using
        End Using
    End Sub
End Class
