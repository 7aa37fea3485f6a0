' Checks a production load document, before it is saved, against the settings of the dual-entry
' analytical accounting (CA) and stops the save on the first rule that fails. It does this in
' three passes over in-memory tables of the document. The first pass covers the processing rows in
' dttLAVCENT and their linked load rows in dttEC. The second checks the company's
' produced-quantity causal in dttPecx. The third covers the produced-quantity rows of dttEC. Each
' failure raises a remote event with a translated message through ThrowRemoteEvent and returns
' False, so the caller only has to test the Boolean. Two local DataTables cache the CA account
' records loaded through oCldBoll.ValCodiceDb, and they are cleared between passes and in Finally.
Imports System.Math
Imports System.Decimal
Imports Microsoft.VisualBasic
Imports System.Data.SqlClient
Imports System.Globalization.CultureInfo
Imports SytaVan.CLN__STD
Imports SytaVan.CLNServerModule
Imports SytaVan.CLDOCU
Imports SytaVan.CLDatiBase
Imports SytaVan.CLEBase

Partial Public Class CLEVEBOLL
Inherits CLEMGDOCU


    ''' <summary>
    ''' Returns True when every rule passes and False when a rule fails. False also comes back when
    ''' an exception is handled without rethrow, because Return Nothing in a Boolean function yields
    ''' False. Documents whose et_tipork is not "T" pass at once with no checks.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckCa2_Lavorazioni() As Boolean
        Dim intIntLav As Integer = 0
        Dim RowsCa1() As DataRow
        Dim RowsCa2() As DataRow = Nothing
        Dim dttComm() As DataRow = Nothing
        Dim intCa As Integer = 0
        Dim intCauca As Integer = 0
        Dim intContoPart As Integer = 0
        Dim intContoCont As Integer = 0
        ' Holds the ANAGCA record of the CA contropartita of the current row. It is reused later
        ' to hold the TABCACA causal, so its contents depend on which pass is running.
        Dim dttAnagca As New DataTable
        ' Holds the ANAGCA record of the 'giro' contropartita in the first pass and of the
        ' 'contropartita 2' in the last pass. It is kept across rows so that a repeated account
        ' code is not reloaded.
        Dim dttCa As New DataTable
        Dim strLinfam As String
        Dim strMsg As String = ""
        Dim RowsEs() As DataRow = Nothing
        Dim lngNumriga As Integer = 0
        Dim strTcena As String = ""
        Dim intCentro As Integer = 0
        Dim intCommessa As Integer = 0
        Dim lngNrec As Integer

        strLinfam = ""

        Try
            'TORNA FALSE IN CASO DI ERRORE. VIENE GESTITO DAL CHIAMANTE.

            If dttET.Rows(0).Item("et_tipork").ToString <> "T" Then Return True

            ' Only processing rows with a non-zero value, labour value, quantity or scrap quantity
            ' are checked. They are sorted by load row and then processing row, so the first
            ' failing row in that order is the one reported.
            RowsCa1 = dttLAVCENT.Select("lce_valore <> 0 OR lce_valmo <> 0 OR lce_qtaes <> 0 OR lce_qtascart <> 0", "lce_riga, lce_rigaa")

            lngNrec = 0
            ' A While loop with a manual index is used so that the GoTo RIGASUCC below can skip a
            ' row and still reach the increment.
            While lngNrec < RowsCa1.Length

                ' Finds the dttEC load row that this processing row belongs to, by matching
                ' ec_riga to lce_riga. The code assumes at least one match. An empty result makes
                ' dttComm(0) throw, and the Catch block then handles it.
                dttComm = dttEC.Select("ec_riga = " & RowsCa1(lngNrec).Item("lce_riga").ToString)
                ' For a subcontractor company (bTerzista) the counterpart code comes from the load
                ' row. Otherwise it comes from the processing row itself.
                If bTerzista Then
                    intIntLav = NTSCInt(dttComm(0).Item("ec_controp"))
                Else
                    intIntLav = NTSCInt(RowsCa1(lngNrec).Item("lce_controp"))
                End If

                ' Looks up the counterpart code in TABCOVE. For example, intIntLav = 12 builds the
                ' filter "tb_codcove = 12". A missing code makes RowsCa2(0) throw and ends in the
                ' Catch block.
                RowsCa2 = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & intIntLav.ToString)

                ' The Then branch is empty. A row whose tb_concove is non-zero and whose xx_flci
                ' is blank gets no checks and goes straight to the next row. All checks below run
                ' only in the Else branch. Because VB's And does not short-circuit, both operands
                ' are always evaluated.
                If NTSCInt(RowsCa2(0).Item("tb_concove")) <> 0 And NTSCStr(RowsCa2(0).Item("xx_flci")).Trim = "" Then
                    'CONTO CA GESTITO...
                Else
                    ' With tb_concove and tb_concova both zero, the counterpart does not touch CA,
                    ' so the row is skipped.
                    If NTSCInt(RowsCa2(0).Item("tb_concove")) = 0 And NTSCInt(RowsCa2(0).Item("tb_concova")) = 0 Then
                        '...o NON INTERESSATO: RIGA SUCCESSIVA.
                        GoTo RIGASUCC
                    End If

                    ' intCa is used only to name the CG account in the 'RICHIEDI DATE' message.
                    intCa = NTSCInt(RowsCa2(0).Item("tb_concove"))

                    'CAUSALE CA:
                    intCauca = NTSCInt(dttComm(0).Item("xxo_codcacalv"))
                    ' The CA causal comes from the load row's xxo_codcacalv. Zero means the
                    ' warehouse causal has no CA causal for processing, so the save is blocked.
                    If intCauca = 0 Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129277368661601563, "ATTENZIONE: il documento contiene delle lavorazioni da rilevare in CA ma nella tabella delle causali di magazzino, per il codice |" & dttComm(0).Item("ec_causale").ToString & "| non è indicata la causale di CA da utilizzare per le lavorazioni")))
                        Return False
                    End If

                    'CONTROPARTITA DI CA
                    If bTerzista Then
                        ' The CA contropartita follows the same subcontractor/producer split as
                        ' the counterpart code above.
                        intContoPart = NTSCInt(dttComm(0).Item("ec_contocontr"))
                    Else
                        intContoPart = NTSCInt(RowsCa1(lngNrec).Item("lce_contocontr"))
                    End If

                    If intContoPart = 0 Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129277364429902344, "ATTENZIONE: il documento contiene delle lavorazioni da rilevare in CA ma nella tabella delle contropartite vendite, per il codice |" & intIntLav.ToString & "| non è indicata la contropartita di CA da utilizzare")))
                        Return False
                    End If

                    ' Reloads the ANAGCA record only when the cache is empty or holds a different
                    ' account. For example, rows with contropartita 500, 500, 610 load 500 once,
                    ' reuse it, then load 610.
                    If dttAnagca.Rows.Count = 0 Then
                        oCldBoll.ValCodiceDb(intContoPart.ToString, strDittaCorrente, "ANAGCA", "N", "", dttAnagca)
                    Else
                        If NTSCInt(dttAnagca.Rows(0)("ac_conto")) <> intContoPart Then
                            oCldBoll.ValCodiceDb(intContoPart.ToString, strDittaCorrente, "ANAGCA", "N", "", dttAnagca)
                        End If
                    End If

                    '_____________________________

                    'CONTROPARTITA di GIRO di CA
                    intContoCont = NTSCInt(dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & intIntLav.ToString)(0).Item("tb_concovag"))

                    ' The 'giro' contropartita is read from a fresh TABCOVE lookup of the same
                    ' code. Zero blocks the save, with a message asking to update the table and
                    ' reload the program.
                    If intContoCont = 0 Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129277426017880859, "ATTENZIONE!" & vbCrLf & "Il documento contiene dei costi/ricavi da rilevare in CA ma, nella tabella delle contropartite vendite, per il codice |" & intIntLav.ToString & "| non è indicata la contropartita di 'giro' da utilizzare." & vbCrLf & "Aggiornare la tabella delle contropartite e ricaricare il programma di Gestione Documenti.")))
                        Return False
                    End If

                    ' The same caching rule as for dttAnagca, keyed on ac_conto of row 0 against
                    ' the 'giro' code.
                    If dttCa.Rows.Count = 0 Then
                        oCldBoll.ValCodiceDb(intContoCont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCa)
                    Else
                        If NTSCInt(dttCa.Rows(0)("ac_conto")) <> intContoCont Then
                            oCldBoll.ValCodiceDb(intContoCont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCa)
                        End If
                    End If

                    ' Builds the common message prefix, which ends in "l'indicazione". Each check
                    ' below appends its own suffix naming the missing item. The client and
                    ' principal-centre messages are built separately.
                    strMsg = oApp.Tr(Me, 129271270978779297, "ATTENZIONE. Sulla riga di lavorazione |" & RowsCa1(lngNrec).Item("lce_rigaa").ToString & "| collegata alla riga di carico |" & RowsCa1(lngNrec).Item("lce_riga").ToString & "| per lavorazioni interne (oppure sulla riga della quantità prodotta per lavorazioni esterne) è richiesto dalla 'contabilità analitica duplice contabile' (causale |" & intCauca.ToString & "|, conto |" & intContoPart.ToString & "|, contropartita |" & intContoCont.ToString & "|) l'indicazione")

                    '_____________________________
                    If NTSCInt(RowsCa2(0).Item("tb_concove")) <> 0 Then
                        ' Applies only when tb_concove is non-zero, which in this branch means
                        ' xx_flci is not blank. The counterpart's xx_accperi must equal ac_accperi
                        ' on both CA accounts, compared without regard to case.
                        If (NTSCStr(RowsCa2(0).Item("xx_accperi")).ToUpper <> dttAnagca.Rows(0)("ac_accperi").ToString.ToUpper) Or (NTSCStr(RowsCa2(0).Item("xx_accperi")).ToUpper <> dttCa.Rows(0)("ac_accperi").ToString.ToUpper) Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272899189072265, " del 'RICHIEDI DATE' non è lo stesso sui conti coinvolti (conto CG |" & intCa.ToString & "|).")))
                            Return False
                        End If
                    End If

                    ' The date rule is chosen by ac_accperi of the contropartita account only. "S"
                    ' requires a real period. "D" has no date rule. "N" ties the start date to the
                    ' document date. Any other value applies no date check.
                    Select Case dttAnagca.Rows(0)("ac_accperi").ToString.ToUpper
                        Case "S" 'i sottoconti di CA sono gestiti in competenza economica
                            ' Dates are compared through ToShortDateString, so only the calendar
                            ' day counts and the time of day is ignored. A start and end on the
                            ' same day fail under "S".
                            If NTSCDate(dttComm(0).Item("ec_datini")).ToShortDateString = NTSCDate(dttComm(0).Item("ec_datfin")).ToShortDateString Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272899369873047, " della data inizio competenza DEVE essere DIVERSA dalla data di fine competenza sulla riga di carico (i conti di CA sono gestiti a PERIODO di competenza economica).")))
                                Return False
                            End If
                        Case "D" 'GESTITI COME DOCUMENTO
                        Case "N"
                            ' Under "N" the load row's competence start must fall on the same day
                            ' as the document date in the header.
                            If NTSCDate(dttComm(0).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272899354755859, " della data inizio competenza DEVE essere uguale alla data del documento sulla riga di carico (i conti di CA non gestiscono le date di competenza economica).")))
                                Return False
                            End If
                    End Select

                    ' For a subcontractor the centre, job and line/family come from the load row.
                    ' For a producer they come from the processing row. A dimension is required
                    ' when either of the two CA accounts flags it "S".
                    If bTerzista Then
                        'se la ditta è TERZISTA il doc da produzione rileva CA con prodotto carico
                        'le contropartite di CA devono avere il conto marcato con 'richiedi centro=presnte'
                        'e nella riga devo indicare obbligatoriamente un centro e/o commessa e/linea/famiglia e/o divisione
                        'Richiedi centro N,S

                        If (dttAnagca.Rows(0)("ac_richcena").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcena").ToString.ToUpper = "S") And (NTSCInt(dttComm(0).Item("ec_codcena")) = 0) Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 130554421772104307, " del centro di costo/ricavo (da indicare nella riga di carico prodotto).")))
                            Return False
                        Else
                            ' On success the value is kept in intCentro for the principal-centre
                            ' test below. Each row overwrites it, so nothing carries over from an
                            ' earlier row.
                            intCentro = NTSCInt(dttComm(0).Item("ec_codcena"))
                        End If

                        If (dttAnagca.Rows(0)("ac_richcomm").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcomm").ToString.ToUpper = "S") And (NTSCInt(dttComm(0).Item("ec_commeca")) = 0) Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 130554421792030174, " della commessa (da indicare nella riga di carico prodotto).")))
                            Return False
                        Else
                            intCommessa = NTSCInt(dttComm(0).Item("ec_commeca"))
                        End If

                        If (dttAnagca.Rows(0)("ac_richcfam").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcfam").ToString.ToUpper = "S") And NTSCStr(dttComm(0).Item("ec_codcfam")).Trim = "" Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 130554421811861778, " della linea/famiglia (da indicare nella riga di carico prodotto).")))
                            Return False
                        Else
                            strLinfam = NTSCStr(dttComm(0).Item("ec_codcfam")).Trim
                        End If

                    Else
                        'se la ditta è PRODUTTRICE (oppure OPERA IN REVERSE)
                        'le contropartite di CA devono avere il conto marcato con 'richiedi centro=presnte' e le medesime dove risiedono?
                        'casomai va verificata solo la presenza sulla riga di lav. esterna
                        'Richiedi centro	N,P,S ===> ANAGCA.ac_richcena

                        If (dttAnagca.Rows(0)("ac_richcena").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcena").ToString.ToUpper = "S") And NTSCInt(RowsCa1(lngNrec).Item("lce_codcena")) = 0 Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272899334677734, " del centro di costo/ricavo .")))
                            Return False
                        Else
                            ' This is the producer path. The centre is taken from the processing
                            ' row and stored for the principal-centre test.
                            intCentro = NTSCInt(RowsCa1(lngNrec).Item("lce_codcena"))
                        End If

                        If (dttAnagca.Rows(0)("ac_richcomm").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcomm").ToString.ToUpper = "S") And NTSCInt(RowsCa1(lngNrec).Item("lce_commeca")) = 0 Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271271537568359, " della commessa.")))
                            Return False
                        Else
                            intCommessa = NTSCInt(RowsCa1(lngNrec).Item("lce_commeca"))
                        End If

                        If (dttAnagca.Rows(0)("ac_richcfam").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcfam").ToString.ToUpper = "S") And NTSCStr(RowsCa1(lngNrec).Item("lce_codcfam")).Trim = "" Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271271521406250, " della linea/famiglia.")))
                            Return False
                        Else
                            strLinfam = NTSCStr(RowsCa1(lngNrec).Item("lce_codcfam")).Trim
                        End If

                    End If

                    'Richiedi divisione	        N,S
                    If dttAnagca.Rows(0)("ac_richdivi").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richdivi").ToString.ToUpper = "S" Then
                        ' The division is always read from the load row, whatever the company
                        ' type.
                        If NTSCInt(dttComm(0).Item("ec_coddivi")) = 0 Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271280809033203, " della divisione (da indicare nella riga di carico prodotto).")))
                            Return False
                        End If
                    End If

                    '''''''''PER IL MOMENTO BLOCCO SOLO SE IL CLIENTE LEGATO ALLA RIGA
                    'Richiedi cliente        N,S
                    If (dttAnagca.Rows(0)("ac_richcli").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richcli").ToString.ToUpper = "S") _
                    And NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0 Then
                        ' The client is a header field, so this message names the load row whose
                        ' contropartita requires it rather than using the common prefix.
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129271271822451172, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" & RowsCa1(lngNrec).Item("lce_riga").ToString & "|.")))
                        Return False
                    End If

                    'Richiedi stabilimento	    N,S
                    If (dttAnagca.Rows(0)("ac_richstab").ToString.ToUpper = "S" Or dttCa.Rows(0)("ac_richstab").ToString.ToUpper = "S") Then
                        ' The store code of the row's warehouse is looked up in TABMAGA. A value
                        ' whose text is "0" means the warehouse has no store set. A warehouse
                        ' missing from TABMAGA makes the (0) index throw.
                        If dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dttComm(0).Item("ec_magaz")).ToString)(0).Item("tb_codstab").ToString = "0" Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271328593291015, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
                            Return False
                        End If
                    End If

                    ' The principal-centre test applies only when a centre is given and at least
                    ' one of the two accounts does not mark the centre as "N".
                    If intCentro <> 0 And (dttAnagca.Rows(0)("ac_richcena").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richcena").ToString.ToUpper <> "N") Then
                        ' The test fires when any other dimension is present and allowed ("S" or
                        ' another value not "N") on either account, or when either account's
                        ' article flag is not "N". Since Or does not short-circuit, the TABMAGA
                        ' lookup inside runs every time this test is evaluated.
                        If (intCommessa <> 0 And (dttAnagca.Rows(0)("ac_richcomm").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richcomm").ToString.ToUpper <> "N")) _
                        Or (strLinfam.Trim <> "" And (dttAnagca.Rows(0)("ac_richcfam").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richcfam").ToString.ToUpper <> "N")) _
                        Or (NTSCInt(dttComm(0).Item("ec_coddivi")) <> 0 And (dttAnagca.Rows(0)("ac_richdivi").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richdivi").ToString.ToUpper <> "N")) _
                        Or (NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0 And (dttAnagca.Rows(0)("ac_richcli").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richcli").ToString.ToUpper <> "N")) _
                        Or (NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dttComm(0).Item("ec_magaz")).ToString)(0).Item("tb_codstab")) <> 0 And (dttAnagca.Rows(0)("ac_richstab").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richstab").ToString.ToUpper <> "N")) _
                        Or (dttAnagca.Rows(0)("ac_richarti").ToString.ToUpper <> "N" Or dttCa.Rows(0)("ac_richarti").ToString.ToUpper <> "N") Then
                            ' Reads the centre type for the current company. Only "P" or "*" is
                            ' accepted when other dimensions accompany the centre.
                            strTcena = oCldBoll.GetTipcenaCa2(strDittaCorrente, intCentro)
                            If strTcena <> "P" And strTcena <> "*" Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129350903763222657, "ATTENZIONE: Riga di lavorazione |" & RowsCa1(lngNrec).Item("lce_rigaa").ToString & "| collegata alla riga di carico |" & RowsCa1(lngNrec).Item("lce_riga").ToString & "| per lavorazioni interne (oppure sulla riga della quantità prodotta per lavorazioni esterne):" & vbCrLf & "se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo (e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" & dttAnagca.Rows(0)("ac_conto").ToString & "| / |" & dttCa.Rows(0)("ac_conto").ToString & "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                                Return False
                            End If
                        End If
                    End If
                End If

' The target of the skip GoTo. It sits just before the increment so that a skipped row still
' advances the loop.
RIGASUCC:

                lngNrec += 1

            End While


            ' Emptying both caches makes Rows.Count = 0, which forces a fresh load the next time
            ' either table is used. dttAnagca is about to be reused for a TABCACA record.
            dttAnagca.Clear()
            dttCa.Clear()


            'CAUSALE QTA PRODOTTA:
            If NTSCInt(dttPecx.Rows(0).Item("tb_cauqtapro")) = 0 Then
                ' The produced-quantity causal must be set in the company CA customisation
                ' (dttPecx row 0). Zero blocks the save.
                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129271310695673828, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' ma in 'personalizzazione CA per ditta' non è indicata la causale da utilizzare per rilevare la quantità prodotta.")))
                Return False
            Else
                ' Loads the causal from TABCACA into dttAnagca, which now holds a causal and not
                ' an account.
                oCldBoll.ValCodiceDb(NTSCInt(dttPecx.Rows(0).Item("tb_cauqtapro")).ToString, strDittaCorrente, "TABCACA", "N", "", dttAnagca)

                ' The causal must not move value: tb_dval must be "N", compared without regard to
                ' case.
                If NTSCStr(dttAnagca.Rows(0).Item("tb_dval")).ToUpper <> "N" Then
                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129271311904072265, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' e in 'personalizzazione CA per ditta' deve essere indicata una causale da utilizzare per rilevare la quantità prodotta che non movimenta il VALORE.")))
                    Return False
                End If

                ' The causal must also require the produced quantity: tb_dqtapr must be "S".
                If NTSCStr(dttAnagca.Rows(0).Item("tb_dqtapr")).ToUpper <> "S" Then
                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129272852645185547, "ATTENZIONE: il documento di produzione dovrà registrare la 'Contabilità analitica duplice contabile' e in 'personalizzazione CA per ditta' deve essere indicata una causale da utilizzare per rilevare la quantità prodotta che ha spuntato 'Richiesta quantità prodotto'.")))
                    Return False
                End If
            End If

            ' Cleared again so that later reads do not mistake the causal record for an account
            ' record.
            dttAnagca.Clear()


            '---Analisi tra quote prodotto lavorazioni di terzi---

            RowsEs = dttEC.Select("xxo_esist <> 0 AND ec_quant <> 0", "ec_riga")

            ' RowsEs holds only load rows with non-zero xxo_esist and ec_quant, in ec_riga order.
            ' An empty array skips the loop and leads straight to True.
            For lngNumriga = 0 To RowsEs.Length - 1

                ' A row with xxo_esist equal to zero is skipped.
                If NTSCDec(RowsEs(lngNumriga).Item("xxo_esist")) = 0 Then GoTo RIGASUCC_EXT

                ' Here the counterpart code always comes from the load row, whatever the company
                ' type.
                intIntLav = NTSCInt(RowsEs(lngNumriga).Item("ec_controp"))

                intContoPart = 0
                ' intContoPart is reset and not used further in this pass. Only the TABCOVE
                ' 'contropartita 2' is checked.
                RowsCa2 = dsTabcove.Tables("TABCOVE").Select("tb_codcove = " & intIntLav.ToString)

                ' The row is skipped only when xx_flci is blank and tb_concova2 is zero. A
                ' non-blank xx_flci with a zero tb_concova2 reaches the error below.
                If NTSCStr(RowsCa2(0).Item("xx_flci")).Trim = "" And NTSCInt(RowsCa2(0).Item("tb_concova2")) = 0 Then GoTo RIGASUCC_EXT
                'CONTO CA GESTITO... PER LA QTA PRODOTTA

                intCa = NTSCInt(RowsCa2(0).Item("tb_concove"))

                ' The produced quantity is recorded on tb_concova2, so this single account drives
                ' every rule of this pass.
                intContoCont = NTSCInt(RowsCa2(0).Item("tb_concova2"))

                ' Zero here can only come from a counterpart with xx_flci set, because the skip
                ' above already removed the blank case.
                If intContoCont = 0 Then
                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129271302611542968, "ATTENZIONE: il carico da produzione deve rilevare in CA la quantità prodotta ma nella tabella delle contropartite vendite, per il codice |" & intIntLav.ToString & "| non è indicata la contropartita '2' da utilizzare")))
                    Return False
                Else

                    ' dttCa was emptied after the first pass, so the first row here always loads.
                    ' Later rows reload only when the account code changes.
                    If dttCa.Rows.Count = 0 Then
                        oCldBoll.ValCodiceDb(intContoCont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCa)
                    Else
                        If NTSCInt(dttCa.Rows(0)("ac_conto")) <> intContoCont Then
                            oCldBoll.ValCodiceDb(intContoCont.ToString, strDittaCorrente, "ANAGCA", "N", "", dttCa)
                        End If
                    End If

                    ' The message prefix for this pass names the load row and the account.
                    strMsg = oApp.Tr(Me, 129271343103164062, "ATTENZIONE. Sulla riga |" & RowsEs(lngNumriga).Item("ec_riga").ToString & "|, per la rilevazione della quantità prodotta sul conto |" & intContoCont.ToString & "|, è richiesto dalla 'contabilità analitica duplice contabile' l'indicazione")

                    ' The same date rules as the first pass apply, driven by ac_accperi of the
                    ' 'contropartita 2'. The dates are read from this load row.
                    Select Case dttCa.Rows(0)("ac_accperi").ToString.ToUpper
                        Case "S" 'i sottoconti di CA sono gestiti in competenza economica
                            ' Only the day is compared, so a row whose start and end fall on the
                            ' same day fails when the account is managed by period.
                            If NTSCDate(RowsEs(lngNumriga).Item("ec_datini")).ToShortDateString = NTSCDate(RowsEs(lngNumriga).Item("ec_datfin")).ToShortDateString Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272909602275390, " che la data inizio competenza sia DIVERSA dalla data di fine competenza sulla riga di carico (il conto di CA è gestito a PERIODO di competenza economica).")))
                                Return False
                            End If
                        Case "D" 'GESTITI COME DOCUMENTO
                        Case "N"
                            ' Under "N" the start date must be the document date.
                            If NTSCDate(RowsEs(lngNumriga).Item("ec_datini")).ToShortDateString <> NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129272909585556640, " che la data inizio competenza sia UGUALE alla data del documento sulla riga di carico (il conto di CA non è gestito a data di competenza economica).")))
                                Return False
                            End If
                    End Select

                    'Richiedi centro	N,P,S ===> ANAGCA.ac_richcena
                    If (dttCa.Rows(0)("ac_richcena").ToString.ToUpper = "S") And NTSCInt(RowsEs(lngNumriga).Item("ec_codcena")) = 0 Then
                        ' A dimension is required here only when the single account flags it "S".
                        ' The value comes from the load row.
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271341656464843, " del centro di costo/ricavo.")))
                        Return False
                    End If

                    'Richiedi commessa	        N,S
                    If (dttCa.Rows(0)("ac_richcomm").ToString.ToUpper = "S") And NTSCInt(RowsEs(lngNumriga).Item("ec_commeca")) = 0 Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271341640703125, " della commessa.")))
                        Return False
                    End If

                    'Richiedi linea/famiglia	N,S
                    If (dttCa.Rows(0)("ac_richcfam").ToString.ToUpper = "S") And NTSCStr(RowsEs(lngNumriga).Item("ec_codcfam")).Trim = "" Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271341624296875, " della linea/famiglia.")))
                        Return False
                    End If

                    'Richiedi divisione	        N,S
                    If (dttCa.Rows(0)("ac_richdivi").ToString.ToUpper = "S") And (NTSCInt(RowsEs(lngNumriga).Item("ec_coddivi")) = 0) Then
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271341685263672, " della divisione.")))
                        Return False
                    End If

                    '''''''''PER IL MOMENTO BLOCCO SOLO SE IL CLIENTE LEGATO ALLA RIGA
                    'Richiedi cliente       	N,S
                    If (dttCa.Rows(0)("ac_richcli").ToString.ToUpper = "S") And (NTSCInt(dttET.Rows(0).Item("et_codcli")) = 0) Then
                        ' The client is checked in the header, as in the first pass.
                        Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129271341712861328, "ATTENZIONE. la gestione della 'contabilità analitica duplice contabile' richiede l'indicazione del cliente di CA in testata documento (il dato è richiesto dalla contropartita di CA indicata sulla riga |" & RowsEs(lngNumriga).Item("ec_riga").ToString & "|).")))
                        Return False
                    End If

                    'Richiedi stabilimento	    N,S
                    If dttCa.Rows(0)("ac_richstab").ToString.ToUpper = "S" Then
                        ' A warehouse whose store code text is "0" fails when the account requires
                        ' a store.
                        If dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(RowsEs(lngNumriga).Item("ec_magaz")).ToString)(0).Item("tb_codstab").ToString = "0" Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", strMsg & oApp.Tr(Me, 129271341737255859, " dello stabilimento/filiale/negozio ma nella tabella dei magazzini, per i magazzini indicati nella riga in analisi, non è riportato tale dato.")))
                            Return False
                        End If
                    End If

                    ' The principal-centre test runs only when the load row has a centre and the
                    ' account does not mark the centre "N".
                    If (NTSCInt(RowsEs(lngNumriga).Item("ec_codcena")) <> 0) And (dttCa.Rows(0)("ac_richcena").ToString.ToUpper <> "N") Then
                        If (NTSCInt(RowsEs(lngNumriga).Item("ec_commeca")) <> 0 And dttCa.Rows(0)("ac_richcomm").ToString.ToUpper <> "N") _
                        Or ((NTSCStr(RowsEs(lngNumriga).Item("ec_codcfam")).Trim <> "") And (dttCa.Rows(0)("ac_richcfam").ToString.ToUpper <> "N")) _
                        Or ((NTSCInt(RowsEs(lngNumriga).Item("ec_coddivi")) <> 0) And (dttCa.Rows(0)("ac_richdivi").ToString.ToUpper <> "N")) _
                        Or ((NTSCInt(dttET.Rows(0).Item("et_codcli")) <> 0) And (dttCa.Rows(0)("ac_richcli").ToString.ToUpper <> "N")) _
                        Or (NTSCInt(dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(RowsEs(lngNumriga).Item("ec_magaz")).ToString)(0).Item("tb_codstab")) <> 0 And dttCa.Rows(0)("ac_richstab").ToString.ToUpper <> "N") _
                        Or (dttCa.Rows(0)("ac_richarti").ToString.ToUpper <> "N") _
                        Then
                            ' The centre type is read for this row's own ec_codcena, since this
                            ' pass keeps no intCentro.
                            strTcena = oCldBoll.GetTipcenaCa2(strDittaCorrente, NTSCInt(RowsEs(lngNumriga).Item("ec_codcena")))
                            If strTcena <> "P" And strTcena <> "*" Then
                                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 129351479827119140, "ATTENZIONE (riga |" & RowsEs(lngNumriga).Item("ec_riga").ToString & "| relativa a quantità prodotta): se si indica Commessa o Linea/famiglia o Divisione o Stabilimento/filiale/negozio o Cliente o Articolo (e tale dato risulta obbligatorio o facontativo nell'anagrafica del sottoconto di CA|" & dttCa.Rows(0)("ac_conto").ToString & "|) l'eventuale centro indicato deve essere di tipo 'Principale'")))
                                Return False
                            End If
                        End If
                    End If

                End If

' The target of the skips in this loop. Next then moves to the following row.
RIGASUCC_EXT:

            Next lngNumriga

            ' Reached only when the document type is "T" and no rule in any pass failed.
            Return True

        Catch Err As Exception
            ' Depending on GestErrorCallThrow, the error is either wrapped and rethrown to the
            ' caller or only reported as a remote event.
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(Err, Me, , oApp.InfoError))
            ' After the report, control leaves the Try and reaches Return Nothing, which makes the
            ' result False.
            Me.ThrowRemoteEvent(New SOLNONEXEventArgs(, GestError(Err, Me, , oApp.InfoError)))
        Finally
            ' Runs on every exit, including the early Return False lines, so the caches never keep
            ' rows into the next call.
            dttAnagca.Clear()
            dttCa.Clear()
        End Try

        ' Reached only after a handled exception. In a Boolean function Nothing converts to False.
        Return Nothing
    End Function


End Class
