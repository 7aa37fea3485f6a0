' Reverses one stock document for the import/export flow: it logs the call, turns the record-type
' letter into a readable description, then runs a chain of guard checks that each log a message,
' optionally raise a remote event and return False. The checks cover the non-reversible types,
' project-management movements, the GestPVR option, the header and body loaded by ApriDoc, a flag
' on received documents and the range of the bolla/fattura type. Only when every guard passes is
' the reversal itself handed to oCldBoll.DocStornaImportExport, together with the day before the
' fiscal year start. LogStart must succeed first, and LogStop runs in Finally on every exit, after
' which the user may be offered the log file.
Option Strict Off
Option Explicit On
Imports SytaVan.CLN__STD
Imports SytaVan.CLDBENUM

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True only when the data-layer reversal succeeded; it returns False on any guard
    ''' failure, and also when an exception is reported as a remote event instead of being rethrown.
    ''' bMsg only decides whether messages are raised as remote events, because log entries are
    ''' written in every case.
    ''' </summary>
    Public Overridable Function DocStornaImportExport(ByVal strDitta As String, ByVal strTipoRk As String _
                , ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bMsg As Boolean) As Boolean

        Dim bTipoRicalcolabile As Boolean
        Dim sFlagMG As String = ""
        Dim dttx As New DataTable
        Dim strMsgVeri As String

        Try
            ' If logging cannot start, the method returns False before any check. Exit Function
            ' inside Try still runs the Finally block, so LogStop is called here too.
            If Not LogStart("DocStorna") Then
                DocStornaImportExport = False
                Exit Function
            End If
            LogWrite("--> " & Now.ToShortDateString & " " & Now.ToShortTimeString & oApp.Tr(Me, 129381073609807094, _
                        " chiamata metodo DocStorna: operazione di storno documenti di magazzino"), False)

            ' These translated words are used only to show bMsg in the parameter summary written
            ' to the log.
            Dim strYes As String = oApp.Tr(Me, 129381074197226550, "vero")
            Dim strNo As String = oApp.Tr(Me, 129381074262221558, "falso")

            Dim strBol As String
            ' The summary is built with the actual argument values already inserted, each framed
            ' by pipe characters, and the finished text is then passed as the default text of the
            ' translation call below.
            strBol = _
                    "Lo storno è stato lanciato con i seguenti parametri:" & vbCrLf & _
                    "     . Tipo record: '|" & strTipoRk & "|'" & vbCrLf & _
                    "     . anno: |" & nAnno & vbCrLf & _
                    "|     . serie: '|" & strSerie & "|'" & vbCrLf & _
                    "     . numero: |" & lNumdoc & vbCrLf & _
                    "|     . flag messaggi: |" & NTSCStr(IIf(bMsg, strYes, strNo)) & "|"
            LogWrite(oApp.Tr(Me, 129381073739630900, strBol), False)

            ' sFlagMG appears in every later message. A letter not listed here leaves it empty, so
            ' messages then show an empty type name, but this Select does not stop processing.
            Select Case strTipoRk
                Case "A" : sFlagMG = oApp.Tr(Me, 129381074501578174, "Fattura immediata emessa")
                Case "B" : sFlagMG = oApp.Tr(Me, 129381074913734018, "D.D.T. emesso")
                Case "C" : sFlagMG = oApp.Tr(Me, 129381074923420774, "Corrispettivo emesso")
                Case "D" : sFlagMG = oApp.Tr(Me, 129381074932638816, "Fattura differita emessa")
                Case "E" : sFlagMG = oApp.Tr(Me, 129381074939513288, "Note di addebito emessa")
                Case "F" : sFlagMG = oApp.Tr(Me, 129381074949356282, "Ricevuta fiscale emessa")
                Case "I" : sFlagMG = oApp.Tr(Me, 129381074969042270, "Riemissione ricevuta fiscale")
                Case "J" : sFlagMG = oApp.Tr(Me, 129381074959199276, "Nota di accredito ricevuta")
                Case "K" : sFlagMG = oApp.Tr(Me, 129381074977635360, "Fattura differita ricevuta")
                Case "L" : sFlagMG = oApp.Tr(Me, 129381074984353594, "Fattura immediata ricevuta")
                Case "M" : sFlagMG = oApp.Tr(Me, 129381074992477970, "D.D.T. ricevuto")
                Case "N" : sFlagMG = oApp.Tr(Me, 129381075000289870, "Nota di accredito emessa")
                Case "P" : sFlagMG = oApp.Tr(Me, 129381075009195436, "Fattura/ricevuta fiscale differita")
                Case "S" : sFlagMG = oApp.Tr(Me, 129381075016069908, "Fattura/ricevuta fiscale emessa")
                Case "T" : sFlagMG = oApp.Tr(Me, 129381075022944380, "Carico da produzione")
                Case "U" : sFlagMG = oApp.Tr(Me, 129381075029662614, "Scarico a produzione")
                Case "W" : sFlagMG = oApp.Tr(Me, 129381075037630752, "Nota di prelievo")
                Case "Z" : sFlagMG = oApp.Tr(Me, 129381075044973938, "Bolla di movimentazione interna")
            End Select

            strMsgVeri = ""

            '.... se provenienza = TIPO DOCUMENTO X
            If strTipoRk = "T" Then
                strMsgVeri = oApp.Tr(Me, 129381076029907490, _
                    "Il documento è di tipo '|" & sFlagMG & "|' quindi non stornabile." & vbCrLf & _
                    "    Elaborazione non effettuata.")

                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If
            If strTipoRk = "U" Then
                strMsgVeri = oApp.Tr(Me, 129381077144679890, _
                    "Il documento è di tipo '|" & sFlagMG & "|' quindi non stornabile." & vbCrLf & _
                    "    Elaborazione non effettuata.")

                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If


            '...... Verifico la gestione della commessa con gestione del Project Management
            Dim bGestCom As Boolean
            ' Each module test checks a single bit: a nonzero And result means that bit is set in
            ' the mask returned for strDittaCorrente.
            If (ModuliDittaDitt(strDittaCorrente) And 131072) <> 0 Then
                bGestCom = True
            Else
                bGestCom = False
            End If
            '.....Verifico la gestione dell'Import/Export
            Dim bGestImpExp As Boolean
            ' bGestImpExp blocks nothing in this method; it is only forwarded to the data-layer
            ' reversal routine.
            If (ModuliExtDittaDitt(strDittaCorrente) And 4) <> 0 Then
                bGestImpExp = True
            Else
                bGestImpExp = False
            End If
            '...... Serve per capire se si usano i modelli RSM
            bModRSM = ((ModuliDittaDitt(strDittaCorrente) And 33554432) <> 0)

            '...... verifica su opzioni generali registro ("OPZIONI", ".", ".", "GestPVR", "0", " ", "0")
            Dim bNoRick As Boolean
            ' When this option is set, a document of a type not listed below is refused before it is opened.
            bNoRick = oCldBoll.GetSettingBus("OPZIONI", ".", ".", "GestPVR", "0", " ", "0")

            '...... provo a pescare la data di inizio esercizio
            If Not oCldBoll.DataInizioEsercizio(strDitta, dttx) Then DocStornaImportExport = False : Exit Function

            ' ..... elaboro la data inizio meno uno
            Dim dDtIniMenoUno As Date
            Dim sDtIniMenoUno As String
            ' dttx was filled by DataInizioEsercizio. Subtracting one day from the start date
            ' gives, for example, 31/12 of the previous year for a start of 01/01, formatted with
            ' the current culture's short date pattern.
            dDtIniMenoUno = NTSCDate(dttx.Rows(0)("tb_dtineser")).AddDays(-1)
            sDtIniMenoUno = dDtIniMenoUno.ToShortDateString

            ' The project-management check runs only when that module bit is set. It reuses dttx
            ' as the output of CheckPM, which is why the fiscal-year date was copied into
            ' sDtIniMenoUno first.
            If bGestCom Then
                '......... Verifico l'eventuale ultima rata movimentata Project Management
                oCldBoll.CheckPM(strDittaCorrente, strTipoRk, nAnno, strSerie, lNumdoc, dttx)
                ' The Records value in the first row decides the outcome: for example, 2 stops the
                ' reversal with the PM message, while 0 lets it continue.
                If CLN__STD.NTSCInt(dttx.Rows(0)("Records")) <> 0 Then
                    strMsgVeri = oApp.Tr(Me, 129381089331714163, _
                            "Questo documento di tipo '|" & sFlagMG & "|'" & vbCrLf & _
                            "    movimenta attività del Project Management" & vbCrLf & _
                            "    pertanto non è possibile effettuare lo storno.")
                    LogWrite(strMsgVeri, True)
                    If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                    DocStornaImportExport = False
                    Exit Function
                End If
            End If

            ' Only these eleven letters count as recalculable. L, J, K, M, P and any unknown
            ' letter do not, and T and U never reach this point.
            Select Case strTipoRk
                Case "A", "B", "C", "D", "E", "F", "I", "N", "S", "W", "Z"
                    bTipoRicalcolabile = True
                Case Else
                    bTipoRicalcolabile = False
            End Select

            If bNoRick And Not bTipoRicalcolabile Then
                ' For example, with GestPVR set and type M the document is refused here. The
                ' number is shown as serie/number unless the serie is a single space, so serie A
                ' and number 15 give A/15, and serie " " gives 15.
                strMsgVeri = oApp.Tr(Me, 129381092887850363, _
                         "E' stata indicata l'opzione globale di registro 'GestPVR'." & vbCrLf & _
                         "    Non è possibile effettuare il ricalcolo del documento di tipo '|" & sFlagMG & "|'" & vbCrLf & _
                         "    anno: |" & nAnno & "|, " & _
                         "numero: |" & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumdoc & "|.")
                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If

            '....... Apre il documento
            If Not ApriDoc(strDittaCorrente, False, strTipoRk, nAnno, strSerie, lNumdoc, dsShared) Then
                ' A failed ApriDoc returns False without any message from this method. The header
                ' and body tables are checked only after ApriDoc has run.
                DocStornaImportExport = False
                Exit Function
            End If
            '......ET
            If dttET.Rows.Count = 0 Then
                ' An empty header table means the requested document was not found, so processing
                ' stops before the body is examined.
                strMsgVeri = oApp.Tr(Me, 129381100492607003, _
                               "Documento di tipo '|" & sFlagMG & "|'" & vbCrLf & _
                               "    anno: |" & nAnno & "|, numero: |" & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumdoc & "| inesistente." & vbCrLf & _
                               "    Elaborazione non effettuata.")
                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If
            '......EC
            If dttEC.Rows.Count = 0 Then
                ' A header without body rows is also refused, even though the header exists.
                strMsgVeri = oApp.Tr(Me, 129381105354482668, _
                                "Questo documento di tipo '|" & sFlagMG & "|'" & vbCrLf & _
                                "    non possiede righe nel corpo." & vbCrLf & _
                                "    Elaborazione non effettuata.")
                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If

            '......Se documento ricevuto con flag 'Sblocca castelletti' abilitato
            If (strTipoRk = "L" Or strTipoRk = "J") And NTSCStr(dttET.Rows(0)("et_flscdb")) = "S" Then
                ' Only types L and J with et_flscdb equal to "S" are blocked. Unlike the other
                ' guard messages, this text is not passed through oApp.Tr.
                strMsgVeri = "Questo documento ricevuto di tipo '|" & sFlagMG & "'" & vbCrLf & _
                                "    anno: " & nAnno & ", numero: " & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumdoc & vbCrLf & _
                                "    possiede il flag 'Sblocca castelletti' abilitato." & vbCrLf & _
                                "    Elaborazione non effettuata."
                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If

            '....... Controllo della tipologia bollo/fattura 
            If NTSCInt(dttET.Rows(0)("et_tipobf")) < 1 Or _
               NTSCInt(dttET.Rows(0)("et_tipobf")) > 9999 Then
                ' Valid et_tipobf values run from 1 to 9999 inclusive, so 0, negative values and
                ' 10000 or more are all refused.
                strMsgVeri = oApp.Tr(Me, 129381102489886838, _
                    "Il documento di tipo '|" & sFlagMG & "|'" & vbCrLf & _
                    "    anno: |" & nAnno & "|, numero: |" & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumdoc & vbCrLf & _
                    "|    possiede un tipo bolla/fattura non valido." & vbCrLf & _
                    "    Elaborazione non effettuata.")
                LogWrite(strMsgVeri, True)
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                DocStornaImportExport = False
                Exit Function
            End If

            '....... Viene eseguita la routine specifica per l'Import/Export
            If Not oCldBoll.DocStornaImportExport(strDittaCorrente, bGestImpExp, sDtIniMenoUno, strTipoRk, nAnno, strSerie, lNumdoc, strMsgVeri) Then
                ' Whatever text is in strMsgVeri after the call is what gets raised and logged.
                ' Here the event comes before the log entry, and LogWrite gets False as its second
                ' argument, as the success message does, whereas the guard failures pass True.
                If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
                LogWrite(strMsgVeri, False)
                DocStornaImportExport = False
                Exit Function
            End If

            ' The success message is not passed through oApp.Tr and uses the same serie/number
            ' format as the guards.
            strMsgVeri = "Storno documento di tipo '" & sFlagMG & "'" & vbCrLf & _
                       "    anno: " & nAnno & ", " & _
                       "numero: " & NTSCStr(IIf(strSerie <> " ", strSerie & "/", "")) & lNumdoc & vbCrLf & _
                       "    effettuato regolarmente."
            If bMsg Then ThrowRemoteEvent(New NTSEventArgs("", strMsgVeri))
            LogWrite(strMsgVeri, False)

            ' The result becomes True only here, after the data-layer reversal has reported
            ' success.
            DocStornaImportExport = True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or sent
            ' as a remote event. In the second case the function keeps its default result, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' LogStop runs on every exit path, including the early returns and the failed
            ' LogStart.
            LogStop()
            ' nCountLog is read after LogStop. The prompt appears only when it is positive and
            ' bMsg is set.
            If nCountLog > 0 Then
                If bMsg Then
                    strMsgVeri = oApp.Tr(Me, 129381095913691033, _
                                "Esistono dei messaggi nel file di log dello storno documenti." & vbCrLf & _
                                "Visualizzare il file?")
                    Dim e As New NTSEventArgs("MSG_YESNO", strMsgVeri)
                    ThrowRemoteEvent(e)
                    ' Only a RetValue of "YES" from the event handler opens Notepad, without
                    ' waiting for it to close. The log file is named from the runtime type name
                    ' and the user name, for example CLEVEBOLL_name.log when the runtime type is
                    ' CLEVEBOLL. No folder is given, so the name is resolved against the current
                    ' directory.
                    If e.RetValue = "YES" Then
                        Shell("notepad.exe " & """" & Me.GetType.Name & _
                                "_" & oApp.User.Nome & ".log""", AppWinStyle.NormalFocus, False, -1)
                    End If
                End If
            End If
        End Try

    End Function

End Class
