' Pre-save checks on a document's header (dttET, whose first row is read throughout) and its body
' rows (dttEC, plus dttECIMP for production unload rows), each deciding whether saving may go on.
' One method rejects a figurative invoice that fulfils orders, uses a stock-moving causal or is
' not fully paid. Another compares each row's unit load cost with prices from up to two configured
' price lists and asks the user whether to continue. The third requires lot numbers on lot-managed
' articles and, for new documents, checks that the summed outgoing quantity per article, phase,
' warehouse and lot does not exceed stock. Each returns True to allow the save, or raises a remote
' event with the message and returns False, and routes exceptions through GestError.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits SytaVan.CLEMGDOCU

#Region "Pre"


    ''' <summary>
    ''' Returns True at once for any document that IsFatturaFigurativa does not classify from the
    ''' header's type, year and series. Otherwise three rules are applied in order, and the first
    ''' one broken stops the check with its message and False.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmagFatturaFigurativa() As Boolean
        '------------------------------------------------------------
        ' Test di Pre-Salva sul Testmag.
        ' Verifica eventuali condizioni di errore della Fattura Figurativa.
        '------------------------------------------------------------
        Dim dttGroupCausali As New DataTable
        ' Created only when the causal check runs; NTSGroupBy fills dttGroupCausali with one row
        ' per distinct causal.
        Dim oGroup As CLEGROUPBY = Nothing

        Try

            ' 1) Se il documento è una Fattura Figurativa:
            ' . non deve evadere Ordini/Impegni,
            ' . non deve movimentare le esistenze,
            ' . deve essere incassato.
            '------------------------------------------------------------
            If Not oCldBoll.IsFatturaFigurativa(strDittaCorrente, _
                                       CLN__STD.NTSCStr(dttET.Rows(0)("et_tipork")), _
                                       CLN__STD.NTSCInt(dttET.Rows(0)("et_anno")), _
                                       CLN__STD.NTSCStr(dttET.Rows(0)("et_serie"))) Then

                Return True

            ElseIf dttEC.Select("ec_ornum > 0 OR ec_npnum > 0").Length > 0 Then
                ' Se il documento è di tipo Fattura Figurativa non permetto l'evasione di Ordini/Impegni.
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130619076903325622, "Attenzione!" & vbCrLf & "Il documento che si intende salvare è di tipo:" & vbCrLf & " . 'Fattura Figurativa'" & vbCrLf & "pertanto non è possibile evadere Ordini/Impegni/Note di Prelievo.")))
                ' A single body row with ec_ornum or ec_npnum above zero blocks the save; the
                ' message is raised before returning.
                Return False

            Else

                ' Verifico che NON ci siano causali che movimentano.
                ' Se è una Fattura figurativa vuol dire che è un documento di prima nota e quindi NON movimenta.
                ' Nel caso tuttavia gli utenti impostino erroneamente una causale che movimenta dovrò segnalare l'errore.
                oGroup = New CLEGROUPBY
                ' Groups the body on ec_causale and leaves out rows with causal 0, so each
                ' distinct causal is tested once. If the grouping returns False, the causal test
                ' is skipped and only the payment test below runs.
                If oGroup.NTSGroupBy(dttEC, dttGroupCausali, "ec_causale", "ec_causale <> 0", "ec_causale") Then

                    For nRow As Integer = 0 To dttGroupCausali.Rows.Count - 1
                        ' The first causal that IsCausaleNulla does not accept stops the loop and
                        ' blocks the save, so later causals are not reported.
                        If Not oCldBoll.IsCausaleNulla(CLN__STD.NTSCInt(dttGroupCausali.Rows(nRow)("ec_causale"))) Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130619076936890518, "Attenzione!" & vbCrLf & "Il documento che si intende salvare è di tipo:" & vbCrLf & " . 'Fattura Figurativa'" & vbCrLf & "pertanto la causale indicata sulle righe NON deve movimentare i progressivi di carico/scarico e valorizzazione." & vbCrLf & "Impostare il campo 'Esistenza attuale' a '(no)'," & vbCrLf & "nel programma che gestisce le 'Causali di Magazzino'.")))
                            Return False
                        End If
                    Next

                End If

                ' Verifico che il documento sia totalmente incassato, sia in valuta di conto che in valuta estera.
                With dttET.Rows(0)
                    ' The residue is total minus paid minus allowance minus et_totomag. It is
                    ' computed once with the account-currency fields and once with the
                    ' foreign-currency (v) fields, and both must be exactly zero. Example: totdoc
                    ' 1000, pagato 900, abbuono 100, totomag 0 gives 0 and passes, while pagato
                    ' 850 leaves 50 and blocks.
                    If (((CLN__STD.NTSCDec(.Item("et_totdoc")) - CLN__STD.NTSCDec(.Item("et_pagato"))) - _
                      CLN__STD.NTSCDec(.Item("et_abbuono"))) - CLN__STD.NTSCDec(.Item("et_totomag")) <> 0) Or _
                       (((CLN__STD.NTSCDec(.Item("et_totdocv")) - CLN__STD.NTSCDec(.Item("et_pagatov"))) - _
                      CLN__STD.NTSCDec(.Item("et_abbuonov"))) - CLN__STD.NTSCDec(.Item("et_totomagv")) <> 0) Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130619127824693248, "Attenzione!" & vbCrLf & "Il documento che si intende salvare è di tipo:" & vbCrLf & " . 'Fattura Figurativa'" & vbCrLf & "pertanto deve essere totalmente incassato.")))
                        Return False
                    End If
                End With

            End If

            ' Reached only when none of the applicable rules is broken.
            Return True

        Catch Err As Exception
            ' GestErrorCallThrow chooses between rethrowing the formatted error to the caller as
            ' NTSException and showing it through a remote event. On the event path this method
            ' returns False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try

    End Function


    ''' <summary>
    ''' Runs only when bTestCostoCaricoFinale is set. For each row with a quantity, it derives the
    ''' unit load cost and looks up prices from lists nTestCostoCaricoListino1 and
    ''' nTestCostoCaricoListino2. Depending on bTestCostoCaricoInferiore, it flags the row when the
    ''' cost is below or above those prices. A flagged row raises a yes/no/cancel question.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckCostoCaricoFinale() As Boolean
        '------------------------------------------------------------
        ' Controlla il costo di carico finale di ogni riga rispetto
        ' ai prezzi del primo e del secondo listino indicati.
        '------------------------------------------------------------
        Dim iRow As Integer = 0
        ' Reset at the top of each row and set when the row must be reported.
        Dim ibCostoCaricoBase As Boolean
        ' Zeroed for every row, so a list number of 0 leaves its price at 0 for the comparisons.
        Dim idPrzPred1 As Decimal = 0, idPrzPred2 As Decimal = 0
        Dim idPrzUnCarico As Decimal = 0, idQuant As Decimal = 0
        Dim irbc As DataRow() = Nothing
        Dim isMsg As String = ""
        Dim idDiffInferiorita As Decimal = 0
        Dim eve As NTSEventArgs = Nothing
        Dim isTipoConf As String = ""

        Try

            If Not bTestCostoCaricoFinale Then Return True
            ' With bTestCostoCaricoAncheSL off, only rows whose xxo_tipoopz is 'O' are checked;
            ' with it on, the filter is empty and every row is taken. Rows are sorted by ec_riga,
            ' so questions come in row order.
            irbc = dttEC.Select(IIf(Not Me.bTestCostoCaricoAncheSL, "xxo_tipoopz = 'O'", "").ToString, "ec_riga")
            For iRow = 0 To irbc.Length - 1
                ibCostoCaricoBase = False

                ' Salto le righe senza quantità (o senza colli se il prezzo è per colli)
                '--------------------------------------------------------------------------------
                If irbc(iRow)("ec_umprz").ToString <> "S" Then
                    ' Rows priced per unit are skipped on zero quantity, and rows priced per
                    ' package (ec_umprz 'S') on zero packages. This also keeps the unit-cost
                    ' divisions below from dividing by zero.
                    If CLN__STD.NTSCDec(irbc(iRow)("ec_quant")) = 0 Then Continue For
                Else
                    If CLN__STD.NTSCDec(irbc(iRow)("ec_colli")) = 0 Then Continue For
                End If

                idPrzUnCarico = CLN__STD.NTSCDec(irbc(iRow)("ec_valore"))
                idQuant = CLN__STD.NTSCDec(irbc(iRow)("ec_quant"))

                idPrzPred1 = 0 : idPrzPred2 = 0

                ' The conditions object is set up again for every row, and asked to compute a
                ' price, before its inputs are filled from the current row.
                Me.SettaCondCommerciali_IstanziaNTSCondCommerciali()
                Me.oCondCommerciali.bCalcolaPrezzo = True

                With Me.oCondCommerciali
                    ' Inputs come from the current row and the document date, and bPrezziPerUnmis
                    ' follows ec_umprz, so the list price is read on the same unit basis as the
                    ' load cost.
                    .Input.strDitta = Me.strDittaCorrente
                    .Input.strCodart = CLN__STD.NTSCStr(irbc(iRow)("ec_codart"))
                    .Input.strUnmis = irbc(iRow)("ec_unmis").ToString
                    .Input.strUmp = irbc(iRow)("ec_ump").ToString
                    .Input.nFase = CLN__STD.NTSCInt(irbc(iRow)("ec_fase"))
                    .Input.strTipoval = "P"
                    .Input.bConspromo = True

                    .Input.dtDatdoc = CLN__STD.NTSCDate(Me.dttET.Rows(0)("et_datdoc"))
                    .Input.dColli = CLN__STD.NTSCDec(irbc(iRow)("ec_colli"))
                    .Input.dQuant = CLN__STD.NTSCDec(irbc(iRow)("ec_quant"))
                    .Input.bConsideraPrezziUnmis = True
                    .Input.bPrezziPerUnmis = (irbc(iRow)("ec_umprz").ToString = "S")
                End With

                ' Controllo il Listino Principale
                '--------------------------------------------------------------------------------
                If Not Me.nTestCostoCaricoListino1 = 0 Then
                    ' The same object serves both lookups. Each price is therefore copied out
                    ' right after its CercaCondCommerciali call, before the second lookup
                    ' overwrites nListino and the output.
                    Me.oCondCommerciali.Input.nListino = Me.nTestCostoCaricoListino1
                    Me.oCleComm.CercaCondCommerciali(Me.oCondCommerciali)
                    idPrzPred1 = Me.oCondCommerciali.OutputPrezzo.dPrezzo
                End If

                ' Controllo il Listino Secondario
                '--------------------------------------------------------------------------------
                If Not Me.nTestCostoCaricoListino2 = 0 Then
                    ' Same lookup against the second list, reusing every other input already set
                    ' for this row.
                    Me.oCondCommerciali.Input.nListino = Me.nTestCostoCaricoListino2
                    Me.oCleComm.CercaCondCommerciali(Me.oCondCommerciali)
                    idPrzPred2 = Me.oCondCommerciali.OutputPrezzo.dPrezzo
                End If

                ' Calcolo il costo di carico finale per confrontarlo con il costo prendiamo la prima unità di misura
                '--------------------------------------------------------------------------------
                If irbc(iRow)("ec_umprz").ToString = "S" Then
                    ' The unit load cost is the row value divided by packages (or by quantity in
                    ' the other branch), times ec_perqta, rounded to the decimals given by
                    ' TrovaNdecSuPrzUn(0). Example: ec_valore 120, ec_quant 10, ec_perqta 1 gives
                    ' 12. This replaces the value taken before the lookups.
                    idPrzUnCarico = CLN__STD.ArrDbl((CLN__STD.NTSCDec(irbc(iRow)("ec_valore")) / CLN__STD.NTSCDec(irbc(iRow)("ec_colli"))) * CLN__STD.NTSCDec(irbc(iRow)("ec_perqta")), Me.oCldBoll.TrovaNdecSuPrzUn(0))
                Else
                    idPrzUnCarico = CLN__STD.ArrDbl((CLN__STD.NTSCDec(irbc(iRow)("ec_valore")) / CLN__STD.NTSCDec(irbc(iRow)("ec_quant"))) * CLN__STD.NTSCDec(irbc(iRow)("ec_perqta")), Me.oCldBoll.TrovaNdecSuPrzUn(0))
                End If

                '****INFERIORE
                If Me.bTestCostoCaricoInferiore Then

                    ' The tolerance is a percentage of the load cost, and it is 0 when
                    ' dTestCostoCaricoPercDiff is 0. Example: a cost of 12 with 10 percent gives
                    ' 1.2, so the row is flagged only if 10.8 is below a list price.
                    idDiffInferiorita = 0

                    ' Verifico se il Costo di carico è inferiore al prezzo di listino,
                    ' piu' la percentuale di inferiorità
                    '--------------------------------------------------------------------------------
                    If Me.dTestCostoCaricoPercDiff <> 0 Then idDiffInferiorita = CLN__STD.ArrDbl((idPrzUnCarico * Me.dTestCostoCaricoPercDiff) / 100, Me.oCldBoll.TrovaNdecSuPrzUn(0))

                    ' Each list is compared only when its number is positive, and either list
                    ' alone is enough to flag the row.
                    If Me.nTestCostoCaricoListino1 > 0 Then
                        If (idPrzUnCarico - idDiffInferiorita) < idPrzPred1 Then
                            ibCostoCaricoBase = True
                        End If
                    End If

                    If Me.nTestCostoCaricoListino2 > 0 Then
                        If (idPrzUnCarico - idDiffInferiorita) < idPrzPred2 Then
                            ibCostoCaricoBase = True
                        End If
                    End If

                    '*****************SUPERIORE
                Else

                    ' In the "above" mode, a row whose looked-up prices are both zero is always
                    ' flagged; this includes the case where no list is configured. Otherwise a
                    ' list flags the row only when its non-zero price is below the cost. Example:
                    ' cost 12, list 1 price 10 and list 2 price 0 flag the row through list 1.
                    If idPrzPred1 + idPrzPred2 = 0 Then
                        ibCostoCaricoBase = True
                    Else
                        '#########################################################################################################
                        ' Listino 1: costo di carico finale superiore al prezzo e prezzo diverso da zero
                        '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------
                        If Me.nTestCostoCaricoListino1 > 0 Then
                            If (idPrzUnCarico > idPrzPred1) And (idPrzPred1 <> 0) Then
                                ibCostoCaricoBase = True
                            End If
                        End If

                        '#########################################################################################################
                        ' Listino 2: costo di carico finale superiore al prezzo e prezzo diverso da zero
                        '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------
                        If Me.nTestCostoCaricoListino2 > 0 Then
                            If (idPrzUnCarico > idPrzPred2) And (idPrzPred2 <> 0) Then
                                ibCostoCaricoBase = True
                            End If
                        End If

                        If Me.nTestCostoCaricoListino1 + Me.nTestCostoCaricoListino2 > 0 And idPrzPred1 + idPrzPred2 = 0 Then
                            ibCostoCaricoBase = True
                        End If
                    End If
                End If
                ' Gestione del messaggio di avviso sul superamento del costo di carico
                ' Preparo il messaggio
                '--------------------------------------------------------------------------------
                If ibCostoCaricoBase Then

                    ' Imposto la stringa come si vuole segnalare l'errore ai fini del messaggio
                    ' devo sapere se devo segnalare che il Costo di carico è Superiore o Inferiore
                    '--------------------------------------------------------------------------------
                    isTipoConf = IIf(Me.bTestCostoCaricoInferiore, oApp.Tr(Me, 128667349779062500, "inferiore"), oApp.Tr(Me, 128667349923437500, "superiore")).ToString

                    ' Metto il messaggio al liston 1 e 2
                    '--------------------------------------------------------------------------------
                    If Me.nTestCostoCaricoListino1 > 0 And Me.nTestCostoCaricoListino2 > 0 Then
                        ' Four mutually exclusive texts, chosen by which list numbers are
                        ' positive, so only the prices of configured lists are shown.
                        isMsg = oApp.Tr(Me, 128667359428906250, "Attenzione!" & vbCrLf & "Il costo di carico per l'articolo '|" & irbc(iRow)("ec_codart").ToString & "|' prezzo: |" & idPrzUnCarico.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| nella riga '|" & irbc(iRow)("ec_riga").ToString & "|'" & vbCrLf & "è |" & isTipoConf & "| al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino1) & "|' prezzo: |" & idPrzPred1.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| e/o al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino2) & "|' prezzo: |" & idPrzPred2.ToString(Me.oApp.FormatPrzUn) & "|." & vbCrLf & vbCrLf & "Continuare il controllo?")
                    End If

                    ' Metto il messaggio al liston 1
                    '--------------------------------------------------------------------------------
                    If Me.nTestCostoCaricoListino1 > 0 And Me.nTestCostoCaricoListino2 = 0 Then
                        isMsg = oApp.Tr(Me, 128667359412187500, "Attenzione!" & vbCrLf & "Il costo di carico per l'articolo '|" & irbc(iRow)("ec_codart").ToString & "|' prezzo: |" & idPrzUnCarico.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| nella riga '|" & irbc(iRow)("ec_riga").ToString & "|'" & vbCrLf & "è |" & isTipoConf & "| al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino1) & "|' prezzo: |" & idPrzPred1.ToString(Me.oApp.FormatPrzUn) & "|." & vbCrLf & vbCrLf & "Continuare il controllo?")
                    End If

                    ' Metto il messaggio al liston 2
                    '--------------------------------------------------------------------------------
                    If Me.nTestCostoCaricoListino1 = 0 And Me.nTestCostoCaricoListino2 > 0 Then
                        isMsg = oApp.Tr(Me, 128667359399531250, "Attenzione!" & vbCrLf & "Il costo di carico per l'articolo '|" & irbc(iRow)("ec_codart").ToString & "|' prezzo: |" & idPrzUnCarico.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| nella riga '|" & irbc(iRow)("ec_riga").ToString & "|'" & vbCrLf & "è |" & isTipoConf & "| al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino2) & "|' prezzo: |" & idPrzPred2.ToString(Me.oApp.FormatPrzUn) & "|." & vbCrLf & vbCrLf & "Continuare il controllo?")
                    End If

                    ' Non ho nessun listino metto un messaggio di errore generico
                    '--------------------------------------------------------------------------------
                    If Me.nTestCostoCaricoListino1 = 0 And Me.nTestCostoCaricoListino2 = 0 Then
                        ' With no list configured, both prices are 0, so this text reports lists 0
                        ' with zero prices.
                        isMsg = oApp.Tr(Me, 128667359184375000, "Attenzione!" & vbCrLf & "Il costo di carico per l'articolo '|" & irbc(iRow)("ec_codart").ToString & "|' prezzo: |" & idPrzUnCarico.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| nella riga '|" & irbc(iRow)("ec_riga").ToString & "|'" & vbCrLf & "è |" & isTipoConf & "| al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino1) & "|' prezzo: |" & idPrzPred1.ToString(Me.oApp.FormatPrzUn) & vbCrLf & "| e al listino '|" & CLN__STD.NTSCStr(Me.nTestCostoCaricoListino2) & "|' prezzo: |" & idPrzPred2.ToString(Me.oApp.FormatPrzUn) & "|." & vbCrLf & vbCrLf & "Continuare il controllo?")
                    End If

                    ' MSG_YESNOCANC asks the user a question, and RetValue carries the answer back
                    ' once ThrowRemoteEvent returns.
                    eve = New NTSEventArgs("MSG_YESNOCANC", isMsg)
                    Me.ThrowRemoteEvent(eve)

                    ' No ends the check without looking at the remaining rows and lets the save
                    ' proceed. Cancel blocks it. Any other answer moves on to the next row.
                    If eve.RetValue = "NO" Then Return True
                    If eve.RetValue = "CANCEL" Then Return False

                End If

            Next
            ' Reached when no row was flagged, or when the user chose to continue on every flagged
            ' row.
            Return True

        Catch Err As Exception

            ' On the event path no Return is reached, so the function ends with the Boolean
            ' default False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function


    ''' <summary>
    ''' Lot checks in three stages. Lot-managed rows must carry a lot number, and for type 'T' so
    ''' must the production unload rows. Then, for a new document with bCheckLottiInScarico set, the
    ''' quantity leaving each article, phase, warehouse and lot must not exceed its stock. Only the
    ''' first failure is reported.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckLotto() As Boolean
        '------------------------------------------------------------
        ' Effettua i controlli sui lotti
        '------------------------------------------------------------
        Dim irbc As DataRow() = Nothing
        Dim oGroup As CLEGROUPBY = Nothing
        ' Holds the outgoing rows grouped by article, phase, warehouse and lot, and is later
        ' replaced by the merged grouping.
        Dim dtCarichiProduzione As New DataTable
        ' Holds the rows that take quantity out of the second warehouse ec_magaz2, before they are
        ' merged into dtCarichiProduzione.
        Dim dtScarichiProduzione As New DataTable
        Dim iCount As Integer = 0
        Dim isTipoConf As String = ""
        ' Stock found for the lot; together with idDisponib it gives the balance in idSalLotto.
        Dim idTotEsist As Decimal = 0
        Dim idDisponib As Decimal = 0
        Dim idSalLotto As Decimal = 0
        Dim isMsg As String
        Dim rv As DataRow

        Try

            '#########################################################################################################
            ' Il flag bDisabilitaCheckLotti, se attivo, permette di non effettuare
            ' il controllo del saldo per i lotti
            '-----------------------------------------------------------------------------------------------------------------------------------------------------------------------

            If bDisabilitaCheckLotti Then Return True

            ' Controllo che per gli articoli gestiti a lotti sia indicato il numero di lotto
            '--------------------------------------------------------------------------------
            If Not ((dttET.Rows(0)("et_proforma").ToString = "S") And (dttET.Rows(0)("et_tipork").ToString = "A")) Then
                ' Skipped only for a pro-forma document of type 'A'. The first lot-managed row
                ' with lot 0 is reported with its article in upper case and its row number.
                irbc = dttEC.Select("ec_lotto = 0 and xxo_geslotti = 'S'")
                If irbc.Length > 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667361031250000, "L'articolo |" & UCase(CLN__STD.NTSCStr(irbc(0)("ec_codart"))) & "| nella riga |" & irbc(0)("ec_riga").ToString & "|  è gestito a lotti " & "e non è indicato nessun numero di lotto.")))
                    Return False
                End If
            End If

            ' Controllo che ci siano i lotti in tutto il carico da produzione
            '--------------------------------------------------------------------------------
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                ' For type 'T', the lines in dttECIMP are checked the same way, and the message
                ' also names the linked row taken from ec_prriga.
                irbc = dttECIMP.Select("ec_lotto = 0 and xxo_geslotti = 'S'")
                If irbc.Length > 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667365210156250, "L'articolo |" & UCase(CLN__STD.NTSCStr(irbc(0)("ec_codart"))) & "| nella riga |" & irbc(0)("ec_riga").ToString & "|  degli SCARICHI DA PRODUZIONE (associata alla riga |" & irbc(0)("ec_prriga").ToString & "| dei CARICHI DA PRODUZIONE) è gestito a lotti " & "e non è indicato nessun numero di lotto.")))
                    Return False
                End If
            End If

            ' Eseguo il controllo in caso sia abilitato da parte dell'utente, e chiaramente se sono in Inserimento.
            '--------------------------------------------------------------------------------
            If Me.bCheckLottiInScarico And Me.bNew Then

                ' Creo un obj per unificare gli articoli e lotti indicati nel Ddt
                '--------------------------------------------------------------------------------
                oGroup = New CLEGROUPBY

                ' Unifico gli articoli che non appartengono ad un Ddt di Scarico per Produzione
                '--------------------------------------------------------------------------------
                If Not (Me.dttET.Rows(0)("et_tipork").ToString = "T") Then

                    ' Rows with xxo_esist below zero take quantity out of ec_magaz. Quantities are
                    ' summed per article, phase, warehouse and lot, and the lowest row number is
                    ' kept for the message.
                    If Not oGroup.NTSGroupBy(Me.dttEC, dtCarichiProduzione, "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto, Sum(ec_quant) as xx_quant, Min(ec_riga) as xx_riga, Min(ec_riga) as xx_rigascar", "xxo_esist < 0 AND xxo_geslotti = 'S' AND ec_lotto <> 0", "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto") Then
                        Return False
                    End If

                    ' Same grouping for rows whose xxo_esist2 is below zero, keyed on ec_magaz2
                    ' and limited to rows that have a second warehouse.
                    If Not oGroup.NTSGroupBy(Me.dttEC, dtScarichiProduzione, "ec_codart, ec_fase, ec_magaz2, xxo_lottox, ec_lotto, Sum(ec_quant) as xx_quant, Min(ec_riga) as xx_riga, Min(ec_riga) as xx_rigascar", "xxo_esist2 < 0 AND xxo_geslotti = 'S' AND ec_lotto <> 0 AND ec_magaz2 > 0", "ec_codart, ec_fase, ec_magaz2, xxo_lottox, ec_lotto") Then
                        Return False
                    End If

                    ' ImportRow matches columns by name, so ec_magaz2 is renamed to ec_magaz
                    ' first; without it the second-warehouse quantities would be imported with an
                    ' empty warehouse. The combined rows are then grouped again, so the same article,
                    ' lot and warehouse is checked against its stock as a single total.
                    dtScarichiProduzione.Columns("ec_magaz2").ColumnName = "ec_magaz"
                    For iCount = 0 To dtScarichiProduzione.Rows.Count - 1
                        dtCarichiProduzione.ImportRow(dtScarichiProduzione.Rows(iCount))
                    Next
                    ' Marks the imported rows unchanged before the combined table is grouped
                    ' again.
                    dtCarichiProduzione.AcceptChanges()

                    Dim dtLottiUnificati As New DataTable
                    ' In this second pass, a lot drawn from one warehouse both as first and as
                    ' second warehouse becomes one row with the summed quantity and the lowest row
                    ' numbers. Example: 4 from warehouse 1 on row 2 and 6 from warehouse 1 as
                    ' second warehouse on row 5 become 10, reported on row 2.
                    If Not oGroup.NTSGroupBy(dtCarichiProduzione, dtLottiUnificati, "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto, Sum(xx_quant) as xx_quant, Min(xx_riga) as xx_riga, Min(xx_rigascar) as xx_rigascar", "ec_lotto <> 0", "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto") Then
                        Return False
                    End If
                    ' The merged table replaces the first grouping, so the loop below and the
                    ' Finally block work on it.
                    dtCarichiProduzione = dtLottiUnificati

                Else

                    ' Unifico gli articoli che appartengono ad un Ddt di Scarico per Produzione
                    '--------------------------------------------------------------------------------
                    If Not oGroup.NTSGroupBy(Me.dttECIMP, dtCarichiProduzione, "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto, Sum(ec_quant) as xx_quant, Min(ec_prriga) as xx_riga, min(ec_riga) as xx_rigascar", "xxo_esist < 0 AND xxo_geslotti = 'S' AND ec_lotto <> 0", "ec_codart, ec_fase, ec_magaz, xxo_lottox, ec_lotto") Then
                        Return False
                    End If

                End If

                ' Se richiesto dal'utente controllo che nella data in oggetto gli articoli
                ' abbiano effettivamente la disponibilità richiesta
                '--------------------------------------------------------------------------------

                If Me.dttET.Rows(0)("et_tipork").ToString = "W" Then
                    ' Type 'W' is labelled as net availability and every other type as existing
                    ' quantity; the label feeds the message.
                    isTipoConf = oApp.Tr(Me, 128734887286283839, "disponibilità netta")
                Else
                    isTipoConf = oApp.Tr(Me, 128734887391115839, "quantità esistente")
                End If

                For iCount = 0 To dtCarichiProduzione.Rows.Count - 1
                    rv = dtCarichiProduzione.Rows(iCount)
                    ' Reference to the production unload row, added to the message only for type
                    ' 'T'.
                    isMsg = oApp.Tr(Me, 129078750199042495, "(riga |" & CLN__STD.NTSCInt(rv("xx_rigascar")).ToString & "| dello SCARICO DI PRODUZIONE)")

                    ' Looks up the stock of the lot in that warehouse and phase, passing
                    ' idDisponib, whose value is used right after.
                    idTotEsist = Me.oCleComm.TrovaEsistDaXpro(Me.strDittaCorrente, rv("ec_codart").ToString, CLN__STD.NTSCInt(rv("ec_magaz")), 0, CLN__STD.NTSCInt(rv("ec_lotto")), CLN__STD.NTSCInt(rv("ec_fase")), "", 0, 0, idDisponib)

                    ' For type 'W', the balance is stock minus idDisponib; for other types it is
                    ' the stock itself. It is rounded to 3 decimals, like the quantity it is
                    ' compared with. Example: stock 50 and idDisponib 20 give 30 for 'W', so an
                    ' outgoing 40 blocks the save, while any other type with stock 50 allows it.
                    idSalLotto = CLN__STD.ArrDbl(idTotEsist - CLN__STD.NTSCDec(IIf(Me.dttET.Rows(0)("et_tipork").ToString = "W", idDisponib, 0)), 3)
                    If CLN__STD.ArrDbl(CLN__STD.NTSCDec(rv("xx_quant")), 3) > idSalLotto Then
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667379321093750, "La |" & isTipoConf & "| per il lotto |'" & CLN__STD.NTSCStr(rv("xxo_lottox")) & "'| " & _
                                                             "dell'articolo |" & rv("ec_codart").ToString & "| (fase |" & CLN__STD.NTSCInt(rv("ec_fase")).ToString & _
                                                             "|) nel magazzino |" & CLN__STD.NTSCInt(rv("ec_magaz")).ToString & "| (|" & idSalLotto.ToString(Me.oApp.FormatQta) & _
                                                             "|) è inferiore alla quantità che sta per essere scaricata (|" & CLN__STD.NTSCDec(rv("xx_quant")).ToString(Me.oApp.FormatQta) & _
                                                             "|) nella riga |" & CLN__STD.NTSCInt(rv("xx_riga")).ToString & "| del corpo |" & IIf(Me.dttET.Rows(0)("et_tipork").ToString = "T", isMsg, "").ToString & "|")))
                        ' The first group short of stock ends the check with False, and later
                        ' groups are not examined.
                        Return False
                    End If
                Next

            End If

            ' Alla fine di tutto
            Return True

        Catch err As Exception

            ' As in the cost check, the event path reaches no Return, so the function yields the
            ' Boolean default False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        Finally
            ' Empties the working tables whether the checks passed, failed or threw. After the
            ' merge, dtCarichiProduzione is the merged table.
            dtCarichiProduzione.Clear()
            dtScarichiProduzione.Clear()
        End Try

    End Function
#End Region


End Class
