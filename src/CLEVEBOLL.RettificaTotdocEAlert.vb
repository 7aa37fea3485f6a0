' Adjusts line prices so that the document total matches a requested figure, and raises an alert
' for an edited document that already has an accounting registration. RettificaTotdoc spreads the
' gap between the current and requested total over the eligible lines in proportion to each line's
' value plus VAT. It turns each share into a unit-price change, then calls CalcolaTotali and
' pushes any remaining rounding gap onto the line with the highest value.
' RettificaTotdoc_ScorporaImponibile removes VAT from an amount for that conversion. Both public
' functions read the header from dttET row 0, and each reports failures through GestError, either
' throwing or raising a remote event.
Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
    '***************************************
    '* Rettificare dati per attribuzione importo
    '***************************************
    Public Overridable Function RettificaTotdoc(ByVal dNewTotDoc As Decimal) As Boolean

        ' dDifferenzaTotdoc is current total minus requested total, so a positive value lowers
        ' prices and a negative one raises them; dTotalImponibileIva is the gross (value plus VAT)
        ' of all eligible lines and is the denominator of every share.
        Dim dDifferenzaTotdoc, dTotalImponibileIva, dPrzSuQtaColli, dRettDoc As Decimal
        Dim oRows() As DataRow 'array per DataRow
        Dim oRow, oRowEC As DataRow   'puntatore a riga per dataset
        dDifferenzaTotdoc = 0
        Dim dtbStampe As New DataTable
        Dim oGroupBy As New CLEGROUPBY
        Dim ii As Integer = 0
        dTotalImponibileIva = 0
        Dim dRigaConImporto As Decimal = 0
        dRettDoc = 0
        Dim bRigheValide As Boolean = False
        oRows = Nothing
        dPrzSuQtaColli = 0

        Try
            'Verifico se il documento è espresso in lire o in valuta
            If NTSCInt(dttET.Rows(0)("et_valuta")) <> 0 Then
                ' A non-zero et_valuta means the document is in foreign currency, so the
                ' comparison uses et_totdocv, and later the price change goes to ec_prezvalc
                ' instead of the local price fields.
                dDifferenzaTotdoc = NTSCDec(dttET.Rows(0)("et_totdocv")) - dNewTotDoc
            Else
                dDifferenzaTotdoc = NTSCDec(dttET.Rows(0)("et_totdoc")) - dNewTotDoc
            End If

            dTotalImponibileIva = 0
            bRigheValide = False
            ' Groups eligible lines (VAT code and contra account above zero, ec_stasino 'S') by
            ' VAT code so VAT is computed once per code on the summed values, the same basis a
            ' document total uses; a grouping failure returns False with no other report.
            If Not oGroupBy.NTSGroupBy(Me.dttEC, dtbStampe, "Sum(ec_valore) AS TotValori, ec_codiva", "ec_codiva > 0 AND ec_controp > 0 AND ec_stasino = 'S'", "ec_codiva") Then Return False
            For ii = 0 To dtbStampe.Rows.Count - 1
                ' Each VAT-code group adds its summed ec_valore plus the VAT on that sum, e.g.
                ' groups of 600 at one code and 400 at another yield 600+VAT plus 400+VAT.
                dTotalImponibileIva = dTotalImponibileIva + (NTSCDec(dtbStampe.Rows(ii).Item("totvalori")) + _
                                        oCldBoll.CalcolaIva(NTSCDec(dtbStampe.Rows(ii).Item("totvalori")), NTSCInt(dtbStampe.Rows(ii).Item("ec_codiva")), 2))
                bRigheValide = True
            Next ii
            dtbStampe.Clear()

            ' No eligible line means there is nothing to spread the difference over, so the user
            ' is warned and nothing is changed.
            If Not bRigheValide Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128687270845312500, _
                                            "Non esistono righe su cui poter rettificare i prezzi (cioè con codice IVA e contropartita maggiori di zero).")))
                Return False
            End If

            ' A zero gross total would make every proportional share a division by zero, so the
            ' method stops here.
            If dTotalImponibileIva = 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128687271178750000, _
                                            "Non esistono elementi per rettificare i prezzi in quanto nessuna riga è valorizzata.")))
                Return False
            End If


            ' The same filter as the grouping, so the per-line shares add up to the whole
            ' difference apart from rounding.
            oRows = dttEC.Select("ec_codiva > 0 AND ec_controp > 0 AND ec_stasino = 'S'")
            For Each oRowEC In oRows
                oRow = oRowEC
                dPrzSuQtaColli = 0
                If dTotalImponibileIva <> 0 Then
                    ' Line gross is computed per row here, while the total was computed per VAT
                    ' group, so VAT rounding can make the shares differ slightly from the
                    ' difference; the residual pass below absorbs that.
                    dRigaConImporto = NTSCDec(oRow.Item("ec_valore")) + _
                                      oCldBoll.CalcolaIva(NTSCDec(oRow.Item("ec_valore")), NTSCInt(oRow.Item("ec_codiva")), 2)
                    ' Proportional share, e.g. difference 20 with line gross 732 out of 1220 gives
                    ' 20*732/1220 = 12.
                    dRettDoc = (dDifferenzaTotdoc * dRigaConImporto) / dTotalImponibileIva

                    'Scorporo il nuovo prezzo se necessario
                    If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                        ' When et_scorpo is 'S' prices are held VAT-inclusive (ec_preziva), so the
                        ' gross share is used as is.
                        dPrzSuQtaColli = dRettDoc
                    Else
                        ' Otherwise the share is reduced to a net amount, e.g. 12 at a 22% rate
                        ' becomes 12*100/122 = 9.836...
                        dPrzSuQtaColli = RettificaTotdoc_ScorporaImponibile(dRettDoc, NTSCInt(oRow.Item("ec_codiva")))
                    End If

                    'In questo caso devo scorporare i prezzi e dividere il risultato per le unità di misura
                    If NTSCDec(oRow.Item("ec_scont1")) <> 100 And NTSCDec(oRow.Item("ec_scont2")) <> 100 And _
                       NTSCDec(oRow.Item("ec_scont3")) <> 100 And NTSCDec(oRow.Item("ec_scont4")) <> 100 And _
                       NTSCDec(oRow.Item("ec_scont5")) <> 100 And NTSCDec(oRow.Item("ec_scont6")) <> 100 And _
                       NTSCDec(oRow.Item("ec_scont6")) <> 100 And NTSCDec(oRow.Item("ec_scont6")) <> 100 And _
                       NTSCDec(oRow.Item("ec_scont6")) <> 100 And NTSCDec(oRow.Item("ec_scontp")) <> 100 And _
                       NTSCDec(oRow.Item("ec_scontv")) <> 100 And NTSCDec(dttET.Rows(0).Item("et_scont1")) <> 100 And _
                       NTSCDec(dttET.Rows(0).Item("et_scont2")) <> 100 And NTSCDec(dttET.Rows(0).Item("et_scopag")) <> 100 Then

                        ' ec_umprz 'S' means the price is per package, so the amount is divided by
                        ' ec_colli; otherwise by ec_quant.
                        If oRow.Item("ec_umprz").ToString <> "S" Then
                            If NTSCDec(oRow.Item("ec_quant")) <> 0 Then
                                ' Converts the line amount into a unit-price change by dividing by
                                ' quantity, multiplying by ec_perqta, undoing each row percentage
                                ' discount, subtracting ec_scontv, undoing the header discounts
                                ' and rounding to 6 decimals; with quantity 2, perqta 1 and no
                                ' discounts, 9.836066 becomes 4.918033.
                                dPrzSuQtaColli = _
                                    ArrDbl(((((((((((((dPrzSuQtaColli _
                                                    / NTSCDec(oRow.Item("ec_quant"))) _
                                                    * NTSCDec(oRow.Item("ec_perqta"))) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont1"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont2"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont3"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont4"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont5"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont6"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scontp"))) / 100)) _
                                                    - NTSCDec(oRow.Item("ec_scontv"))) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100)) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100)) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100), 6)
                            Else
                                ' A zero quantity leaves no unit price to derive, so the line is
                                ' skipped.
                                dPrzSuQtaColli = 0
                            End If
                        Else
                            ' Same conversion as above but per package count.
                            If NTSCDec(oRow.Item("ec_colli")) <> 0 Then
                                dPrzSuQtaColli = _
                                    ArrDbl(((((((((((((dPrzSuQtaColli _
                                                    / NTSCDec(oRow.Item("ec_colli"))) _
                                                    * NTSCDec(oRow.Item("ec_perqta"))) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont1"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont2"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont3"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont4"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont5"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scont6"))) / 100)) _
                                                    / ((100 - NTSCDec(oRow.Item("ec_scontp"))) / 100)) _
                                                    - NTSCDec(oRow.Item("ec_scontv"))) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100)) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100)) _
                                                    / ((100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100), 6)
                            Else
                                dPrzSuQtaColli = 0
                            End If
                        End If
                    Else
                        ' Reached when one of the checked discounts is exactly 100, where dividing
                        ' by (100 - discount)/100 would divide by zero; the line keeps its price.
                        dPrzSuQtaColli = 0
                    End If

                End If
                ' Lines with no usable change are left unmodified.
                If dPrzSuQtaColli <> 0 Then

                    'Rettifico i prezzi in valuta
                    If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then

                        ' The foreign-currency unit price is rounded to the decimals
                        ' TrovaNdecSuPrzUn returns for that currency.
                        oRow.Item("ec_prezvalc") = ArrDbl(NTSCDec(oRow.Item("ec_prezvalc")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(NTSCInt(dttET.Rows(0).Item("et_valuta"))))

                    Else
                        'caso che bisogna rettificare in scorporo la base imponibile
                        If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then

                            ' The VAT-inclusive unit price is adjusted when the document is kept
                            ' in scorporo mode.
                            oRow.Item("ec_preziva") = ArrDbl(NTSCDec(oRow.Item("ec_preziva")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(0))

                        Else
                            ' The net unit price is adjusted, rounded to the decimals
                            ' TrovaNdecSuPrzUn gives for local currency (0).
                            oRow.Item("ec_prezzo") = ArrDbl(NTSCDec(oRow.Item("ec_prezzo")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(0))
                        End If

                    End If
                    ' AcceptChanges marks the edited row as unchanged in the DataTable's row
                    ' state.
                    oRow.AcceptChanges()
                End If

                oRow = Nothing
            Next

            ' Totals must be recomputed from the new prices before the residual can be measured.
            Call CalcolaTotali()

            'verifico se il documento è espresso in lire o in valuta
            If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                ' The difference left after recalculation comes only from rounding in the shares
                ' and unit prices.
                dDifferenzaTotdoc = NTSCDec(dttET.Rows(0).Item("et_totdocv")) - dNewTotDoc
            Else
                dDifferenzaTotdoc = NTSCDec(dttET.Rows(0).Item("et_totdoc")) - dNewTotDoc
            End If
            ' An exact match needs no further correction.
            If dDifferenzaTotdoc = 0 Then
                Return True
            End If

            'Esiste una differenza: cerco la riga del dataset con il valore più alto che abbia il relativo
            '                       codice iva maggiore di zero.
            '                       Se la quantità è diversa da zero allora viene ricalcolato il prezzo in funzione
            '                       della quantità ed eventuali sconti
            Dim oRowMax As DataRow
            ' Sorting by ec_valore descending puts the largest line first; a rounding correction
            ' there changes its price relatively least.
            oRows = dttEC.Select("ec_codiva > 0 AND ec_controp >0 AND ec_stasino= 'S'", "ec_valore DESC")

            If oRows.Length > 0 Then
                oRowMax = oRows(0)

                'Scorporo il nuovo prezzo se necessario
                If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                    ' The whole residual goes to this one line, with the same gross or net choice
                    ' as in the first pass.
                    dPrzSuQtaColli = dDifferenzaTotdoc
                Else
                    dPrzSuQtaColli = RettificaTotdoc_ScorporaImponibile(dDifferenzaTotdoc, NTSCInt(oRowMax.Item("ec_codiva")))
                End If

                ' Unlike the first pass there is no check for discounts of 100 here, so such a
                ' value makes a divisor zero and lands in the Catch.
                If oRowMax.Item("ec_umprz").ToString <> "S" Then
                    If NTSCDec(oRowMax.Item("ec_quant")) <> 0 Then
                        ' Same unit-price conversion as the first pass, applied to the residual.
                        dPrzSuQtaColli = ArrDbl(((((((((((((dPrzSuQtaColli _
                                                           / NTSCDec(oRowMax.Item("ec_quant"))) _
                                                           * NTSCDec(oRowMax.Item("ec_perqta"))) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont1"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont2"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont3"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont4"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont5"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont6"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scontp"))) / 100)) _
                                                           - NTSCDec(oRowMax.Item("ec_scontv"))) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100)) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100)) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100), 6)
                    Else
                        dPrzSuQtaColli = 0
                    End If
                Else
                    If NTSCDec(oRowMax.Item("ec_colli")) <> 0 Then
                        dPrzSuQtaColli = ArrDbl(((((((((((((dPrzSuQtaColli _
                                                           / NTSCDec(oRowMax.Item("ec_colli"))) _
                                                           * NTSCDec(oRowMax.Item("ec_perqta"))) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont1"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont2"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont3"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont4"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont5"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scont6"))) / 100)) _
                                                           / ((100 - NTSCDec(oRowMax.Item("ec_scontp"))) / 100)) _
                                                           - NTSCDec(oRowMax.Item("ec_scontv"))) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100)) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100)) _
                                                           / ((100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100), 6)
                    Else
                        dPrzSuQtaColli = 0
                    End If
                End If
                ' The residual is applied to the same price field the first pass chose for this
                ' document.
                If dPrzSuQtaColli <> 0 Then
                    'caso che bisogna rettificare il prezzo in valuta
                    If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                        oRowMax.Item("ec_prezvalc") = ArrDbl(NTSCDec(oRowMax.Item("ec_prezvalc")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(NTSCInt(dttET.Rows(0).Item("et_valuta"))))
                    Else
                        'caso che bisogna rettificare in scorporo la base imponibile
                        If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                            oRowMax.Item("ec_preziva") = ArrDbl(NTSCDec(oRowMax.Item("ec_preziva")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(0))
                        Else
                            oRowMax.Item("ec_prezzo") = ArrDbl(NTSCDec(oRowMax.Item("ec_prezzo")) - dPrzSuQtaColli, oCldBoll.TrovaNdecSuPrzUn(0))
                        End If
                    End If
                    ' Row state is reset, as in the first pass.
                    oRowMax.AcceptChanges()
                End If

                oRowMax = Nothing
            End If

            ' Totals are recomputed so the header reflects the corrected line; True is returned
            ' even if a small gap remains.
            Call CalcolaTotali()
            Return True


        Catch ex As Exception
            ' When the error is not thrown, the function ends without a Return and so yields the
            ' default False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        End Try
    End Function
    ''' <summary>
    ''' Given a VAT-inclusive amount, returns its net part at the rate of nCodiceIva.
    ''' </summary>
    Public Overridable Function RettificaTotdoc_ScorporaImponibile(ByVal dIvaInclusa As Decimal, ByVal nCodiceIva As Integer) As Decimal
        ' The rate comes from oCldBoll.AliquotaIva as a percentage.
        Dim dAliquota As Decimal = oCldBoll.AliquotaIva(nCodiceIva)

        ' A zero rate means the amount carries no VAT, and returning it directly avoids a needless
        ' division.
        If dAliquota = 0 Then
            Return dIvaInclusa
        Else
            ' Net = gross*100/(100+rate), e.g. 122 at 22 gives 100.
            Return (dIvaInclusa * 100) / (100 + dAliquota)
        End If

    End Function
    '***************************************
    '* Alert per documenti contabilizzati
    '***************************************
    Public Overridable Function AlertContabilizzato() As Boolean
        ' Kept outside the Try so that Finally can clear it even when creation fails.
        Dim dttStampa As DataTable = Nothing
        Dim cErrore As String = ""

        Try

            ' CreaDynasetAlert supplies the table layout that Verifica_Genera_Alert expects.
            dttStampa = oCleComm.CreaDynasetAlert
            ' The alert carries exactly one row, which lines below fill through Rows(0).
            dttStampa.Rows.Add(dttStampa.NewRow)
            dttStampa.Rows(0).Item("codditt") = strDittaCorrente
            ' The message names the edited document by type, year, series and number, and the
            ' registration number and date it was posted with; the pipe-delimited pieces are
            ' passed to oApp.Tr together with the fixed text.
            dttStampa.Rows(0).Item("strMsg") = oApp.Tr(Me, 128740015680545000, "E' stato modificato il documento tipo '|" & dttET.Rows(0)("et_tipork").ToString _
                                                & "|' anno |" & dttET.Rows(0)("et_anno").ToString _
                                                & "| serie '|" & dttET.Rows(0)("et_serie").ToString _
                                                & "|' numero |" & dttET.Rows(0)("et_numdoc").ToString _
                                                & "|. Tale documento risulta già contabilizzato con la registrazione numero |" & dttET.Rows(0)("et_numregef").ToString _
                                                & "| del |" & NTSCDate(dttET.Rows(0)("et_datregef")).ToShortDateString _
                                                & "|.Si consiglia pertanto di ricontabilizzarlo.")
            ' AcceptChanges sets the added row's state to unchanged before the table is handed
            ' over.
            dttStampa.AcceptChanges()

            ' Passes the filled table for company strDittaCorrente and identifier "BSVEBOLL" to
            ' oCleComm, which decides whether to generate the alert.
            Call oCleComm.Verifica_Genera_Alert(2, strDittaCorrente, "BSVEBOLL", 2, 0, dttStampa)

            ' True is set only after the alert call returns; on a non-thrown error the result
            ' stays False.
            AlertContabilizzato = True

        Catch ex As Exception
            ' GestErrorCallThrow chooses between throwing an NTSException and raising the error as
            ' a remote event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Clearing removes the rows whether the call succeeded or failed; the table itself is
            ' not disposed.
            If dttStampa IsNot Nothing Then dttStampa.Clear()
        End Try

    End Function


End Class
