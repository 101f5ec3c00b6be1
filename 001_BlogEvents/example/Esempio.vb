''' <summary>
''' Stampa cosa ricava TransEvents da un evento: Esempio.exe ID_EVENTO TESTO, dove TESTO è il testo
''' dell'evento o il file che lo contiene. Il testo passa come lo passano i chiamanti: senza spazi, in minuscolo.
''' </summary>
Module Esempio
    Sub Main(args As String())
        If args.Length < 2 Then
            Console.WriteLine("Uso: Esempio.exe ID_EVENTO TESTO_O_FILE")
            Return
        End If
        Dim id As String = args(0)
        Dim testo As String = If(IO.File.Exists(args(1)), IO.File.ReadAllText(args(1)), args(1))
        testo = testo.Replace(vbCrLf, vbLf).Replace(vbLf, vbCrLf).Replace(" ", "").Replace(vbTab, "").ToLower
        Dim utente As String = TransEvents.CercaUserLog("", testo)
        Dim sicurezza As String = TransEvents.CercaNomeLog(testo, "", 1, id)
        Console.WriteLine("Utente: " & utente)
        Console.WriteLine("Motivo: " & TransEvents.CercaStatus(testo, id))
        Console.WriteLine("Nome: " & TransEvents.CercaNomeLog(testo, "", 0, id))
        Console.WriteLine("Sicurezza: " & sicurezza)
        Console.WriteLine("Account di sistema: " & TransEvents.CercaNomeAccountSistema(Text.RegularExpressions.Regex.Match(testo, "s-1-[0-9-]+").Value))
        Console.WriteLine("Mostrato: " & TransEvents.CercaEccezioni(id, utente, 0, "", testo, CBool(sicurezza)))
    End Sub
End Module
