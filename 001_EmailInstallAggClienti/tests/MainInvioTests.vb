' Il server SMTP (aiosmtpd) e la sua maildir vengono dal comando di test: SMTP_PORT e SMTP_MAILDIR.
Public Class MainInvioTests

    ''' <summary>
    ''' Each test instance gets its own random temporary folder, so the AggEmail.txt and attachment
    ''' files written by one test are never seen by another.
    ''' </summary>
    Private ReadOnly Cartella As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    ''' <summary>
    ''' The SMTP server stores each received message as a separate file in the "new" subfolder of
    ''' the maildir.
    ''' </summary>
    Private ReadOnly CartellaPosta As String = Path.Combine(Environment.GetEnvironmentVariable("SMTP_MAILDIR"), "new")

    Public Sub New()
        Directory.CreateDirectory(Cartella)
        ' Setting the working folder lets MainInvio find "AggEmail.txt" and the attachment names
        ' by their relative paths.
        Directory.SetCurrentDirectory(Cartella)
        MainInvio.SmtpServer = "127.0.0.1"
        MainInvio.Porta = CInt(Environment.GetEnvironmentVariable("SMTP_PORT"))
        ' MainInvio keeps its fields across calls, so they are cleared here to keep one test's
        ' subject, text or attachments from carrying into the next.
        MainInvio.oggettoMsg = ""
        MainInvio.TestoMsg = ""
        MainInvio.AllegatoMsg = ""
    End Sub

    ''' <summary>
    ''' The maildir is shared by all tests, so tests compare this list before and after Main instead
    ''' of expecting an empty folder.
    ''' </summary>
    Private Function MessaggiRicevuti() As String()
        Return Directory.GetFiles(CartellaPosta)
    End Function

    <Fact>
    Public Sub Main_InviaLEmailDescrittaDaAggEmail()
        File.WriteAllText("nota.txt", "ciao")
        ' Each section begins with OGGETTO:, TESTO: or ALLEGATI: and ends at "#". TESTO spans
        ' three lines here.
        File.WriteAllText("AggEmail.txt", "OGGETTO:Aggiornamento 2.1#" & vbCrLf &
                          "TESTO:Gentile cliente," & vbCrLf & "l'aggiornamento e' pronto." & vbCrLf & "Saluti#" & vbCrLf &
                          "ALLEGATI:nota.txt;manca.txt#" & vbCrLf)
        MainInvio.EmailDestinatario = "uno@clienti.example;due@clienti.example"
        Dim prima = MessaggiRicevuti()

        MainInvio.Main()

        Dim nuovi = MessaggiRicevuti().Except(prima).ToArray()
        Assert.Single(nuovi)
        Dim messaggio = File.ReadAllText(nuovi(0))
        Assert.Contains("Subject: Aggiornamento 2.1", messaggio)
        ' Both addresses separated by ";" appear in one message, not in two separate messages.
        Assert.Contains("X-RcptTo: uno@clienti.example, due@clienti.example", messaggio)
        ' Carriage returns are removed so the check only asks that the text's line breaks survive
        ' delivery.
        Assert.Contains("Gentile cliente," & vbLf & "l'aggiornamento e' pronto." & vbLf & "Saluti", messaggio.Replace(vbCr, ""))
        Assert.Contains("filename=nota.txt", messaggio)
        ' The missing attachment is left out, and the mail is still sent.
        Assert.DoesNotContain("manca.txt", messaggio)
    End Sub

    <Fact>
    Public Sub Main_InviaLOggettoScrittoSuPiuRighe()
        ' The subject is split across two lines, and the line break becomes a space:
        ' "Aggiornamento 2.1".
        File.WriteAllText("AggEmail.txt", "OGGETTO:Aggiornamento" & vbCrLf & "2.1#" & vbCrLf & "TESTO:Gentile cliente#" & vbCrLf)
        MainInvio.EmailDestinatario = "uno@clienti.example"
        Dim prima = MessaggiRicevuti()

        MainInvio.Main()

        Dim nuovo = Assert.Single(MessaggiRicevuti().Except(prima))
        Assert.Contains("Subject: Aggiornamento 2.1", File.ReadAllText(nuovo))
    End Sub

    <Fact>
    Public Sub LeggiFile_TieneIlTestoPrimaDelCancelletto()
        ' "Secondo" replaces the earlier subject, and text after "#" is dropped. TESTO lines are
        ' joined with CrLf, while ALLEGATI lines are joined with no separator: "a.txt;" & "b.txt".
        File.WriteAllText("AggEmail.txt", "OGGETTO:Primo#" & vbCrLf & "OGGETTO:Secondo#commento" & vbCrLf &
                          "TESTO:riga uno" & vbCrLf & "riga due#commento" & vbCrLf &
                          "ALLEGATI:a.txt;" & vbCrLf & "b.txt#commento" & vbCrLf)

        MainInvio.LeggiFile("AggEmail.txt")

        Assert.Equal("Secondo", MainInvio.oggettoMsg)
        Assert.Equal("riga uno" & vbCrLf & "riga due", MainInvio.TestoMsg)
        Assert.Equal("a.txt;b.txt", MainInvio.AllegatoMsg)
    End Sub

    <Theory>
    <InlineData(Nothing, "uno@clienti.example")>
    <InlineData("ALLEGATI:nota.txt#", "uno@clienti.example")>
    <InlineData("OGGETTO:Prova#", "uno@clienti.example;")>
    Public Sub Main_NonInviaNulla(contenuto As String, destinatari As String)
        ' With Nothing, no AggEmail.txt is written, and the fresh folder leaves the file missing.
        If contenuto IsNot Nothing Then File.WriteAllText("AggEmail.txt", contenuto)
        MainInvio.EmailDestinatario = destinatari
        Dim prima = MessaggiRicevuti().Length

        MainInvio.Main()

        Assert.Equal(prima, MessaggiRicevuti().Length)
    End Sub

End Class
