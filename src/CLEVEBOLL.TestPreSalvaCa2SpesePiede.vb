' Validates a document's footer amounts before save when those amounts are to be posted to
' analytic accounting (CA) through a company counterpart's clearing account. A loop walks the
' footer items in turn: transport, collection and packaging costs, gifts, discounts, first
' payment, generic customer/supplier total, stamps and second payment. For each non-zero item it
' resolves a counterpart code from the sales or purchase personalisation (or from the payment
' mode), finds that code in the TABCOVE rows of dsTabcove, and, if the row is flagged for CA,
' checks the document type's CA causal, the CA account and its counterpart account. It then checks
' that the header fields in dttET supply every CA dimension those accounts require. The first
' failing check raises a remote event with a translated message and returns False. The method also
' reads the shared state dttPecx, dsTabmaga, bDocEmesso, strDittaCorrente and oCldBoll.
Imports System.Data
Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "APERTURA DOC"

#Region "ConfermaAperturaDoc, in CLEMGDOCU"
#End Region

#Region "OpenBody in CLEMGDOCU"
#End Region

#End Region

#Region "TEST PRE SALVA DOC"

#Region "TestPreSalvaTestmag"
#Region "TestPreSalvaTestmag_CheckCa2_SpesePiede"
    ''' <summary>
    ''' Returns True only when every footer item passes or is skipped. The first problem found stops
    ''' the check with False, so at most one message is reported per call.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckCa2_SpesePiede() As Boolean
        '------------------------------------------------------------------------------------------------------------------
        ' Utilizzato in mondo particolare per far sì che le spese non vengano considerate su CONTRIMPRESA e CONTRPRIMA
        ' ma sul classico movimento di CA2 sul conto di giro configurato nelle contropartite ditta
        '------------------------------------------------------------------------------------------------------------------

        Dim n As Integer = 0

        ' Translated text naming the current footer item; it is inserted between pipes into every
        ' error message for that item.
        Dim sMsg As String = ""
        ' Amount of the current footer item taken from the header row; zero means the item is
        ' skipped.
        Dim nValore As Decimal = 0

        ' Counterpart code resolved for the current item through CoveAggControp. Zero means no
        ' counterpart is configured.
        Dim nCodCont As Integer = 0
        ' CA account taken from tb_concova of the counterpart row; its ANAGCA record is loaded
        ' into dtTabCO.
        Dim nConCo As Integer = 0
        ' CA causal of the document type. Minus one marks it as not yet read, so it is looked up
        ' at most once per call and reused for later items.
        Dim nAccCa As Integer = 0
        ' Account checked alongside nConCo: either nConCo itself or the clearing account from
        ' tb_concovag, depending on the item.
        Dim nConove As Integer = 0
        Dim nConCove As Integer = 0
        ' TABCOVE rows matching nCodCont; only the first row is used.
        Dim rowsTabcove() As DataRow = Nothing
        ' Centre type returned by GetTipcenaCa2; only "P" or "*" is accepted.
        Dim sTipCena As String = ""

        Dim dttPeVe As New DataTable
        Dim dttPeAc As New DataTable
        ' Reused for TABPAGA lookups in the payment items and for the TABTPBF lookup of the CA
        ' causal. It is cleared after the causal is read.
        Dim dttTModPag As New DataTable
        ' ANAGCA record of the CA account nConCo.
        Dim dtTabCO As New DataTable
        ' ANAGCA record of the paired account. For items 3 to 6 it is the same DataTable object as
        ' dtTabCO, so each paired check then tests one account against itself.
        Dim dttTabcauc As New DataTable

        Try

            ' Sales (TABPEVE) and purchase (TABPEAC) personalisation are read with code "1". Every
            ' item below reads its counterpart column from the first row of one of them, chosen by
            ' bDocEmesso.
            Call oCldBoll.ValCodiceDb("1", strDittaCorrente, "TABPEVE", "N", "", dttPeVe, "", "", "")
            Call oCldBoll.ValCodiceDb("1", strDittaCorrente, "TABPEAC", "N", "", dttPeAc, "", "", "")

            ' Sets the sentinel so the document type's CA causal is read only when the first
            ' CA-relevant item is met.
            nAccCa = -1

            n = 0
            Do

                ' Picks the footer item for this pass. Each case sets sMsg, nValore and nCodCont,
                ' which the common checks below then use.
                Select Case n
                    Case 0
                        sMsg = oApp.Tr(Me, 129270495053027343, "sono indicate delle spese di trasporto")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_speacc"))
                        ' When bDocEmesso is True the sales columns (tb_contr...) are used;
                        ' otherwise the purchase columns (tb_acontr...) are used. Every cost item
                        ' follows the same pattern.
                        If bDocEmesso = True Then
                            nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrriac")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrriac")))
                        End If
                    Case 1
                        sMsg = oApp.Tr(Me, 129270495075419922, "sono indicate delle spese di incasso")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_speinc"))
                        If bDocEmesso = True Then
                            nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrriin")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrriin")))
                        End If
                    Case 2
                        sMsg = oApp.Tr(Me, 129270469335175781, "sono indicate delle spese di imballo")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_speimb"))
                        If bDocEmesso = True Then
                            nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrimba")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrimba")))
                        End If
                    Case 3                 'Omaggi
                        sMsg = oApp.Tr(Me, 129276530325173125, "sono presenti degli omaggi")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_totomag"))
                        If bDocEmesso = True Then
                            nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contromag")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontromag")))
                        End If
                    Case 4                 'Abbuoni
                        sMsg = oApp.Tr(Me, 129277439002314453, "sono presenti degli abbuoni")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_abbuono"))
                        ' The sign of the discount swaps the columns. For example, et_abbuono = 5
                        ' on an issued document uses tb_contrabat, and -5 uses tb_contrabpa; on a
                        ' purchase document the pairing is reversed.
                        If nValore > 0 Then
                            If bDocEmesso = True Then
                                nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrabat")))
                            Else
                                nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrabpa")))
                            End If
                        Else
                            If bDocEmesso = True Then
                                nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrabpa")))
                            Else
                                nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrabat")))
                            End If
                        End If
                    Case 5                 'IncassoPagamento1
                        sMsg = oApp.Tr(Me, 129276530294372344, "è indicato un incasso/pagamento")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_pagato"))
                        ' The counterpart is taken first from the payment mode found by
                        ' et_codpaga. If TABPAGA returns no row, or its tb_concassp resolves to
                        ' zero, the personalisation cash column is used instead.
                        Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_codpaga")).ToString, strDittaCorrente, "TABPAGA", "N", "", dttTModPag, "", "", "")
                        nCodCont = 0
                        If dttTModPag.Rows.Count > 0 Then
                            nCodCont = CoveAggControp(NTSCInt(dttTModPag.Rows(0).Item("tb_concassp")))
                        End If
                        If nCodCont = 0 Then
                            If bDocEmesso = True Then
                                nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrcas")))
                            Else
                                nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrcas")))
                            End If
                        End If
                    Case 6                        'Contropartita clienti generico
                        sMsg = oApp.Tr(Me, 129276531971471953, "è indicato un conto cliente/fornitore generico")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_totdoc"))
                        ' Any xx_tipo other than "F" uses the generic customer counterpart, and
                        ' "F" uses the generic supplier one, both from dttPecx.
                        If dttET.Rows(0).Item("xx_tipo").ToString <> "F" Then
                            nCodCont = CoveAggControp(NTSCInt(dttPecx.Rows(0).Item("tb_contrclistd")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPecx.Rows(0).Item("tb_contrfornstd")))
                        End If
                        ' A missing generic counterpart skips the item silently. Other items with
                        ' a non-zero value raise an error in that case.
                        If nCodCont = 0 Then GoTo Prossimo
                    Case 7
                        sMsg = oApp.Tr(Me, 129277439230312500, "sono presenti dei bolli")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_bolli"))
                        If bDocEmesso = True Then
                            nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrribo")))
                        Else
                            nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrribo")))
                        End If
                        ' Stamps are likewise skipped, without an error, when no counterpart is
                        ' configured.
                        If nCodCont = 0 Then GoTo Prossimo
                    Case 8                     'Saldo1
                        sMsg = oApp.Tr(Me, 129717926942540762, "è indicato un incasso/pagamento")
                        nValore = NTSCDec(dttET.Rows(0).Item("et_pagato2"))
                        ' Same resolution as the first payment, but driven by et_codpaga2 and the
                        ' amount et_pagato2.
                        Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_codpaga2")).ToString, strDittaCorrente, "TABPAGA", "N", "", dttTModPag, "", "", "")
                        nCodCont = 0
                        If dttTModPag.Rows.Count > 0 Then
                            nCodCont = CoveAggControp(NTSCInt(dttTModPag.Rows(0).Item("tb_concassp")))
                        End If
                        If nCodCont = 0 Then
                            If bDocEmesso = True Then
                                nCodCont = CoveAggControp(NTSCInt(dttPeVe.Rows(0).Item("tb_contrcas")))
                            Else
                                nCodCont = CoveAggControp(NTSCInt(dttPeAc.Rows(0).Item("tb_acontrcas")))
                            End If
                        End If
                End Select

                ' A zero amount needs no counterpart, so nothing is checked and the loop moves on
                ' through the fall-through to Prossimo.
                If nValore = 0 Then
                Else

                    ' A non-zero amount with no counterpart code stops the save. The message
                    ' explains that, with CA active for this cost, the sub-account cannot be used
                    ' directly.
                    If nCodCont = 0 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277385105439453, _
                                                    "Nel documento |" & sMsg & "| ma in personalizzazione acquisti e/o vendite non è indicata la contropartita ditta da utilizzare (con la CA attivata per questa spesa non è possibile utilizzare direttamente il sottoconto)")))
                        Return False
                    Else
                        ' The counterpart code must exist in the in-memory TABCOVE table of
                        ' dsTabcove. The filter is built as "tb_codcove = <code>".
                        rowsTabcove = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & nCodCont.ToString)
                        If rowsTabcove.Length = 0 Then
                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129278035547041015, _
                                                    "Nel documento |" & sMsg & "| ma in personalizzazione acquisti e/o vendite è indicata una contropartita (|" & nCodCont.ToString & "|) non presente nella tabella delle 'Contropartite ditta'")))
                            Return False
                        Else

                            ' When xx_flci on the counterpart row is blank, the item is not
                            ' checked for CA and is skipped.
                            If NTSCStr(rowsTabcove(0).Item("xx_flci")).Trim = "" Then
                                GoTo Prossimo
                            End If

                            ' A counterpart with neither tb_concove nor tb_concova set has nothing
                            ' to post in CA, so the item is skipped.
                            If NTSCInt(rowsTabcove(0).Item("tb_concove")) = 0 And NTSCInt(rowsTabcove(0).Item("tb_concova")) = 0 Then GoTo Prossimo

                            nConCove = NTSCInt(rowsTabcove(0).Item("tb_concove"))
                            ' The CA causal is read from the document type (TABTPBF via et_tipobf)
                            ' only on the first CA-relevant item. Later items reuse nAccCa.
                            If nAccCa = -1 Then

                                Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dttTModPag, "", "", "")

                                ' The code takes the first TABTPBF row directly after the lookup.
                                nAccCa = NTSCInt(dttTModPag.Rows(0).Item("tb_codcacadd"))  'causale da utilizzare per la CA
                                dttTModPag.Clear()

                                ' A zero causal on the document type blocks the save, because the
                                ' CA movement has no causal to use.
                                If nAccCa = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129276581815524688, _
                                                     "ATTENZIONE: il documento contiene delle spese di piede da rilevare in CA ma nell'anagrafica del tipo bolla/fattura non è stata indicata la causale di CA da utilizzare")))
                                    Return False
                                End If

                            End If

                            ' The CA account of the counterpart is mandatory once the item is
                            ' CA-relevant.
                            nConCo = NTSCInt(rowsTabcove(0).Item("tb_concova"))
                            If nConCo = 0 Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277401522333984, _
                                                "ATTENZIONE. Nel documento |" & sMsg & _
                                                "| da rilevare in contabilità analitica ma in 'Contropartite ditta', per il codice |" & nCodCont.ToString & _
                                                "|, non è stato indicato il conto CA da utilizzare")))
                                Return False
                            Else
                                ' Loads the CA account record whose flags drive every requirement
                                ' check that follows.
                                Call oCldBoll.ValCodiceDb(nConCo.ToString, strDittaCorrente, "ANAGCA", "N", "", dtTabCO, "", "", "")
                                Select Case n
                                    ' For gifts, discounts, first payment and generic
                                    ' customer/supplier, the CA account itself is used as the
                                    ' paired account. No clearing account is needed, and
                                    ' dttTabcauc points to the same table as dtTabCO.
                                    Case 3, 4, 5, 6
                                        nConove = nConCo
                                        dttTabcauc = dtTabCO
                                    Case Else
                                        ' For the remaining items the clearing account tb_concovag
                                        ' is mandatory and is loaded into a fresh DataTable. This
                                        ' keeps it separate from dtTabCO.
                                        nConove = NTSCInt(rowsTabcove(0).Item("tb_concovag"))
                                        If nConove = 0 Then
                                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277401589609375, _
                                                    "ATTENZIONE. Nel documento |" & sMsg & _
                                                    "| da rilevare in contabilità analitica ma in 'Contropartite ditta', per il codice |" & nCodCont.ToString & _
                                                    "|, non è stato indicato il conto di 'giro' da utilizzare")))
                                            Return False
                                        Else
                                            dttTabcauc = New DataTable
                                            Call oCldBoll.ValCodiceDb(nConove.ToString, strDittaCorrente, "ANAGCA", "N", "", dttTabcauc, "", "", "")

                                        End If

                                End Select

                                ' Both accounts must have the same ac_accperi setting, compared
                                ' without regard to case. For example, "S" against "s" passes, but
                                ' "S" against "N" stops the save.
                                If dtTabCO.Rows(0).Item("ac_accperi").ToString.ToUpper <> dttTabcauc.Rows(0).Item("ac_accperi").ToString.ToUpper Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129273902500107421, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & "|, contropartita |" & nConove.ToString & _
                                            "|) ma sui conti il campo 'Richiedi date' non hanno la stessa impostazione, oppure sono settati a 'Periodo competenza economica'")))
                                    Return False
                                End If


                                ' Each requirement test that follows has the same shape. If either
                                ' account flags the dimension with "S" and the matching header
                                ' field is empty (zero, or a blank string for et_codcfam), the
                                ' save is blocked.
                                If (dtTabCO.Rows(0).Item("ac_richcena").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richcena").ToString.ToUpper = "S") _
                                    And NTSCInt(dttET.Rows(0).Item("et_codcena")) = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270466593515625, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                            "|, contropartita |" & nConove.ToString & _
                                            "|) è richiesta l'indicazione del centro di costo/ricavo, ma nella testata del documento non è stato indicato nessun centro di CA.")))
                                    Return False
                                End If

                                If (dtTabCO.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richcomm").ToString.ToUpper = "S") _
                                    And NTSCInt(dttET.Rows(0).Item("et_commeca")) = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270467749023437, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                            "|, contropartita |" & nConove.ToString & _
                                            "|) è richiesta l'indicazione della commessa, ma nella testata del documento non è stata indicata nessuna commessa di CA.")))
                                    Return False
                                End If

                                If (dtTabCO.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richcfam").ToString.ToUpper = "S") _
                                    And NTSCStr(dttET.Rows(0).Item("et_codcfam")).Trim = "" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270478624580078, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                            "|, contropartita |" & nConove.ToString & _
                                            "|) è richiesta l'indicazione della linea/famiglia, ma nella testata del documento non è stata indicata nessuna linea/famiglia di CA.")))
                                    Return False
                                End If

                                If (dtTabCO.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richdivi").ToString.ToUpper = "S") _
                                    And NTSCInt(dttET.Rows(0).Item("et_coddivi")) = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270478593066406, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                            "|, contropartita |" & nConove.ToString & _
                                            "|) è richiesta l'indicazione della divisione, ma nella testata del documento non è stata indicata nessuna divisione di CA.")))
                                    Return False
                                End If

                                If (dtTabCO.Rows(0).Item("ac_richcli").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richcli").ToString.ToUpper = "S") _
                                    And NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270478578027343, _
                                            "ATTENZIONE. Nel documento |" & sMsg & _
                                            "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                            "|, contropartita |" & nConove.ToString & _
                                            "|) è richiesta l'indicazione del cliente, ma nella testata del documento non è stato indicato nessun cliente di CA.")))
                                    Return False
                                End If

                                ' The branch or shop is not a header field. It comes from the main
                                ' warehouse, so the warehouse must be set and its TABMAGA row must
                                ' carry a tb_codstab other than "0".
                                If dtTabCO.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Or _
                                    dttTabcauc.Rows(0).Item("ac_richstab").ToString.ToUpper = "S" Then

                                    If NTSCInt(dttET.Rows(0).Item("et_magaz")) = 0 Then
                                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270495146621093, _
                                               "ATTENZIONE. Nel documento |" & sMsg & _
                                               "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                               "|, contropartita |" & nConove.ToString & _
                                               "|) è richiesta l'indicazione dello stabilimento/filiale/negozio, ma nella testata del documento non è stato indicato il magazzino principale / magazzino di carico da cui prelevare tale informazione.")))
                                        Return False
                                    Else
                                        ' Takes the first TABMAGA row of dsTabmaga matching
                                        ' et_magaz and compares its tb_codstab as text with "0".
                                        If dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dttET.Rows(0).Item("et_magaz")).ToString)(0).Item("tb_codstab").ToString = "0" Then
                                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270477078359375, _
                                                "ATTENZIONE. Nel documento |" & sMsg & _
                                                "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                                "|, contropartita |" & nConove.ToString & _
                                                "|) è richiesta l'indicazione dello stabilimento/filiale/negozio, ma nella testata del documento, sul magazzino principale (|" & _
                                                dttET.Rows(0).Item("et_magaz").ToString & _
                                                "|) non è stato indicato nessuno stabilimento/filiale/negozio di CA.")))
                                            Return False
                                        End If
                                    End If
                                End If

                                ' Footer amounts have no article, so any account that flags
                                ' ac_richarti with "S" is rejected outright, whatever the header
                                ' holds.
                                If dtTabCO.Rows(0).Item("ac_richarti").ToString.ToUpper = "S" Or dttTabcauc.Rows(0).Item("ac_richarti").ToString.ToUpper = "S" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270478559462890, _
                                           "ATTENZIONE. Nel documento |" & sMsg & _
                                           "| da rilevare in contabilità analitica (conto |" & nConCo & _
                                           "|, contropartita |" & nConove.ToString & _
                                           "|) è richiesta l'indicazione dell'articolo, ma negli importi di piede non è possibile utilizzare conti che richiedono tale informazione.")))
                                    Return False

                                End If

                                'controllo che se è indicato un centro insieme ad altri dati di CA, il centro sia di tipo principale
                                If NTSCInt(dttET.Rows(0).Item("et_codcena")) <> 0 And (dtTabCO.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N" Or _
                                     dttTabcauc.Rows(0).Item("ac_richcena").ToString.ToUpper <> "N") Then
                                    ' Here "not N" means the dimension is required or optional on
                                    ' either account. For example, a header with et_codcena and
                                    ' et_commeca both set, where one account has ac_richcomm =
                                    ' "F", triggers the centre-type check. The warehouse term also
                                    ' needs a non-zero tb_codstab on the main warehouse.
                                    If (NTSCInt(dttET.Rows(0).Item("et_commeca")) <> 0 And (dtTabCO.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N" Or _
                                         dttTabcauc.Rows(0).Item("ac_richcomm").ToString.ToUpper <> "N")) Or _
                                       (NTSCStr(dttET.Rows(0).Item("et_codcfam")).Trim <> "" And (dtTabCO.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N" Or _
                                         dttTabcauc.Rows(0).Item("ac_richcfam").ToString.ToUpper <> "N")) Or _
                                       (NTSCInt(dttET.Rows(0).Item("et_coddivi")) <> 0 And (dtTabCO.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N" Or _
                                         dttTabcauc.Rows(0).Item("ac_richdivi").ToString.ToUpper <> "N")) Or _
                                       (NTSCInt(dttET.Rows(0).Item("et_magaz")) <> 0 AndAlso NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dttET.Rows(0).Item("et_magaz")).ToString)(0).Item("tb_codstab")) <> 0 And (dtTabCO.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N" Or _
                                         dttTabcauc.Rows(0).Item("ac_richstab").ToString.ToUpper <> "N")) Or _
                                       (NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0 And (dtTabCO.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N" Or _
                                         dttTabcauc.Rows(0).Item("ac_richcli").ToString.ToUpper <> "N")) Then
                                        ' Reads the type of the header's centre for the current
                                        ' company.
                                        sTipCena = oCldBoll.GetTipcenaCa2(strDittaCorrente, NTSCInt(dttET.Rows(0).Item("et_codcena")))
                                        ' Only a centre of type "P" or "*" may be combined with
                                        ' the other CA dimensions. Any other type blocks the save.
                                        If sTipCena <> "P" And sTipCena <> "*" Then
                                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129351482687187500, _
                                                                      "ATTENZIONE. Nel documento |" & sMsg & _
                                                                      "| da rilevare in contabilità analitica: se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo (e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA |" & dtTabCO.Rows(0).Item("ac_conto").ToString & "| / |" & dttTabcauc.Rows(0).Item("ac_conto").ToString & "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                                            Return False
                                        End If

                                    End If

                                End If

                            End If

                        End If

                    End If

                End If
' Jump target for skipped items. Every path that does not return also falls through here, so n
' advances exactly once per pass.
Prossimo:

                ' The loop condition is tested after the increment, so the loop body runs for n
                ' from 0 through 9.
                n += 1

            Loop While n <= 9

            ' Reached only when no item raised an error.
            Return True

        Catch nExcp As Exception
            ' GestErrorCallThrow decides whether the error is rethrown as NTSException. Otherwise
            ' it is reported as a remote event, and Exit Function returns the Boolean default,
            ' False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(nExcp, Me, "", oApp.InfoError, "", False))

            ThrowRemoteEvent(New NTSEventArgs("", GestError(nExcp, Me, "", oApp.InfoError, "", False)))
            Exit Function

        Finally
            ' Runs on every exit path, including the early Return False branches, and empties the
            ' working tables. Because dttTabcauc may point to the same table as dtTabCO, that
            ' table can be cleared twice.
            dttTModPag.Clear()
            dttPeVe.Clear()
            dttPeAc.Clear()
            dtTabCO.Clear()
            dttTabcauc.Clear()
        End Try


    End Function
#End Region
#End Region

#End Region

End Class
