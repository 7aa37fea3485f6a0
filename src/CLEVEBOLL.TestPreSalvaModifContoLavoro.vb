' Before a document is saved, each saved stock-movement row is compared with the matching current
' row in dttEC. The document key always comes from the first row of dttET. A row that changed is
' then looked up with up to three data-layer usage checks, each of which returns the unloading
' documents that already use that row. If any check finds a usage, bRendiBloccantiAlertCLavoro
' decides whether the save is refused outright or the user is asked to confirm it. The function
' returns True only when no refusal or "NO" answer occurs for any row.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports BEMGDOCU.CLEMGDOCU
Imports BDVEBOLL.CLDVEBOLL


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' effettuo dei controlli sul contenuto del documento
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckModifContoLavoro() As Boolean
        ' Holds the result of each data-layer call in turn; a False from any of them ends the
        ' check with False.
        Dim iRetCode As Boolean
        Dim iRiga As Integer = 0
        Dim sMsgErr As String = ""
        Dim sMsgQuestion As String = ""
        ' dttTmp is shared by the three usage checks, so it is emptied between them; both tables
        ' are also emptied in Finally.
        Dim dttMovmag As New DataTable
        Dim dttTmp As New DataTable
        Dim drwFound() As DataRow = Nothing
        Dim oArgsQ As NTSEventArgs = Nothing

        Try
            ' Loads the saved rows of the document identified by type, year, series and number
            ' from dttET row 0, so dttET must already hold at least one row. If the load fails,
            ' the function returns False and the save stops.
            iRetCode = oCldBoll.GetMovmag(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString(), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                dttET.Rows(0).Item("et_serie").ToString(), NTSCInt(dttET.Rows(0).Item("et_numdoc")), dttMovmag)
            If iRetCode = False Then Return False

            'Ciclo sulle righe movmag
            For Each row As DataRow In dttMovmag.Rows

                ' Rows are paired by line number through a filter string such as "ec_riga = 3". A
                ' saved row with no current counterpart is skipped, and if several rows match,
                ' only the first is used.
                drwFound = dttEC.Select("ec_riga = " & row("mm_riga").ToString)
                ' A row counts as changed when article, phase, warehouse or cause differs, or when
                ' the current quantity is lower than the saved one. Both quantities go through
                ' ArrDbl with 3 decimals first. For example, a saved 10 and a current 8 trigger
                ' the checks, while a current 12 alone does not.
                If drwFound.Length > 0 Then
                    'riga modificata rispetto a quella salvata
                    If drwFound(0)("ec_codart").ToString() <> row("mm_codart").ToString() Or _
                        NTSCInt(drwFound(0)("ec_fase")) <> NTSCInt(row("mm_fase")) Or NTSCInt(drwFound(0)("ec_magaz")) <> NTSCInt(row("mm_magaz")) Or _
                        NTSCInt(drwFound(0)("ec_causale")) <> NTSCInt(row("mm_causale")) Or ArrDbl(NTSCDec(drwFound(0)("ec_quant")), 3) < ArrDbl(NTSCDec(row("mm_quant")), 3) Then

                        ' The line number is the key passed to every usage check and is shown in
                        ' the messages.
                        iRiga = NTSCInt(drwFound(0)("ec_riga"))
                        ' Reset for each changed row so differences found on an earlier row do not
                        ' carry into this one's message.
                        sMsgErr = ""

                        '---

                        If NTSCStr(drwFound(0)("ec_codart")) <> NTSCStr(row("mm_codart")) Then
                            ' Only the fields that actually differ are listed, each showing the
                            ' current value first and the saved one after it.
                            sMsgErr &= oApp.Tr(Me, 128672414477187500, "- Codice articolo corrente: |" & NTSCStr(drwFound(0)("ec_codart")) & "|, precedente |" & NTSCStr(row("mm_codart")) & "|" & vbCrLf)
                        End If
                        If NTSCInt(drwFound(0)("ec_fase")) <> NTSCInt(row("mm_fase")) Then
                            sMsgErr &= oApp.Tr(Me, 128672415527968750, "- Fase articolo corrente: |" & drwFound(0)("ec_fase").ToString() & "|, precedente |" & row("mm_fase").ToString() & "|" & vbCrLf)
                        End If
                        If NTSCInt(drwFound(0)("ec_magaz")) <> NTSCInt(row("mm_magaz")) Then
                            sMsgErr &= oApp.Tr(Me, 128672415516718750, "- Magazzino 1 corrente: |" & drwFound(0)("ec_magaz").ToString() & "|, precedente |" & row("mm_magaz").ToString() & "|" & vbCrLf)
                        End If
                        If NTSCInt(drwFound(0)("ec_causale")) <> NTSCInt(row("mm_causale")) Then
                            sMsgErr &= oApp.Tr(Me, 128672415505312500, "- Causale corrente: |" & drwFound(0)("ec_causale").ToString() & "|, precedente |" & row("mm_causale").ToString() & "|" & vbCrLf)
                        End If

                        If ArrDbl(NTSCDec(drwFound(0)("ec_quant")), 3) < ArrDbl(NTSCDec(row("mm_quant")), 3) Then
                            ' Here the wording runs from the saved quantity to the current one,
                            ' and both are formatted with oApp.FormatQta.
                            sMsgErr &= oApp.Tr(Me, 128672415495156250, "- La quantità della riga è stata diminuita da |" & ArrDbl(NTSCDec(row("mm_quant")), 3).ToString(oApp.FormatQta) & "| a |" & ArrDbl(NTSCDec(drwFound(0)("ec_quant")), 3).ToString(oApp.FormatQta) & "|" & vbCrLf)
                        End If

                        ' The same flag later selects the behaviour. When set, a usage is refused
                        ' outright; otherwise the user gets a yes/no question. The text is built
                        ' even when no usage is found, but it is only shown if a check returns
                        ' rows.
                        If bRendiBloccantiAlertCLavoro Then
                            sMsgErr &= oApp.Tr(Me, 128672415674218750, vbCrLf & "Impossibile procedere.")
                        Else
                            sMsgErr &= oApp.Tr(Me, 128672415780937500, vbCrLf & "Procedere ugualmente?")
                        End If

                        '---

                        iRetCode = oCldBoll.CheckScaricoMovcla(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString(), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                            dttET.Rows(0).Item("et_serie").ToString(), NTSCInt(dttET.Rows(0).Item("et_numdoc")), iRiga, dttTmp)
                        ' The first usage check reads its result from mc_ou* columns. A failed
                        ' call returns False.
                        If iRetCode = False Then Return False

                        ' Only the first returned row is described in the message, as the first
                        ' document found.
                        If dttTmp.Rows.Count > 0 Then

                            sMsgQuestion = oApp.Tr(Me, 128672420067500000, "Attenzione! La riga |" & CStr(iRiga) & "| di carico in c/lavoro è già utilizzata in altri documenti di scarico (primo documento rilevato: |" & _
                                                                        DescrTipork(NTSCStr(dttTmp.Rows(0).Item("mc_outipo"))) & "|, anno " & _
                                                                        "|" & dttTmp.Rows(0).Item("mc_ouanno").ToString() & "|, serie '|" & NTSCStr(dttTmp.Rows(0).Item("mc_ouserie")) & "|', numero |" & _
                                                                        dttTmp.Rows(0).Item("mc_ounum").ToString() & "|, riga |" & _
                                                                        dttTmp.Rows(0).Item("mc_ouriga").ToString() & "|" & _
                                                                        "). A questa riga sono state effettuate variazioni NON ammesse:" & vbCrLf & vbCrLf)

                            If bRendiBloccantiAlertCLavoro Then

                                ' Blocking mode sends the combined text as a plain message event,
                                ' then returns False so the save does not go ahead.
                                ThrowRemoteEvent(New NTSEventArgs("", sMsgQuestion & sMsgErr))
                                Return False

                            Else

                                ' The MSG_NOYES event lets the handler fill RetValue. Only "NO"
                                ' stops the save, so any other value continues to the next check.
                                oArgsQ = New NTSEventArgs("MSG_NOYES", sMsgQuestion & sMsgErr)
                                ThrowRemoteEvent(oArgsQ)

                                If oArgsQ.RetValue = "NO" Then
                                    Return False
                                End If

                            End If

                        End If

                        '---

                        dttTmp.Clear()

                        ' The second usage check runs with the same key, and its result is read
                        ' from the mm_* columns.
                        iRetCode = oCldBoll.CheckScaricoMovcla1(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString(), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                            dttET.Rows(0).Item("et_serie").ToString(), NTSCInt(dttET.Rows(0).Item("et_numdoc")), iRiga, dttTmp)
                        If iRetCode = False Then Return False

                        If dttTmp.Rows.Count > 0 Then

                            sMsgQuestion = oApp.Tr(Me, 128672447779375000, "Attenzione! La riga |" & CStr(iRiga) & "| di carico in c/lavoro è già utilizzata in altri documenti di scarico (primo documento rilevato: |" & _
                                                                        DescrTipork(NTSCStr(dttTmp.Rows(0).Item("mm_tipork"))) & "|, anno " & _
                                                                        "|" & dttTmp.Rows(0).Item("mm_anno").ToString() & "|, serie '|" & NTSCStr(dttTmp.Rows(0).Item("mm_serie")) & "|', numero |" & _
                                                                        dttTmp.Rows(0).Item("mm_numdoc").ToString() & "|, riga |" & _
                                                                        dttTmp.Rows(0).Item("mm_riga").ToString() & "|" & _
                                                                        "). A questa riga sono state effettuate variazioni NON ammesse:" & vbCrLf & vbCrLf)

                            If bRendiBloccantiAlertCLavoro Then

                                ThrowRemoteEvent(New NTSEventArgs("", sMsgQuestion & sMsgErr))
                                Return False

                            Else

                                oArgsQ = New NTSEventArgs("MSG_NOYES", sMsgQuestion & sMsgErr)
                                ThrowRemoteEvent(oArgsQ)

                                If oArgsQ.RetValue = "NO" Then
                                    Return False
                                End If

                            End If

                        End If

                        ' Emptied so the third check does not see rows left by the second.
                        dttTmp.Clear()


                        ' The third check runs only for documents whose et_tipork is "T", and its
                        ' message refers to production.
                        If CStr(dttET.Rows(0).Item("et_tipork").ToString()) = "T" Then

                            iRetCode = oCldBoll.CheckScaricoMovcla2(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString(), NTSCInt(dttET.Rows(0).Item("et_anno")), _
                                dttET.Rows(0).Item("et_serie").ToString(), NTSCInt(dttET.Rows(0).Item("et_numdoc")), iRiga, dttTmp)
                            If iRetCode = False Then Return False

                            If dttTmp.Rows.Count > 0 Then

                                sMsgQuestion = oApp.Tr(Me, 128672447795312500, "Attenzione! La riga |" & CStr(iRiga) & "| di carico in c/lavoro (produzione) è già utilizzata in altri documenti di scarico (primo documento rilevato: |" & _
                                                                            DescrTipork(NTSCStr(dttTmp.Rows(0).Item("mm_tipork"))) & "|, anno " & _
                                                                            "|" & dttTmp.Rows(0).Item("mm_anno").ToString() & "|, serie '|" & NTSCStr(dttTmp.Rows(0).Item("mm_serie")) & "|', numero |" & _
                                                                            dttTmp.Rows(0).Item("mm_numdoc").ToString() & "|, riga |" & _
                                                                            dttTmp.Rows(0).Item("mm_riga").ToString() & "|" & _
                                                                            "). A questa riga sono state effettuate variazioni NON ammesse:" & vbCrLf & vbCrLf)

                                If bRendiBloccantiAlertCLavoro Then

                                    ThrowRemoteEvent(New NTSEventArgs("", sMsgQuestion & sMsgErr))
                                    Return False

                                Else

                                    oArgsQ = New NTSEventArgs("MSG_NOYES", sMsgQuestion & sMsgErr)
                                    ThrowRemoteEvent(oArgsQ)

                                    If oArgsQ.RetValue = "NO" Then
                                        Return False
                                    End If

                                End If

                            End If

                            ' Emptied so the next changed row starts its checks with an empty
                            ' table.
                            dttTmp.Clear()

                        End If

                    End If

                End If

            Next

            ' Reached only after every changed row was either found unused or confirmed by the
            ' user.
            Return True

        Catch ex As Exception

            ' When GestErrorCallThrow is true, the error is rethrown as an NTSException. Otherwise
            ' it is sent as an event and the function ends without a Return, which in VB yields
            ' False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))

        Finally

            ' Finally runs on every exit, including the early Returns, so both tables are always
            ' emptied.
            dttMovmag.Clear()
            dttTmp.Clear()

        End Try

    End Function

End Class
