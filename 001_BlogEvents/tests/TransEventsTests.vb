Imports Xunit

''' <summary>
''' Il testo degli eventi arriva come lo passano i chiamanti: senza spazi, in minuscolo, righe chiuse da vbCrLf.
''' Nessuna Lingua in config.xml accanto ai test: i testi sono in italiano.
''' </summary>
Public Class TransEventsTests
    ''' <summary>
    ''' Joins lines with vbCrLf, the separator callers use; fixtures end with an empty element so
    ''' the text also ends with vbCrLf.
    ''' </summary>
    Private Shared Function Evento(ParamArray righe As String()) As String
        Return String.Join(vbCrLf, righe)
    End Function

    ''' <summary>
    ''' Holds two securityid/accountname pairs: the subject's machine account pc01$ first, then the
    ''' new logon's user.
    ''' </summary>
    Private Shared ReadOnly Accesso4624 As String = Evento("anaccountwassuccessfullyloggedon.", "subject:", "securityid:s-1-5-18", "accountname:pc01$", "logontype:2", "newlogon:", "securityid:s-1-5-21-1001", "accountname:mario.rossi", "")
    ''' <summary>
    ''' Uses Italian field names with both a status and a secondary status; "nomeaccount:-" leaves
    ''' no real user name.
    ''' </summary>
    Private Shared ReadOnly Fallito4625 As String = Evento("accessodiunaccountnonriuscito.", "soggetto:", "nomeaccount:-", "tipodiaccesso:3", "stato:0xc000006d", "statosecondario:0xc000006a", "")

    <Fact>
    Sub CercaUserLog_AccountDelNuovoAccessoPrimaDiQuelloDelSoggetto()
        ' Expects the second accountname (new logon), not the first (subject).
        Assert.Equal("mario.rossi", TransEvents.CercaUserLog("", Accesso4624))
        Assert.Equal("user1", TransEvents.CercaUserLog("", "loginfailedforuser'user1'.reason:passworddidnotmatch"))
    End Sub

    <Fact>
    Sub CercaUserLog_ND_DiventaUserId()
        Assert.Equal("s-1-5-21-7", TransEvents.CercaUserLog("N/D", Evento("userid:s-1-5-21-7", "accountname:mario")))
        ' With "N/D" and no userid line the result is empty, even though accountname lines exist.
        Assert.Equal("", TransEvents.CercaUserLog("N/D", Accesso4624))
        ' Any first argument other than "N/D" comes back unchanged.
        Assert.Equal("admin", TransEvents.CercaUserLog("admin", Accesso4624))
    End Sub

    <Fact>
    Sub CercaStatus_MotivoDalSottostato()
        Assert.Equal("Password errata", TransEvents.CercaStatus(Fallito4625, "4625"))
        Assert.Equal("Nome utente o password errati", TransEvents.CercaStatus(Evento("status:0xc000006d"), "529"))
        Assert.Equal("PIN della smart card errato", TransEvents.CercaStatus(Evento("substatus:0xc0000380"), "4625"))
        ' The same text under another event id gives an empty reason, so the reason depends on the
        ' id.
        Assert.Equal("", TransEvents.CercaStatus(Fallito4625, "4624"))
    End Sub

    <Fact>
    Sub CercaNomeLog_NomeTradottoEFlagDiSicurezza()
        Assert.Equal("Login: Accesso utente", TransEvents.CercaNomeLog(Accesso4624, "", 0, "4624"))
        ' Mode 1 returns the security flag as the string "True" or "False", which the example
        ' program passes to CBool.
        Assert.Equal("True", TransEvents.CercaNomeLog(Accesso4624, "", 1, "4624"))
        Assert.Equal("False", TransEvents.CercaNomeLog("logontype:3", "", 1, "4624"))
        ' With empty text and a file path, the name comes from the path's file name.
        Assert.Equal("File importato: app.evtx", TransEvents.CercaNomeLog("", "c:\log\app.evtx", 0, "1"))
    End Sub

    <Fact>
    Sub CercaNomeLog_4625_SuffissoSoloDalTipoDiAccessoItaliano()
        Assert.Equal("Accesso fallito (rete)", TransEvents.CercaNomeLog(Fallito4625, "", 0, "4625"))
        ' The "(rete)" suffix appears only with the Italian "tipodiaccesso" field; the English
        ' "logontype:3" adds none.
        Assert.Equal("Accesso fallito", TransEvents.CercaNomeLog("logontype:3", "", 0, "4625"))
    End Sub

    <Fact>
    Sub CercaNomeLog_4776_CodiceDiErrore()
        Assert.Equal("Password errata", TransEvents.CercaNomeLog("errorcode:0xc000006a", "", 0, "4776"))
        Assert.Equal("Login: Ticket", TransEvents.CercaNomeLog("errorcode:0x0", "", 0, "4776"))
        Assert.Equal("True", TransEvents.CercaNomeLog("errorcode:0x0", "", 1, "4776"))
    End Sub

    <Fact>
    Sub CercaNomeAccountSistema_SidNoti()
        ' An upper-case SID still matches.
        Assert.Equal("LocalSystem", TransEvents.CercaNomeAccountSistema("S-1-5-18"))
        ' Whitespace-only input yields Nothing rather than an empty string.
        Assert.Null(TransEvents.CercaNomeAccountSistema(" "))
        Assert.Null(TransEvents.CercaNomeAccountSistema("s-1-5-21-7"))
    End Sub

    <Fact>
    Sub CercaEccezioni_AccountMacchinaNascosti()
        Assert.True(TransEvents.CercaEccezioni("4720", "mario", 0, "", "", False))
        Assert.False(TransEvents.CercaEccezioni("4720", "pc01$", 0, "", "", False))
        ' A $-ending account is shown when the last argument is True.
        Assert.True(TransEvents.CercaEccezioni("4625", "pc01$", 0, "", "", True))
    End Sub

    <Fact>
    Sub CercaEccezioni_4776MostratoSoloConErrore()
        Assert.True(TransEvents.CercaEccezioni("4776", "pc01$", 0, "", "errorcode:0xc000006a", False))
        Assert.False(TransEvents.CercaEccezioni("4776", "mario", 0, "", "errorcode:0x0", False))
        ' Even with the last argument True, text containing "kerberos" hides a 4625 event.
        Assert.False(TransEvents.CercaEccezioni("4625", "mario", 0, "", "kerberos", True))
    End Sub
End Class
