Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports Xunit

' Starts the built program as a process, as a user would, against the SMTP stand-in of stubs/smtp.sh,
' which each test starts on a free port and stops again; the mails it took are files in Work/Maildir/new.
Public Class ProgramTests
    Implements IDisposable

    Private ReadOnly Work As String = Directory.CreateTempSubdirectory("enviacorreo").FullName
    Private ReadOnly Program As String = Path.Combine(AppContext.BaseDirectory, "EnviaCorreoSQL.dll")
    Private ReadOnly Port As Integer
    Private ReadOnly Smtp As Process

    Public Sub New()
        Port = FreePort()
        Smtp = Process.Start("bash", {Path.Combine(Root(), "stubs", "smtp.sh"), Port.ToString(), Work})
        For attempt = 1 To 100
            Try
                Using client As New TcpClient("localhost", Port)
                End Using
                Exit For
            Catch ex As SocketException
                Threading.Thread.Sleep(100)
            End Try
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill(True) ends the whole process tree, so whatever smtp.sh started goes too. Waiting
        ' for exit comes before the folder it writes into is deleted.
        Smtp.Kill(True)
        Smtp.WaitForExit()
        Directory.Delete(Work, True)
    End Sub

    ''' <summary>
    ''' Binding port 0 makes the system pick an unused loopback port. The listener closes at once,
    ''' so the tests also use such a number as a port where nothing listens.
    ''' </summary>
    Private Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Assigning to the function name sets the return value, so Stop can still run afterwards.
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' Walks up from the build output folder, one parent at a time, until it finds the folder that
    ''' holds stubs/smtp.sh.
    ''' </summary>
    Private Shared Function Root() As String
        Dim folder = AppContext.BaseDirectory
        While Not File.Exists(Path.Combine(folder, "stubs", "smtp.sh"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return folder
    End Function

    ' Standard input is redirected, so the program's Console.ReadKey throws instead of waiting.
    Private Function Run(folder As String, program As String, ParamArray args As String()) As String
        Dim info As New ProcessStartInfo("dotnet") With {.WorkingDirectory = folder, .RedirectStandardInput = True, .RedirectStandardOutput = True, .RedirectStandardError = True}
        info.ArgumentList.Add(program)
        For Each argument In args
            info.ArgumentList.Add(argument)
        Next
        ' On Linux, .NET's OpenSSL layer reads SSL_CERT_FILE for trusted certificates, so the
        ' program looks for them in the work folder.
        info.Environment("SSL_CERT_FILE") = Path.Combine(Work, "cert.pem")
        Using process = Diagnostics.Process.Start(info)
            ' Both streams are drained asynchronously before waiting, so a full pipe cannot stall
            ' the child. Standard error is read only to be discarded.
            Dim output = process.StandardOutput.ReadToEndAsync()
            process.StandardError.ReadToEndAsync()
            Assert.True(process.WaitForExit(60000))
            ' The output task completes once the process has exited and closed its standard
            ' output.
            Return output.Result
        End Using
    End Function

    Private Function Mails() As String()
        Return Directory.GetFiles(Path.Combine(Work, "Maildir", "new")).Select(AddressOf File.ReadAllText).ToArray()
    End Function

    ''' <summary>
    ''' Mail bodies and attachments are checked in their UTF-8 Base64 form.
    ''' </summary>
    Private Shared Function Base64(text As String) As String
        Return Convert.ToBase64String(Encoding.UTF8.GetBytes(text))
    End Function

    <Fact>
    Public Sub SendsOneMailFromTheArguments()
        Dim attachment = Path.Combine(Work, "factura.pdf")
        File.WriteAllText(attachment, "%PDF-1.4 factura")
        ' The asserts below pair these arguments with From, the host and port, the attachment, To,
        ' Subject, the body text and the display name.
        Dim output = Run(Work, Program, "dte@emisor.example", "clave", "localhost", Port.ToString(), attachment,
                         "cliente@receptor.example", "Factura 120", "Adjuntamos la factura", "Emisor Uno")
        Assert.Contains("Correo enviado correctamente", output)
        Dim mail = Assert.Single(Mails())
        Assert.Contains("From: ""Emisor Uno"" <dte@emisor.example>", mail)
        Assert.Contains("To: cliente@receptor.example", mail)
        Assert.Contains("Subject: Factura 120", mail)
        Assert.Contains(Base64("Adjuntamos la factura"), mail)
        Assert.Contains("name=factura.pdf", mail)
        Assert.Contains(Base64("%PDF-1.4 factura"), mail)

        ' No server on the port: the failed send is reported as such.
        output = Run(Work, Program, "dte@emisor.example", "clave", "localhost", FreePort().ToString(), attachment, "cliente@receptor.example")
        ' Six arguments are enough to reach the send, so the error comes from the refused
        ' connection.
        Assert.Contains("Error de envio de correo", output)
        Assert.DoesNotContain("Correo enviado correctamente", output)
    End Sub

    <Fact>
    Public Sub MissingArgumentsAreRefused()
        ' Four arguments, and then none at all, are both refused before any mail goes out.
        Assert.Contains("Error en parametros", Run(Work, Program, "dte@emisor.example", "clave", "localhost", "587"))
        Assert.Contains("Error en parametros", Run(Work, Program))
        Assert.Empty(Mails())
    End Sub

    ' tests/data: a pending document with no signed XML, two pending documents of two issuers (the receiver
    ' of the second has no CORRSII row), one in state RCH and one already sent. PARFAC holds PORT where the
    ' stand-in's port goes.
    <Fact>
    Public Sub BatchMailsEachPendingDocumentOnce()
        ' The tables and the build are copied so the test can rewrite PARFAC and add a config
        ' without touching the checked-in data or the shared output.
        Dim tables = Path.Combine(Work, "tablas")
        Dim copy = Path.Combine(Work, "programa")
        Directory.CreateDirectory(tables)
        Directory.CreateDirectory(copy)
        For Each table In Directory.GetFiles(Path.Combine(Root(), "tests", "data"))
            File.Copy(table, Path.Combine(tables, Path.GetFileName(table)))
        Next
        For Each built In Directory.GetFiles(AppContext.BaseDirectory)
            File.Copy(built, Path.Combine(copy, Path.GetFileName(built)))
        Next
        Dim parfac = Path.Combine(tables, "PARFAC.DBF")
        Dim parfacData = File.ReadAllText(parfac, Encoding.Latin1)
        ' Latin1 maps each byte to one char and back. The replacement is always five characters
        ' and always starts from the original text, so for example 2525 becomes "2525 " and
        ' setPort can run again.
        Dim setPort = Sub(value As Integer) File.WriteAllText(parfac, parfacData.Replace("PORT ", value.ToString().PadRight(5)), Encoding.Latin1)
        ' A port that is not a number makes the manual send throw, and then the batch runs.
        Dim runBatch = Function() Run(tables, Path.Combine(copy, "EnviaCorreoSQL.dll"), "dte@emisor.example", "clave", "localhost", "abc", "x")
        setPort(FreePort())
        ' correo_defecto is the address the receiver without a CORRSII row gets in the asserts
        ' below. base_datos points the program at the copied tables.
        File.WriteAllText(Path.Combine(copy, "EnviaCorreoSQL.dll.config"),
            $"<configuration><appSettings><add key=""correo_defecto"" value=""usuario@correo.example"" /><add key=""base_datos"" value=""{tables}"" /></appSettings></configuration>")

        ' First no server takes the mails, and the documents stay pending.
        Dim output = runBatch()
        Assert.Contains("Error de envio de correo", output)
        Assert.DoesNotContain("Correo enviado correctamente", output)

        setPort(Port)
        output = runBatch()
        ' The pending document without signed XML is reported, while the other two still go out.
        Assert.Contains("Error al procesar documento", output)
        ' False sorts before True, so the Folio 120 mail lands at index 0 and Folio 7 at index 1
        ' whatever the file order. The trailing space keeps, say, Folio 70 from matching.
        Dim sent = Mails().OrderBy(Function(mail) mail.Contains("Folio 7 ")).ToArray()
        Assert.Equal(2, sent.Length)
        Assert.Contains("From: ""Envio DTE XXXXXXXXXXXXX"" <dte@emisor1.example>", sent(0))
        Assert.Contains("To: recepcion@receptor1.example", sent(0))
        Assert.Contains("Subject: Envio de DTE Tipo 33 Folio 120 Rut Receptor 77000001-1", sent(0))
        Assert.Contains("XMLT33F120RE76000001-1.xml", sent(0))
        Assert.Contains("name=factura120.pdf", sent(0))
        Assert.Contains("<dte@emisor2.example>", sent(1))
        Assert.Contains("To: usuario@correo.example", sent(1))
        Assert.Contains("Subject: Envio de DTE Tipo 52 Folio 7 Rut Receptor 77000002-2", sent(1))
        Assert.Contains("XMLT52F7RE76000002-2.xml", sent(1))
        Assert.Contains("name=guia7.pdf", sent(1))

        ' A third run adds no mail, so the two sent documents are no longer pending, and the RCH
        ' and already-sent ones were never picked.
        runBatch()
        Assert.Equal(2, Mails().Length)
    End Sub
End Class
