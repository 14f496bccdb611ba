' The SD-One service run.
Public Class ServiceTests
    Private Function StartService() As Process
        ' The service runs as its own mono process and inherits this process's environment,
        ' MONO_REGISTRY_PATH included, so it reads the settings written by NewCompany.
        Return Process.Start(New ProcessStartInfo("mono", """" & IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SDOneTools.exe") & """") With {.UseShellExecute = False})
    End Function

    <Fact> Sub Service_CreatesTheJobFileOfTheDueFlowAndAssignsIt()
        NewCompany("SVC")
        Quote(1, "C1", "OP")
        Societe("SVC", Flow("Devis", Q))
        Using p = StartService()
            ' It runs its flows at once, then every minute: it is stopped once its run is logged.
            For i = 1 To 600
                If p.HasExited OrElse Log.Contains("Devis : Fin du traitement") Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' The service loops forever while its runs succeed, so it is killed once its work is
            ' seen.
            If Not p.HasExited Then p.Kill()
        End Using
        Assert.Contains("Devis : Dossier créée : Inf24001", Log)
        ' The job file takes its fields from quotation 1: Comments "Devis 1" as Libelle, zone Z1
        ' and date 20240115. The OUDP counter moves from 24001 to 24002, and both the header and
        ' the line of the quotation carry the code.
        Assert.Equal(("Devis 1 C1 OP Z1 20240115", "24002", "Inf24001 Inf24001"),
                     (Sel("SELECT U_Libelle || ' ' || U_CardCode || ' ' || U_TypeDossier || ' ' || U_Zone || ' ' || U_DateDebut FROM ""@IXVINOR_DOSSIER"" WHERE Code = 'Inf24001'"),
                      Sel("SELECT U_IXVINOR_Next FROM OUDP"),
                      Sel("SELECT T0.U_IXVINOR_Dossier || ' ' || T1.U_IXVINOR_Dossier FROM OQUT T0 JOIN QUT1 T1 ON T1.DocEntry = T0.DocEntry")))
    End Sub

    <Fact> Sub Service_StopsWithCode1WhenARunFails()
        Dim s = NewCompany("SVCKO")
        Societe("SVCKO", Flow("Devis", Q))
        ' The server folder points at a missing folder, so the connection fails and ExecuteAll
        ' returns False.
        s.DBItem(0).Server = IO.Path.Combine(Dir, "absent")
        WriteSettings(s)
        Using p = StartService()
            Assert.True(p.WaitForExit(60000))
            ' Main exits with code 1 when ExecuteAll returns False.
            Assert.Equal(1, p.ExitCode)
        End Using
        Assert.Contains("Exception critique lors du traitement : Exception sur connexion SVCKO : Server folder not found", Log)
    End Sub

    <Fact> Sub Flow_RefusesBadRowsAndRunsTheOthers_TakenCodesSkipped_NotDueFlowsWait()
        NewCompany("RULES")
        ' Inf24001 is already taken, so numbering has to skip it.
        Exec("INSERT INTO ""@IXVINOR_DOSSIER"" (Code) VALUES ('Inf24001')")
        Quote(1, "", "OP")
        ' ZZ is not a row of @IXVINOR_DOSSIERSTYPE.
        Quote(2, "C1", "ZZ")
        Quote(3, "C1", "OP")
        Dim Later = Flow("Plus tard", "SELECT * FROM absent")
        ' The second flow ran a moment ago every 60 minutes, so it is not due. Its query on a
        ' missing table is never run and adds no error.
        Later.Plannif = New ObsaTix.ExecutionProperties With {.LastExecution = Now, .IntervalMinutes = 60}
        Dim soc = Societe("RULES", Flow("Devis", Q), Later)
        Assert.False(soc.Execute())
        Dim f = soc.AutoCreateFluxDossier(1)
        ' Both refusals are kept on the flow, joined by a new line, with code -1.
        Assert.Equal((-1, "Code client non renseigné" & vbNewLine & "Type dossier ""ZZ"" non valide"), (f.LastErrorCode, f.LastErrorString))
        Assert.Equal("Erreurs détectées lors de l'exécution sur RULES : " & vbNewLine & "Flux Devis : " & f.LastErrorString & "(#ERR : -1)", soc.LastErrorString)
        ' Rows are numbered before they are checked. Inf24001 is taken, quotation 1 tries Inf24002
        ' and is refused, quotation 2 tries Inf24002 again, and quotation 3 gets it.
        Assert.Contains("Devis : (Dossier 'Inf24002') Type dossier ""ZZ"" non valide", Log)
        ' Refused rows are rolled back with their code: the good one takes the next free code.
        Assert.Equal(("24003", "Inf24002"), (Sel("SELECT U_IXVINOR_Next FROM OUDP"), Sel("SELECT U_IXVINOR_Dossier FROM OQUT WHERE DocEntry = 3")))
        ' Run again once mended, the flow keeps no error from the run before.
        Exec("UPDATE OQUT SET CardCode = 'C1', U_TypeDossier = 'OP'")
        Assert.True(soc.Execute())
        Assert.Equal((0, "", ""), (f.LastErrorCode, f.LastErrorString, soc.LastErrorString))
        ' The mended quotations 1 and 2 take the next codes, Inf24003 and Inf24004.
        Assert.Equal("Inf24003,Inf24004", Sel("SELECT group_concat(U_IXVINOR_Dossier) FROM OQUT WHERE DocEntry < 3"))
    End Sub

    <Fact> Sub Flow_ManualCodeFromTheQuery_AffectationForcedOrNot()
        NewCompany("MANUAL")
        Quote(1, "C1", "OP", "OLD1")
        Quote(2, "C1", "OP", "OLD2")
        ' One drops the "no job file yet" filter and adds the code column 'MAN' || DocEntry. It
        ' ends at "DocEntry = ", so that a number can be appended.
        Dim One = Q.Replace(" FROM OQUT WHERE U_IXVINOR_Dossier = '' ORDER BY DocEntry", ", 'MAN' || DocEntry AS Code FROM OQUT WHERE DocEntry = ")
        ' Libre creates MAN1 but is not forced, so quotation 1 keeps OLD1. Force overwrites OLD2
        ' with MAN2.
        Assert.True(Societe("MANUAL", Flow("Libre", One & "1", pManual:=True), Flow("Force", One & "2", pManual:=True, pForce:=True)).Execute())
        ' Codes taken from the query leave the OUDP counter at 24001.
        Assert.Equal(("MAN1,MAN2", "24001"), (Sel("SELECT group_concat(Code) FROM ""@IXVINOR_DOSSIER"""), Sel("SELECT U_IXVINOR_Next FROM OUDP")))
        Assert.Equal("OLD1 OLD1,MAN2 MAN2", Sel("SELECT group_concat(T0.U_IXVINOR_Dossier || ' ' || T1.U_IXVINOR_Dossier) FROM OQUT T0 JOIN QUT1 T1 ON T1.DocEntry = T0.DocEntry"))
    End Sub

    <Fact> Sub ExecuteAll_MailsTheErrors()
        Dim s = NewCompany("MAIL")
        Quote(1, "", "OP")
        Societe("MAIL", Flow("Devis", Q))
        ' Port 0 lets the system pick a free port, which the settings then read back.
        Dim l As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        l.Start()
        s.ErrToMail = True : s.SmtpServer = "127.0.0.1" : s.SmtpPort = CType(l.LocalEndpoint, Net.IPEndPoint).Port
        s.MailFrom = "sdone@example.com" : s.MailTo = "admin@example.com"
        WriteSettings(s)
        ' The fake server answers on another task while ExecuteAll sends the mail.
        Dim Mail = Task.Run(Function() SmtpReceive(l))
        ' A refused row is not critical: the run still returns True and mails the error.
        Assert.True(clsSDOne.ExecuteAll())
        ' The body follows the first blank line. With its line breaks removed, it is base64 of
        ' UTF-8 text.
        Dim Body = Mail.Result.Split({vbLf & vbLf}, 2, StringSplitOptions.None)(1).Replace(vbLf, "")
        Assert.EndsWith("Devis : (Dossier 'Inf24001') Code client non renseigné", Text.Encoding.UTF8.GetString(Convert.FromBase64String(Body)))
        l.Stop()
    End Sub

    ''' <summary>Answers one SMTP client; gives the message it sent.</summary>
    Private Function SmtpReceive(l As Net.Sockets.TcpListener) As String
        Using c = l.AcceptTcpClient, r As New IO.StreamReader(c.GetStream), w As New IO.StreamWriter(c.GetStream) With {.AutoFlush = True, .NewLine = vbCrLf}
            Dim Data As New Text.StringBuilder, Line = "", InData = False
            w.WriteLine("220 test")
            ' Every command gets 250 and DATA gets 354. The lines after DATA are collected until
            ' the single "." line. QUIT ends the exchange.
            Do Until Line.StartsWith("QUIT")
                Line = r.ReadLine
                If InData AndAlso Line <> "." Then Data.AppendLine(Line) : Continue Do
                InData = Line.StartsWith("DATA")
                w.WriteLine(If(InData, "354 go", "250 OK"))
            Loop
            Return Data.ToString
        End Using
    End Function
End Class
