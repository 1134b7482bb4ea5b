Imports System.IO
Imports System.Text
Imports System.Net.Mail


Module MainInvio

    Public SmtpServer As String = My.MySettings.Default.SmtpServer
    Public Mittente As String = "Aggiornamento Software"
    Public EmailMittente As String = "clienti@mailer.example"
    Public UserName As String = "clienti@mailer.example"
    Public UserPassword As String = "YOUR_SMTP_PASSWORD"
    Public Porta As Integer = My.MySettings.Default.Porta
    Public SSL As String = "N"
    Public Destinatario As String = "Aggiornamento Software"
    Public EmailDestinatario As String = "aggiornamenti@support.example"

    Public oggettoMsg As String = ""
    Public TestoMsg As String = ""
    Public AllegatoMsg As String = ""


    Public Sub Main()

        '-- se esiste il file di testo delle email 
        '   lo leggo per inizializzare le variabili 
        '   e invio le email 

        Dim NomeCartella As String = Directory.GetCurrentDirectory
        ' The file is looked for in the current working directory, which may differ from the
        ' executable's folder.
        Dim PercorsoFile As String = Path.Combine(NomeCartella, "AggEmail.txt")

        ' With no file nothing is sent and no error is raised.
        If File.Exists(PercorsoFile) Then

            '-- Leggo il file txt
            Call LeggiFile(PercorsoFile)

            ' At least a subject or a body is needed; attachments alone do not trigger a send.
            If oggettoMsg <> "" Or TestoMsg <> "" Then

                ' invio mail
                Call InvioEmail()

            End If

        End If


    End Sub


    ''' <summary>
    ''' Returns True only after Send succeeds; every failure returns False and no exception
    ''' escapes.
    ''' </summary>
    Private Function InvioEmail() As Boolean
        Dim IndirizzoMittente As MailAddress, IndirizzoDestinatario As MailAddress
        Dim Mailserver As SmtpClient, Allegato As Attachment
        Dim emailMsg As MailMessage

        ' Without a sender or a recipient there is nothing to build, so no message is
        ' attempted.
        If EmailDestinatario = "" Or EmailMittente = "" Then
            Return False
        End If

        'definisco mittente
        Try
            IndirizzoMittente = New MailAddress(EmailMittente, Mittente)
            emailMsg = New MailMessage
        Catch ex As Exception
            Return False
        End Try
        Try
            With emailMsg
                .Subject = oggettoMsg
                ' Sender, From and Reply-To all use the same address, so replies return to the
                ' sending account.
                .Sender = IndirizzoMittente
                If EmailMittente <> "" Then
                    .ReplyToList.Add(IndirizzoMittente)
                End If
                If EmailDestinatario <> "" Then
                    Dim arrayDestinatari As String() = EmailDestinatario.Split(";"c)
                    If arrayDestinatari.Length > 0 Then
                        For ii As Integer = 0 To arrayDestinatari.Length - 1
                            ' Each address doubles as its own display name; an empty entry, as
                            ' from a trailing ';', is rejected by MailAddress and the whole
                            ' send returns False.
                            IndirizzoDestinatario = New MailAddress(arrayDestinatari(ii), arrayDestinatari(ii))
                            .To.Add(IndirizzoDestinatario)
                        Next
                    Else
                        IndirizzoDestinatario = New MailAddress(EmailDestinatario, Destinatario)
                        .To.Add(IndirizzoDestinatario)
                    End If
                End If
                .Priority = MailPriority.Normal
                .IsBodyHtml = False
                .Body = TestoMsg
                .From = IndirizzoMittente
            End With

            ' elenco allegati
            If AllegatoMsg <> "" Then
                ' verifico la presenza di più allegati
                Dim arrayFile() As String = AllegatoMsg.Split(";"c)
                If arrayFile.Length > 0 Then
                    For ii As Integer = 0 To arrayFile.Length - 1
                        ' Paths that do not exist are skipped silently and the message is
                        ' still sent without them.
                        If File.Exists(arrayFile(ii)) Then
                            Allegato = New Attachment(arrayFile(ii))
                            emailMsg.Attachments.Add(Allegato)
                        End If
                    Next
                Else
                    If File.Exists(AllegatoMsg) Then
                        Allegato = New Attachment(AllegatoMsg)
                        emailMsg.Attachments.Add(Allegato)
                    End If
                End If
            End If
            Allegato = Nothing
        Catch ex As Exception
            emailMsg.Dispose()
            Return False
        End Try


        Mailserver = Nothing
        Try
            'definisco server
            Mailserver = New SmtpClient(SmtpServer, Porta)

            ' Attivo SSL se necessario  
            If SSL = "S" Then
                ' SSL is enabled only by the exact value "S"; any other value leaves the
                ' connection unencrypted.
                Mailserver.EnableSsl = True
            End If

            ' Credentials are sent only when both user name and password are non-empty;
            ' otherwise the client connects without authenticating.
            If UserName <> "" And UserPassword <> "" Then
                Mailserver.UseDefaultCredentials = False
                Mailserver.Credentials = New System.Net.NetworkCredential(UserName, UserPassword)
                ' The certificate callback is installed only when credentials are sent.
                System.Net.ServicePointManager.ServerCertificateValidationCallback = New  _
                  System.Net.Security.RemoteCertificateValidationCallback(AddressOf customCertValidation)
            End If

            'invio l'email
            Mailserver.Send(emailMsg)

            Return True
        Catch ex As InvalidOperationException
            Return False
        Catch ex As SmtpFailedRecipientException
            Return False
        Catch ex As SmtpException
            Return False
        Catch ex As Exception
            Return False
        Finally
            IndirizzoMittente = Nothing
            IndirizzoDestinatario = Nothing
            emailMsg.Dispose()
            emailMsg = Nothing
            If Not Mailserver Is Nothing Then
                Mailserver.Dispose()
            End If
            Mailserver = Nothing
        End Try

    End Function
    Private Function customCertValidation(ByVal sender As Object, ByVal cert As System.Security.Cryptography.X509Certificates.X509Certificate, _
                                ByVal chain As System.Security.Cryptography.X509Certificates.X509Chain, ByVal errors As System.Net.Security.SslPolicyErrors) As Boolean

        ' Accepts the server certificate only when there are no policy errors; the callback is
        ' set on ServicePointManager, so it applies to every TLS connection in the process.
        Return errors = System.Net.Security.SslPolicyErrors.None

    End Function

    ''' <summary>
    ''' A later line with the same marker overwrites the earlier value; any read error is
    ''' swallowed and values read up to that point are kept.
    ''' </summary>
    Public Sub LeggiFile(ByVal NomeFile As String)

        Dim stringa As String = ""
        Dim flPresenza As Integer = 0
        Dim flusso As StreamReader = Nothing

        Try
            ' Encoding.Default is the system ANSI code page, so the file must be saved in that
            ' encoding for accented text to survive.
            flusso = New StreamReader(NomeFile, Encoding.Default)

            stringa = flusso.ReadLine()

            While Not stringa Is Nothing

                ' se la riga non è vuota
                If Not stringa = "" Then

                    ' se la riga contiene 'OGGETTO:'
                    flPresenza = stringa.IndexOf("OGGETTO:")
                    If flPresenza >= 0 Then
                        ' "OGGETTO:" is 8 characters long, so the subject starts right after
                        ' the marker, wherever it sits in the line; "OGGETTO:Prova#" gives
                        ' "Prova".
                        oggettoMsg = stringa.Substring(flPresenza + 8)

                        ' controlla se oltre non ci sono annotazioni del programmatore con carattere di commento '#'
                        flPresenza = oggettoMsg.IndexOf("#")

                        ' esempio: CAMPO_TESTO:Scrittura su più li#ne
                        If flPresenza >= 0 Then
                            ' se esiste il carattere di commento:
                            ' prendo unicamente il testo prima del carattere speciale
                            oggettoMsg = oggettoMsg.Substring(0, flPresenza)
                        Else
                            ' leggi le linee successive fino alla presenza del carattere di commento '#', a patto che arrivi a leggere il fine file
                            While stringa.IndexOf("#") < 0 And Not flusso.EndOfStream

                                stringa = ""
                                stringa = flusso.ReadLine()
                                If stringa.IndexOf("#") < 0 Then
                                    oggettoMsg += " " & stringa
                                Else
                                    oggettoMsg += " " & stringa.Substring(0, stringa.IndexOf("#"))
                                End If
                            End While
                        End If
                    End If


                    ' se la riga contiene 'TESTO:'
                    flPresenza = stringa.IndexOf("TESTO:")
                    If flPresenza >= 0 Then
                        ' "TESTO:" is 6 characters long; this check runs on the current line,
                        ' which after a multi-line subject is the line that closed it with
                        ' '#'.
                        TestoMsg = stringa.Substring(flPresenza + 6)

                        ' controlla se oltre non ci sono annotazioni del programmatore con carattere di commento '#'
                        flPresenza = TestoMsg.IndexOf("#")

                        ' esempio: CAMPO_TESTO:Scrittura su più li#ne
                        If flPresenza >= 0 Then
                            ' se esiste il carattere di commento:
                            ' prendo unicamente il testo prima del carattere speciale
                            TestoMsg = TestoMsg.Substring(0, flPresenza)
                        Else
                            ' leggi le linee successive fino alla presenza del carattere di commento '#', a patto che arrivi a leggere il fine file
                            While stringa.IndexOf("#") < 0 And Not flusso.EndOfStream

                                stringa = ""
                                stringa = flusso.ReadLine()
                                If stringa.IndexOf("#") < 0 Then
                                    TestoMsg += vbCrLf & stringa
                                Else
                                    TestoMsg += vbCrLf & stringa.Substring(0, stringa.IndexOf("#"))
                                End If
                            End While
                        End If
                    End If


                    ' se la riga contiene 'ALLEGATI:'
                    flPresenza = stringa.IndexOf("ALLEGATI:")
                    If flPresenza >= 0 Then
                        ' "ALLEGATI:" is 9 characters long; continuation lines are appended
                        ' with no separator, so paths split across lines must carry their own
                        ' ';'.
                        AllegatoMsg = stringa.Substring(flPresenza + 9)

                        ' controlla se oltre non ci sono annotazioni del programmatore con carattere di commento '#'
                        flPresenza = AllegatoMsg.IndexOf("#")

                        ' esempio: CAMPO_TESTO:Scrittura su più li#ne
                        If flPresenza >= 0 Then
                            ' se esiste il carattere di commento:
                            ' prendo unicamente il testo prima del carattere speciale
                            AllegatoMsg = AllegatoMsg.Substring(0, flPresenza)
                        Else
                            ' leggi le linee successive fino alla presenza del carattere di commento '#', a patto che arrivi a leggere il fine file
                            While stringa.IndexOf("#") < 0 And Not flusso.EndOfStream

                                stringa = ""
                                stringa = flusso.ReadLine()
                                If stringa.IndexOf("#") < 0 Then
                                    AllegatoMsg += stringa
                                Else
                                    AllegatoMsg += stringa.Substring(0, stringa.IndexOf("#"))
                                End If
                            End While
                        End If
                    End If

                End If

                ' Advances to the next line after all three marker checks have run on the
                ' current one.
                stringa = ""
                stringa = flusso.ReadLine()

            End While

        Catch ex As Exception
            ' non fa nulla: eventuali errori di lettura del file vengono ignorati
        Finally
            If Not flusso Is Nothing Then
                flusso.Close()
            End If
        End Try

    End Sub

End Module
