' Runs the pre-save checks on the document held in this class: one checks the rules for advance
' payments (acconti), the other matches the CONAI contribution detail against the body rows. Both
' read the header from row 0 of dttET and the body from dttEC. When a check fails they raise a
' remote event with a translated message and return False; when they pass or do not apply they
' return True. On an exception GestError either rethrows it as NTSException or sends it as a
' remote event, and in that second case the function returns False, the Boolean default. The
' Finally blocks clear the work tables.
Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLSUtility
Imports BenApp = SytaVan.CLE__APP

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "Routine di controllo"


    ''' <summary>
    ''' Takes the tb_flacconto flag of the document's bolla type from TABTPBF. "N" means no advance
    ''' checks. "S" means the document is itself an advance: it may not have omaggi or abbuoni, may
    ''' use only one VAT code and one counterpart, and types F and S must be fully collected. "E"
    ''' means the document uses up earlier advances: new documents may first open the advance
    ''' selection, then each referenced advance is checked against its residual.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckAcconti() As Boolean
        Dim dttAcc As DataTable = New DataTable
        Dim sCheckAcconti As String = ""
        Dim oGroupBy As New CLEGROUPBY()
        Dim dttGroupBy As New DataTable
        Dim evento As NTSEventArgs = Nothing
        Dim dttAccontiDoc As New DataTable
        Dim ValEvaAccontiDoc As Decimal
        Dim ValEvaAccontiDocv As Decimal
        Dim nResiduoAcconto As Decimal
        Dim nResiduoAccontov As Decimal

        Dim dr As DataRow

        Try
            ' Documents of type "W" skip every advance check.
            If dttET.Rows(0).Item("et_tipork").ToString = "W" Then
                Return True
            End If

            'Estrae il flag Acconto dal tipo bolla corrente
            oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0)("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dttAcc, "", "", "")
            ' Assumes ValCodiceDb put at least one row in dttAcc. The flag is upper-cased, so
            ' lower-case values match too.
            sCheckAcconti = dttAcc.Rows(0).Item("tb_flacconto").ToString.ToUpper

            dttAcc.Clear()

            If sCheckAcconti = "N" Then Return True

            If sCheckAcconti = "S" Then
                ' Or, not OrElse, so both totals are read; a non-zero omaggio total in either
                ' local currency or foreign currency rejects the document.
                If NTSCDec(dttET.Rows(0)("et_totomag")) <> 0 Or NTSCDec(dttET.Rows(0)("et_totomagv")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668328612343750, "Per documenti di acconto non è possibile indicare righe con omaggi.")))
                    Return False
                End If
                If NTSCDec(dttET.Rows(0)("et_abbuono")) <> 0 Or NTSCDec(dttET.Rows(0)("et_abbuonov")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668328772656250, "Per documenti di acconto non è possibile indicare abbuoni.")))
                    Return False
                End If
                'Raggruppa i dati del corpo documento corrente per codiva
                If Not oGroupBy.NTSGroupBy(Me.dttEC, dttGroupBy, "ec_codiva", "ec_codiva <> 0", "ec_codiva") Then Return False
                If dttGroupBy.Rows.Count > 1 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668330312968750, "Per documenti di acconto è ammesso un solo codice IVA nel corpo del documento")))
                    Return False
                End If
                ' A non-zero tm_ccontr_2 means a second counterpart is in use.
                If CLN__STD.NTSCInt(dttETC.Rows(0).Item("tm_ccontr_2")) <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668330957031250, "Per documenti di acconto è ammesso un solo codice contropartita.")))
                    Return False
                End If

                If dttET.Rows(0).Item("et_tipork").ToString = "F" Or dttET.Rows(0).Item("et_tipork").ToString = "S" Then
                    ' Foreign-currency documents compare only the currency totals. Local ones
                    ' require totdoc = pagato + pagato2 - resto. Example: totdoc 100, pagato 80,
                    ' pagato2 30, resto 10 gives 100 = 100, so the check passes.
                    If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                        If NTSCDec(dttET.Rows(0)("et_totdocv")) <> NTSCDec(dttET.Rows(0)("et_pagatov")) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734888333647839, "Le Ricevute fiscali d'acconto devono essere completamente incassate (totale documento = incassato).")))
                            Return False
                        End If
                    Else
                        If (NTSCDec(dttET.Rows(0).Item("et_totdoc")) <> (NTSCDec(dttET.Rows(0).Item("et_pagato")) + NTSCDec(dttET.Rows(0).Item("et_pagato2")) - NTSCDec(dttET.Rows(0).Item("et_resto")))) Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668331416406250, "Le Ricevute fiscali d'acconto devono essere completamente incassate (totale documento = incassato).")))
                            Return False
                        End If
                    End If
                End If
            End If

            ' Runs only for a new document whose advances are not yet verified. In silent mode
            ' only an info message is raised and the flow continues to the residual check below.
            ' Otherwise, when CheckAcconti returns False the save goes on. If it returns True, an
            ' "ApriAccont:" event is raised: the answer "NO" lets the save go on, and any other
            ' answer returns False so the save stops.
            If sCheckAcconti = "E" And bNew And Not bAccontiVerificati Then
                If bInNuovoDocSilent Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 130003132130004094, "Attenzione: il documento dovrebbe evadere degli acconti. In elaborazione automatica non verrà evaso nessun acconto!")))
                Else
                    If Not oCldBoll.CheckAcconti(strDittaCorrente, bDocEmesso, lContoCF, IIf(dttET.Rows(0).Item("et_scorpo").ToString = "S", True, False), NTSCInt(dttET.Rows(0).Item("et_valuta")), NTSCInt(dttET.Rows(0).Item("et_commeca")), NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString) Then Return True

                    evento = New NTSEventArgs("ApriAccont:", "") : Me.ThrowRemoteEvent(evento)
                    If evento.RetValue = "NO" Then Return True

                    Return False
                End If
            End If

            If sCheckAcconti = "E" Then
                dttGroupBy.Clear()
                ' Groups the body rows that point to an advance (ec_acnum > 0) by the advance key,
                ' and sums their values into Consid and Considv.
                If Not oGroupBy.NTSGroupBy(Me.dttEC, dttGroupBy, "ec_actipo, ec_acanno, ec_acserie, ec_acnum, " & _
                                           " Sum(ec_valore) AS Consid, Sum(ec_valorev) AS Considv", "ec_acnum > 0", "ec_actipo, ec_acanno, ec_acserie, ec_acnum") Then Return False

                For Each dr In dttGroupBy.Rows
                    ValEvaAccontiDoc = 0
                    ValEvaAccontiDocv = 0

                    ' For a new document the number passed is 0. Otherwise its own et_numdoc is
                    ' passed, so ValEvaAccontiDoc and ValEvaAccontiDocv hold the amounts already
                    ' charged against this advance by this document.
                    If Not oCldBoll.GetValevaAcconti(strDittaCorrente, dttET.Rows(0).Item("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), _
                                                              dttET.Rows(0)("et_serie").ToString, _
                                                              NTSCInt(IIf(bNew, 0, dttET.Rows(0).Item("et_numdoc"))), _
                                                              dr.Item("ec_actipo").ToString, NTSCInt(dr.Item("ec_acanno")), dr.Item("ec_acserie").ToString, NTSCInt(dr.Item("ec_acnum")), _
                                                              dttAccontiDoc, ValEvaAccontiDoc, ValEvaAccontiDocv) Then Return False

                    If dttAccontiDoc.Rows.Count > 0 Then
                        ' New residual = stored residual + Consid, rounded to 3 decimals. The
                        ' message prints Consid negated. Example: Resid 100 and Consid -30 give
                        ' 70. For an existing document the amounts it already charged are then
                        ' subtracted.
                        nResiduoAcconto = ArrDbl(NTSCDec(dttAccontiDoc.Rows(0).Item("Resid")) + NTSCDec(dr.Item("Consid")), 3)
                        nResiduoAccontov = ArrDbl(NTSCDec(dttAccontiDoc.Rows(0).Item("Residv")) + NTSCDec(dr.Item("Considv")), 3)
                        If Not bNew Then
                            nResiduoAcconto -= ValEvaAccontiDoc
                            nResiduoAccontov -= ValEvaAccontiDocv
                        End If
                        ' A currency document checks only the currency residual; otherwise only
                        ' the local one is checked.
                        If NTSCInt(dttET.Rows(0).Item("et_valuta")) > 0 Then
                            ' The result must stay between 0 and the stored residual. Below 0
                            ' means more is taken than remains. Above the residual means the
                            ' summed Consid was positive.
                            If nResiduoAccontov < 0 Or nResiduoAccontov > NTSCDec(dttAccontiDoc.Rows(0).Item("Residv")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668880341875000, "L'importo in valuta considerato (|" & (NTSCDec(dr.Item("Considv")) * (-1)).ToString(oApp.FormatImpVal) & "|), riferito al documento di acconto tipo '|" & dr.Item("ec_actipo").ToString & "|', anno |" & dr.Item("ec_acanno").ToString & "|, serie '|" & dr.Item("ec_acserie").ToString & "|', numero |" & dr.Item("ec_acnum").ToString & "|, eccede la parte residua.")))
                                Return False
                            End If
                        Else
                            If nResiduoAcconto < 0 Or nResiduoAcconto > NTSCDec(dttAccontiDoc.Rows(0).Item("Resid")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668880604843750, "L'importo considerato (|" & (NTSCDec(dr.Item("Consid")) * (-1)).ToString(oApp.FormatImporti) & "|), riferito al documento di acconto tipo '|" & dr.Item("ec_actipo").ToString & "|', anno |" & dr.Item("ec_acanno").ToString & "|, serie '|" & dr.Item("ec_acserie").ToString & "|', numero |" & dr.Item("ec_acnum").ToString & "|, eccede la parte residua.")))
                                Return False
                            End If

                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides whether the error goes back to the caller as an exception
            ' or only as a message.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            dttAcc.Clear()
            dttGroupBy.Clear()
            dttAccontiDoc.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Checks the CONAI detail (dttMOVCONA) against the body. For each article, contributions and
    ''' exemption percentages must be consistent, and the body quantity and price must match.
    ''' Discounts on CONAI rows are rejected, as are CONAI rows that do not come from the detail.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckConai() As Boolean
        Dim oGroupBy As New CLEGROUPBY()
        Dim dttGroupedRows As New DataTable
        Dim dttGroupedEC As New DataTable
        Dim drConai() As DataRow = Nothing
        Dim nQuantImp As Decimal = 0
        Dim nQuantBSCalc As Decimal = 0
        Dim nConaiMax As Decimal = 0, nConaiMin As Decimal = 0
        Dim i As Integer = 0
        Dim evento As NTSEventArgs = Nothing

        Try
            ' The Then branch is empty, so the checks run only when all conditions hold: CONAI is
            ' on, the account's an_gescon is not "N", the document is issued, its type is not "W"
            ' and scorpo is "N".
            If bConai And Not dttEt_conto.Rows(0).Item("an_gescon").ToString = "N" And bDocEmesso And Not dttET.Rows(0).Item("et_tipork").ToString = "W" And dttET.Rows(0).Item("et_scorpo").ToString = "N" Then
            Else
                Return True
            End If

            ' With no detail rows, the code jumps straight to the check that rejects body rows
            ' whose code starts with CONAI.
            If dttMOVCONA.Rows.Count = 0 Then GoTo verificaCodartConai

            ' One row per article code. Different Min and Max values show that the same article
            ' was entered with different contributions or exemption percentages.
            If Not oGroupBy.NTSGroupBy(dttMOVCONA, dttGroupedRows, "mma_codart, " & _
               "Sum(mma_quant) AS QuantConai, Min(mma_prezzo) AS MinContrib, " & _
               " Max(mma_prezzo) AS MaxContrib, Min(mma_perescon) AS MinPerescon, " & _
               "Max(mma_perescon) AS MaxPerescon", "", "mma_codart") Then Return False

            If dttGroupedRows.Rows.Count = 0 Then GoTo verificaCodartConai

            For Each drConaiBS As DataRow In dttGroupedRows.Rows
                If NTSCDec(drConaiBS.Item("MinContrib")) <> NTSCDec(drConaiBS.Item("MaxContrib")) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668918000312500, "Nel dettaglio CONAI è codificato l'articolo |" & UCase(drConaiBS.Item("mma_codart").ToString) & _
                    "| più volte con contributi CONAI differenti. Entrare nel 'Dettaglio CONAI' e rettificare i contributi indicati.")))
                    Return False
                End If
                ' The exemption percentages are compared after rounding to 2 decimals.
                If ArrDbl(NTSCDec(drConaiBS.Item("MinPerescon")), 2) <> ArrDbl(NTSCDec(drConaiBS.Item("MaxPerescon")), 2) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668918445625000, "Nel dettaglio CONAI è codificato l'articolo |" & UCase(drConaiBS.Item("mma_codart").ToString) & _
                    "| più volte con percentuali esenzioni differenti. Entrare nel 'Dettaglio CONAI' e rettificare le percentuali esenzione indicate.")))
                    Return False
                End If

                nQuantBSCalc = 0
                nQuantImp = NTSCDec(drConaiBS.Item("QuantConai"))
                ' For accounts with an_gescon = "E", the expected quantity is cut by the exemption
                ' percentage. Example: 200 with 25% gives 200 × 0.75 = 150.
                If dttEt_conto.Rows(0).Item("an_gescon").ToString = "E" Then
                    If NTSCDec(drConaiBS.Item("MinPerescon")) <> 0 Then
                        nQuantImp = ArrDbl(nQuantImp * ((100 - NTSCDec(drConaiBS.Item("MinPerescon"))) / 100), 3)
                    End If
                End If

                ' With no group-by columns this gives one aggregate row: the body quantity and the
                ' price range for this article code.
                If Not oGroupBy.NTSGroupBy(dttEC, dttGroupedEC, "Sum(ec_quant) AS QUANT, Min(ec_prezzo) AS MinPrezzo, " & _
                         "Max(ec_prezzo) AS MaxPrezzo", "ec_codart = " & CStrSQL(drConaiBS.Item("mma_codart").ToString), "") Then Return False

                If dttGroupedEC.Rows.Count > 0 Then
                    nQuantBSCalc = ArrDbl(NTSCDec(dttGroupedEC.Rows(0).Item("QUANT")), 3)
                    nConaiMin = NTSCDec(dttGroupedEC.Rows(0).Item("MinPrezzo"))
                    nConaiMax = NTSCDec(dttGroupedEC.Rows(0).Item("MaxPrezzo"))
                End If

                dttGroupedEC.Clear()

                ' A quantity mismatch offers to rebuild the rows through ScriviRigheDaConai. The
                ' function returns False whatever the answer, so the save stops and must be
                ' repeated.
                If ArrDbl(nQuantImp, 3) <> ArrDbl(nQuantBSCalc, 3) Then
                    If nQuantBSCalc = 0 Then
                        evento = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128668934802031250, "Nel corpo del documento non sono presenti, tutte o in parte, le righe di articoli relativi al 'Dettaglio CONAI'. Provvedere alla generazione di tali righe?."))
                        Me.ThrowRemoteEvent(evento)
                        If evento.RetValue = "YES" Then
                            ScriviRigheDaConai(True)
                        End If
                    Else
                        evento = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128668935482500000, "Nel corpo del documento sono presenti righe di articoli relativi al 'Dettaglio CONAI', ma con quantità diverse. Provvedere alla cancellazione di tali righe e alla successiva generazione?"))
                        Me.ThrowRemoteEvent(evento)
                        If evento.RetValue = "YES" Then
                            ScriviRigheDaConai(True)
                        End If
                    End If
                    Return False
                ElseIf nConaiMax <> NTSCDec(drConaiBS.Item("MinContrib")) Or nConaiMin <> NTSCDec(drConaiBS.Item("MinContrib")) Then
                    evento = New NTSEventArgs("MSG_YESNO", oApp.Tr(Me, 128668935604375000, "Nel corpo del documento sono presenti righe di articoli relativi al 'Dettaglio CONAI', ma con prezzi (contributo) diversi. Provvedere alla cancellazione di tali righe e alla successiva generazione"))
                    Me.ThrowRemoteEvent(evento)
                    If evento.RetValue = "YES" Then
                        ScriviRigheDaConai(True)
                    End If
                    Return False
                End If

            Next

            ' bConaiDisableCheckCodart turns off both remaining row checks.
            If bConaiDisableCheckCodart Then Return True

            ' Any discount or commission field that is not zero on a row coded CONAI blocks the
            ' save. Only the first such row is reported.
            drConai = dttEC.Select("ec_codart LIKE 'CONAI%' AND (ec_scont1 <> 0 OR ec_scont2 <> 0 OR ec_scont3 <> 0 OR ec_scont4 <> 0 OR " & _
                                   "ec_scont5 <> 0 OR ec_scont6 <> 0 OR ec_scontp <> 0 OR ec_scontv <> 0 OR ec_provv <> 0 OR ec_provv2 <> 0)")

            If drConai.Length > 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668922930625000, "Nel corpo sono presenti articoli (riga |" & drConai(0).Item("ec_riga").ToString & _
                                    "|) di tipo CONAI, con sconti e/o provvigioni diversi da zero. Azzerare sconti/provvigioni su tali righe prima di salvare il documento.")))
                Return False
            End If

' Reached both after the loop and directly when the detail is empty. In the empty case, any body
' row coded CONAI fails below.
verificaCodartConai:

            If bConaiDisableCheckCodart Then Return True

            ' Each body row whose code starts with CONAI must have the same article code in the
            ' detail. The first one without a match stops the save.
            drConai = dttEC.Select("ec_codart LIKE 'CONAI%'")
            For i = 0 To drConai.Length - 1
                If dttMOVCONA.Select("mma_codart = " & CStrSQL(drConai(i).Item("ec_codart"))).Length = 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668925862812500, "Nel corpo sono presenti articoli (riga |" & drConai(i).Item("ec_riga").ToString & _
                                        "|) il cui codice inizia con 'CONAI', non derivanti dal 'Dettaglio CONAI'. Eliminare tali righe prima di salvare il documento.")))
                    Return False
                End If
            Next

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Empties the grouped tables on every exit path, including early returns and errors.
            dttGroupedRows.Clear()
            dttGroupedEC.Clear()
        End Try
    End Function

#End Region


End Class
