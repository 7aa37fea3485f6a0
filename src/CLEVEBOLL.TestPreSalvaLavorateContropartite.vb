Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

#Region "Variabili"
#End Region

	
    ''' <summary>
    ''' Checks, for each production load row in dttEC, that the quantities worked in its processing
    ''' rows (dttLAVCENT) follow the phase sequence and end with the quantity actually loaded.
    ''' Returns False and raises a message event at the first mismatch. If an exception is turned
    ''' into an event rather than rethrown, the function ends with its default value, False.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckSequenzaQtaLavorate() As Boolean
        Dim oGroupBy As New CLEGROUPBY
        Dim dttApp1 As System.Data.DataTable = New System.Data.DataTable
        Dim dttApp2 As System.Data.DataTable = New System.Data.DataTable

        Dim i As Integer = 0
        Dim iRiga As Integer = 0
        Dim iRigaa As Integer = 0
        Dim dQtaEseguita As Decimal = 0
        Dim dQtaCaricata As Decimal = 0

        Dim drrApp1() As System.Data.DataRow = Nothing
        Dim drrECA() As System.Data.DataRow = Nothing

        Try

            ' When bNpienpSaltaControlli is set, the whole sequence check is bypassed and the save
            ' may proceed.
            If bNpienpSaltaControlli Then
                TestPreSalvaTestmag_CheckSequenzaQtaLavorate = True
                Exit Function
            End If

            For Each drECRigaCarico As System.Data.DataRow In dttEC.Rows

                ' Both work tables are reused for every load row, so they are emptied before the
                ' next group-by fills them.
                dttApp1.Clear()
                dttApp2.Clear()

                If Not dttLAVCENT Is Nothing Then

                    If dttLAVCENT.Rows.Count > 0 Then

                        'Carico da produzione con lavorazione su più fasi per la stessa riga
                        '8973 - Riordinio del datatable in relazione alla logica utilizzata in produzione per la gestione delle fasi
                        Dim dttAppRigheLavorazione As System.Data.DataTable = New System.Data.DataTable
                        Dim drrRigheLavorazione() As System.Data.DataRow = Nothing

                        ' Rebuilds dttLAVCENT in place, ordered by lce_riga then lce_rigaa. It
                        ' takes a copy, selects its rows sorted, clears the original and re-adds
                        ' the sorted rows. AcceptChanges then marks the re-added rows as
                        ' unchanged, so the reorder is not seen as an edit. This runs again on
                        ' every pass of the outer loop.
                        dttAppRigheLavorazione = dttLAVCENT.Copy()
                        drrRigheLavorazione = dttAppRigheLavorazione.Select("", "lce_riga, lce_rigaa")

                        dttLAVCENT.Clear()

                        For i = 0 To drrRigheLavorazione.Length - 1
                            dttLAVCENT.Rows.Add(drrRigheLavorazione(i).ItemArray)
                        Next

                        dttLAVCENT.AcceptChanges()

                    End If

                End If

                'Sommo LAVCENT per numero documento e riga senza considerare le fasi di produzione
                If Not oGroupBy.NTSGroupBy(dttLAVCENT, dttApp1, "Sum(lce_qtaes) AS lce_qtaes, Sum(lce_qtascart) AS lce_qtascart, lce_riga, Last(lce_rigaa) AS lce_rigaa", "lce_ornum > 0 AND lce_riga = " & drECRigaCarico("ec_riga").ToString, "lce_riga, lce_ortipo, lce_oranno, lce_orserie, lce_ornum, lce_orriga, lce_orfase") Then
                    TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False
                    Exit Function
                End If

                'Sommo LAVCENT per riga di produzione
                If Not oGroupBy.NTSGroupBy(dttLAVCENT, dttApp2, "lce_qtaes, lce_qtascart, lce_riga, lce_rigaa", "lce_ornum = 0 AND lce_riga = " & drECRigaCarico("ec_riga").ToString, "") Then
                    TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False
                    Exit Function
                End If

                ' Merges the ungrouped rows into the grouped ones, so both kinds of phase are
                ' checked as one sequence.
                For i = 0 To dttApp2.Rows.Count - 1
                    dttApp1.ImportRow(dttApp2.Rows(i))
                Next

                dttApp1.AcceptChanges()

                ' With no processing rows for this load row, the whole function returns True at
                ' this point, and any later rows of dttEC are not examined.
                If dttApp1.Rows.Count = 0 Then
                    TestPreSalvaTestmag_CheckSequenzaQtaLavorate = True
                    Exit Function
                End If

                'Verifico le Q.tà effettivamente lavorate cumulate di LAVCENT riga per riga deve essere pari al Carico Res_CL.DON secondo il processo di produzione
                'valorizzazione per la prima riga
                iRiga = NTSCInt(dttApp1.Rows(0)("lce_riga"))
                ' The running values are seeded from the first row, so the comparison loop below
                ' starts at index 1.
                iRigaa = NTSCInt(dttApp1.Rows(0)("lce_rigaa"))
                dQtaEseguita = NTSCDec(dttApp1.Rows(0)("lce_qtaes"))
                dQtaCaricata = NTSCDec(drECRigaCarico("ec_quant"))

                ' The phases are sorted by lce_riga and lce_rigaa so that each row is compared
                ' with the phase just before it.
                drrApp1 = dttApp1.Select("", "lce_riga, lce_rigaa")

                For i = 1 To drrApp1.Length - 1
                    If iRiga = NTSCInt(drrApp1(i)("lce_riga")) Then
                        ' Each phase must take in exactly what the previous phase produced: its
                        ' good plus scrapped quantity must equal the previous phase's good
                        ' quantity. Example: phase 1 lce_qtaes 10, then phase 2 lce_qtaes 8 with
                        ' lce_qtascart 2, gives 8 + 2 = 10 and passes.
                        If dQtaEseguita <> NTSCDec(drrApp1(i)("lce_qtaes")) + NTSCDec(drrApp1(i)("lce_qtascart")) Then
                            ' A mismatch is reported only when CheckInAvlavp returns False for the
                            ' document and row values passed here.
                            If Not oCldBoll.CheckInAvlavp(strDittaCorrente, NTSCStr(dttLAVCENT.Rows(0)("lce_tipork")), NTSCInt(0), NTSCStr(dttLAVCENT.Rows(0)("lce_serie")), NTSCInt(dttLAVCENT.Rows(0)("lce_numdoc")), NTSCInt(dttApp1.Rows(0)("lce_riga")), NTSCInt(dttApp1.Rows(0)("lce_rigaa"))) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667470287500000, "La quantità lavorata (buona + scartata) nella riga |" & drrApp1(i)("lce_rigaa").ToString & "| delle LAVORAZIONI (associata alla riga di CARICO DA PRODUZIONE n° |" & drrApp1(i)("lce_riga").ToString & "|) non è uguale alla quantità eseguita della riga |" & iRigaa.ToString & "| precedente.")))
                                TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False
                                Exit Function
                            End If
                        End If
                    Else
                        ' This branch is reached when lce_riga changes between two consecutive
                        ' sorted rows. The last phase of the previous line must then have produced
                        ' exactly the loaded quantity ec_quant.
                        If dQtaEseguita <> dQtaCaricata Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667470367343750, "La quantità eseguita dell'ultima lavorazione (Qta: |" & dQtaEseguita.ToString(oApp.FormatQta) & "|, Riga |" & iRigaa.ToString & "| associata alla riga di CARICO DA PRODUZIONE n° |" & iRiga.ToString & "|) non è uguale alla quantità |" & dQtaCaricata.ToString(oApp.FormatQta) & "| effettivamente caricata in magazzino.")))
                            TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False
                            Exit Function
                        End If
                    End If

                    ' Carries the current phase forward as the "previous" phase for the next
                    ' comparison.
                    iRiga = NTSCInt(drrApp1(i)("lce_riga"))
                    iRigaa = NTSCInt(drrApp1(i)("lce_rigaa"))
                    dQtaEseguita = NTSCDec(drrApp1(i)("lce_qtaes"))
                    dQtaCaricata = NTSCDec(drECRigaCarico("ec_quant"))

                Next

                ' After the loop, the good quantity of the final phase must equal ec_quant.
                ' Example: the last phase yields 8 and ec_quant is 8, so the check passes; if
                ' ec_quant were 10, this message would be raised.
                If dQtaEseguita <> dQtaCaricata Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667471341875000, "La quantità eseguita dell'ultima lavorazione (Qta: |" & dQtaEseguita.ToString(oApp.FormatQta) & "|, Riga |" & iRigaa.ToString & "| associata alla riga di CARICO DA PRODUZIONE n° |" & iRiga.ToString & "|) non è uguale alla quantità |" & dQtaCaricata.ToString(oApp.FormatQta) & "| effettivamente caricata in magazzino.")))
                    TestPreSalvaTestmag_CheckSequenzaQtaLavorate = False
                    Exit Function
                End If

            Next

            TestPreSalvaTestmag_CheckSequenzaQtaLavorate = True
            Exit Function

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as an NTSException or only
            ' sent to the user as a remote event.
            If GestErrorCallThrow() Then
                'Providenziale per tracciare il punto d'origine dell'errore e poter associare il giusto pezzo di codice all'errore ritornato dall'utent
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' The temporary tables are cleared on every exit path, including the early returns.
            dttApp1.Clear()
            dttApp2.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Validates warehouses, transaction codes, VAT codes and contropartite on the document rows
    ''' before saving. Blocking errors return False; two of the checks only warn and let the user
    ''' choose whether to go on.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckContropartite() As Boolean
        Dim drrAppEC() As System.Data.DataRow = Nothing
        Dim dttApp1 As System.Data.DataTable = New System.Data.DataTable
        Dim e As NTSEventArgs = Nothing
        Dim dttGroupBy As System.Data.DataTable = New System.Data.DataTable

        Dim i As Integer = 0
        Dim oGroupBy As CLEGROUPBY = Nothing

        Dim bRifBoi As Boolean = False

        Try

            ' A single filter catches every warehouse or transaction-code anomaly: the same
            ' warehouse on both sides, the same transaction code on both sides, a second
            ' transaction code set without a second warehouse or the reverse, or ec_causale2
            ' differing from xxo_causec. Only the first matching row is named in the message.
            drrAppEC = dttEC.Select("ec_magaz = ec_magaz2 OR ec_causale = ec_causale2 OR (ec_causale2 > 0 AND ec_magaz2 = 0) OR (ec_causale2 = 0 AND ec_magaz2 > 0) OR (xxo_causec <> ec_causale2)")

            If drrAppEC.Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667200696250000, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) possiede u più anomalie sui campi magazzini e/o causali. Verificare:" & vbNewLine & vbNewLine & " - Codice causale 2 diversa dalla causale secondaria del codice causale 1;" & vbNewLine & " - Codice magazzino 1 uguale al codice magazzino 2;" & vbNewLine & " - Codice causale 1 uguale al codice causale 2;" & vbNewLine & " - Codice causale 2 diversa da 0 e codice magazzino 2 uguale a 0;" & vbNewLine & " - Codice magazzino 2 diverso da 0 e codice causale 2 uguale a 0.")))
                Return False
            End If

            ' Any row with a non-zero price needs both a contropartita and a VAT code. For
            ' example, ec_prezzo 5 with ec_codiva 0 blocks the save.
            drrAppEC = dttEC.Select("ec_prezzo <> 0 AND (ec_controp = 0 OR ec_codiva = 0)")

            If drrAppEC.Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667203774375000, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) possiede il Codice IVA e/o Contropartita pari a 0.")))
                Return False
            End If

            ' Documents of type "W" skip both of the following prompts.
            If dttET.Rows(0)("et_tipork").ToString <> "W" Then

                ' The analytical-account checks run only when bit 128 of lModuliDittaDitt is set.
                If (lModuliDittaDitt And 128) <> 0 Then

                    drrAppEC = dttEC.Select("ec_prezzo <> 0 AND xxo_testci <> ' ' AND ec_contocontr = 0")

                    If drrAppEC.Length > 0 Then
                        ' This is a yes/no question, not an error. Any reply other than "YES"
                        ' stops the save.
                        e = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128667211048750000, "Attenzione!" & vbNewLine & "Esistono righe, nel corpo del documento, che posseggono il Conto contropartita pari a 0 mentre la causale di magazzino lo richiede." & vbNewLine & "La prima riga trovata è la N°|" & drrAppEC(0)("ec_riga").ToString & "| (articolo |" & drrAppEC(0)("ec_codart").ToString & "|)" & vbNewLine & "Si consiglia di utilizzare un Codice contropartita che possegga il Conto di contabilità analitica." & vbNewLine & "Proseguire ugualmente?"))
                        ThrowRemoteEvent(e)
                        If e.RetValue <> "YES" Then
                            Return False
                        End If
                    End If

                    ' The same prompt as above, this time driven by the second transaction code's
                    ' flag, xxo_testci2.
                    drrAppEC = dttEC.Select("ec_prezzo <> 0 AND xxo_testci2 <> ' ' AND ec_contocontr = 0")

                    If drrAppEC.Length > 0 Then
                        e = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 131002798781847710, "Attenzione!" & vbNewLine & "Esistono righe, nel corpo del documento, che posseggono il Conto contropartita pari a 0 mentre la causale di magazzino 2 lo richiede." & vbNewLine & "La prima riga trovata è la N°|" & drrAppEC(0)("ec_riga").ToString & "| (articolo |" & drrAppEC(0)("ec_codart").ToString & "|)" & vbNewLine & "Si consiglia di utilizzare un Codice contropartita che possegga il Conto di contabilità analitica." & vbNewLine & "Proseguire ugualmente?"))
                        ThrowRemoteEvent(e)
                        If e.RetValue <> "YES" Then
                            Return False
                        End If
                    End If

                End If

            End If

            ' Type "T" documents also check the unload rows in dttECIMP and the processing rows in
            ' dttLAVCENT. Here a missing account is a hard error rather than a prompt.
            If dttET.Rows(0)("et_tipork").ToString = "T" Then

                drrAppEC = dttECIMP.Select("ec_prezzo <> 0 AND (ec_controp = 0 OR ec_codiva = 0)")

                If drrAppEC.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667215821250000, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| di SCARICO DI PRODUZIONE, associata alla riga |" & drrAppEC(0)("ec_prriga").ToString & "| del CARICO DI PRODUZIONE, (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) possiede il Codice IVA e/o Contropartita pari a 0.")))
                    Return False
                End If

                If (lModuliDittaDitt And 128) <> 0 Then

                    drrAppEC = dttECIMP.Select("ec_prezzo <> 0 AND xxo_testci <> ' ' AND ec_contocontr = 0")

                    If drrAppEC.Length > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667216927968750, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| di SCARICO DI PRODUZIONE, associata alla riga |" & drrAppEC(0)("ec_prriga").ToString & "| del CARICO DI PRODUZIONE, (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) possiede il Conto contropartita pari a 0 mentre la causale di magazzino lo richiede." & vbNewLine & "Utilizzare un Codice contropartita che possiede il Conto di contabilità analitica.")))
                        Return False
                    End If
                End If

                ' This check is gated on bit 128 of lModuliSupDittaDitt and on the xxo_codcacadd
                ' field, instead of the flags used above.
                If (lModuliSupDittaDitt And 128) <> 0 Then

                    drrAppEC = dttECIMP.Select("ec_prezzo <> 0 AND xxo_codcacadd <> 0 AND ec_contocontr = 0")

                    If drrAppEC.Length > 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270509605878906, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| di SCARICO DI PRODUZIONE, associata alla riga |" & drrAppEC(0)("ec_prriga").ToString & "| del CARICO DI PRODUZIONE, (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) possiede il Conto contropartita pari a 0 mentre la causale di magazzino lo richiede." & vbNewLine & "Utilizzare un Codice contropartita che possiede il Conto di contabilità analitica.")))
                        Return False
                    End If

                End If

                ' Every processing row needs a contropartita, whatever its price.
                drrAppEC = dttLAVCENT.Select("lce_controp = 0")

                If drrAppEC.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667216917187500, "La riga di LAVORAZIONE |" & drrAppEC(0)("lce_rigaa").ToString & "|, associata alla riga |" & drrAppEC(0)("lce_riga").ToString & "| del CARICO DI PRODUZIONE, (articolo |" & drrAppEC(0)("lce_codart").ToString & "|) possiede il Codice contropartita o il Conto contropartita pari a 0.")))
                    Return False
                End If

            End If

            ' Loads the company's ANADITAC record into dttApp1. If no row comes back, the
            ' competence-period check is skipped.
            oCldBoll.ValCodiceDb(strDittaCorrente, strDittaCorrente, "ANADITAC", "S", "", dttApp1, "", "", "")

            If dttApp1.Rows.Count > 0 Then

                ' The flag ac_flrifboi set to "S" turns on the check of economic competence
                ' periods.
                If NTSCStr(dttApp1.Rows(0)("ac_flrifboi")) = "S" Then 'Quando l'azienda gestice i periodi economici

                    oGroupBy = New CLEGROUPBY
                    dttGroupBy.Clear()

                    ' Collects, one per contropartita, the rows whose start date is not before
                    ' their end date. A row with ec_datini equal to ec_datfin is included here.
                    If Not oGroupBy.NTSGroupBy(dttEC, dttGroupBy, "ec_controp, ec_codart", "ec_datini >= ec_datfin", "ec_controp") Then
                        Return False
                    End If

                    For i = 0 To dttGroupBy.Rows.Count - 1
                        ' Rows with article code "D" are left out of the period check.
                        If NTSCStr(dttGroupBy.Rows(i)("ec_codart")) <> "D" Then

                            ' bRifBoi is read after this call; if it is True, this contropartita's
                            ' account requires a valid competence period.
                            If Not oCldBoll.SalvaDocumentoTestDataComp(strDittaCorrente, NTSCInt(dttGroupBy.Rows(i)("ec_controp")), (lModuliDittaDitt And 128) <> 0, bRifBoi) Then
                                Return False
                            End If

                            If bRifBoi Then

                                ' Selects the rows again with the same conditions, to find the
                                ' first offending row for this contropartita so it can be named in
                                ' the message.
                                drrAppEC = dttEC.Select("ec_codart <> 'D' AND ec_datini >= ec_datfin AND ec_controp = " & NTSCInt(dttGroupBy.Rows(i)("ec_controp")).ToString)

                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667211955781250, "La riga |" & drrAppEC(0)("ec_riga").ToString & "| (articolo |" & drrAppEC(0)("ec_codart").ToString & "|) " & vbNewLine & "possiede una contropartita il cui codice conto (di CG e/o CA) richiede obbligatoriamente l'indicazione di un periodo competenza economica valido " & vbNewLine & "('Data inizio comp. economica' deve essere inferiore alla 'data fine comp. economica')")))
                                Return False

                            End If

                        End If
                    Next

                End If

            End If

            ' Reached only when every blocking check passed and the user answered "YES" to any
            ' warning shown.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                'Providenziale per tracciare il punto d'origine dell'errore e poter associare il giusto pezzo di codice all'errore ritornato dall'utent
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' dttApp1 holds the company record only for the duration of this call.
            dttApp1.Clear()
        End Try

    End Function

End Class
