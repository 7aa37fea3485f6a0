' Checks a warehouse document before it is saved, for companies that use the dual-ledger analytic
' accounting (CA). It makes sure that every row with CA costs or revenues names a CA cause, a CA
' account and a 'giro' account, uses consistent date handling, and carries the dimensions those
' accounts demand. The method reads the header (dttET), the rows (dttEC, or dttECIMP for type
' "T"), the counter-account table TABCOVE and the warehouse table TABMAGA. It looks up both CA
' accounts through oCldBoll.ValCodiceDb into two local tables that are reused from row to row.
' Each blocking problem raises a remote event with a message and returns False, while some date
' checks only warn. After the row loop it runs the processing-step and footer-expense checks, then
' a delete-side check for existing documents or a last-update-date check for new ones.
Imports System.Math
Imports SytaVan.CLN__STD
Imports System.Data.SqlClient
Imports SytaVan.CLE__CLDP
Imports SytaVan.CLN__CNTR
Imports System.Runtime.InteropServices
Imports System.Data.OleDb
Imports SytaVan.CLN_RITENUTE

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True either when CA does not apply to this document or when every check passes. It
    ''' returns False at the first blocking problem, after sending that problem's message through
    ''' ThrowRemoteEvent.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckCa2() As Boolean
        ' dtblAnagca holds the CA account row for the current row's CA account, and dtblAnagca_g
        ' holds the row for its 'giro' account. Both survive across loop iterations as a one-entry
        ' cache and are cleared in the Finally block.
        Dim dtblAnagca As New DataTable
        Dim dtblAnagca_g As New DataTable
        ' strCentro is a message prefix that names the row, CA cause, account and counter-account.
        ' Each requirement check appends the name of the missing datum to it.
        Dim strCentro As String = ""
        Dim nCaus2 As Integer = 0
        Dim ncodconto_cg As Integer = 0
        Dim nCodControP_cg As Integer = 0
        Dim drEC() As DataRow = Nothing
        Dim drCOVE() As DataRow = Nothing
        Dim nCausCA2_Riga As Integer = 0
        Dim nCodcove_cg As Integer = 0
        Dim nConcove_cg As Integer = 0
        ' nCodStab is the plant code read from the warehouse table. It is used both by the
        ' required-plant check and by the principal-centre test further down.
        Dim bTestStab As Boolean = False
        Dim nCodStab As Integer = 0
        Dim strTipo_kit_Prez As String = ""

        ' Every exception raised inside the checks, including failed lookups, is handled by the
        ' Catch block below.
        Try
            '
            ' se non siamo in contabilita analitica esco
            '
            If (lModuliSupDittaDitt And 128) = 0 Then Return True
            '
            ' se l'esercizio della data del documento non è aperto in contabilita analitica esco
            '
            If oCldBoll.CheckEsercizioInCa2(strDittaCorrente, NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString()) = False Then Return True
            '
            ' per le causali di magazzino per le quali e' prevista la gestione della contabilita' analitica
            '  
            'verifica se le causali di magazzino indicate sulle righe prevedono la generazione della riga di carico
            'e verifica che abbiano indicato la causale di magazzino ed il centro di costo e ricavo
            Select Case NTSCStr(dttET.Rows(0)("et_tipork")).ToUpper
                Case "B", "M", "Z", "T"
            End Select
            ' Type "T" documents are checked on their unload rows in dttECIMP, using only the
            ' first CA flag. Other types use dttEC, and a row qualifies when either flag is set.
            ' Rows with zero quantity and zero value are skipped. Sorting by ec_riga makes the
            ' lowest failing row the one reported.
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                drEC = dttECIMP.Select("xxo_testci <> ' ' AND (ec_quant <> 0 OR ec_valore <> 0)", "ec_riga")
            Else
                drEC = dttEC.Select("(xxo_testci <> ' ' OR xxo_testci2 <> ' ') AND (ec_quant <> 0 OR ec_valore <> 0)", "ec_riga")
            End If


            ' Each qualifying row is checked once per warehouse cause it carries that has CA
            ' handling.
            For nIndex As Integer = 0 To drEC.Length - 1
                '
                ' se la causale ha una contabilita' analitica la riga e' numerabile
                '
                For nCaus2 = 1 To NTSCInt(IIf(NTSCInt(drEC(nIndex).Item("ec_causale2")) <> 0, 2, 1))
                    ' The inner loop runs once when ec_causale2 is 0 and twice otherwise. For
                    ' example, ec_causale2 = 7 gives passes 1 and 2. Pass 1 is tied to xxo_testci
                    ' and pass 2 to xxo_testci2, and a pass whose flag is blank is skipped.
                    If nCaus2 = 1 Then
                        If NTSCStr(drEC(nIndex).Item("xxo_testci")).Trim = "" Then
                            Continue For
                        End If
                    Else
                        If NTSCStr(drEC(nIndex).Item("xxo_testci2")).Trim = "" Then
                            Continue For
                        End If
                    End If
                    '
                    ' se la riga ha ricavi o costi diversi da quelli di 'giro ecc esco
                    '
                    'verifica la contropartita di ca della riga
                    nCodControP_cg = NTSCInt(drEC(nIndex).Item("ec_controp"))
                    ' These are reset for each pass, so that values from a previous row or pass
                    ' cannot leak into the lookups below.
                    ncodconto_cg = 0
                    nCodcove_cg = 0
                    ' The row's counter-account is expected to exist in TABCOVE, because the code
                    ' reads drCOVE(0) straight away. An empty result would raise an exception,
                    ' which is handled by the Catch block.
                    drCOVE = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " + nCodControP_cg.ToString)
                    '
                    ' se la contropartita e' fiscale ( tb_concove <> 0 ) e richiede i costi/ricavi CA esco
                    '
                    If NTSCInt(drCOVE(0).Item("tb_concove")) <> 0 And NTSCStr(drCOVE(0).Item("xx_flci")).Trim = "" Then Continue For
                    '
                    ' calcola i centri della riga, diversificando tra carico e scarico
                    '
                    If NTSCInt(drCOVE(0).Item("tb_concove")) = 0 And NTSCInt(drCOVE(0).Item("tb_concova")) = 0 Then
                        ' A counter-account with neither a sales nor a purchase general-ledger
                        ' account produces no CA entry, so this pass has nothing to verify.
                        Continue For
                    End If

                    ' nConcove_cg is only used to name the general-ledger account in the date-mode
                    ' mismatch message.
                    nConcove_cg = NTSCInt(drCOVE(0).Item("tb_concove"))
                    ' Pass 1 takes the CA cause from xxo_codcacadd and the CA account from the
                    ' row's ec_contocontr. Pass 2 takes the cause from xxo_codcacadd2 and the
                    ' account from the counter-account's tb_concova2.
                    If nCaus2 = 1 Then
                        nCausCA2_Riga = NTSCInt(drEC(nIndex).Item("xxo_codcacadd"))
                        ncodconto_cg = NTSCInt(drEC(nIndex).Item("ec_contocontr"))
                    Else
                        nCausCA2_Riga = NTSCInt(drEC(nIndex).Item("xxo_codcacadd2"))
                        ncodconto_cg = NTSCInt(drCOVE(0).Item("tb_concova2"))
                    End If
                    'NON SONO STATE INDICATE LA CAUSALE E LE CONTROPARTITE CA JE_CONTOJECO 
                    If nCausCA2_Riga = 0 Then
                        ' For type "T" the message also names the load row that the unload row is
                        ' linked to through ec_prriga.
                        If dttET.Rows(0)("et_tipork").ToString = "T" Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277347409199219, "ATTENZIONE: la riga di scarico |" + drEC(nIndex).Item("ec_riga").ToString + "| (collegata alla riga di carico |" + drEC(nIndex).Item("ec_prriga").ToString + "|) contiene dei costi/ricavi da rilevare in CA ma nella tabelle delle causali di magazzino non è indicata la causale di Contabilità analitica da utilizzare")))
                        Else
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277115869277344, "ATTENZIONE: la riga |" + drEC(nIndex).Item("ec_riga").ToString + "| contiene dei costi/ricavi da rilevare in CA ma nella tabelle delle causali di magazzino non è indicata la causale di Contabilità analitica da utilizzare")))
                        End If
                        Return False
                    End If
                    ' A zero CA account means the counter-account table has no CA counter-account
                    ' configured for this pass, so the save is blocked.
                    If ncodconto_cg = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277351772011719, "ATTENZIONE!" & vbCrLf & "Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" + NTSCInt(drEC(nIndex).Item("ec_controp")).ToString + "| non è indicata la contropartita di CA da utilizzare." & vbCrLf & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Documenti.")))
                        Return False
                    End If
                    ' The CA account is looked up only when the cache is empty or holds a
                    ' different account. For rows whose accounts are 100, 100 and 200, ValCodiceDb
                    ' runs twice.
                    If dtblAnagca.Rows.Count = 0 Then
                        oCldBoll.ValCodiceDb(ncodconto_cg.ToString, strDittaCorrente, "ANAGCA", "N", "", dtblAnagca, "", "", "")
                    Else
                        If NTSCInt(dtblAnagca.Rows(0)("ac_conto")) <> ncodconto_cg Then
                            oCldBoll.ValCodiceDb(ncodconto_cg.ToString, strDittaCorrente, "ANAGCA", "N", "", dtblAnagca, "", "", "")
                        End If
                    End If
                    ' If the table is still empty after the lookup, the account is not in the CA
                    ' chart of accounts.
                    If dtblAnagca.Rows.Count = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301651510830078, "ATTENZIONE: il documento contiene dei costi/ricavi da rilevare in CA sul conto |" + ncodconto_cg.ToString + "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" + NTSCInt(drEC(nIndex).Item("ec_controp")).ToString + "|)")))
                        Return False
                    End If


                    ' The 'giro' account always comes from tb_concovag, whichever pass is running.
                    nCodcove_cg = NTSCInt(drCOVE(0).Item("tb_concovag"))
                    If nCodcove_cg = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129277425994121094, "ATTENZIONE!" & vbCrLf & "Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" + NTSCInt(drEC(nIndex).Item("ec_controp")).ToString + "| non è indicata la contropartita di 'giro' da utilizzare." & vbCrLf & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Documenti.")))
                        Return False
                    End If
                    ' The 'giro' account uses the same one-entry cache as the CA account, but in
                    ' its own table dtblAnagca_g.
                    If dtblAnagca_g.Rows.Count = 0 Then
                        oCldBoll.ValCodiceDb(nCodcove_cg.ToString, strDittaCorrente, "ANAGCA", "N", "", dtblAnagca_g, "", "", "")
                    Else
                        If NTSCInt(dtblAnagca_g.Rows(0)("ac_conto")) <> nCodcove_cg Then
                            oCldBoll.ValCodiceDb(nCodcove_cg.ToString, strDittaCorrente, "ANAGCA", "N", "", dtblAnagca_g, "", "", "")
                        End If
                    End If
                    ' All later checks read Rows(0) of both tables, so both lookups must have
                    ' succeeded before this point.
                    If dtblAnagca_g.Rows.Count = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129301652227705078, "ATTENZIONE: il documento contiene dei costi/ricavi da rilevare in CA sul conto |" + nCodcove_cg.ToString + "| che non risulta essere presente nel piano dei conti di CA. (Contropartita |" + NTSCInt(drEC(nIndex).Item("ec_controp")).ToString + "|)")))
                        Return False
                    End If
                    ' The prefix is completed by each later message, which appends the datum that
                    ' is missing or wrong.
                    If dttET.Rows(0)("et_tipork").ToString <> "T" Then
                        strCentro = oApp.Tr(Me, 129270529761875000, "ATTENZIONE. Sulla riga |" + drEC(nIndex).Item("ec_riga").ToString + _
                                                       "| è richiesta dalla 'contabilità analitica duplice contabile' (causale di CA |" + nCausCA2_Riga.ToString + "|, conto |" + ncodconto_cg.ToString + "|, contropartita |" + nCodcove_cg.ToString + "|) l'indicazione ")
                    Else
                        strCentro = oApp.Tr(Me, 129270518107939453, "ATTENZIONE. Sulla riga di scarico |" + drEC(nIndex).Item("ec_riga").ToString + "| collegata alla riga di carico |" + drEC(nIndex).Item("ec_prriga").ToString + "| è richiesta dalla 'contabilità analitica duplice contabile'  (causale di CA |" + nCausCA2_Riga.ToString + "|, conto |" + ncodconto_cg.ToString + "|, contropartita |" + nCodcove_cg.ToString + "|) l'indicazione")
                    End If

                    ' This check applies only to fiscal counter-accounts (tb_concove nonzero).
                    ' Their date-request flag xx_accperi must match ac_accperi on both the CA
                    ' account and the 'giro' account, compared without regard to case.
                    If NTSCInt(drCOVE(0).Item("tb_concove")) <> 0 Then
                        If (NTSCStr(drCOVE(0).Item("xx_accperi")).ToUpper <> dtblAnagca.Rows(0)("ac_accperi").ToString.ToUpper) Or _
                           (NTSCStr(drCOVE(0).Item("xx_accperi")).ToUpper <> dtblAnagca_g.Rows(0)("ac_accperi").ToString.ToUpper) Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129272889980166015, " del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG |" + nConcove_cg.ToString + "|).")))
                            Return False
                        End If
                    End If

                    'CONTROLLO SUI PERIODI 
                    If drEC(nIndex).Item("ec_tipork").ToString = "U" Then
                        'NEL CASO DI UBICAZIONE i controlli si fanno sulla riga di carico 
                        Select Case dtblAnagca.Rows(0)("ac_accperi").ToString.ToUpper
                            ' For "U" rows the dates are read from the load row in dttEC whose
                            ' ec_riga equals this row's ec_prriga. Mode "S" rejects a period whose
                            ' start and end fall on the same day, and because short date strings
                            ' are compared, time of day is ignored.
                            Case "S" 'PERIODO DI COMPETENZA A RIPARTIRE 
                                If NTSCDate(dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datini")).ToShortDateString = NTSCDate(dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datfin")).ToShortDateString Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129509529756914062, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza nella riga di carico (i conti di CA sono gestiti a PERIODO di competenza economica).")))
                                    Return False
                                End If
                            ' Mode "D" only warns and never returns False, so saving continues
                            ' after the message.
                            Case "D" 'PERIODO DI COMPETENZA A DATA DOCUMENTO 
                                ' When nDatiniCompMese is -1, the lower limit is the first day of
                                ' the document's month. For a document dated on the 15th,
                                ' AddDays(-(15 - 1)) gives the 1st. Otherwise the lower limit is
                                ' the document date itself.
                                If nDatiniCompMese = -1 Then
                                    If NTSCDate(dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datini")).Date < NTSCDate(dttET.Rows(0)("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0)("et_datdoc")).Day - 1) * -1).Date Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 130945659471800287, " la data inizio competenza SULLA RIGA DI CARICO: tale data è INFERIORE al primo del mese della data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                                    End If
                                Else
                                    If NTSCDate(dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datini")).Date < NTSCDate(dttET.Rows(0)("et_datdoc")).Date Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129509529773876953, " la data inizio competenza SULLA RIGA DI CARICO: tale data è INFERIORE alla data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                                    End If
                                End If

                            ' Mode "N" forces the load row's competence start date to equal the
                            ' document date.
                            Case "N" 'PERIODO DI COMPETENZA A LIBERA INTEGAZIONE 
                                If NTSCDate(dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString Then
                                    ' AcceptChanges marks the load row as unchanged, so the forced
                                    ' date does not appear as a pending edit of that row.
                                    dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).Item("ec_datini") = dttET.Rows(0)("et_datdoc")
                                    dttEC.Select("ec_riga = " + drEC(nIndex).Item("ec_prriga").ToString)(0).AcceptChanges()
                                End If
                        End Select


                    Else
                        ' The same three date modes are applied here, but to the row's own
                        ' competence dates.
                        Select Case dtblAnagca.Rows(0)("ac_accperi").ToString.ToUpper
                            Case "S" 'PERIODO DI COMPETENZA A RIPARTIRE 
                                ' As for "U" rows, a start and end on the same calendar day are
                                ' rejected, whatever their times.
                                If NTSCDate(drEC(nIndex).Item("ec_datini")).ToShortDateString = NTSCDate(drEC(nIndex).Item("ec_datfin")).ToShortDateString Then
                                    Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129272892637089843, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza (i conti di CA sono gestiti a PERIODO di competenza economica).")))
                                    Return False
                                End If
                            ' As above, this case only warns. It never returns False.
                            Case "D" 'PERIODO DI COMPETENZA A DATA DOCUMENTO 
                                If nDatiniCompMese = -1 Then
                                    If NTSCDate(drEC(nIndex).Item("ec_datini")).Date < NTSCDate(dttET.Rows(0)("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0)("et_datdoc")).Day - 1) * -1).Date Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 130945660389472754, " la data inizio competenza: tale data è INFERIORE al primo del mese della data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                                    End If
                                Else
                                    If NTSCDate(drEC(nIndex).Item("ec_datini")).Date < NTSCDate(dttET.Rows(0)("et_datdoc")).Date Then
                                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129509518087333984, " la data inizio competenza: tale data è INFERIORE alla data del documento (i conti di CA sono gestiti a DATA di competenza economica): proseguo ugualmente.")))
                                    End If
                                End If
                            Case "N" 'PERIODO DI COMPETENZA A LIBERA INTEGAZIONE 
                                ' The row's start date is replaced with the document date and the
                                ' row is accepted, so its state becomes Unchanged.
                                If NTSCDate(drEC(nIndex).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString Then
                                    drEC(nIndex).Item("ec_datini") = dttET.Rows(0)("et_datdoc")
                                    drEC(nIndex).AcceptChanges()
                                End If
                        End Select
                    End If

                    ' A dimension is required when either account has its flag set to "S". The
                    ' checks run in a fixed order: centre, job, line/family, division, customer,
                    ' plant. So the first missing datum in that order is the one reported.
                    If (dtblAnagca.Rows(0)("ac_richcena").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richcena").ToString.ToUpper = "S") And NTSCInt(drEC(nIndex).Item("ec_codcena")) = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129270519476562500, " del centro di costo/ricavo.")))
                        Return False
                    End If
                    If (dtblAnagca.Rows(0)("ac_richcomm").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richcomm").ToString.ToUpper = "S") And NTSCInt(drEC(nIndex).Item("ec_commeca")) = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129270519490800781, " della commessa.")))
                        Return False
                    End If
                    If (dtblAnagca.Rows(0)("ac_richcfam").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richcfam").ToString.ToUpper = "S") And NTSCStr(drEC(nIndex).Item("ec_codcfam")).Trim = "" Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129270519350644531, " della linea/famiglia.")))
                        Return False
                    End If
                    If (dtblAnagca.Rows(0)("ac_richdivi").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richdivi").ToString.ToUpper = "S") And NTSCInt(drEC(nIndex).Item("ec_coddivi")) = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129270519764716797, " della divisione.")))
                        Return False
                    End If

                    ' The customer is checked on the header rather than on the row, so one missing
                    ' customer blocks every row that requires it.
                    If (dtblAnagca.Rows(0)("ac_richcli").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richcli").ToString.ToUpper = "S") And NTSCInt(dttET.Rows(0)("et_codcli")) = 0 Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129270520103916015, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" + drEC(nIndex).Item("ec_riga").ToString + "|.")))
                        Return False
                    End If
                    ' bTestStab is recomputed for each pass. It is True only when the warehouse
                    ' record carries a nonzero plant code.
                    bTestStab = False
                    If (dtblAnagca.Rows(0)("ac_richstab").ToString.ToUpper = "S" Or dtblAnagca_g.Rows(0)("ac_richstab").ToString.ToUpper = "S") Then
                        nCodStab = 0
                        ' Pass 1 reads the plant from the row's ec_magaz warehouse and pass 2 from
                        ' ec_magaz2. The warehouse code is expected to exist in TABMAGA, because
                        ' (0) is read directly.
                        If nCaus2 = 1 Then
                            nCodStab = NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + NTSCInt(drEC(nIndex).Item("ec_magaz")).ToString)(0).Item("tb_codstab"))
                        Else
                            nCodStab = NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " + NTSCInt(drEC(nIndex).Item("ec_magaz2")).ToString)(0).Item("tb_codstab"))
                        End If
                        If nCodStab <> 0 Then
                            bTestStab = True
                        End If
                        If bTestStab = False Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", strCentro + oApp.Tr(Me, 129271328571367187, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
                            Return False
                        End If
                    End If


                    ' VB's And binds tighter than Or, so each clause means "datum present and not
                    ' excluded ('N') on one of the two accounts". The principal-centre test runs
                    ' only when a cost centre is given and at least one of those clauses holds, or
                    ' when the article dimension is not excluded on either account.
                    If NTSCInt(drEC(nIndex).Item("ec_codcena")) <> 0 And (dtblAnagca.Rows(0)("ac_richcena").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richcena").ToString.ToUpper <> "N") Then
                        If NTSCInt(drEC(nIndex).Item("ec_commeca")) <> 0 And (dtblAnagca.Rows(0)("ac_richcomm").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richcomm").ToString.ToUpper <> "N") Or _
                           NTSCStr(drEC(nIndex).Item("ec_codcfam")).Trim <> "" And (dtblAnagca.Rows(0)("ac_richcfam").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richcfam").ToString.ToUpper <> "N") Or _
                           NTSCInt(drEC(nIndex).Item("ec_coddivi")) <> 0 And (dtblAnagca.Rows(0)("ac_richdivi").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richdivi").ToString.ToUpper <> "N") Or _
                           NTSCInt(dttET.Rows(0)("et_codcli")) <> 0 And (dtblAnagca.Rows(0)("ac_richcli").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richcli").ToString.ToUpper <> "N") Or _
                           nCodStab <> 0 And (dtblAnagca.Rows(0)("ac_richstab").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richstab").ToString.ToUpper <> "N") Or _
                           (dtblAnagca.Rows(0)("ac_richarti").ToString.ToUpper <> "N" Or dtblAnagca_g.Rows(0)("ac_richarti").ToString.ToUpper <> "N") Then

                            ' GetTipcenaCa2 returns the centre type. Only "P" or "*" is accepted
                            ' when other dimensions accompany the centre.
                            strTipo_kit_Prez = oCldBoll.GetTipcenaCa2(strDittaCorrente, NTSCInt(drEC(nIndex).Item("ec_codcena")))
                            If strTipo_kit_Prez <> "P" And strTipo_kit_Prez <> "*" Then
                                Dim strMess As String = oApp.Tr(Me, 129351511824082031, " di scarico collegata alla riga di carico |" + drEC(nIndex).Item("ec_prriga").ToString + "| ")
                                ' For type "T" documents the message also names the linked load
                                ' row. For other types the extra text is empty.
                                Dim strMess_riga_carico As String = NTSCStr(IIf(dttET.Rows(0)("et_tipork").ToString = "T", strMess, ""))
                                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129351509737929687, "ATTENZIONE: Riga |" + drEC(nIndex).Item("ec_riga").ToString + "||" + strMess_riga_carico + "|: " + vbCrLf + "se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo (e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" + dtblAnagca.Rows(0)("ac_conto").ToString + "| / |" + dtblAnagca_g.Rows(0)("ac_conto").ToString + "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                                Return False
                            End If

                        End If
                    End If

                Next
            Next

            ''''''''''''''''''''testa.Lavorazioni
            If Not TestPreSalvaTestmag_CheckCa2_Lavorazioni() Then Return False
            ''''''''''''''''''''testa.SpesePiede
            If Not TestPreSalvaTestmag_CheckCa2_SpesePiede() Then Return False

            '
            'in CA duplice contabile  bisogna forzare la ricreazione delle righe del documento se lo si
            ' vuole cancellare altrimenti il programma non e' stato fatto per operare in questo modo
            '
            If bNew = False Then
                ' An existing document must also pass the CA delete check, called with the
                ' arguments True, False, False.
                If TestPreCancellaTestmag_CheckCa2(True, False, False) = False Then Return False
            Else
                ' A new document that has no CA cause on any row (in dttEC on all three cause
                ' fields, and in dttECIMP on xxo_codcacadd) feeds no CA entries, so the date check
                ' is skipped.
                If dttEC.Select("xxo_codcacadd <> 0").Length = 0 And dttEC.Select("xxo_codcacadd2 <> 0").Length = 0 And dttEC.Select("xxo_codcacalv <> 0").Length = 0 And dttECIMP.Select("xxo_codcacadd <> 0").Length = 0 Then
                Else
                    ' The document date must be strictly after the company's last CA update date.
                    ' A document dated on that same day is rejected.
                    If NTSCDate(dttAnaz.Rows(0)("tb_dtulaca")) >= NTSCDate(dttET.Rows(0)("et_datdoc")) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129273987278515625, "Documento non inseribile: dovrebbe alimentare la Contabilità analitica 'Duplice contabile' ma la data del documento non è successiva alla data ultimo aggiornamento contabilità analitica indicata in anagrafica ditta (|" + NTSCDate(dttAnaz.Rows(0)("tb_dtulaca")).ToShortDateString + "|)")))
                        Return False
                    End If
                End If
            End If

            ' Reached only when every row, pass and follow-up check has passed.
            Return True
        Catch ex As Exception
            ' GestErrorCallThrow decides between rethrowing the error as an NTSException and
            ' reporting it as an event. On the event path no Return runs, so the function yields
            ' the Boolean default, False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Clearing here runs on every exit path. This stops cached account rows from being
            ' carried into the next call on the same object.
            dtblAnagca.Clear()
            dtblAnagca_g.Clear()
        End Try
    End Function


End Class
