' Sends one invoice file to one of two web services, chosen from the first command-line argument,
' and reports the outcome on screen, in a log file and in a status file. On load, formSend_Load
' works out the provider, working folder and invoice file name, reads the invoice and checks that
' an invoice number can be read from it. Only when all of that succeeds is the send button
' enabled. btnSend_Click then calls the provider's send routine, which posts the invoice, logs the
' raw reply and turns it into a result. Each reply branch, and the exception handler, records the
' result through WriteStatusFile, using the fields that load set.
Imports System.IO
Imports System.Text
Imports System.Net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Xml

''' <summary>
''' Chooses the request format, headers and reply parsing used by the send step; it is set once in
''' formSend_Load from the URL text.
''' </summary>
Public Enum ServiceProvider
    MOJERACUN
    IERACUNI
End Enum

Public Class formSend
    ''' <summary>
    ''' Subfolder under the application directory that holds the invoice, log and status files; it
    ''' is joined into _path during load.
    ''' </summary>
    Private _DirName As String
    Private _invoiceFileName As String
    ''' <summary>
    ''' Both file names are resolved against _path, so they sit in the provider's subfolder.
    ''' </summary>
    Private Const _logFileName As String = "sendLog.txt"
    Private Const _statusFileName As String = "status.txt"
    Private _path As String
    ''' <summary>
    ''' Holds the whole invoice file read as UTF-8: for MOJERACUN it is JSON whose File property
    ''' carries XML, and for IERACUNI it is the XML itself.
    ''' </summary>
    Private _invoiceText As String
    Private _serviceUrl As String
    Private _provider As ServiceProvider
    ''' <summary>
    ''' These four fields are filled only for IERACUNI, from arguments 2 to 5, and are used only as
    ''' request headers.
    ''' </summary>
    Private _accountOIB As String
    Private _accountApiToken As String
    Private _apiClientUsername As String
    Private _apiClientPassword As String

    ''' <summary>
    ''' Stops at the first failed check and leaves btnSend disabled, so sending can start only after
    ''' the URL, the files and the invoice number are all confirmed.
    ''' </summary>
    Private Sub formSend_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' GetCommandLineArgs puts the executable path at index 0, so the URL is at index 1.
        If Environment.GetCommandLineArgs.Length < 2 Then
            AppendTxtMessage("GREŠKA: Neispravan URL!")
            Return
        End If
        _serviceUrl = Environment.GetCommandLineArgs(1)

        ' The provider is picked by substring match and the first match wins, so a URL containing
        ' both markers counts as MOJERACUN.
        If _serviceUrl.Contains("moj-eracun") Then
            _provider = ServiceProvider.MOJERACUN
            _DirName = "MojERacun"
            _invoiceFileName = "ERacun.JSon"
        ElseIf _serviceUrl.Contains("ie-racuni") Then
            _provider = ServiceProvider.IERACUNI
            _DirName = "IERacun"
            _invoiceFileName = "ERacun.xml"
        Else
            AppendTxtMessage("GREŠKA: Neispravan URL!")
            Return
        End If
        AppendTxtMessage("Koristim URL: " & _serviceUrl)

        If _serviceUrl.Contains("demo") Or _serviceUrl.Contains("test") Then
            Me.Text &= " DEMO"
        End If

        If _provider = ServiceProvider.IERACUNI Then
            ' IERACUNI needs four more arguments after the URL, in this order: OIB, API token,
            ' client username and client password.
            If Environment.GetCommandLineArgs.Length < 6 Then
                AppendTxtMessage("GREŠKA: Nisu dostupni svi parametri!")
                Return
            End If
            _accountOIB = Environment.GetCommandLineArgs(2)
            _accountApiToken = Environment.GetCommandLineArgs(3)
            _apiClientUsername = Environment.GetCommandLineArgs(4)
            _apiClientPassword = Environment.GetCommandLineArgs(5)
        End If

        ' _path must be set before any AppendLogMessage call, because the log path is built from
        ' it; the earlier error returns write only to the text box.
        Dim dirPath = My.Application.Info.DirectoryPath
        _path = Path.Combine(dirPath, _DirName)

        Dim logPath = Path.Combine(_path, _logFileName)
        ' A failure to create the log only warns, and loading goes on.
        If Not File.Exists(logPath) Then
            Try
                File.Create(logPath).Close()
            Catch ex As Exception
                AppendTxtMessage("WARNING: LOG datoteka ne postoji.")
            End Try
        End If

        Dim invoicePath = Path.Combine(_path, _invoiceFileName)
        If Not File.Exists(invoicePath) Then
            AppendTxtMessage("GREŠKA: Nije pronađena datoteka računa!")
            Return
        End If

        ' Read errors get their own message, and the exception text goes to the log.
        Try
            _invoiceText = My.Computer.FileSystem.ReadAllText(invoicePath, Encoding.UTF8)
        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Ne mogu pristupiti datoteci računa!")
            AppendLogMessage("EXCEPTION " & ex.Message)
            Return
        End Try

        Dim invoiceNumber As String
        ' Parsing the number here confirms the invoice has the expected shape before sending is
        ' allowed.
        Try
            invoiceNumber = GetInvoiceNumber()
        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Neispravna datoteka računa!")
            AppendLogMessage("EXCEPTION " & ex.Message)
            Return
        End Try

        AppendTxtMessage("Pronađen je račun oznake: " & invoiceNumber)
        If _provider = ServiceProvider.MOJERACUN Then
            AppendTxtMessage("Za slanje računa na servis Moj-eRačun, pritisnite tipku ""Pošalji račun"".")
        Else
            AppendTxtMessage("Za slanje računa na servis IE-Računi, pritisnite tipku ""Pošalji račun"".")
        End If
        AppendTxtMessage("")
        btnSend.Enabled = True
    End Sub

    ''' <summary>
    ''' Disabling the button first blocks a second send, and nothing in this class enables it again,
    ''' so each run of the form sends at most once.
    ''' </summary>
    Private Sub btnSend_Click(sender As Object, e As EventArgs) Handles btnSend.Click
        btnSend.Enabled = False
        AppendTxtMessage("*** Slanje računa u tijeku ...")
        AppendTxtMessage("")
        ' Any exception from a send routine, such as a network error or a reply that cannot be
        ' parsed, ends here and is recorded as a failure.
        Try
            If _provider = ServiceProvider.MOJERACUN Then
                SendInvoice_mojeracun()
            Else
                SendInvoice_ieracuni()
            End If
        Catch ex As Exception
            AppendTxtMessage("GREŠKA: Došlo je do greške u komunikaciji!")
            AppendLogMessage("EXCEPTION " & ex.Message)
            MessageBox.Show("GREŠKA: Došlo je do greške u komunikaciji!", "ERačun", MessageBoxButtons.OK, MessageBoxIcon.Hand)
            WriteStatusFile(False)
        End Try
    End Sub

    ''' <summary>
    ''' Posts the invoice text unchanged as the JSON body; a non-empty StatusId in the reply means
    ''' success, and otherwise a Messages token is shown as the service's error.
    ''' </summary>
    Private Sub SendInvoice_mojeracun()
        AppendLogMessage("Moj-eRačun: Slanje računa broj: " & GetInvoiceNumber())

        Dim request As WebRequest = WebRequest.Create(_serviceUrl)
        request.ContentType = "application/json"
        request.Method = "POST"

        ' The Using block makes sure the body is fully written and the stream closed before
        ' GetResponse is called.
        Using writer = New StreamWriter(request.GetRequestStream())
            writer.Write(_invoiceText)
            writer.Flush()
            writer.Close()
        End Using

        Dim response = request.GetResponse()
        Dim serviceResponse As String

        Using reader = New StreamReader(response.GetResponseStream())
            serviceResponse = reader.ReadToEnd()
            AppendLogMessage(serviceResponse)
        End Using

        ' JObject.Parse throws if the reply is not a JSON object, and the handler in btnSend_Click
        ' catches that.
        Dim serviceJson = JObject.Parse(serviceResponse)

        Dim StatusId = CStr(serviceJson("StatusId"))
        Dim StatusName = CStr(serviceJson("StatusName"))
        If Not String.IsNullOrEmpty(StatusId) Then
            AppendTxtMessage("*** Račun je uspješno poslan na servis Moj-eRačun.")
            AppendTxtMessage("*** Status: " & StatusName)
            MessageBox.Show("Račun je uspješno poslan na servis Moj-eRačun", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteStatusFile(True)
            Return
        End If

        ' The JSONPath $..Messages searches at every depth, and only the first child of the match
        ' is displayed.
        Dim MessageToken As JToken = serviceJson.SelectToken("$..Messages")
        If Not MessageToken Is Nothing Then
            AppendTxtMessage("*** Servis Moj-eRačun je javio poruku o grešci!")
            AppendTxtMessage("*** Poruka: " & MessageToken.First.ToString())
            MessageBox.Show("Došlo je do greške prilikom slanja računa!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteStatusFile(False)
            Return
        End If

        If String.IsNullOrEmpty(StatusId) And MessageToken Is Nothing Then
            AppendTxtMessage("*** Nepoznati odgovor od strane servisa Moj-eRačun")
            AppendTxtMessage("*** Status slanja računa nije poznat.")
            MessageBox.Show("Došlo je do greške prilikom slanja računa!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteStatusFile(False)
            Return
        End If

        AppendTxtMessage("*** Nepoznata greška!")
        MessageBox.Show("Došlo je do greške prilikom slanja računa!", "Moj-eRačun", MessageBoxButtons.OK, MessageBoxIcon.Error)
        WriteStatusFile(False)
    End Sub

    ''' <summary>
    ''' Unlike MOJERACUN, the invoice is wrapped in a JSON object here, and the request carries
    ''' Basic authentication plus the OIB and TOKEN headers.
    ''' </summary>
    Private Sub SendInvoice_ieracuni()
        AppendLogMessage("IE-Računi: Slanje računa broj: " & GetInvoiceNumber())

        Dim request As WebRequest = WebRequest.Create(_serviceUrl)
        request.ContentType = "application/json"
        request.Method = "POST"

        ' Basic credentials are Base64 of username:password; for example, user a with password b
        ' gives a:b, which encodes to YTpi. ASCII encoding turns any non-ASCII character into a
        ' question mark.
        Dim SvcCredentials = Convert.ToBase64String(Encoding.ASCII.GetBytes(_apiClientUsername & ":" & _apiClientPassword))
        request.Headers.Add("Authorization", "Basic " & SvcCredentials)
        request.Headers.Add("OIB", _accountOIB)
        request.Headers.Add("TOKEN", _accountApiToken)

        ' The XML is Base64-encoded from its UTF-8 bytes and sent as
        ' {"type":"INVOICE","file":...}; the names of the anonymous type's properties become the
        ' JSON keys.
        Dim b64InvoiceText = Convert.ToBase64String(Encoding.UTF8.GetBytes(_invoiceText))
        Dim jsonString As String = JsonConvert.SerializeObject(New With {.type = "INVOICE", .file = b64InvoiceText})
        Dim byteArray As Byte() = Encoding.UTF8.GetBytes(jsonString)
        Using requestStream = request.GetRequestStream
            requestStream.Write(byteArray, 0, byteArray.Length)
        End Using

        Dim response As WebResponse = request.GetResponse
        Dim serviceResponse As String
        Using sr As New StreamReader(response.GetResponseStream)
            serviceResponse = sr.ReadToEnd
            AppendLogMessage(serviceResponse)
        End Using

        ' The reply has two levels: success and message describe the request, while data.success
        ' and data.message describe the invoice. Boolean JSON values convert to the strings True
        ' and False, which the comparisons below test.
        Dim JsonResponse As JObject = JObject.Parse(serviceResponse)
        Dim RequestSuccessful = CStr(JsonResponse("success"))
        Dim RequestStatus = CStr(JsonResponse("message"))
        ' A reply with no "data" object, or a null one, gives no value here.
        Dim InvoiceSuccessful = CStr(JsonResponse.SelectToken("data.success"))
        Dim InvoiceStatus = CStr(JsonResponse.SelectToken("data.message"))

        ' A missing top-level success means the reply is not in the expected form.
        If String.IsNullOrEmpty(RequestSuccessful) Then
            AppendTxtMessage("*** Nepoznati odgovor od strane servisa IE-Računi")
            AppendTxtMessage("*** Status slanja računa nije poznat.")
            MessageBox.Show("Došlo je do greške prilikom slanja računa!", "IE-Računi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteStatusFile(False)
            Return
        End If

        If RequestSuccessful = "False" Then
            AppendTxtMessage("*** Servis IE-Računi je javio poruku o grešci!")
            AppendTxtMessage("*** Poruka: " & RequestStatus)
            MessageBox.Show("Došlo je do greške prilikom slanja računa!", "IE-Računi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteStatusFile(False)
            Return
        End If

        ' A successful request is not enough on its own; the invoice counts as sent only when
        ' data.success is also True, and any other combination falls through to the generic
        ' failure at the end.
        If RequestSuccessful = "True" And InvoiceSuccessful = "False" Then
            AppendTxtMessage("*** Servis IE-Računi je javio poruku o grešci!")
            AppendTxtMessage("*** Poruka: " & InvoiceStatus)
            MessageBox.Show("Došlo je do greške prilikom slanja računa!", "IE-Računi", MessageBoxButtons.OK, MessageBoxIcon.Error)
            WriteStatusFile(False)
            Return
        End If

        If RequestSuccessful = "True" And InvoiceSuccessful = "True" Then
            AppendTxtMessage("*** Račun je uspješno poslan na servis IE-Računi.")
            AppendTxtMessage("*** Status: " & InvoiceStatus)
            MessageBox.Show("Račun je uspješno poslan na servis IE-Računi", "IE-Računi", MessageBoxButtons.OK, MessageBoxIcon.Information)
            WriteStatusFile(True)
            Return
        End If

        AppendTxtMessage("*** Nepoznata greška!")
        MessageBox.Show("Došlo je do greške prilikom slanja računa!", "IE-Računi", MessageBoxButtons.OK, MessageBoxIcon.Error)
        WriteStatusFile(False)
    End Sub

    Private Sub btnClose_Click(sender As Object, e As EventArgs) Handles btnClose.Click
        Close()
    End Sub

    ''' <summary>
    ''' Each message becomes one line in the text box, and an empty string gives a blank separator
    ''' line.
    ''' </summary>
    Public Sub AppendTxtMessage(message As String)
        txtPoruka.AppendText(message & vbCrLf)
    End Sub

    ''' <summary>
    ''' Each entry starts with the local time; if the log cannot be opened, for example while _path
    ''' is still unset, a notice is shown and the message is dropped.
    ''' </summary>
    Public Sub AppendLogMessage(message As String)
        Try
            Using w As StreamWriter = File.AppendText(Path.Combine(_path, _logFileName))
                w.WriteLine(DateTime.Now.ToString & " " & message)
            End Using
        Catch ex As Exception
            AppendTxtMessage("INFO: LOG datoteka ne postoji!")
        End Try
    End Sub

    ''' <summary>
    ''' Returns the text of the first cbc:ID element. For MOJERACUN the XML is a string inside the
    ''' JSON File property, so it is parsed twice. It throws when the JSON, the XML or the element
    ''' is missing, and formSend_Load relies on that to reject a bad invoice.
    ''' </summary>
    Public Function GetInvoiceNumber() As String
        Dim invoiceNumber As String
        If _provider = ServiceProvider.MOJERACUN Then
            Dim JsonRacun = JObject.Parse(_invoiceText)
            Dim Doc As New XmlDocument
            Doc.LoadXml(CStr(JsonRacun("File")))
            invoiceNumber = Doc.GetElementsByTagName("cbc:ID").Item(0).InnerText
        Else
            Dim Doc As New XmlDocument
            Doc.LoadXml(_invoiceText)
            invoiceNumber = Doc.GetElementsByTagName("cbc:ID").Item(0).InnerText
        End If
        Return invoiceNumber
    End Function

    ''' <summary>
    ''' Overwrites the status file with 1 or 0, a space and the invoice number; a failed send of
    ''' invoice 42 writes "0 42". The invoice is parsed again here from _invoiceText.
    ''' </summary>
    Public Sub WriteStatusFile(success As Boolean)
        Dim invoiceNumber As String = GetInvoiceNumber()
        Dim statusString As String
        If success = True Then
            statusString = "1 " & invoiceNumber
        Else
            statusString = "0 " & invoiceNumber
        End If
        ' A write failure only warns, and the result already shown stays as it is.
        Try
            File.WriteAllText(Path.Combine(_path, _statusFileName), statusString)
        Catch ex As Exception
            AppendTxtMessage("WARNING: status datoteka nije kreirana!")
        End Try
    End Sub

End Class
