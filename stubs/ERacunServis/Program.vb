' ERacunServis: a stand-in for the Moj-eRačun and IE-Računi e-invoice web services, which can't be
' reached from here. Written from what ERacun sends and reads, it plays both on
' http://127.0.0.1:PORT/ until it is stopped:
'     mono ERacunServis.exe PORT USERNAME PASSWORD OIB TOKEN
' A POST whose path contains "moj-eracun" is a Moj-eRačun send, one with "ie-racuni" an IE-Računi
' send; USERNAME PASSWORD OIB TOKEN are the IE-Računi account. Each service accepts an invoice
' number once.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Module Program
    Private ReadOnly _mojERacun As New HashSet(Of String)
    Private ReadOnly _ieRacuni As New HashSet(Of String)

    Sub Main(args As String())
        Dim prefix = "http://127.0.0.1:" & args(0) & "/"
        Dim listener As New HttpListener()
        listener.Prefixes.Add(prefix)
        listener.Start()
        Console.WriteLine("ERacunServis sluša na " & prefix)
        Do
            Dim context = listener.GetContext()
            Dim request = context.Request
            Dim body As String
            Using reader As New StreamReader(request.InputStream, Encoding.UTF8)
                body = reader.ReadToEnd()
            End Using

            Dim reply As Object = Nothing
            If request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath.Contains("moj-eracun") Then
                reply = MojERacun(body)
            ElseIf request.HttpMethod = "POST" AndAlso request.Url.AbsolutePath.Contains("ie-racuni") Then
                reply = IERacuni(request, body, args)
            End If

            Dim json = If(reply Is Nothing, "", JsonConvert.SerializeObject(reply))
            Console.WriteLine(request.HttpMethod & " " & request.Url.AbsolutePath & " " & json)
            context.Response.StatusCode = If(reply Is Nothing, 404, 200)
            context.Response.ContentType = "application/json"
            Dim bytes = Encoding.UTF8.GetBytes(json)
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    ' The body is the whole ERacun.JSon; its "File" holds the XML invoice.
    Private Function MojERacun(body As String) As Object
        Dim number As String
        Try
            number = InvoiceNumber(CStr(JObject.Parse(body)("File")))
        Catch ex As Exception
            Return New With {.Messages = {"Neispravan račun: " & ex.Message}}
        End Try
        If Not _mojERacun.Add(number) Then
            Return New With {.Messages = {"Račun " & number & " je već zaprimljen."}}
        End If
        Return New With {.StatusId = _mojERacun.Count, .StatusName = "Zaprimljen"}
    End Function

    ' The body is {"type":"INVOICE","file":<Base64 of the XML's UTF-8 bytes>}, sent with Basic
    ' authentication and the headers OIB and TOKEN of the account in account(1) to account(4).
    Private Function IERacuni(request As HttpListenerRequest, body As String, account As String()) As Object
        Dim credentials = "Basic " & Convert.ToBase64String(Encoding.ASCII.GetBytes(account(1) & ":" & account(2)))
        If request.Headers("Authorization") <> credentials OrElse request.Headers("OIB") <> account(3) OrElse request.Headers("TOKEN") <> account(4) Then
            Return New With {.success = False, .message = "Neispravni podaci za prijavu.", .data = New JObject()}
        End If
        Dim number As String
        Try
            Dim invoice = JObject.Parse(body)
            If CStr(invoice("type")) <> "INVOICE" Then Return InvoiceReply(False, "Zahtjev nije tipa INVOICE.")
            number = InvoiceNumber(Encoding.UTF8.GetString(Convert.FromBase64String(CStr(invoice("file")))))
        Catch ex As Exception
            Return InvoiceReply(False, "Neispravan račun: " & ex.Message)
        End Try
        If Not _ieRacuni.Add(number) Then Return InvoiceReply(False, "Račun " & number & " je već zaprimljen.")
        Return InvoiceReply(True, "Račun " & number & " je zaprimljen.")
    End Function

    ' An IE-Računi reply to a request that passed the account check.
    Private Function InvoiceReply(success As Boolean, message As String) As Object
        Return New With {.success = True, .message = "Zahtjev je obrađen.", .data = New With {.success = success, .message = message}}
    End Function

    ' The invoice number is the first cbc:ID of the XML invoice.
    Private Function InvoiceNumber(xml As String) As String
        Dim doc As New XmlDocument
        doc.LoadXml(xml)
        Return doc.GetElementsByTagName("cbc:ID").Item(0).InnerText
    End Function
End Module
