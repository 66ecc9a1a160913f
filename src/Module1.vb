' Sends e-mail with file attachments over SMTP, either once from command-line arguments or as a
' batch over document rows kept in dBASE tables. Main checks nine positional arguments and hands
' them to EnviaCorreo. BuscarDTEOkEnvioOC instead reads pending rows from ESTDTE through Jet OLE
' DB and writes each row's stored XML to a file. It then looks up the issuer's SMTP account and
' the receiver's address and passes them to EnviaCorreo. A row is marked ENV_OC = '1' only after
' EnviaCorreo reports success, and BaseDatos must be set before the batch routine opens its
' connection.
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Net
Imports System.Net.Mail
Imports System.Xml

Module Module1

    Public Certificado, RUTEmisor, RutEmpresa, ArchivoSIi, DirectorioRespuestas, Tipo_Dte, Folio_dte, Rut_Emisor As String
    ''' <summary>
    ''' Folder passed as the Jet Data Source; with the dBASE IV driver each .DBF file in it acts as
    ''' a table. Set from the base_datos app setting.
    ''' </summary>
    Public BaseDatos As String
    Public servidorsii As String
    Public correodefecto As String

    Sub Main(ByVal args As String())


        Dim Puerto, Servidor, Usuario, Contraseña, Adjunto As String
        If args.Count > 0 Then 'mode manual, tiene argumentos
            ' An index past the end of args throws IndexOutOfRangeException; each Try swallows it
            ' and leaves the variable Nothing, which VB string comparison treats as equal to "",
            ' so the check below rejects a missing required argument.
            Try
                Usuario = args(0)
            Catch ex As Exception
            End Try
            Try
                Contraseña = args(1)
            Catch ex As Exception
            End Try
            Try
                Servidor = args(2)
            Catch ex As Exception
            End Try
            Try
                Puerto = args(3)
            Catch ex As Exception
            End Try
            Try
                Adjunto = args(4)
            Catch ex As Exception
            End Try
            Dim Destinatario As String
            Try
                Destinatario = args(5)
            Catch ex As Exception
            End Try
            Dim asunto As String
            ' Arguments 6 to 8 are optional and fall back to an empty string; the check below
            ' requires arguments 0 to 4, while the recipient (argument 5) is not checked there.
            Try
                asunto = args(6)
            Catch ex As Exception
                asunto = ""
            End Try
            Dim body As String
            Try
                body = args(7)
            Catch ex As Exception
                body = ""
            End Try
            Dim NombreUsuario As String
            Try
                NombreUsuario = args(8)
            Catch ex As Exception
                NombreUsuario = ""
            End Try
            If Usuario <> "" And Contraseña <> "" And Puerto <> "" And Servidor <> "" And Adjunto <> "" Then
                ' EnviaCorreo returns False only for an SmtpException; any other exception it
                ' raises, such as from a non-numeric port or an empty recipient, lands in the
                ' Catch below instead.
                Try
                    ' Arguments by position: 0 sender, 1 password, 2 SMTP host, 3 port, 4 attachment
                    ' path, 5 recipient, 6 subject, 7 body, 8 display name. SSL is always on.
                    If EnviaCorreo(Servidor, Usuario, NombreUsuario, Contraseña, Puerto, asunto, Destinatario, Adjunto, "", True, body) Then
                        Console.WriteLine("Correo enviado correctamente")
                    Else
                        Console.WriteLine("Error de envio de correo")
                    End If
                    End
                Catch ex As Exception
                    Console.WriteLine("Error de envio de correo")
                End Try

            Else
                Console.WriteLine("Error en parametros .. ")
                Console.WriteLine("Presione una tecla .. ")
                ' ReadKey keeps the message on screen until a key is pressed, then End stops the
                ' process.
                Console.ReadKey()
                End
            End If
        Else
            Console.WriteLine("Error en parametros .. ")
            Console.WriteLine("Presione una tecla .. ")
            Console.ReadKey()
            End
        End If


        ' A missing key makes AppSettings return Nothing, so ToString throws here, outside any
        ' Try.
        correodefecto = ConfigurationSettings.AppSettings("correo_defecto").ToString
        BaseDatos = ConfigurationSettings.AppSettings("base_datos").ToString

        Try
            BuscarDTEOkEnvioOC()
            End
        Catch ex As Exception
            Console.WriteLine("Error al crear la conexión:" & vbCrLf & ex.Message)
        End Try

    End Sub

    Private Sub BuscarDTEOkEnvioOC()

        ' In Jet's dBASE syntax ESTDTE#DBF names the file ESTDTE.DBF. Only rows with one of the
        ' three ESTA_SII codes and ENV_OC still '0' are selected.
        Dim sql As String = "select * from ESTDTE#DBF where ESTA_SII in ('DOK','ANC','AND') and ENV_OC = '0'"
        Dim cn As New OleDb.OleDbConnection(("Provider=Microsoft.Jet.OLEDB.4.0;" & "Data Source=" & BaseDatos & "; Extended Properties=dBASE IV;"))
        ' A failed Open is swallowed; ExecuteReader then throws on the closed connection and the
        ' outer Catch reports it.
        Try
            cn.Open()
        Catch ex As Exception

        End Try
        Dim cmd As New OleDbCommand
        cmd.Connection = cn
        Dim dr As OleDbDataReader

        Try
            cmd.CommandText = sql
            dr = cmd.ExecuteReader
            Dim clave, puerto As String
            Dim servidor, destinatario As String
            Dim ArchivoXMl, usuario, TipoDte, Folio_dte As String

            Dim RutEmisorDte As String
            Dim RUTRECEPTOR As String
            Dim UBIORIGEN As String
            Dim FIRMA_XML1 As String

            ' A DBNull field fails the String assignment, and malformed XML fails LoadXml. The
            ' Catch in the loop reports that row and goes on with the next.
            While dr.Read
                Try
                    RutEmisorDte = dr.Item("RUTEMIS")
                    RUTRECEPTOR = dr.Item("RUTREC")
                    UBIORIGEN = dr.Item("UBI_ORI")
                    FIRMA_XML1 = dr.Item("XML_FIR_CL")
                    Folio_dte = dr.Item("FOLIO_DTE")
                    TipoDte = dr.Item("TIPO_DTE")


                    Dim Documento As XmlDocument = New XmlDocument()
                    ' Keeping whitespace makes the saved file follow the stored text instead of
                    ' being reformatted by XmlDocument.
                    Documento.PreserveWhitespace = True
                    '// Cargamos el documento XML y lo almacenamos internamente.
                    Documento.LoadXml(FIRMA_XML1)

                    Try
                        ' Example: TipoDte 33, folio 120 and issuer 76123456-7 give a file named
                        ' XMLT33F120RE76123456-7.xml. Any existing file of that name is removed
                        ' first; a failed write is swallowed, and EnviaCorreo then leaves out the
                        ' missing attachment.
                        ArchivoXMl = "C:\drabetia\paso\XMLT" & TipoDte & "F" & Folio_dte & "RE" & RutEmisorDte & ".xml"
                        If IO.File.Exists(ArchivoXMl) Then
                            IO.File.Delete(ArchivoXMl)
                        End If

                        Documento.Save(ArchivoXMl)

                    Catch ex As Exception

                    End Try

                    Dim cmd1 As New OleDbCommand
                    cmd1.Connection = cn
                    ' SMTP account of the issuing company, keyed by its RUT; only the first
                    ' matching row is read.
                    cmd1.CommandText = "select *  from PARFAC#DBF where RUT_EMP= ?"
                    cmd1.Parameters.AddWithValue("@RUT_EMP", RutEmisorDte)
                    Dim dr1 As OleDbDataReader

                    dr1 = cmd1.ExecuteReader()
                    If dr1.Read Then

                        usuario = dr1.Item("DIR_CORREO")
                        clave = dr1.Item("CLAVEUSU")
                        servidor = dr1.Item("EMAILDTE")
                        puerto = dr1.Item("PUERTO")

                    Else
                        ' No PARFAC row for this issuer, so a fixed fallback account is used.
                        usuario = "usuario@correo.example"

                        clave = "<PASSWORD>"
                        servidor = "smtp.gmail.com"
                        puerto = "587"
                    End If

                    dr1.Close()
                    cmd1.Parameters.Clear()
                    ' OleDb binds each ? by position, not by name, so the old parameters are
                    ' cleared before cmd1 is reused for the receiver lookup.
                    cmd1.CommandText = "select MAIL from CORRSII where RUT = ?"
                    cmd1.Parameters.AddWithValue("@RUT", RUTRECEPTOR)

                    dr1 = cmd1.ExecuteReader()
                    If dr1.Read Then
                        destinatario = dr1.Item("MAIL")
                    Else
                        ' No CORRSII row for the receiver, so the mail goes to a fixed fallback
                        ' address.
                        destinatario = "usuario@correo.example"
                    End If

                    dr1.Close()

                    Try
                        ' UBIORIGEN is passed as the second attachment path and is attached only
                        ' if that file exists; SSL is on and the empty body makes EnviaCorreo use
                        ' its default text.
                        If EnviaCorreo(servidor, usuario, "Envio DTE XXXXXXXXXXXXX", clave, puerto, "Envio de DTE Tipo " & TipoDte & " Folio " & Folio_dte & " Rut Receptor " & RUTRECEPTOR, destinatario, ArchivoXMl, UBIORIGEN, True, "") Then
                            Console.WriteLine("Correo enviado correctamente")
                            cmd1.Parameters.Clear()
                            ' This runs only when EnviaCorreo sent the mail. ENV_OC = '1' keeps the row
                            ' out of the next selection.
                            cmd1.CommandText = "update ESTDTE set ENV_OC = '1',FECENVOC = ? where TIPO_DTE = ? and FOLIO_DTE = ? and RUTEMIS = ?"
                            ' Parameters are added in the order of the ? marks. FECENVOC gets
                            ' today's date as yyyyMMdd text, and Val turns the folio text into a
                            ' number, so "000120" matches 120.
                            cmd1.Parameters.AddWithValue("@FECENVOC", Format(Now(), "yyyyMMdd"))
                            cmd1.Parameters.AddWithValue("@TIPO_DTE", TipoDte)
                            cmd1.Parameters.AddWithValue("@FOLIO_DTE", Val(Folio_dte))
                            cmd1.Parameters.AddWithValue("@RUTEMIS", RutEmisorDte)
                            Try
                                cmd1.ExecuteNonQuery()
                            Catch ex As Exception
                                Console.WriteLine("Error al actualizar estado de envio de correo")
                            End Try
                        Else
                            Console.WriteLine("Error de envio de correo")
                        End If

                    Catch ex As Exception
                        Console.WriteLine("Error de envio de correo")
                    End Try

                Catch ex As Exception
                    Console.WriteLine("Error al procesar documento:" & vbCrLf & ex.Message)
                End Try

            End While

            dr.Close()

        Catch ex As Exception
            Console.WriteLine("Error al buscar documentos:" & vbCrLf & ex.Message)
        Finally
            ' Closes the connection whether the query and loop finish or fail.
            cn.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Builds one plain-text UTF-8 message, attaches each path that names an existing file, and
    ''' sends it. Returns True on success and False only for SmtpException; any other exception,
    ''' such as from a non-numeric Puerto or an invalid address, propagates after the Finally block
    ''' disposes the message and client.
    ''' </summary>
    Private Function EnviaCorreo(ByVal Servidor As String, _
                            ByVal Usuario As String, _
                            ByVal NombreUsuario As String, _
                            ByVal Contraseña As String, _
                            ByVal Puerto As String, _
                            ByVal Asunto As String, _
                            ByVal Destinatario As String, _
                            Optional ByVal Adjunto1 As String = "", _
                            Optional ByVal Adjunto2 As String = "", _
                            Optional ByVal SSL As Boolean = False, Optional ByVal body As String = "") As Boolean

        Dim Correo As New MailMessage
        Dim Cliente As New SmtpClient
        Dim att1, att2 As Attachment
        'Creamos los adjuntos
        If Adjunto1 <> "" Then
            ' A path to a missing file is cleared so the attach step below skips it rather than
            ' adding an unset Attachment.
            If IO.File.Exists(Adjunto1) = True Then
                att1 = New Attachment(Adjunto1)
            Else
                Adjunto1 = ""
            End If
        End If
        If Adjunto2 <> "" Then
            If IO.File.Exists(Adjunto2) = True Then
                att2 = New Attachment(Adjunto2)
            Else
                Adjunto2 = ""
            End If
        End If

        'Configuramos el cliente
        Cliente.Credentials = New NetworkCredential(Usuario, Contraseña)
        Cliente.Host = Servidor 'Servidor SMTP
        ' Puerto is converted from String to Integer implicitly: "587" becomes 587, while
        ' non-numeric text throws InvalidCastException.
        Cliente.Port = Puerto 'Puerto SMTP
        Cliente.EnableSsl = SSL '¿Usa SSL?

        'Configuramos el mensaje
        Correo.To.Add(Destinatario) 'Destinatario
        Correo.From = New MailAddress(Usuario, NombreUsuario, System.Text.Encoding.UTF8) 'Dirección de Envio y Remitente
        Correo.Subject = Asunto 'Asunto
        If Adjunto1 <> "" Then 'Adjunto 1
            Correo.Attachments.Add(att1)
        End If
        If Adjunto2 <> "" Then 'Adjunto 2
            Correo.Attachments.Add(att2)
        End If
        Correo.SubjectEncoding = System.Text.Encoding.UTF8 'Codificación del asunto
        ' An empty body is replaced by the fixed text "Envio correo".
        Correo.Body = IIf(body <> "", body, "Envio correo")
        Correo.BodyEncoding = System.Text.Encoding.UTF8 'Codificación del cuerpo del mensaje
        Correo.Priority = MailPriority.Normal 'Prioridad
        Correo.IsBodyHtml = False 'Indica si el texto es HTML

        Try
            'Enviamos el mensaje
            Cliente.Send(Correo)
            Return True
        Catch ex As SmtpException
            Console.WriteLine(ex.ToString)
            Return False
        Finally
            ' Disposing the message also disposes its attachments and releases their file handles,
            ' so a later row can delete and rewrite the same XML path.
            Correo.Dispose()
            Cliente.Dispose()
        End Try
    End Function

End Module
