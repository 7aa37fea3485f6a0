' Saves, updates or deletes the document held in the shared dataset: the header table dttET, the
' row tables dttEC and dttECIMP, and dttETC. It runs checks and recalculations on these in-memory
' tables, then passes dsShared to oCldBoll.SalvaDocumento to write it. strState picks the flow:
' "D" takes the deletion path, which first checks and cancels the linked accounting registrations
' through oCleComm. Any other state recalculates totals, release quantities, payment deadlines and
' PVR data, and "N" also sets creation data. After a successful write it releases the document
' lock, cleans up or creates picking data, raises alerts and may run the Pnfa processing for the
' document; on failure it restores the fields it changed so the save can be retried.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region " SalvaDocumento "
    ''' <summary>
    ''' Returns the result of oCldBoll.SalvaDocumento, or False as soon as any check or step before
    ''' it fails; every early Return still passes through the Finally block.
    ''' </summary>
    Public Overridable Function SalvaDocumento(ByVal strState As String) As Boolean
        Dim bRet As Boolean = False
        Dim i As Integer
        Dim i2 As Integer
        Dim dtsTemp As DataTable
        Dim dtsCCF As DataTable

        Dim bForceRecalcRiga As Boolean
        Dim bCheckeScad As Boolean
        Dim bChiamatoCA As Boolean
        Dim bSalvaRegistro As Boolean
        Dim oEventPreSaveTestMag As NTSEventArgs
        Dim lDecPagaDoc As Integer
        Dim lNumEscomp As Integer
        Dim dtmNow As Date
        Dim strOpnome As String
        Dim strPvr As String
        Dim strRet As String = ""
        Dim oParamSalvaDocumento As CLELBMENU.OutTestata

        Dim strTipoRegPvr As String = ""

        Dim decTRata As Decimal
        Dim decTEse As Decimal
        Dim decTRataval As Decimal
        Dim decTEseval As Decimal

        ' Keeps the original timestamp and operator so they can be put back if the write fails
        ' (after the write and in the Catch).
        dtmNow = NTSCDate(dttET.Rows(0)("et_ultagg"))
        strOpnome = NTSCStr(dttET.Rows(0)("et_opnome"))

        lDecPagaDoc = 0
        dtsCCF = New DataTable()

        bSalvaRegistro = False
        strPvr = ""
        i = 0
        bChiamatoCA = False

        oParamSalvaDocumento = Nothing

        decTRata = 0 : decTEse = 0
        decTRataval = 0 : decTEseval = 0

        bCheckeScad = False
        oEventPreSaveTestMag = Nothing
        bForceRecalcRiga = False
        lNumEscomp = 0
        dtsTemp = New DataTable()
        i2 = 0

        Try
            Dim oEvent As NTSEventArgs

            ' Read once here and used by the PVR step further down.
            strTipoRegPvr = dttET.Rows(0)("et_tipork").ToString

            ' Only existing documents are checked here: retail-generated or locked documents are
            ' rejected before any table is touched.
            If Not bNew Then
                If bDocRetail Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128832251204278000, "Documenti generati con il modulo RETAIL non possono essere salvati e/o cancellati con questo programma")))
                    Return False
                End If
                If bDocumentLockNoSave Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129176049337099610, "Il documento non può essere modificato/cancellato perchè (come avvisato in apertura documento) un altro operatore lo aveva già in consultazione/modifica. E' possibile solo ripristinare")))
                    Return False
                End If
            End If
            ' The timestamp check runs for every state, including deletion, before any field is
            ' changed.
            If Not CheckTimeStamp(strState) Then
                Return False
            End If
            If strState = "D" Then
                If Not TestPreCancellaTestmag() Then
                    Return False
                End If
            Else
                ' The spese flag is cleared before OkTestata and CalcolaTotali run, so both see
                ' the changed header.
                If SpeseIncSoloSuPrimaFatt() Then
                    dttET.Rows(0)("et_flspinc") = "N"
                End If

                If Not OkTestata() Then Return False

                ' oParamSalvaDocumento is still Nothing at this point.
                If Not CalcolaTotali(oParamSalvaDocumento) Then Return False

                ' The flag is cleared at the top of each pass, so the loop ends unless something
                ' during that pass sets it again; each pass reruns the release update and the
                ' magazzino pre-save test.
                While True
                    bSalvaRicalcolaDisimpegno = False

                    If Not AggiornaDisimpegno() Then
                        Return False
                    End If

                    If Not TestPreSalvaTestmag() Then
                        Return False
                    End If

                    ' The inner state test always holds in this branch. A failed split aborts only
                    ' for an existing document; a new document carries on.
                    If bSpezzaDocArt62Deterior AndAlso strState <> "D" Then
                        If Not SpezzaDocArt62() AndAlso Not bNew Then
                            Return False
                        End If
                    End If

                    If Not bSalvaRicalcolaDisimpegno Then
                        Exit While
                    End If
                End While

                ' AcceptChanges marks every row of the shared dataset as unchanged after the
                ' payment-form recalculation.
                CambiaFormaDiPagamento(False)
                dsShared.AcceptChanges()

                ' Carico l'oggetto decimali pagamento
                oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0)("et_codpaga")).ToString, strDittaCorrente, "TABPAGA", "N", "", dtsCCF, "", "", "")
                ' dtsCCF is cleared right after the read, because the same table is reused for
                ' later lookups.
                lDecPagaDoc = NTSCInt(dtsCCF.Rows(0)("tb_decpaga"))
                dtsCCF.Clear()

                If Not AggSpeaccRiga() Then
                    Return False
                End If
                dsShared.AcceptChanges()

                With dttET.Rows(0)
                    ' The movement update gets the document key (type, year, series, number) plus
                    ' date and account; a failure stops the save before any write.
                    If Not AggMovcla(.Item("et_tipork").ToString, NTSCInt(.Item("et_anno")), .Item("et_serie").ToString, NTSCInt(.Item("et_numdoc")), bTmp501, NTSCDate(.Item("et_datdoc")), NTSCInt(.Item("et_conto"))) Then
                        Return False
                    End If
                End With

                ' bSalvaRegistro is set only for a new "L" or "J" document with auto numbering
                ' "S", a non-zero et_nregiva that matches nRegiva or nRegiva 0, and unchanged
                ' protocol number and alfpro. Example: nRegiva 0 and et_nregiva 3 sets nRegiva to
                ' 3 and the flag to True.
                If bNew And (nRegiva = NTSCInt(dttET.Rows(0)("et_nregiva")) Or nRegiva = 0) And NTSCInt(dttET.Rows(0)("et_nregiva")) <> 0 And _
                   lNumprot = NTSCInt(dttET.Rows(0)("et_numprot")) And strAlfpro = NTSCStr(dttET.Rows(0)("et_alfpro")) And _
                   strAutoNumProt = "S" And (dttET.Rows(0)("et_tipork").ToString = "L" Or dttET.Rows(0)("et_tipork").ToString = "J") Then
                    nRegiva = NTSCInt(dttET.Rows(0)("et_nregiva"))
                    bSalvaRegistro = True
                End If

                'Salvo la stringa del pvr nei dati aggiuntivi
                If bGestPVR And (strTipoRegPvr = "A" Or strTipoRegPvr = "L") Then
                    ' The PVR string is split across two fields: the first 30 characters go to
                    ' et_andescr2 and the rest, from character 31, to et_anindir; a 45-character
                    ' string gives 30 and 15.
                    strPvr = CalcolaStringaPVR()
                    dttET.Rows(0)("et_andescr2") = Left(strPvr, 30)
                    dttET.Rows(0)("et_anindir") = Mid(strPvr, 31)
                End If

                ' When bit 1 of et_ccambiati is set, the existing deadlines are kept. Otherwise,
                ' unless the document comes from retail, all 8 slots are reset and recomputed.
                ' Example: et_ccambiati 3 keeps them, 2 recomputes them.
                If (NTSCInt(dttET.Rows(0)("et_ccambiati")) And 1) <> 0 Then
                Else
                    If Not bDocDaRetail Then
                        ' Slots are numbered 1 to 8 in the column names, e.g. et_datsca_1 to
                        ' et_datsca_8; the date is set to DBNull, not to a zero date.
                        For i = 1 To 8
                            dttET.Rows(0)("et_tippaga_" & i.ToString) = 0
                            dttET.Rows(0)("et_datsca_" & i.ToString) = DBNull.Value
                            dttET.Rows(0)("et_impsca_" & i.ToString) = 0
                            dttET.Rows(0)("et_impscav_" & i.ToString) = 0
                        Next
                        If Not CalcolaScadenzeStandard(False) Then Return False
                    End If
                End If
            End If
            If strState <> "D" Then
                ' A True result raises the "SCHEDATRAS:" event; a False result with bChiamatoCA
                ' set aborts the save.
                If CheckAperturaSchetrasp(True, bChiamatoCA) Then
                    ThrowRemoteEvent(New NTSEventArgs("SCHEDATRAS:", ""))
                Else
                    If bChiamatoCA Then Return False
                End If
            End If

            ' The new timestamp is copied to every row of dttEC and dttECIMP so the rows carry the
            ' same et_ultagg as the header.
            dttET.Rows(0)("et_ultagg") = DateTime.Now
            ' The operator name is left as it was when importing from picking or when the document
            ' comes from retail.
            If Not bInImportDaPicking And Not bDocDaRetail Then dttET.Rows(0)("et_opnome") = oApp.User.Nome

            For Each dtr As DataRow In dttEC.Rows
                dtr("ec_ultagg") = dttET.Rows(0)("et_ultagg")
            Next
            dttEC.AcceptChanges()
            If dttECIMP Is Nothing = False Then
                For Each dtr As DataRow In dttECIMP.Rows
                    dtr("ec_ultagg") = dttET.Rows(0)("et_ultagg")
                Next
                dttECIMP.AcceptChanges()
            End If

            ' Starts from a bit test on lModuliSupDittaDitt, then is narrowed by the fiscal-year
            ' check for the document date; the result is passed to the write call.
            bCheckeScad = ((lModuliSupDittaDitt And 128) <> 0)
            If bCheckeScad Then bCheckeScad = oCldBoll.CheckEsercizioInCa2(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString)

            ' For proforma documents, ec_ornum is moved into ec_commen and zeroed.
            ' bForceRecalcRiga records the swap so it can be undone if the write fails or an
            ' exception occurs.
            If dttET.Rows(0)("et_proforma").ToString = "S" Then
                bForceRecalcRiga = True
                For i = 0 To dttEC.Rows.Count - 1
                    dttEC.Rows(i)("ec_commen") = dttEC.Rows(i)("ec_ornum")
                    dttEC.Rows(i)("ec_ornum") = 0
                Next
                dttEC.AcceptChanges()
            End If

            If strState = "N" Then
                SettaDatiCreazione()
            End If

            ' For type "W", the tm_scostp column is removed from dttETC when it exists.
            If NTSCStr(dttETC.Rows(0)("tm_tipork")) = "W" AndAlso dttETC.Columns.Contains("tm_scostp") Then
                dttETC.Columns.Remove("tm_scostp")
            End If
            If strState = "D" Then
                ' Runs only when et_datregef is not blank. Each of the three registrations
                ' (et_numregom, et_numrgin, et_numregef) is tested on that same date, and zero
                ' numbers are skipped.
                If (bCancellaRegCG Or ChiamaPnfa()) And NTSCStr(dttET.Rows(0)("et_datregef")).Trim <> "" Then
                    If NTSCInt(dttET.Rows(0)("et_numregom")) <> 0 Then
                        dtsTemp.Clear()
                        ' On failure, strRet is shown only when it holds text, and the deletion
                        ' stops.
                        If Not oCleComm.TestPreCancellaRegistrazioneEx(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, NTSCInt(dttET.Rows(0)("et_numregom")), "N", False, strRet, dtsTemp) Then
                            If strRet <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strRet))
                            End If
                            Return False
                        End If
                    End If
                    If NTSCInt(dttET.Rows(0)("et_numrgin")) <> 0 Then
                        dtsTemp.Clear()
                        If Not oCleComm.TestPreCancellaRegistrazioneEx(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, NTSCInt(dttET.Rows(0)("et_numrgin")), "N", False, strRet, dtsTemp) Then
                            If strRet <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strRet))
                            End If
                            Return False
                        End If
                    End If
                    If NTSCInt(dttET.Rows(0)("et_numregef")) <> 0 Then
                        dtsTemp.Clear()
                        ' When the main registration cannot be cancelled, the code tries to clear
                        ' the blocking deadlines held in dtsTemp. It drops the rows settled by the
                        ' om and rgin registrations on the same date, then the rows settled by
                        ' their own registration.
                        If Not oCleComm.TestPreCancellaRegistrazioneEx(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, NTSCInt(dttET.Rows(0)("et_numregef")), "N", False, strRet, dtsTemp) Then
                            If NTSCInt(dttET.Rows(0)("et_numregom")) <> 0 Then
                                Dim drowCancel() As DataRow = dtsTemp.Select("sc_flsaldato = 'S' AND sc_dtsaldato = " & _
                                                         CDataSQL(NTSCDate(dttET.Rows(0)("et_datregef"))) & " AND sc_rgsaldato = " & _
                                                         NTSCInt(dttET.Rows(0)("et_numregom")))
                                For Each dRow As DataRow In drowCancel
                                    dRow.Delete()
                                Next
                                dtsTemp.AcceptChanges()
                            End If

                            If NTSCInt(dttET.Rows(0)("et_numrgin")) <> 0 Then
                                Dim drowCancel() As DataRow = dtsTemp.Select("sc_flsaldato = 'S' AND sc_dtsaldato = " & _
                                                         CDataSQL(NTSCDate(dttET.Rows(0)("et_datregef"))) & " AND sc_rgsaldato = " & _
                                                         NTSCInt(dttET.Rows(0)("et_numrgin")))
                                For Each dRow As DataRow In drowCancel
                                    dRow.Delete()
                                Next
                                dtsTemp.AcceptChanges()
                            End If

                            Dim rowDel() As DataRow = dtsTemp.Select("sc_flsaldato = 'S' AND sc_dtsaldato = sc_datreg AND sc_rgsaldato = sc_numreg")
                            For Each dRow As DataRow In rowDel
                                dRow.Delete()
                            Next
                            dtsTemp.AcceptChanges()

                            ' Any remaining row with sc_codincdiff > 0 or sc_tippaga > 2 blocks
                            ' the deletion.
                            If dtsTemp.Select("sc_codincdiff > 0 or sc_tippaga > 2").Length > 0 Then
                                If strRet <> "" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                End If
                                Return False
                            End If

                            'Recupero il numero della partita giroconto per le operazioni che andrò a fare
                            oCldBoll.ValCodiceDb("1", strDittaCorrente, "TABPECG", "N", "", dtsCCF, "", "", "")
                            If dtsCCF.Rows.Count > 0 Then
                                i2 = oCldBoll.TrovaContoDaContrEConto(strDittaCorrente, NTSCInt(dtsCCF.Rows(0)("tb_contreff")), NTSCInt(dtsCCF.Rows(0)("tb_coneff")))
                            End If
                            dtsCCF.Clear()

                            'Imposto gli scadenziari da rimanere saldati a valle della cancellazione in sql
                            If i2 = 0 Then
                                If strRet <> "" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                End If
                                Return False
                            Else
                                ' For each remaining deadline, GetScadEffetti looks for the
                                ' matching effect on account i2. With no match, a settled row
                                ' aborts and an unsettled one has its settlement cleared. With a
                                ' match, a settled effect aborts; otherwise the row is pointed at
                                ' the effect's registration, which must then pass its own
                                ' pre-cancel test.
                                For Each drowSave As DataRow In dtsTemp.Rows
                                    If Not oCldBoll.GetScadEffetti(strDittaCorrente, i2, NTSCInt(drowSave("sc_annpar")), NTSCStr(drowSave("sc_alfpar")), _
                                                          NTSCInt(drowSave("sc_numpar")), NTSCInt(drowSave("sc_numrata")), dtsCCF) Then
                                        If strRet <> "" Then
                                            ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                        End If
                                        Return False
                                    Else
                                        If dtsCCF.Rows.Count = 0 Then
                                            If NTSCStr(drowSave("sc_flsaldato")) = "S" Then
                                                If strRet <> "" Then
                                                    ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                                End If
                                                Return False
                                            Else
                                                drowSave("sc_flsaldato") = DBNull.Value
                                                drowSave("sc_rgsaldato") = 0
                                            End If
                                        Else
                                            If NTSCStr(dtsCCF.Rows(0)("sc_flsaldato")) = "S" Then
                                                If strRet <> "" Then
                                                    ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                                End If
                                                Return False
                                            Else
                                                drowSave("sc_dtsaldato") = NTSCDate(dtsCCF.Rows(0)("sc_datreg"))
                                                drowSave("sc_rgsaldato") = NTSCInt(dtsCCF.Rows(0)("sc_numreg"))
                                            End If
                                        End If
                                        If NTSCInt(drowSave("sc_rgsaldato")) <> 0 Then
                                            If Not oCleComm.TestPreCancellaRegistrazione(strDittaCorrente, NTSCDate(drowSave("sc_dtsaldato")).ToShortDateString, _
                                                                                                           NTSCInt(drowSave("sc_rgsaldato")), "N", False, "") Then
                                                If strRet <> "" Then
                                                    ThrowRemoteEvent(New NTSEventArgs("", strRet))
                                                End If
                                                Return False
                                            End If
                                        End If
                                    End If
                                Next
                                dtsTemp.AcceptChanges()
                            End If
                        End If
                    End If

                    ' Registrations that settled the deadlines are cancelled first, then the three
                    ' document registrations in the order om, rgin, ef; each failure aborts.
                    For Each row As DataRow In dtsTemp.Rows
                        If NTSCStr(row("sc_dtsaldato")) <> "" Then
                            If Not oCleComm.CancellaRegistrazione(strDittaCorrente, NTSCDate(row("sc_dtsaldato")).ToShortDateString, _
                                                                                    NTSCInt(row("sc_rgsaldato")), "N") Then
                                Return False
                            End If
                        End If
                    Next
                    If Not oCleComm.CancellaRegistrazione(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, _
                                                                            NTSCInt(dttET.Rows(0)("et_numregom")), "N") Then
                        Return False
                    End If
                    If Not oCleComm.CancellaRegistrazione(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, _
                                                                            NTSCInt(dttET.Rows(0)("et_numrgin")), "N") Then
                        Return False
                    End If
                    If Not oCleComm.CancellaRegistrazione(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString, _
                                                                            NTSCInt(dttET.Rows(0)("et_numregef")), "N") Then
                        Return False
                    End If
                    ' After the cancellations the document is marked as not accounted, and strRet
                    ' is emptied so messages from the tests above are not shown.
                    dttET.Rows(0)("et_flcont") = "N"
                    strRet = ""
                End If
            End If

            ' Writes dsShared. The flags passed include bit tests on lModuliDittaDitt and
            ' lModuliSupDittaDitt; strRet is checked afterwards for a message to show.
            bRet = oCldBoll.SalvaDocumento(dsShared, strState, bModPM, bModTCO, bProgrCambiato, bNuovoDaImportExport, dtInizEser, bCarProdInAvlavp, bSalvaRegistro, strRet, bCheckeScad, ((lModuliDittaDitt And 134217728) <> 0), bTerzista, strNetProDB, bFlagRielabFattDiffSuVariazioneDDT, ((lModuliSupDittaDitt And 2097152) <> 0), bCollega_MG_DI)

            ' On success the header change flag is cleared. On failure the proforma swap is
            ' reversed and the old timestamp and operator are put back on the header and on all
            ' rows.
            If bRet Then
                bHasChangesET = False
                bForceRecalcRiga = False
            Else
                If bForceRecalcRiga Then
                    bForceRecalcRiga = False
                    For i = 0 To dttEC.Rows.Count - 1
                        dttEC.Rows(i)("ec_ornum") = dttEC.Rows(i)("ec_commen")
                        dttEC.Rows(i)("ec_commen") = 0
                    Next
                    dttEC.AcceptChanges()
                End If
                dttET.Rows(0)("et_ultagg") = dtmNow
                dttET.Rows(0)("et_opnome") = strOpnome

                For Each dtr As DataRow In dttEC.Rows
                    dtr("ec_ultagg") = dtmNow
                Next
                dttEC.AcceptChanges()
                If dttECIMP Is Nothing = False Then
                    For Each dtr As DataRow In dttECIMP.Rows
                        dtr("ec_ultagg") = dtmNow
                    Next
                    dttECIMP.AcceptChanges()
                End If
            End If

            ' A message starting with "*N*" has the prefix removed and triggers CambiaNumdoc for
            ' the current number before being shown; "*N*abc" shows "abc".
            If strRet <> "" Then
                If strRet.Substring(0, 3) = "*N*" Then
                    strRet = strRet.Substring(3)
                    CambiaNumdoc(dsShared, dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_numdoc")), "", 0, False)
                End If
                ThrowRemoteEvent(New NTSEventArgs("", strRet))
            End If

            If bRet Then
                ' The date and account of a new document are kept in fields after the save.
                If bNew Then
                    dtDataNewDoc = NTSCDate(dttET.Rows(0)("et_datdoc"))
                    lContoNewDoc = NTSCInt(dttET.Rows(0)("et_conto"))
                End If

                ' The document lock is released only after a successful write.
                DocumentLockRemove()

                ' Deleting a "W" document with a picking id removes the file named PIK plus the
                ' 9-digit id plus .PIK, e.g. id 42 gives "PIK000000042.PIK"; errors from Kill are
                ' ignored.
                If strState = "D" And dttET.Rows(0)("et_tipork").ToString = "W" And NTSCInt(dttET.Rows(0)("et_idpick")) <> 0 Then
                    If DirectCast(oCleComm, CLELBMENU).GetPikDir() <> "" Then
                        Try
                            Kill(DirectCast(oCleComm, CLELBMENU).GetPikDir() & "PIK" & NTSCInt(dttET.Rows(0)("et_idpick")).ToString("000000000") & ".PIK")
                        Catch ex As Exception
                        End Try
                    End If
                    If (lModuliSupDittaDitt And 4) <> 0 Then
                        ' The picking tables are deleted only when tb_chiuso is "G" or "S"; any
                        ' other state only shows a warning and the tables stay.
                        oCldBoll.StatoPickingRicevimento(strDittaCorrente, NTSCInt(dttET.Rows(0)("et_idpick")), dtsCCF)
                        If dtsCCF.Rows.Count <> 0 Then
                            If NTSCStr(dtsCCF.Rows(0)("tb_chiuso")) = "G" Or NTSCStr(dtsCCF.Rows(0)("tb_chiuso")) = "S" Then
                                oCldBoll.CancellaTabellePickingRicevimento(strDittaCorrente, NTSCInt(dttET.Rows(0)("et_idpick")))
                            Else
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128872239266857867, "La nota di prelievo non sembra allineata con il picking. Il picking non verrà cancellato")))
                            End If
                            dtsCCF.Clear()
                        End If
                    End If
                End If

                ' For "L" and "M" deletions only tb_chiuso "S" allows removing the picking tables.
                If strState = "D" And (dttET.Rows(0)("et_tipork").ToString = "L" Or dttET.Rows(0)("et_tipork").ToString = "M") Then
                    If (lModuliSupDittaDitt And 4) <> 0 Then
                        oCldBoll.StatoPickingRicevimento(strDittaCorrente, NTSCInt(dttET.Rows(0)("et_idpick")), dtsCCF)
                        If dtsCCF.Rows.Count <> 0 Then
                            If NTSCStr(dtsCCF.Rows(0)("tb_chiuso")) = "S" Then
                                oCldBoll.CancellaTabellePickingRicevimento(strDittaCorrente, NTSCInt(dttET.Rows(0)("et_idpick")))
                            Else
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128872841332073036, "La nota di prelievo non sembra allineata con il picking. Il picking non verrà cancellato")))
                            End If
                            dtsCCF.Clear()
                        End If
                    End If
                End If

                'è bene lanciare il filtro dopo aver definitivamente (anche cancelle) scritto i dati delle tabelle.
                If bRet And bGestAlert And strState <> "D" Then
                    AlertSottoCosto()
                    ' The accounted-document alert is raised only on update ("U") when et_flcont
                    ' is "S".
                    If strState = "U" And dttET.Rows(0)("et_flcont").ToString = "S" Then AlertContabilizzato()
                End If

                'adesso che ho finito di gestire un ordine creo il picking
                If dttET.Rows(0)("et_tipork").ToString = "W" And strState <> "D" And Not bInImportDaPicking Then
                    If (lModuliExtDittaDitt And 64) <> 0 Or (lModuliSupDittaDitt And 4) <> 0 Then
                        If bCreaFilePick Then
                            If dttET.Rows(0)("et_flevas").ToString = "N" Then
                                If dttET.Rows(0)("et_vistato").ToString <> "S" And NTSCInt(dttET.Rows(0)("et_idpick")) = 0 Then
                                    Dim bDoPick As Boolean = False
                                    ' The user is asked first unless the caller is "BERMPICK",
                                    ' which always generates the picking.
                                    If strProgChiamante <> "BERMPICK" Then
                                        oEventPreSaveTestMag = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 129658225390282636, "Generare il file di picking?"))
                                        ThrowRemoteEvent(oEventPreSaveTestMag)
                                        If oEventPreSaveTestMag.RetValue = "YES" Then
                                            bDoPick = True
                                        End If
                                    Else
                                        bDoPick = True
                                    End If
                                    If bDoPick Then
                                        DirectCast(oCleComm, CLELBMENU).CreaPicking("BSVEBOLL", strDittaCorrente, dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), _
                                                                                    dttET.Rows(0)("et_serie").ToString, NTSCInt(dttET.Rows(0)("et_numdoc")), NTSCInt(dttET.Rows(0)("et_idpick")), False, False)
                                    End If
                                ElseIf NTSCInt(dttET.Rows(0)("et_idpick")) <> 0 And Not bInCreaDocDaGnor Then
                                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129967712049375000, "Il picking non può essere generato in quanto risulta già generato precedentemente.")))
                                ElseIf dttET.Rows(0)("et_vistato").ToString = "S" And Not bInCreaDocDaGnor Then
                                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129967711782187500, "Non è possibile generare il picking sulle note di prelievo vistate.")))
                                End If
                            End If
                        End If
                    End If
                End If

            End If

            ' The result is set before the post-save steps, so an exception from them does not
            ' trigger the restore in the Catch.
            SalvaDocumento = bRet

            ' Runs only with no message, a successful save, ChiamaPnfa true, state "N" or "U", a
            ' document type among the listed characters and a positive number.
            If strRet = "" And bRet And ChiamaPnfa() And (strState = "N" Or strState = "U") And "ADNEFISPLKJ(£".Contains(NTSCStr(dttET.Rows(0)("et_tipork"))) And NTSCInt(dttET.Rows(0)("et_numdoc")) > 0 Then
                'Ricerco Escompensazione per data documento
                Dim dttSerie As DataTable = Nothing
                oCldBoll.EscompFromDate(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datdoc")), lNumEscomp, dttSerie)

                'Generazione nuovo file di appoggio per Pnfa
                If CreaPnfa() And lNumEscomp <> 0 Then
                    oClePnfa.ElaboraSingoloDoc(strDittaCorrente, NTSCStr(dttET.Rows(0)("et_tipork")), NTSCInt(dttET.Rows(0)("et_anno")), NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc")), _
                                               NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString, lNumEscomp, strState = "U")

                    ' When processing logged messages, the user may open the log file through the
                    ' CALL_PROCESSSTART event.
                    If oClePnfa.LogError Then
                        oEvent = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 127940796626250000, "Esistono dei messaggi nel file di log del programma di contabilizzazione. Visualizzare il file?"))
                        ThrowRemoteEvent(oEvent)
                        If oEvent.RetValue = "YES" Then
                            ThrowRemoteEvent(New NTSEventArgs("CALL_PROCESSSTART", oClePnfa.LogFileName))
                        End If
                    End If
                End If
            End If

            ' The price comparison alert runs whatever the result of the save.
            AlertConfrontoPrezzi(strState)

            If bRet Then
                ' The deteriorable-articles document is generated only after a successful save.
                GeneraDocumentoArticoliDeteriorabili()
            End If

        Catch ex As Exception
            ' The function value is still False when the exception comes before the result is
            ' assigned, so the proforma swap and the original stamps are restored. The error is
            ' then rethrown or sent as an event, depending on GestErrorCallThrow.
            If Not SalvaDocumento Then
                If bForceRecalcRiga Then
                    bForceRecalcRiga = False
                    For i = 0 To dttEC.Rows.Count - 1
                        dttEC.Rows(i)("ec_ornum") = dttEC.Rows(i)("ec_commen")
                        dttEC.Rows(i)("ec_commen") = 0
                    Next
                    dttEC.AcceptChanges()
                End If
                dttET.Rows(0)("et_ultagg") = dtmNow
                dttET.Rows(0)("et_opnome") = strOpnome
            End If
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, early Returns included: the temporary table is cleared and both
            ' silent flags are reset.
            dtsTemp.Clear()
            oParamSalvaDocumento = Nothing

            bInNuovoDocSilent = False
            bInApriDocSilent = False
        End Try
    End Function

#End Region

End Class
