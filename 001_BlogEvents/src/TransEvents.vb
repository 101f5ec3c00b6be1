' Turns raw event-log message text and event IDs into display data: a user name, a localized event
' label or a security flag, a failure-reason text, and a show/hide decision. All text parsing goes
' through CercaInMessaggio, which uses GetStringa and GetStringaLeft to cut a lower-cased message
' into "label:value" pieces that end at a carriage return. Labels are matched in English, Italian
' and Spanish spellings. Localized texts come from Blog.Localizer.Traduzioni.Traduci, using a
' language read once from config.xml into m_LinguaAttiva. Everything is Shared. Each public method
' is an ordered cascade: in CercaUserLog the first non-empty hit wins, and in CercaNomeLog and
' CercaEccezioni the last matching rule wins.
Imports System.Xml

Public Class TransEvents
    ''' <summary>
    ''' Shared configuration reader for config.xml in the application folder. It must stay declared
    ''' above m_LinguaAttiva. Shared fields are initialized in textual order, so LinguaAttiva needs
    ''' CR to exist already. If CR were still Nothing, the call would throw, the Catch would handle
    ''' it, and the language would silently become "it".
    ''' </summary>
    Private Shared CR As New ConfigManager(My.Application.Info.DirectoryPath & "\config.xml", True, False)
    ''' <summary>
    ''' Evaluated once, when the class is first used. Every Traduci call in the class then reuses
    ''' this value, so changing "Lingua" in config.xml takes effect only after a restart.
    ''' </summary>
    Private Shared m_LinguaAttiva As String = LinguaAttiva
    ''' <summary>
    ''' Finds the first occurrence of voce in the lower-cased message and returns the text after the
    ''' last chiave on that line. The line ends at the first carriage return. Example: with
    ''' "…accountname:jdoe\r…", voce "accountname:" and chiave ":", the line is "accountname:jdoe"
    ''' and the result is "jdoe". The result is always lower case, and it is "" when voce is absent.
    ''' messaggio must not be Nothing, because ToLower would throw.
    ''' </summary>
    Private Shared Function CercaInMessaggio(messaggio As String, voce As String, chiave As String) As String
        Dim risultato As String = String.Empty
        ' Only the message is lower-cased, not voce, so every label passed in must already be
        ' lower case to match.
        If messaggio.ToLower.Contains(voce) Then
            Dim pos_voce As Integer = messaggio.ToLower.IndexOf(voce)
            Dim testo_voce As String = messaggio.ToLower.Substring(pos_voce)
            ' GetStringa cuts at the first vbCr, then GetStringaLeft keeps what follows the last
            ' chiave. If the text has no vbCr, the "line" runs to the end of the message, and the
            ' value after its last colon is taken.
            risultato = GetStringaLeft(GetStringa(testo_voce, vbCr), chiave)
            ' A label with nothing after its last chiave, such as a section header like
            ' "newlogon:", returns the whole remainder of the message from voce onward. Callers
            ' rely on this to run a second search limited to that section.
            If risultato = "" Then
                risultato = testo_voce
            End If
        End If
        Return risultato
    End Function
    ''' <summary>
    ''' Maps Nothing, DBNull.Value and any value whose ToString is empty to valorenull. Any other
    ''' value comes back as its ToString.
    ''' </summary>
    Private Shared Function IfNull(valore As Object, Optional valorenull As String = "") As String
        If valore Is Nothing Then
            Return valorenull
        End If
        If valore Is System.DBNull.Value Then
            Return valorenull
        End If
        If valore.ToString = String.Empty Then
            Return valorenull
        End If
        Return valore.ToString
    End Function
    ''' <summary>
    ''' Returns the characters before the first occurrence of the single character FinoA, or the
    ''' whole string if FinoA is absent. Example: ("login failed for user 'sa'. x", ".") returns
    ''' "login failed for user 'sa'". If testo starts with FinoA, the result is "".
    ''' </summary>
    Private Shared Function GetStringa(ByVal testo As String, ByVal FinoA As String) As String
        If testo = "" Then Return ""
        If FinoA = "" Then Return ""
        Dim n As Integer = 1
        Dim lung As Integer
        Dim app As String
        Dim parola As String
        lung = Len(testo)
        app = Mid(testo, n, 1)
        parola = ""
        ' Each step compares one character against FinoA. A FinoA longer than one character
        ' therefore never matches, and the whole string is returned.
        While n <= lung And app <> FinoA
            app = Mid(testo, n, 1)
            If app <> FinoA Then
                parola = parola & app
            End If
            n = n + 1
        End While
        Return parola
    End Function
    ''' <summary>
    ''' Mirror of GetStringa, scanning from the right: it returns the characters after the last
    ''' occurrence of FinoA, or the whole string if FinoA is absent. Example: ("ab:cd:ef", ":")
    ''' returns "ef". If testo ends with FinoA, the result is "".
    ''' </summary>
    Private Shared Function GetStringaLeft(ByVal testo As String, ByVal FinoA As String) As String
        If testo = "" Then Return ""
        If FinoA = "" Then Return ""
        Dim n As Integer = 1
        Dim lung As Integer
        Dim app As String
        Dim parola As String
        lung = Len(testo)
        app = Mid(testo, lung, 1)
        parola = ""
        ' The scan walks lung down to 1 and prepends each character, so the original order is
        ' kept. As in GetStringa, a FinoA of more than one character never matches a single
        ' character.
        While lung >= n And app <> FinoA
            app = Mid(testo, lung, 1)
            If app <> FinoA Then
                parola = app & parola
            End If
            lung = lung - 1
        End While
        Return parola
    End Function

    ''' <summary>
    ''' Language code for translations. Returns "it" when the "Lingua" setting is missing or empty,
    ''' or when reading it throws.
    ''' </summary>
    Private Shared ReadOnly Property LinguaAttiva() As String
        Get
            Dim lingua As String
            Try
                lingua = IfNull(CR.LeggiValoreConfig("Lingua"), "it")
            Catch ex As Exception
                lingua = "it"
            End Try
            Return lingua
        End Get
    End Property
    ''' <summary>
    ''' Returns the account name found in the message text xtype, unless the caller already passes a
    ''' non-empty userlog. Each step runs only while the result is still empty, so the first label
    ''' that yields a value wins. Values found in the message are lower case.
    ''' </summary>
    Public Shared Function CercaUserLog(userlog As String, xtype As String) As String
        ' Two-step lookup. The first call finds the section header and, because nothing follows
        ' its colon, returns the rest of the message. The second call then takes "accountname:"
        ' inside that section rather than anywhere earlier in the text. If the header is missing,
        ' the first call returns "" and the second finds nothing.
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "newlogon:", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "anaccountwasloggedoff", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If
        ' Single-label forms are tried only after the sectioned ones have failed.
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "nombredecuenta:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "clientusername:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "username:", ":")
        End If
        ' The generic label is tried late. CercaInMessaggio takes the first occurrence, which in a
        ' multi-section message may belong to a different account than the sectioned searches
        ' above would pick.
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "accountname:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "nuovoaccesso:", ":")
            userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "accountdicuisonostateutilizzatelecredenziali:", ":")
            userlog = CercaInMessaggio(userlog, "nomeaccount:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "userwhosecredentialswereused:", ":")
            userlog = CercaInMessaggio(userlog, "targetusername:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "accountwhosecredentialswereused:", ":")
            userlog = CercaInMessaggio(userlog, "accountname:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "nomeaccount:", ":")
        End If
        If userlog = "" Then
            userlog = CercaInMessaggio(xtype, "nomeutente:", ":")
        End If
        ' Only an exact upper-case "N/D" triggers this. It can come from the caller's argument,
        ' since values read from the message are lower case.
        If userlog = "" Or userlog = "N/D" Then
            userlog = CercaInMessaggio(xtype, "userid:", ":")
        End If
        ' Last resort for messages whose text starts with "login", case-sensitive. It takes the
        ' quoted name before the first period. Example: "login failed for user 'sa'. reason"
        ' becomes "login failed for user 'sa'", then "login failed for user 'sa", then "sa".
        ' Unlike the other steps, this result keeps its original case.
        If userlog = "" And xtype.StartsWith("login") = True Then
            userlog = GetStringa(xtype, ".")
            ' Cannot fail on length: xtype starts with "login", which has no period, so GetStringa
            ' returns at least five characters.
            userlog = userlog.Remove(userlog.Length - 1, 1)
            userlog = GetStringaLeft(userlog, "'")
        End If
        Return userlog
    End Function

    ''' <summary>
    ''' Returns a translated failure reason for events 4625 and 529, based on the status code in the
    ''' message. Any other id, or any code not listed below, gives "".
    ''' </summary>
    Public Shared Function CercaStatus(xtype As String, istanceId As String) As String
        Dim smsg As String = String.Empty
        If istanceId.ToString = "4625" Or istanceId.ToString = "529" Then
            ' "substatus:" is searched first. Otherwise the shorter "status:" label, which also
            ' occurs inside "substatus:", could pick the other field. Because chiave here is
            ' longer than one character, GetStringaLeft never cuts, and the whole line comes back.
            ' For example, "substatus:0xc000006a" is returned as it is.
            Dim status As String = CercaInMessaggio(xtype.ToLower, "substatus:", "substatus:")
            If status = "" Then status = CercaInMessaggio(xtype.ToLower, "statosecondario:", "statosecondario:")
            If status = "" Then status = CercaInMessaggio(xtype.ToLower, "status:", "status:")
            If status = "" Then status = CercaInMessaggio(xtype.ToLower, "stato:", "stato:")
            If status = "" Then status = CercaInMessaggio(xtype.ToLower, "estado:", "estado:")
            ' Keeps what follows the last colon. "substatus:0xc000006a" becomes "0xc000006a",
            ' which is then compared to the lower-case codes below.
            status = GetStringaLeft(status, ":")
            Select Case status
                Case "0xc0000064"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000064", m_LinguaAttiva)
                Case "0xc000006a"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000006a", m_LinguaAttiva)
                Case "0xc000006d"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000006d", m_LinguaAttiva)
                Case "0xc000006e"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000006e", m_LinguaAttiva)
                Case "0xc000006f"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000006f", m_LinguaAttiva)
                Case "0xc000015b"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000015b", m_LinguaAttiva)
                Case "0xc000018c"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc000018c", m_LinguaAttiva)
                Case "0xc0000070"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000070", m_LinguaAttiva)
                Case "0xc0000071"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000071", m_LinguaAttiva)
                Case "0xc0000072"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000072", m_LinguaAttiva)
                Case "0xc0000133"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000133", m_LinguaAttiva)
                Case "0xc0000192"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000192", m_LinguaAttiva)
                Case "0xc0000193"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000193", m_LinguaAttiva)
                Case "0xc0000224"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000224", m_LinguaAttiva)
                Case "0xc0000234"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000234", m_LinguaAttiva)
                Case "0xc0000380"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000380", m_LinguaAttiva)
                Case "0xc0000413"
                    smsg = Blog.Localizer.Traduzioni.Traduci("events.0xc0000413", m_LinguaAttiva)
            End Select
        End If
        Return smsg
    End Function
    ''' <summary>
    ''' Builds a display label for an event from its id, message text and display string. With tipo
    ''' = 0 it returns the label; with any other value it returns whether the event counts as
    ''' security-relevant (ris_sec). Logon type sets a base value first. After that, a long series
    ''' of independent If blocks keyed on istanceId overwrites it, so for an id matched more than
    ''' once, the later block decides.
    ''' </summary>
    Public Shared Function CercaNomeLog(xtype As String, display As String, tipo As Byte, istanceId As String) As String
        Dim nome_log As String = String.Empty
        Dim ris_sec As Boolean = False
        ' Logon types are tested in an ElseIf chain from 2 upward, and each is recognised in
        ' English, Italian and Spanish label forms. For ids 4634, types 2, 3, 7 and 10 take a
        ' separate logoff text.
        If xType.ToLower.Contains("tipodiaccesso:2") = True Or xType.ToLower.Contains("tipoaccesso:2") = True Or xType.ToLower.Contains("logontype:2") = True Or xType.ToLower.Contains("tipodeiniciodesesión:2") = True Then
            If istanceId = "4634" Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.logoff.acutente", m_LinguaAttiva)
            Else
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.nomel.acutente.bl", m_LinguaAttiva)
            End If
            ris_sec = True
        ElseIf xType.ToLower.Contains("tipodiaccesso:3") = True Or xType.ToLower.Contains("tipoaccesso:3") = True Or xType.ToLower.Contains("logontype:3") = True Or xType.ToLower.Contains("tipodeiniciodesesión:3") = True Then
            If istanceId = "4634" Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.logoff.rete", m_LinguaAttiva)
            Else
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.nomel.rete.bl", m_LinguaAttiva)
            End If
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:4") = True Or xType.ToLower.Contains("tipoaccesso:4") = True Or xType.ToLower.Contains("logontype:4") = True Or xType.ToLower.Contains("tipodeiniciodesesión:4") = True Then
            ' Types 4, 6, 12 and 13 use fixed English text instead of a translation key.
            nome_log = "Login: Batch"
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:5") = True Or xType.ToLower.Contains("tipoaccesso:5") = True Or xType.ToLower.Contains("logontype:5") = True Or xType.ToLower.Contains("tipodeiniciodesesión:5") = True Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.logservizio.bl", m_LinguaAttiva)
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:6") = True Or xType.ToLower.Contains("tipoaccesso:6") = True Or xType.ToLower.Contains("logontype:6") = True Or xType.ToLower.Contains("tipodeiniciodesesión:6") = True Then
            nome_log = "Login: Proxy"
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:7") = True Or xType.ToLower.Contains("tipoaccesso:7") = True Or xType.ToLower.Contains("logontype:7") = True Or xType.ToLower.Contains("tipodeiniciodesesión:7") = True Then
            If istanceId = "4634" Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.logoff.unlock", m_LinguaAttiva)
            Else
                nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
            End If
            ris_sec = True
        ElseIf xType.ToLower.Contains("tipodiaccesso:8") = True Or xType.ToLower.Contains("tipoaccesso:8") = True Or xType.ToLower.Contains("logontype:8") = True Or xType.ToLower.Contains("tipodeiniciodesesión:8") = True Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.accanonimo.bl", m_LinguaAttiva)
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:9") = True Or xType.ToLower.Contains("tipoaccesso:9") = True Or xType.ToLower.Contains("logontype:9") = True Or xType.ToLower.Contains("tipodeiniciodesesión:9") = True Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.avveseguib.bl", m_LinguaAttiva)
            ris_sec = False
        ElseIf xType.ToLower.Contains("tipodiaccesso:10") = True Or xType.ToLower.Contains("tipoaccesso:10") = True Or xType.ToLower.Contains("logontype:10") = True Or xType.ToLower.Contains("tipodeiniciodesesión:10") = True Then
            If istanceId = "4634" Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.logoff.acremoto", m_LinguaAttiva)
            Else
                nome_log = Blog.Localizer.Traduzioni.Traduci("main.nomel.acremoto.bl", m_LinguaAttiva)
            End If
            ris_sec = True
        ElseIf xType.ToLower.Contains("tipodiaccesso:11") = True Or xType.ToLower.Contains("tipoaccesso:11") = True Or xType.ToLower.Contains("logontype:11") = True Or xType.ToLower.Contains("tipodeiniciodesesión:11") = True Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("taskmachine.acccache", m_LinguaAttiva)
        ElseIf xType.ToLower.Contains("tipodiaccesso:12") = True Or xType.ToLower.Contains("tipoaccesso:12") = True Or xType.ToLower.Contains("logontype:12") = True Or xType.ToLower.Contains("tipodeiniciodesesión:12") = True Then
            ris_sec = True
            nome_log = "Login: Cached Remote"
        ElseIf xType.ToLower.Contains("tipodiaccesso:13") = True Or xType.ToLower.Contains("tipoaccesso:13") = True Or xType.ToLower.Contains("logontype:13") = True Or xType.ToLower.Contains("tipodeiniciodesesión:13") = True Then
            ris_sec = True
            nome_log = "Login: Cached Unlock"
        ElseIf istanceId = "4800" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.blocutente.bl", m_LinguaAttiva)
            ris_sec = True
        ElseIf istanceId = "4801" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.sblocutente.bl", m_LinguaAttiva)
            ris_sec = True
        ElseIf istanceId = "4802" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.blocscreens.bl", m_LinguaAttiva)
            ris_sec = True
        ElseIf istanceId = "4803" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.sblocscreens.bl", m_LinguaAttiva)
            ris_sec = True
        ElseIf InStr(display, "\") > 1 Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.fileimport.bl", m_LinguaAttiva) & GetStringaLeft(display, "\")
        Else
            nome_log = display
        End If
        ' Replace is case-sensitive, so fixed labels such as "Login: Batch" keep their text. Only
        ' translations containing lower-case "login" are changed.
        If istanceId = "4634" Then
            nome_log = nome_log.Replace("login", "logoff")
        End If


        ' Id-based overrides start here and run regardless of the logon-type result. Any later
        ' block that matches the same id replaces both the label and ris_sec set earlier.
        If istanceId = "672" Or istanceId = "4768" Or istanceId = "4776" Then
            nome_log = "Login: Ticket"
            ris_sec = False
        End If
        If istanceId = "5140" Or istanceId = "5145" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("main.nomel.logcondiv.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        ' For 4625 and 529, this label is replaced further down by the failed-access block. Only
        ' 18456 keeps it.
        If istanceId.ToString = "4625" Or istanceId.ToString = "18456" Or istanceId.ToString = "529" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.nomel.logaccfall.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4647" Or istanceId.ToString = "551" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.logoff.disconess.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "111" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.dameware.accrem.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "112" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.damaware.discon.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "110" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.damaware.accfallito.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4663" Or istanceId.ToString = "4656" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.damaware.accfile.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "257" Or istanceId.ToString = "258" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("main.nomel.vncaccesso.bl", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "6273" Or istanceId.ToString = "6274" Or istanceId.ToString = "6275" Or istanceId.ToString = "6276" Or istanceId.ToString = "6279" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.log.networpolfall", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4720" Or istanceId.ToString = "624" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utentecreato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4722" Or istanceId.ToString = "626" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utenteabilitato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4723" Or istanceId.ToString = "627" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.tentativopw", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4724" Or istanceId.ToString = "628" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.resetpw", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4725" Or istanceId.ToString = "629" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utentedisabilitato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4726" Or istanceId.ToString = "630" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utenteeliminato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4727" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4727", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4728" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4728", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4729" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4729", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4730" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4730", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4731" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4731", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4732" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4732", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4733" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4733", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4734" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4734", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4735" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4735", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4737" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4737", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4738" Or istanceId.ToString = "642" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.cambpw", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4739" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4739", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4740" Or istanceId.ToString = "644" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utbloc", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4744" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4744", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4745" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4745", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4746" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4746", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4747" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4747", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4748" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4748", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4749" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4749", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4750" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4750", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4751" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4751", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4752" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4752", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4753" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4753", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4754" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4754", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4755" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4755", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4756" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4756", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4757" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4757", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4758" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4758", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4759" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4759", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4760" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4760", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4761" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4761", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4762" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4762", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4763" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4763", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4764" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4764", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4767" Or istanceId.ToString = "671" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utsbloc", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4780" Or istanceId.ToString = "684" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.aclabilitato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4781" Or istanceId.ToString = "685" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.utentemodificato", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4794" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.dsrm", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "4797" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4797", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "5376" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.backup", m_LinguaAttiva)
            ris_sec = True
        End If
        If istanceId.ToString = "5377" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.login.restore", m_LinguaAttiva)
            ris_sec = True
        End If
        ' 4776 was already labelled "Login: Ticket" above. Here a non-zero error code read from
        ' the message replaces that label with a specific reason, and ris_sec becomes True in
        ' every case. CercaInMessaggio lower-cases the message itself, so passing xtype with or
        ' without ToLower gives the same result.
        If istanceId.ToString = "4776" Then
            ris_sec = True
            Dim status As String = CercaInMessaggio(xtype.ToLower, "errorcode:", ":")
            If status = "" Then status = CercaInMessaggio(xtype, "codicedierrore:", ":")
            If status = "" Then status = CercaInMessaggio(xtype, "códigodeerror:", ":")
            status = status.ToLower
            ' "0x0" or a missing code leaves "Login: Ticket" in place, and so does any code not
            ' listed below.
            If status <> "" And status <> "0x0" Then
                If status = "0xc0000064" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.utsconosc.bl", m_LinguaAttiva)
                ElseIf status = "0xc000006a" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.passwerr.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000234" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.utentblocc.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000072" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.utendisabil.bl", m_LinguaAttiva)
                ElseIf status = "0xc000002f" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.fuoritempoper.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000070" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.restrizworkst.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000193" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.accscad.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000071" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.pwscad.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000224" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.logf.bl", m_LinguaAttiva)
                ElseIf status = "0xc0000225" Then
                    nome_log = Blog.Localizer.Traduzioni.Traduci("glo.bugwind.bl", m_LinguaAttiva)
                End If
            End If
        End If
        ' Replaces the earlier 4625/529 label and appends a translated logon-type note. Only the
        ' Italian "tipodiaccesso:" label is checked here, so messages in other languages get the
        ' base text without a suffix.
        If istanceId.ToString = "4625" Or istanceId.ToString = "529" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("glo.acfallito.bl", m_LinguaAttiva)
            ris_sec = True
            If xType.ToLower.Contains("tipodiaccesso:2") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.2", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:3") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.3", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:4") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.4", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:5") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.5", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:7") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.7", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:8") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.8", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:9") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.9", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:10") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.10", m_LinguaAttiva) & ")"
            End If
            If xType.ToLower.Contains("tipodiaccesso:11") = True Then
                nome_log = nome_log & " (" & Blog.Localizer.Traduzioni.Traduci("proc.fail.11", m_LinguaAttiva) & ")"
            End If
        End If
        'FileMaker
        If istanceId.ToString = "730" Then
            ' These three ids set fixed text and leave ris_sec as earlier steps set it.
            nome_log = "FileMaker: Accesso Falito"
        ElseIf istanceId.ToString = "94" Then
            nome_log = "FileMaker: Accesso Eseguito"
        ElseIf istanceId.ToString = "98" Then
            nome_log = "FileMaker: Accesso Terminato"
        End If
        ' For 4648, the checks run in order and each overwrites the previous one, so the port-445
        ' text beats the explorer.exe text, which beats the lsass.exe text.
        If istanceId.ToString = "4648" Then
            nome_log = Blog.Localizer.Traduzioni.Traduci("events.4648", m_LinguaAttiva)
            If xType.ToLower.Contains("lsass.exe") Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("events.4648.remote", m_LinguaAttiva)
            End If
            If xType.ToLower.Contains("explorer.exe") Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("events.4648.explorer", m_LinguaAttiva)
            End If
            If xType.ToLower.Contains("porta:445") Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
            End If
            If xType.ToLower.Contains("port:445") Then
                nome_log = Blog.Localizer.Traduzioni.Traduci("events.4648.smb", m_LinguaAttiva)
            End If

            ' 4648 is security-relevant unless the message mentions either of the two executables
            ' checked below.
            ris_sec = True
            If xtype.ToLower.Contains("blogengine.exe") Then
                ris_sec = False
            End If
            If xType.ToLower.Contains("bloginventory.exe") Then
                ris_sec = False
            End If
        End If
        ' From here on, each listed id, including the non-numeric "A…" ids, sets a translation key
        ' named after the id, and ris_sec becomes True.
        If istanceId.ToString = "4608" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4608", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4609" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4609", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4616" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4616", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4697" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4697", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4946" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4946", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4947" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4947", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4948" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4948", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4949" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4949", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4950" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4950", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4954" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4954", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4956" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4956", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4957" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4957", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4958" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4958", m_LinguaAttiva)
        End If
        If istanceId.ToString = "4825" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.4825", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A601" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A601", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A602" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A602", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A603" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A603", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A604" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A604", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A605" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A605", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A606" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A606", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A607" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A607", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A608" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A608", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A609" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A609", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A610" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A610", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A611" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A611", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A612" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A612", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A613" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A613", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A614" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A614", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A615" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A615", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A616" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A616", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A618" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A618", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A619" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A619", m_LinguaAttiva)
        End If
        If istanceId.ToString = "A000" Then
            ris_sec = True
            nome_log = Blog.Localizer.Traduzioni.Traduci("log.A000", m_LinguaAttiva)
        End If
        ' The function is typed String, so in flag mode the Boolean ris_sec is returned converted
        ' to "True" or "False".
        If tipo = 0 Then
            CercaNomeLog = nome_log
        Else
            CercaNomeLog = ris_sec
        End If
    End Function
    ''' <summary>
    ''' Maps a well-known SID string to a fixed system account name. The SID is lower-cased but not
    ''' trimmed before an exact lookup. Unknown, empty or whitespace-only input returns Nothing. The
    ''' dictionary is rebuilt on every call.
    ''' </summary>
    Public Shared Function CercaNomeAccountSistema(sid As String) As String
        ' Se il SID è nullo o vuoto, restituisce null
        If String.IsNullOrWhiteSpace(sid) Then
            Return Nothing
        End If

        ' Converte in minuscolo per matching case-insensitive
        Dim normalizedSid As String = sid.ToLower()

        ' Mappa dei SID noti agli account di sistema
        Dim wellKnownAccounts As New Dictionary(Of String, String) From {
            {"s-1-5-18", "LocalSystem"},
            {"s-1-5-19", "LocalService"},
            {"s-1-5-20", "NetworkService"},
            {"s-1-0-0", "Nobody"},
            {"s-1-5-7", "AnonymousLogon"},
            {"s-1-5-90-0", "SystemManagedAccount"}
        }

        ' Ricerca e ritorno diretto
        If wellKnownAccounts.ContainsKey(normalizedSid) Then
            Return wellKnownAccounts(normalizedSid)
        Else
            Return Nothing
        End If
    End Function


    ''' <summary>
    ''' Decides whether an event is shown (True) or hidden (False). It starts from isLogin, then
    ''' applies rules in order, and each matching rule overwrites the result. Example: EventID
    ''' "4720" with UserLog "srv$" is forced True by the account-management list, then turned False
    ''' by the "$" rule further down, so it is hidden.
    ''' </summary>
    Public Shared Function CercaEccezioni(EventID As String, UserLog As String, IsAdmin As Byte, Cat As String, xType As String, isLogin As Boolean) As Boolean
        ' cerca eventi e account da filtrare, ritorna false in caso di " da non mostrare "
        CercaEccezioni = isLogin
        'filtro eliminazione log
        If EventID = "1102" And (UserLog <> "system" And UserLog <> "nt authority" And UserLog <> "%2") Then
            CercaEccezioni = True
        End If
        ' Names from CercaUserLog are lowercase, so Environment.UserName is compared in lowercase
        ' too.
        If EventID = "1102" And LCase(UserLog) = LCase(Environment.UserName) Then
            CercaEccezioni = False
        End If
        If EventID = "1102" And (UserLog = "system" Or UserLog = "nt authority" Or UserLog = "%2") Then
            CercaEccezioni = False
        End If
        ' IsAdmin is only tested for 0. Any non-zero value leaves these two events as isLogin set
        ' them.
        If (EventID = "18453" Or EventID = "18454") And IsAdmin = 0 Then
            CercaEccezioni = False
        End If
        ' These are exact string matches on the UserLog value; no parsing is done.
        If EventID = "4625" And UserLog = "86400" Then
            CercaEccezioni = False
        End If
        If EventID = "5156" And UserLog = "5152" Then
            CercaEccezioni = False
        End If
        ' Case-insensitive: xType is lower-cased before InStr.
        If EventID = "4625" AndAlso InStr(xType.ToLower, "kerberos") > 0 Then
            CercaEccezioni = False
        End If
        ' Cat comparisons differ by rule. Some use exact case, such as "0" and "Information",
        ' while others lower-case Cat first, as for "error" and "errore".
        If EventID = "258" And Cat = "0" Then
            CercaEccezioni = False
        End If
        If EventID = "257" And Cat.ToLower = "error" Then
            CercaEccezioni = False
        End If
        If EventID = "257" And Cat.ToLower = "errore" Then
            CercaEccezioni = False
        End If
        If EventID = "5140" And InStr(UserLog, "$") > 1 Then
            CercaEccezioni = False
        End If
        If CercaEccezioni = True And EventID = "4648" And InStr(UserLog, "$") = 0 Then
            CercaEccezioni = True
        End If
        ' These lists force matching events to be shown. The "$", anonymous-account and final
        ' rules below can still hide them, because they run later.
        If EventID = "6272" Or EventID = "6273" Or EventID = "6274" Or EventID = "6275" Or EventID = "6276" Or EventID = "6277" Or EventID = "6279" Or EventID = "6280" Then
            CercaEccezioni = True
        End If
        If EventID = "4723" Or EventID = "4724" Or EventID = "627" Or EventID = "628" Or EventID = "4738" Or EventID = "642" Or EventID = "4740" Or EventID = "644" Or EventID = "4767" Or EventID = "671" Then
            CercaEccezioni = True
        End If
        If EventID = "4727" Or EventID = "4730" Or EventID = "4728" Or EventID = "4729" Or EventID = "4731" Or EventID = "4733" Or EventID = "4734" Or EventID = "4737" Or EventID = "4754" Or EventID = "4755" Or EventID = "4756" Or EventID = "4757" Or EventID = "4758" Or EventID = "4764" Or EventID = "4744" Or EventID = "4745" Or EventID = "4746" Or EventID = "4747" Or EventID = "4748" Or EventID = "4749" Or EventID = "4750" Or EventID = "4751" Or EventID = "4752" Or EventID = "4753" Or EventID = "4759" Or EventID = "4760" Or EventID = "4761" Or EventID = "4762" Or EventID = "4763" Or EventID = "4739" Or EventID = "4797" Then
            CercaEccezioni = True
        End If
        If EventID = "4720" Or EventID = "4722" Or EventID = "4781" Then
            CercaEccezioni = True
        End If
        If EventID = "4778" Then
            CercaEccezioni = True
        End If
        If EventID = "258" And Cat = "Information" Then
            CercaEccezioni = False
        End If
        If EventID = "257" And Cat.ToLower = "error" Then
            CercaEccezioni = False
        End If
        ' Exact-case match: a Cat of "information" in lower case does not trigger this.
        If EventID = "307" And Cat = "Information" Then
            CercaEccezioni = True
        End If
        ' Hides accounts with "$" after the first character for every event except 4625 and 4663.
        ' Example: UserLog "pc01$" gives InStr = 5, so the event is hidden. A "$" in first
        ' position gives InStr = 1 and is not affected.
        If InStr(UserLog, "$") > 1 And EventID <> "4625" And EventID <> "4663" Then
            CercaEccezioni = False
        End If
        'ESTERNO
        If UserLog = "accessoanonimo" Then
            CercaEccezioni = False
        ElseIf UserLog = "anonymouslogin" Then
            CercaEccezioni = False
        End If
        'funzione centralizzata
        Dim status As String = CercaInMessaggio(xType, "errorcode:", ":")
        If status = "" Then status = CercaInMessaggio(xType, "codicedierrore:", ":")
        If status = "" Then status = CercaInMessaggio(xType, "códigodeerror:", ":")
        ' A 4776 event with a non-zero error code is shown even if the "$" or anonymous rules
        ' above hid it. "0x0" and a missing code leave the earlier result unchanged.
        If EventID = "4776" And (status <> "" And status <> "0x0") Then
            CercaEccezioni = True
        End If

        ' Final rule: 642 in the Application category is always hidden, whatever was decided
        ' above.
        If EventID = "642" And Cat = "Application" Then CercaEccezioni = False
        Return CercaEccezioni
    End Function
End Class
