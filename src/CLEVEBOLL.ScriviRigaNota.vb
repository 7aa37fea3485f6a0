' Builds one or more detail rows in dttCorp from a single source movement row, dtrMovprb.
' ScriviRigaNota first picks the warehouses and causali, from the dttET header or from the row
' itself. It then works out the quantity, colli, evasion flags, VAT code and price. After that it
' either writes one row, or splits the quantity across the balance rows loaded into dttSaldiClav,
' ending with one extra row for any quantity those balances do not cover. Every row goes through
' the same steps: add a blank row, then ScriviRigaNota_InsertInto, ScriviRigaNota_SalvaRiga and
' ScriviRigaNota_InsertMatricole on the last row of dttCorp. bInImportRigheNota is True while
' these rows are written, and the Finally block resets it.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits SytaVan.CLEMGDOCU

#Region " Classes derivate, dichiarazioni variabili e proprieta' "

    '***************************************************************************************
    '
    'Variabile che indica se è stato inserito un kit da ordini/righe di tabelle collegate
    '
    '***************************************************************************************

#End Region

    ''' <summary>
    ''' Returns True once every row is written. It returns False when a unit conversion fails, when
    ''' an identical source/order pair is already in dttCorp, or when a helper returns False. Rows
    ''' added before a False return stay in dttCorp. Only the exception path deletes the last added
    ''' row.
    ''' </summary>
    Public Overridable Function ScriviRigaNota(ByRef dttCorp As DataTable, ByRef dtrMovprb As DataRow, ByRef dtrMovprbTc As DataRow(),
                                           ByVal dSc1 As Decimal, ByVal dSc2 As Decimal, ByVal dScPag As Decimal,
                                           ByVal nMagClav As Integer, ByVal bContoLavoroAttivo As Boolean,
                                           ByVal dQuaDaEva As Decimal, ByVal strFlevasDaeva As String, ByVal strFlevasDaevaPRB As String,
                                           ByVal bTuttoIlResiduo As Boolean, ByVal dtTSMovord As Date, ByVal nCodeseNota As Integer,
                                           ByRef dtrSelord As DataRow, Optional ByVal bDocumentoU As Boolean = False,
                                           Optional ByVal lRifRigaT As Integer = 0) As Boolean
        '# Funzione di scrittura delle righe della nota in formazione appena creata
        '
        ' Parametri in ingresso
        ' - bContoLavoroAttivo= sono in gestione di c.lav.
        ' - bTuttoIlResiduo = se in automatico devo evadere tutto il residuo
        ' - nMagClav=0 se è un articolo normale se <> da zero è un conto lav
        ' - dtrSelOrd =riga dell'ordine
        Dim strTipoBol As String = dttET.Rows(0).Item("et_tipork").ToString
        ' Filled only when the source row carries an order number and the document is not a U
        ' document; it then holds the existing prelievo notes for that order row.
        Dim dttNotePrel As DataTable = Nothing
        Dim nCodiva As Integer = 0
        ' Receives the TABCAUM lookup for nCausaleBol and is cleared right after use.
        Dim dttCaum As New DataTable
        Dim strTCaliqu As String = ""
        Dim strMsgErr As String = ""
        ' While True, the Catch block deletes the last row of dttCorp. It is set just before each
        ' row is added and reset only after all rows are done.
        Dim bRigaCommentoInserita As Boolean = False
        ' Passed to ScriviRigaNota_SalvaRiga; the Catch reads it to remove the last row of
        ' dttECTC.
        Dim bRigaTCInserita As Boolean = False
        Dim nMagazzino As Integer = 0
        Dim dttSaldiClav As New DataTable
        Dim i As Integer = 0
        Dim lLotto As Integer = 0
        Dim strFind As String = ""
        Dim strCodart As String = ""
        Dim strFlevas As String = ""
        Dim strFlevasDaevaArt As String = ""
        Dim dblQuantum As Decimal = 0
        Dim dblColli As Decimal = 0
        Dim dblQuaArtConvInMS As Decimal = 0
        Dim dblQuantumDaRicavare As Decimal = 0
        Dim strRifRigoAtt As String = ""
        Dim strFindSaldiClav As String = ""
        Dim strFindFlagClLavInterf As String = ""
        Dim dblQuantumIesimo As Decimal = 0
        Dim dblColliIesimo As Decimal = 0
        Dim dblColliDaRicavare As Decimal = 0
        Dim j As Integer = 0
        Dim dblQuaEvadibileArt As Decimal
        Dim dblColliEvadibiliArt As Decimal
        Dim dtrMa As DataRow
        Dim strDateLottoCam As String
        Dim dblQuaArtConvInUMP As Decimal
        Dim dblColliFissi As Decimal
        Dim strFlevasArt As String, strFlevasProc As String
        Dim dblPrezzo, dblPrezzoArr As Decimal

        Try
            Dim nMagBolla As Integer
            Dim nMagBolla2 As Integer
            Dim nCausaleBol As Integer
            Dim nCausaleBol2 As Integer
            ' For U documents the header's et_tipork is replaced by "U".
            If bDocumentoU Then strTipoBol = "U"
            If bDocumentoU Then
                ' Either branch ends with the row's mm_magaz value, because the header value is
                ' taken only when the two are equal. The second warehouse and causale are zero,
                ' and the causale comes from et_causcap.
                If NTSCInt(dtrMovprb.Item("mm_magaz")) = NTSCInt(dttET.Rows(0).Item("et_magimp")) Then
                    nMagBolla = NTSCInt(dttET.Rows(0).Item("et_magimp"))
                Else
                    nMagBolla = NTSCInt(dtrMovprb.Item("mm_magaz"))
                End If
                nMagBolla2 = 0
                nCausaleBol = NTSCInt(dttET.Rows(0).Item("et_causcap"))
                nCausaleBol2 = 0
            Else
                ' bMantieniMagRigheOrdine decides whether both warehouses come from the source row
                ' or from the header.
                If bMantieniMagRigheOrdine Then
                    nMagBolla = NTSCInt(dtrMovprb.Item("mm_magaz"))
                    nMagBolla2 = NTSCInt(dtrMovprb.Item("mm_magaz2"))
                Else
                    nMagBolla = NTSCInt(dttET.Rows(0).Item("et_magaz"))
                    nMagBolla2 = NTSCInt(dttET.Rows(0).Item("et_magaz2"))
                End If
                ' When the causale comes from the header, the second causale is filled below from
                ' the TABCAUM lookup (tb_causec), not from the header.
                If bMantieniCausaliRigheNota Then
                    nCausaleBol = NTSCInt(dtrMovprb.Item("mm_causale"))
                    nCausaleBol2 = NTSCInt(dtrMovprb.Item("mm_causale2"))
                Else
                    nCausaleBol = NTSCInt(dttET.Rows(0).Item("et_causale"))
                End If

                ' The lookup runs in both cases, because the tb_testci mapping below needs it even
                ' when the causali are kept from the row.
                oCldBoll.ValCodiceDb(nCausaleBol.ToString, strDittaCorrente, "TABCAUM", "N", "", dttCaum, "", "", "")
                If dttCaum.Rows.Count > 0 Then
                    If Not bMantieniCausaliRigheNota Then
                        nCausaleBol2 = NTSCInt(dttCaum.Rows(0).Item("tb_causec"))
                    End If
                    ' Maps tb_testci: " " stays " ", "A" or "B" becomes "A", "D" or "E" becomes
                    ' "D". Any other value leaves strTCaliqu at its initial empty value.
                    Select Case dttCaum.Rows(0).Item("tb_testci").ToString
                        Case " "
                            strTCaliqu = " "
                        Case "A", "B"
                            strTCaliqu = "A"
                        Case "D", "E"
                            strTCaliqu = "D"
                    End Select
                Else
                    ' If nCausaleBol has no TABCAUM row, the second causale is zeroed here. With
                    ' bMantieniCausaliRigheNota it is restored from the row just below.
                    strTCaliqu = " "
                    nCausaleBol2 = 0
                End If

                dttCaum.Clear()
                ' Re-reading mm_causale2 after the lookup ensures a missing TABCAUM row cannot
                ' zero the second causale when causali are kept from the row.
                If bMantieniCausaliRigheNota Then
                    nCausaleBol2 = NTSCInt(dtrMovprb.Item("mm_causale2"))
                End If
            End If

            '-- NECESSITO DI VERIFICARE SE L'UTENTE HA MODIFICATO LA QTA EVADIBILI
            If bTuttoIlResiduo = True Then
                ' Residual quantity to evade: for example mm_quant 10 and mm_nprquaeva 4 give 6.
                ' Colli are worked out the same way from mm_colli and mm_nprcoleva.
                dblQuaEvadibileArt = NTSCDec(dtrMovprb.Item("mm_quant")) - NTSCDec(dtrMovprb.Item("mm_nprquaeva"))
                dblColliEvadibiliArt = NTSCDec(dtrMovprb.Item("mm_colli")) - NTSCDec(dtrMovprb.Item("mm_nprcoleva"))

                ' When the whole residual is evaded, the article flag is always "S".
                strFlevasArt = "S"

                ' nCardin counts the row now being processed among the prelievo notes: 1 when
                ' bNew, otherwise 0.
                Dim nCardin As Integer = 0

                '# Setto un contatore che tenga conto
                '# della mia riga temporanea attualmente elaborata
                If bNew Then nCardin = 1

                ' U documents take the flag passed by the caller; other documents derive it from
                ' the order's prelievo notes.
                If bDocumentoU Then
                    strFlevasProc = strFlevasDaeva
                Else
                    ' Without an order reference (mm_ornum 0) the row's own mm_salcon is used.
                    If NTSCInt(dtrMovprb.Item("mm_ornum")) = 0 Then
                        strFlevasProc = dtrMovprb.Item("mm_salcon").ToString
                    Else
                        oCldBoll.GetNoteDiPrelievoDaOrdine(strDittaCorrente, NTSCStr(dtrMovprb.Item("mm_ortipo")), NTSCInt(dtrMovprb.Item("mm_oranno")), NTSCStr(dtrMovprb.Item("mm_orserie")), NTSCInt(dtrMovprb.Item("mm_ornum")), NTSCInt(dtrMovprb.Item("mm_orriga")), dttNotePrel)
                        ' If the notes are only the current one (bNew, count 1) or none (count 0),
                        ' the row's mm_salcon is kept.
                        If dttNotePrel.Rows.Count = nCardin Then
                            strFlevasProc = dtrMovprb.Item("mm_salcon").ToString
                        Else
                            ' Any unevaded note beyond the current one gives "C". Otherwise the
                            ' result is "S" if some evaded note has mm_salcon "S" or the row
                            ' itself has it, and "C" if not. Example: bNew, three notes, one with
                            ' xx_evaso 'N' (not more than 1) and one evaded with mm_salcon 'S'
                            ' gives "S".
                            If dttNotePrel.Select("xx_evaso = 'N'").Length > nCardin Then
                                strFlevasProc = "C"
                            Else
                                If dttNotePrel.Select("xx_evaso = 'S' AND mm_salcon = 'S'").Length > 0 _
                                  Or NTSCStr(dtrMovprb.Item("mm_salcon")) = "S" Then
                                    strFlevasProc = "S"
                                Else
                                    strFlevasProc = "C"
                                End If
                            End If
                        End If
                    End If
                End If
            Else
                ' Quantity comes from the caller instead of the residual.
                dblQuaEvadibileArt = dQuaDaEva
                ' Colli are left at zero only when the row has no colli and both units match.
                ' Otherwise they are computed from the quantity.
                If NTSCDec(dtrMovprb.Item("mm_colli")) = 0 And dtrMovprb.Item("mm_ump").ToString = dtrMovprb.Item("mm_unmis").ToString Then
                    dblColliEvadibiliArt = 0
                Else
                    ' Converts dblQuaEvadibileArt into dblColliEvadibiliArt using the row's
                    ' article, mm_ump, mm_unmis and three measures. On failure, any message is
                    ' raised as a remote event and the function returns False before any row is
                    ' added.
                    If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrMovprb.Item("mm_codart").ToString, _
                                                                                                      dtrMovprb.Item("mm_ump").ToString, _
                                                                                                      dblQuaEvadibileArt, _
                                                                                                      NTSCDec(dtrMovprb.Item("mm_misura1")), _
                                                                                                      NTSCDec(dtrMovprb.Item("mm_misura2")), _
                                                                                                      NTSCDec(dtrMovprb.Item("mm_misura3")), _
                                                                                                      dtrMovprb.Item("mm_unmis").ToString, _
                                                                                                      dblColliEvadibiliArt, strMsgErr, _
                                                                                                      3, ".", ".", -1, ".", -1, ".", ".") Then
                        If Not strMsgErr = "" Then
                            ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                        End If
                        ScriviRigaNota = False
                        Exit Function
                    End If
                End If
                ' In this case both evasion flags come straight from the caller's parameters.
                strFlevasArt = strFlevasDaevaPRB
                strFlevasProc = strFlevasDaeva
            End If

            ' With bModifColliSuQuant, colli are recomputed from the quantity whenever the two
            ' units differ and mm_unmis is not blank. This also replaces the residual colli taken
            ' from the row.
            If bModifColliSuQuant Then
                '# dblColliEvadibiliArt puo ancora non essere corretto
                '# poichè il collo puo essere la prima UM
                If dtrMovprb.Item("mm_ump").ToString <> dtrMovprb.Item("mm_unmis").ToString And dtrMovprb.Item("mm_unmis").ToString <> " " Then
                    If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrMovprb.Item("mm_codart").ToString, _
                                                dtrMovprb.Item("mm_ump").ToString, _
                                                dblQuaEvadibileArt, _
                                                NTSCDec(dtrMovprb.Item("mm_misura1")), _
                                                NTSCDec(dtrMovprb.Item("mm_misura2")), _
                                                NTSCDec(dtrMovprb.Item("mm_misura3")), _
                                                dtrMovprb.Item("mm_unmis").ToString, _
                                                dblColliEvadibiliArt, strMsgErr, _
                                                3, ".", ".", -1, ".", -1, ".", ".") Then
                        If Not strMsgErr = "" Then
                            ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                        End If
                        ScriviRigaNota = False
                        Exit Function
                    End If
                End If
            End If

            ' VAT code. If nCodeseNota equals the header et_codese, mm_codiva is used. If
            ' nCodeseNota > 0 and the header is 0, ar_codiva is used. Otherwise the header value
            ' is used. Example: nCodeseNota 5 and header 0 give ar_codiva; nCodeseNota 0 and
            ' header 7 give 7.
            If Not bRiportaCodeseInEvasione Then
                If nCodeseNota = NTSCInt(dttET.Rows(0).Item("et_codese")) Then
                    nCodiva = NTSCInt(dtrMovprb.Item("mm_codiva"))
                Else
                    If nCodeseNota > 0 And NTSCInt(dttET.Rows(0).Item("et_codese")) = 0 Then
                        nCodiva = NTSCInt(dtrMovprb.Item("ar_codiva"))
                    Else
                        nCodiva = NTSCInt(dttET.Rows(0).Item("et_codese"))
                    End If
                End If
            Else
                ' With bRiportaCodeseInEvasione the row's VAT code is always kept.
                nCodiva = NTSCInt(dtrMovprb.Item("mm_codiva"))
            End If

            ' dblPrezzoArr always keeps mm_prezvalc. dblPrezzo is replaced by a conversion of
            ' mm_prezvalc when the header has a non-zero et_valuta, using the header currency,
            ' document date and exchange rate.
            dblPrezzo = NTSCDec(dtrMovprb.Item("mm_prezzo"))
            dblPrezzoArr = NTSCDec(dtrMovprb.Item("mm_prezvalc"))
            If NTSCDec(dttET.Rows(0).Item("et_valuta")) <> 0 Then 'sta convertendo in valuta
                dblPrezzo = oCldDocu.ConvImpValuta(strDittaCorrente, True, NTSCDec(dtrMovprb.Item("mm_prezvalc")), _
                                          NTSCInt(dttET.Rows(0).Item("et_valuta")), _
                                          NTSCDate(dttET.Rows(0).Item("et_datdoc")), NTSCDec(dttET.Rows(0).Item("et_cambio")), False)
            End If

            ' A single row is written when nMagClav is 0 or differs from nMagBolla, when mm_codart
            ' is "D" or "M", or when bRifClavManuale is set. Otherwise the quantity is split
            ' across the balance rows.
            If nMagClav = 0 Or (nMagClav <> 0 And nMagClav <> nMagBolla) _
                Or dtrMovprb.Item("mm_codart").ToString = "D" Or dtrMovprb.Item("mm_codart").ToString = "M" Or bRifClavManuale Then
                With dtrMovprb
                    '# se non lavorazione esterna, faccio controllo pk numero ordine, altrimenti inserisco sempre
                    If NTSCStr(.Item("mm_ortipo")) = "Y" Then
                    Else
                        ' The filter compares the source keys (ec_np*) and order keys (ec_or*)
                        ' against rows already in dttCorp. A match returns False without adding
                        ' anything. Order type and serie are quoted with CStrSQL, while the other
                        ' values are concatenated as they are.
                        If dttCorp.Select("ec_nptipo = '" & .Item("mm_tipork").ToString _
                                        & "' AND ec_npanno = " & .Item("mm_anno").ToString _
                                        & " AND ec_npserie = '" & .Item("mm_serie").ToString _
                                        & "' AND ec_npnum = " & .Item("mm_numdoc").ToString _
                                        & " AND ec_npriga = " & .Item("mm_riga").ToString _
                                        & " AND ec_ortipo = " & CStrSQL(.Item("mm_ortipo")) _
                                        & " AND ec_oranno = " & .Item("mm_oranno").ToString _
                                        & " AND ec_orserie = " & CStrSQL(.Item("mm_orserie")) _
                                        & " AND ec_ornum = " & .Item("mm_ornum").ToString _
                                        & " AND ec_orriga = " & .Item("mm_orriga").ToString).Length > 0 Then
                            ScriviRigaNota = False
                            Exit Function
                        End If
                    End If
                    ' A kit flag of "A" or "S" sets bKitDaOrdini; nothing in this method sets it
                    ' back.
                    If .Item("mm_flkit").ToString = "A" Or .Item("mm_flkit").ToString = "S" Then
                        bKitDaOrdini = True
                    End If
                End With

                '# Inserimento righe di dettaglio
                bInImportRigheNota = True
                ' The helpers and the following lines act on the last row of dttCorp, so the blank
                ' row must be added first.
                dttCorp.Rows.Add(dttCorp.NewRow)

                ' Set before filling the row, so that an exception inside InsertInto or SalvaRiga
                ' deletes the half-filled row.
                bRigaCommentoInserita = True
                If Not ScriviRigaNota_InsertInto(dttCorp, dtrMovprb, bDocumentoU, _
                                       strFlevasProc, strFlevasArt, _
                                       nCausaleBol, nCausaleBol2, nMagBolla, _
                                       nMagBolla2, lRifRigaT, nCodiva, dblColliEvadibiliArt, _
                                       dblQuaEvadibileArt, dblPrezzo, dblPrezzoArr) Then
                    ScriviRigaNota = False
                    Exit Function
                End If

                ' Receives dtrMovprbTc and bRigaTCInserita; the latter is what the Catch checks
                ' for the dttECTC row.
                If Not ScriviRigaNota_SalvaRiga(bDocumentoU, dtrMovprb, _
                            dttCorp, dtrMovprbTc, bRigaTCInserita, dtrSelord) Then
                    ScriviRigaNota = False
                    Exit Function
                End If

                ' Registers serial numbers for the row just written.
                ScriviRigaNota_InsertMatricole(dttCorp.Rows(dttCorp.Rows.Count - 1))

            Else
                ' Quantity and colli still to distribute, rounded to 3 decimals; the loop below
                ' decreases them.
                dblQuaArtConvInUMP = ArrDbl(dblQuaEvadibileArt, 3)
                dblColliFissi = ArrDbl(dblColliEvadibiliArt, 3)

                '--  bContoLavoroAttivo desume se sono nella gestione del conto lavoro
                Dim bSaldiAperti As Boolean
                ' The balance loader depends on bContoLavoroAttivo. ApriSaldiClav also receives
                ' the row's mm_commeca plus bTMclav and lTmNumIT.
                If bContoLavoroAttivo Then
                    bSaldiAperti = ApriSaldiClavProd(dttET.Rows(0), NTSCStr(dtrMovprb("mm_codart")), NTSCInt(dtrMovprb("mm_fase")), nMagClav, dttSaldiClav)
                Else
                    bSaldiAperti = ApriSaldiClav(dttET.Rows(0), NTSCStr(dtrMovprb("mm_codart")), NTSCInt(dtrMovprb("mm_fase")), nMagClav, dttSaldiClav, NTSCInt(dtrMovprb("mm_commeca")), bTMclav, lTmNumIT)
                End If

                ' If no balances could be opened, the loop is skipped and the whole quantity goes
                ' to the remainder row below.
                If bSaldiAperti Then
                    dtrMa = dtrMovprb
                    strDateLottoCam = NTSCStr(dtrMovprb("mm_unmis"))
                    i = 0
                    ' Walks the balance rows in their loaded order until the quantity is fully
                    ' covered or the rows run out.
                    While (i < dttSaldiClav.Rows.Count) And (dblQuaArtConvInUMP <> 0)
                        strDateLottoCam = NTSCStr(dtrMa("mm_unmis"))
                        ' The balance covers what is left. Example: 8 left and Saldo 10 give a row
                        ' of 8 with all remaining colli, and the loop ends because nothing is
                        ' left.
                        If ArrDbl(NTSCDec(dttSaldiClav.Rows(i).Item("Saldo")), 3) >= dblQuaArtConvInUMP Then
                            '-- Caso in cui la quantita' di articolo coperta dal carico c.Lav e' inferiore al saldo della riga c.lav
                            '-- faccio evadare la quantita'  del c.lav che mi permette di soddisfare in toto la qta dell'articolo del PRB
                            dblQuaEvadibileArt = dblQuaArtConvInUMP
                            dblColliEvadibiliArt = dblColliFissi

                            dblQuaArtConvInUMP = 0
                            dblColliFissi = 0
                        Else
                            '-- Caso in cui la quantita' dell'articolo richiede di piu' della quantita' coperta dalla riga di c.lav corrente
                            '-- e quindi si deve convertire lo scarico su piu' righe trasformando il residuo dell'articolo nella nota
                            dblQuaEvadibileArt = ArrDbl(NTSCDec(dttSaldiClav.Rows(i).Item("Saldo")), 3)
                            dblQuaArtConvInUMP = ArrDbl(dblQuaArtConvInUMP - dblQuaEvadibileArt, 3)
                            If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrMa.Item("mm_codart").ToString, _
                                                                                                              dtrMa.Item("mm_ump").ToString, _
                                                                                                              dblQuaEvadibileArt, _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura1")), _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura2")), _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura3")), _
                                                                                                              dtrMa.Item("mm_unmis").ToString, _
                                                                                                              dblColliEvadibiliArt, strMsgErr, _
                                                                                                              3, ".", ".", -1, ".", -1, ".", ".") Then
                                If Not strMsgErr = "" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                End If
                                ScriviRigaNota = False
                                Exit Function
                            End If
                            If Not oCleComm.ConvQuantUM(strDittaCorrente, dtrMa.Item("mm_codart").ToString, _
                                                                                                              dtrMa.Item("mm_ump").ToString, _
                                                                                                              dblQuaArtConvInUMP, _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura1")), _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura2")), _
                                                                                                              NTSCDec(dtrMa.Item("mm_misura3")), _
                                                                                                              dtrMa.Item("mm_unmis").ToString, _
                                                                                                              dblColliFissi, strMsgErr, _
                                                                                                              3, ".", ".", -1, ".", -1, ".", ".") Then
                                If Not strMsgErr = "" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                End If
                                ScriviRigaNota = False
                                Exit Function
                            End If
                        End If

                        ' Negative colli from the conversion are clamped to 0 before writing.
                        If dblColliEvadibiliArt < 0 Then
                            dblColliEvadibiliArt = 0
                        End If

                        If dtrMa.Item("mm_flkit").ToString = "A" Or dtrMa.Item("mm_flkit").ToString = "S" Then
                            bKitDaOrdini = True
                        End If

                        ' The row's own lot wins. If it is 0 and bNonRiportareLottiDaCLav is off,
                        ' the lot is read from the document row that the balance references.
                        lLotto = NTSCInt(dtrMa.Item("mm_lotto"))
                        If Not bNonRiportareLottiDaCLav Then
                            If lLotto = 0 Then lLotto = LeggiLottoRiga(NTSCStr(dttSaldiClav.Rows(i).Item("mm_cltipo")), NTSCInt(dttSaldiClav.Rows(i).Item("mm_clanno")), NTSCStr(dttSaldiClav.Rows(i).Item("mm_clserie")), NTSCInt(dttSaldiClav.Rows(i).Item("mm_clnum")), NTSCInt(dttSaldiClav.Rows(i).Item("mm_clriga")))
                        End If

                        '# Inserimento righe di dettaglio bolla
                        bInImportRigheNota = True
                        ' Same order as the single-row case: blank row, flag for the Catch, then
                        ' InsertInto.
                        dttCorp.Rows.Add(dttCorp.NewRow)
                        bRigaCommentoInserita = True
                        If Not ScriviRigaNota_InsertInto(dttCorp, dtrMovprb, bDocumentoU, _
                                               strFlevasProc, strFlevasArt, _
                                               nCausaleBol, nCausaleBol2, nMagBolla, _
                                               nMagBolla2, lRifRigaT, nCodiva, dblColliEvadibiliArt, _
                                               dblQuaEvadibileArt, dblPrezzo, dblPrezzoArr) Then
                            ScriviRigaNota = False
                            Exit Function
                        End If

                        ' Overwrites the lot on the filled row and links it to the balance's
                        ' document row. The link goes in the ec_cc* fields when bContoLavoroAttivo
                        ' is set, otherwise in the ec_cl* fields.
                        With dttCorp.Rows(dttCorp.Rows.Count - 1)
                            .Item("ec_lotto") = lLotto
                            If bContoLavoroAttivo Then
                                .Item("ec_cctipo") = dttSaldiClav.Rows(i).Item("mm_cltipo")
                                .Item("ec_ccanno") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clanno"))
                                .Item("ec_ccserie") = dttSaldiClav.Rows(i).Item("mm_clserie")
                                .Item("ec_ccnum") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clnum"))
                                .Item("ec_ccriga") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clriga"))
                            Else
                                .Item("ec_cltipo") = dttSaldiClav.Rows(i).Item("mm_cltipo")
                                .Item("ec_clanno") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clanno"))
                                .Item("ec_clserie") = dttSaldiClav.Rows(i).Item("mm_clserie")
                                .Item("ec_clnum") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clnum"))
                                .Item("ec_clriga") = NTSCInt(dttSaldiClav.Rows(i).Item("mm_clriga"))
                            End If
                        End With

                        If Not ScriviRigaNota_SalvaRiga(bDocumentoU, dtrMovprb, _
                                    dttCorp, dtrMovprbTc, bRigaTCInserita, dtrSelord) Then
                            ScriviRigaNota = False
                            Exit Function
                        End If

                        ScriviRigaNota_InsertMatricole(dttCorp.Rows(dttCorp.Rows.Count - 1))

                        ' Advances to the next balance only after the row for this one is saved.
                        i = i + 1
                    End While
                    ' Releases the balance rows and the alias to the source row; the Finally block
                    ' clears the table again on every exit.
                    dttSaldiClav.Clear()
                    dtrMa = Nothing
                End If

                ' Leftover quantity after all balances. Example: balances 3 and 2 against a need
                ' of 8 write rows of 3 and 2, then raise this info message and write a final row
                ' of 3. That final row gets no lot or balance reference here.
                If Not dblQuaArtConvInUMP = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128701995416562500, "Articolo |" & dtrMovprb.Item("mm_codart").ToString _
                                & "|, magazzino |" & nMagBolla.ToString & "|: non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato. Quantità mancante: |" _
                                & dblQuaArtConvInUMP.ToString(oApp.FormatQta) & "|")))
                    ' The remainder row uses the quantity and colli left over from the loop, or
                    ' the full amounts if no balances were opened.
                    dblQuaEvadibileArt = dblQuaArtConvInUMP
                    dblColliEvadibiliArt = dblColliFissi
                    If dtrMovprb.Item("mm_flkit").ToString = "A" Or dtrMovprb.Item("mm_flkit").ToString = "S" Then
                        bKitDaOrdini = True
                    End If
                    bInImportRigheNota = True
                    dttCorp.Rows.Add(dttCorp.NewRow)
                    bRigaCommentoInserita = True

                    If Not ScriviRigaNota_InsertInto(dttCorp, dtrMovprb, bDocumentoU, _
                                            strFlevasProc, strFlevasArt, _
                                            nCausaleBol, nCausaleBol2, nMagBolla, _
                                            nMagBolla2, lRifRigaT, nCodiva, dblColliEvadibiliArt, _
                                            dblQuaEvadibileArt, dblPrezzo, dblPrezzoArr) Then
                        ScriviRigaNota = False
                        Exit Function
                    End If

                    If Not ScriviRigaNota_SalvaRiga(bDocumentoU, dtrMovprb, _
                                dttCorp, dtrMovprbTc, bRigaTCInserita, dtrSelord) Then
                        ScriviRigaNota = False
                        Exit Function
                    End If
                    ScriviRigaNota_InsertMatricole(dttCorp.Rows(dttCorp.Rows.Count - 1))
                End If
            End If
            ' Cleared so the Catch no longer treats the last row as incomplete once every row is
            ' written.
            bRigaCommentoInserita = False
            ScriviRigaNota = True

        Catch Err As Exception
            '# Cancello eventuale riga se inserita
            If bRigaCommentoInserita Then dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
            If bRigaTCInserita Then dttECTC.Rows(dttECTC.Rows.Count - 1).Delete()

            ' GestErrorCallThrow chooses between rethrowing as NTSException and raising a remote
            ' event. In the latter case the function returns its default value, False.
            If GestErrorCallThrow() Then _
                            Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Runs on every exit, including the early False returns, so the import flag never
            ' stays True.
            dttSaldiClav.Clear()
            bInImportRigheNota = False
        End Try

    End Function

    ''' <summary>
    ''' Overridable; returns True without reading or changing dtrNew or dtrOld. Its Catch follows
    ''' the same error pattern as ScriviRigaNota.
    ''' </summary>
    Public Overridable Function ScriviRigaNota_Pers(ByRef dtrNew As DataRow, ByRef dtrOld As DataRow) As Boolean
        Try
            Return True
        Catch Err As Exception
            If GestErrorCallThrow() Then _
                          Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
