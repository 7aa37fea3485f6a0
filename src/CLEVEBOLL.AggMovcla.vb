' Rebuilds the shared table dttMOVCLA, which links the rows of the document being saved to the
' conto lavoro load rows they draw on. Each link is a movement row whose mc_carscar is -1 for a
' discharge or 1 for a load. AggMovcla makes four passes over the document rows in dttEC. Rows
' with xxo_tipcaum 'E' that refer to a production movement are split over loads, one component at
' a time. Rows with a phase are matched to phased loads, 'K' rows become loads in their own right,
' and 'F' rows become discharges of the load they name. The oCldBoll.AggMovcla1 to AggMovcla7
' calls fill scratch DataTables, and the links already added in the same call reduce each load's
' availability, so the order in which rows are processed decides which loads are used first.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.SqlClient
Imports System.Math


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "FILTRI AGGIUNTIVI PER MOVCLA"


    ''' <summary>
    ''' Takes the key of the document being saved (strTipo, nAnno, strSerie, lNumdoc), which becomes
    ''' the mc_ou* fields of every row written. bInsNoteInMovcla only matters in the component pass,
    ''' where it copies the load's mm_note into mc_note. lConto is only passed on to AggMovcla7 in
    ''' the phased pass. The method also reads the member tables dttEC and dttET and the flags bNew,
    ''' bRendiBloccantiAlertCLavoro, bAggMovClaFasiPerCommessa and bAggMovClaFasiFiltroCliente.
    ''' </summary>
    Public Overridable Function AggMovcla( _
                            ByVal strTipo As String, _
                            ByVal nAnno As Integer, _
                            ByVal strSerie As String, _
                            ByVal lNumdoc As Integer, _
                            ByVal bInsNoteInMovcla As Boolean, _
                            ByVal dtDatdoc As Date, _
                            ByVal lConto As Integer) As Boolean

        ' Return value
        ' ============
        ' Se AggMovcla() ritorna FALSE allora viene bloccato il salvataggio del documento, dal punto di 
        ' vista dell'integrita' dei dati per la riga stessa e per il documento nel suo insieme,
        ' e non sono ammesse eccezioni in nessun caso 

        Dim dbl_CoefCons As Decimal
        ' Demand still to cover for the current component, in the component's unit. Each partial
        ' allocation lowers it until it reaches zero or the loads run out; any remainder above
        ' dblDeltaArrotondQuant is reported.
        Dim dbl_QuantRiga As Decimal = 0
        ' In the component pass, this is the ceiling for one load. It starts from the load's
        ' mm_quant and drops by whatever this document's rows on the same production row have
        ' already taken from that load during this call.
        Dim dbl_QuantNoBoll As Decimal = 0
        ' Availability still left on the load being examined. In the component pass it is capped
        ' by dbl_QuantNoBoll before it is compared with the demand.
        Dim dblQtaTotMagaz As Decimal
        Dim bFasePresente As Boolean
        ' Quantity of the same article, phase and commeca already returned: the value read from
        ' AggMovcla5 plus the other rows of this document.
        Dim dblQtaGiaResa As Decimal
        Dim dblQtaNuova As Decimal
        ' Last ec_riga for which the article check ran. It is reset to 0 for each grouped row, so
        ' the check runs only on that row's first component, and it never runs for a row whose
        ' ec_riga is 0.
        Dim intRow As Integer = 0

    ' Tolerance on leftover demand. With three-decimal rounding, a remainder of 0.0005 passes
    ' silently, while 0.002 triggers the shortfall message.
    Const dblDeltaArrotondQuant As Double = 0.001

        Dim drw() As DataRow = Nothing

        Dim drw2() As DataRow = Nothing

        Dim drw2MovClaZ() As DataRow = Nothing

        ' Groups and sums DataTable rows into a target table. A False result from it is treated as
        ' a failure that blocks the save.
        Dim oGroup As New CLEGROUPBY
        'Creo la tabella temporanea
        Dim dttERRWH As New DataTable

        ' Holds the grouped 'C'/'E' rows in the first pass; in the phased pass it is reused for
        ' the sum of quantities returned on other rows.
        Dim dttMOVCLA_ As New DataTable
        ' Holds the production movement rows from AggMovcla1 in the first pass, then the phased
        ' loads from AggMovcla4 in the second.
        Dim dttMOVCLAFASE_ As New DataTable

        ' Holds the candidate loads from AggMovcla2 in the component pass, and the quantity
        ' returned and the components from AggMovcla5 and AggMovcla6 in the phased pass.
        Dim dttMMCLZ As New DataTable
        ' Holds the availability row from AggMovcla3 in the component pass, and the phased loads
        ' from AggMovcla7 in the phased pass.
        Dim dttMMCLFASEZ As New DataTable
        ' Reused for each MSG_NOYES prompt, whose RetValue is read back after ThrowRemoteEvent
        ' returns.
        Dim oEventArgs As NTSEventArgs = Nothing

    ' Indexes for the two While loops over candidate loads, and counters for the For loops over
    ' Select results.
    Dim intIndi As Integer = 0
    Dim intIndF As Integer = 0
    Dim intCntO As Integer = 0
    Dim intCntF As Integer = 0


        ' From here on, any exception is caught below and ends the method without a Return, so the
        ' Boolean result is False.
        Try

            ' Documents of type "W" leave before dttMOVCLA is cleared, so whatever rows it already
            ' holds are kept.
            If strTipo = "W" Then

                Return True

            End If

            ' Every link is rebuilt from scratch. From this point on, the Selects on dttMOVCLA
            ' only see rows added during this call.
            dttMOVCLA.Clear()

            '
            ' Carichi e scarichi (movimenti di consumo) di conto lavoro attivo, relativi a conto lavorazione
            ' =============================================================================================
            '
            ' Se non ci sono movimenti di consumo di conto lavoro attivo relativi a conto lavorazione
            ' allora esce
            '
            ' xxo_tipcaum = 'E' OR xxo_tipcaum = 'K' OR xxo_tipcaum = 'F' inserito per gestione carico di conto lavoro su movim. dal Mov. prodotto finito
            If dttEC.Select("(xxo_flclavo = 'C' OR xxo_flclavo = 'X') " & _
                            "AND (xxo_tipcaum = 'E' OR xxo_tipcaum = 'K' OR xxo_tipcaum = 'F')").Length = 0 Then

                ' Nothing to link: dttMOVCLA has already been emptied, and it is returned empty
                ' without AcceptChanges.
                Return True

            End If

            ' Prende tutte le righe dei documenti a componenti peri = carico di lavorazione
            ' che:
            '   1) sono di conto lavoro 'C'
            '   2) sono di tipo 'E'
            ' al fine di "scartare" quelle che sul piano del controllo temporale non possono riferirsi
            ' alle bolle di carico in conto lavoro che vengono poi assegnate
            '
            If Not oGroup.NTSGroupBy(dttEC, _
                                     dttMOVCLA_, _
                                     "ec_riga, " & _
                                     "Min(ec_codart) AS CodartB, " & _
                                     "Min(ec_quant) AS QuantB, " & _
                                     " Min(ec_ccriga) AS RigaT, " & _
                                     "Min(ec_cctipo) AS TipoT, " & _
                                     "Min(ec_ccanno) AS AnnoT, " & _
                                     " Min(ec_ccserie) AS SerieT, " & _
                                     "Min(ec_ccnum) AS NumeroT", _
                                     "xxo_flclavo = 'C' AND xxo_tipcaum = 'E'", _
                                     "ec_riga") _
            Then
                ' A failed grouping stops the save before any link is written.
                Return False
            End If

            ' dttMOVCLA_ holds one row per ec_riga of the rows with flag 'C' (not 'X') and type
            ' 'E'; each field is the Min over the dttEC rows that share that ec_riga. Sorting by
            ' ec_riga fixes the order in which rows claim loads, because each link written lowers
            ' the availability the later rows see.
            drw = dttMOVCLA_.Select("", "ec_riga")

            ' Each grouped row carries the returned article and quantity (CodartB, QuantB) and the
            ' key of the production movement row it refers to (TipoT, AnnoT, SerieT, NumeroT,
            ' RigaT).
            For Each drwX As DataRow In drw

                intRow = 0

                ' Seleziona i movimenti di produzione per il documento a riferimento
                '
                If Not oCldBoll.AggMovcla1(strDittaCorrente, _
                                          drwX.Item("TipoT").ToString, _
                                          NTSCInt(drwX.Item("AnnoT")), _
                                          drwX.Item("SerieT").ToString, _
                                          NTSCInt(drwX.Item("NumeroT")), _
                                          NTSCInt(drwX.Item("RigaT")), _
                                          dttMOVCLAFASE_) _
                Then
                    ' AggMovcla1 fills dttMOVCLAFASE_ with one row per component of that
                    ' production row. The code reads CodartT, QuantT, CodartU and SommaQuantU from
                    ' it.
                    Return False
                End If

                ' Scorre tutti i componenti
                '
                For Each drwMovCla As DataRow In dttMOVCLAFASE_.Rows

                    ' On the first component only, the article returned on this row is compared,
                    ' ignoring case, with the finished article of the production movement.
                    If intRow <> NTSCInt(drwX.Item("ec_riga")) Then

                        If drwX.Item("CodartB").ToString.ToUpper <> drwMovCla.Item("CodartT").ToString.ToUpper Then

                            ' With bRendiBloccantiAlertCLavoro set, the mismatch is reported with
                            ' no choice given, and the save is refused.
                            If bRendiBloccantiAlertCLavoro Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                      128673515839375000, _
                                                                      "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                      "l'articolo reso '|" & drwX.Item("CodartB").ToString.ToUpper & _
                                                                      "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                      "|, non concide con l'articolo indicato nel carico di produzione a cui quetsa riga è riferita: |" & _
                                                                      drwMovCla.Item("CodartT").ToString.ToUpper & "|. Salvataggio del documento non consentito.")))
                                Return False

                            Else
                                ' Otherwise the user is asked whether to go on. Any answer other
                                ' than "NO" lets processing continue with this component.
                                oEventArgs = New NTSEventArgs( _
                                                              "MSG_NOYES", _
                                                              oApp.Tr(Me, _
                                                                      128734888489335839, _
                                                                      "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                      "l'articolo reso '|" & drwX.Item("CodartB").ToString.ToUpper & _
                                                                      "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                      "|, non concide con l'articolo indicato nel carico di produzione a cui quetsa riga è riferita: |" & _
                                                                      drwMovCla.Item("CodartT").ToString.ToUpper & "|. Procedere comunque al salvataggio del documento?"))
                                ThrowRemoteEvent(oEventArgs)
                                If oEventArgs.RetValue = "NO" Then
                                    Return False
                                End If
                            End If
                        End If
                    End If

                    ' Setta il riferimento ai movimenti di produzione
                    '
                    intRow = NTSCInt(drwX.Item("ec_riga"))

                    ' Se la riga del movimento di produzione ha delle quantita' che hanno un senso
                    ' allora ne determina il coefficiente di consumo
                    '
                    If NTSCDec(drwMovCla.Item("QuantT")) <> 0 Then
                        ' The consumption coefficient is component quantity per finished unit,
                        ' rounded by ArrDbl to 8 places. For example, SommaQuantU 250 over QuantT
                        ' 100 gives 2.5. A QuantT of 0 gives 0, and later links on that component
                        ' then get mc_ouquant 0.
                        dbl_CoefCons = ArrDbl((NTSCDec(drwMovCla.Item("SommaQuantU")) / NTSCDec(drwMovCla.Item("QuantT"))), 8)
                    Else
                        dbl_CoefCons = 0
                    End If

                    ' Se la quantita' declarata sul componente del movimento di produzione coincide
                    ' con la quantita' totale dei movimenti di produzione in cui piu' carichi di conto
                    ' lavoro possono essere stati movimentati contemporaneamente, allora la quantita'
                    ' del componente in movimento non deve essere quella calcolata in base ai carichi 
                    ' di conto lavoro assegnati, ma quella effettivamente movimentata
                    '
                    If ArrDbl(NTSCDec(drwMovCla.Item("QuantT")), 3) = ArrDbl(NTSCDec(drwX.Item("quantB")), 3) Then

                        ' When the whole produced quantity is returned (compared at 3 decimals, so
                        ' 100.0004 matches 100), the component's full SommaQuantU is used as is,
                        ' with no recomputed rounding residue.
                        dbl_QuantRiga = NTSCDec(drwMovCla.Item("SommaQuantU"))
                    Else
                        ' Partial return: with QuantB 40 and a coefficient of 2.5, the component
                        ' demand is 100.
                        dbl_QuantRiga = ArrDbl(NTSCDec(drwX.Item("quantB")) * dbl_CoefCons, 3)
                    End If

                    ' A zero demand (for example, a zero coefficient) needs no load and raises no
                    ' shortfall.
                    If dbl_QuantRiga = 0 Then

                        ' Non viene prelevato nulla
                        '

                    Else

                        ' Prende tutti i carichi di conto lavoro per l'articolo, eventualmente anche a fase
                        '
                        If Not oCldBoll.AggMovcla2(strDittaCorrente, _
                                                   drwX.Item("TipoT").ToString, _
                                                   NTSCInt(drwX.Item("AnnoT")), _
                                                   drwX.Item("serieT").ToString, _
                                                   NTSCInt(drwX.Item("NumeroT")), _
                                                   NTSCInt(drwX.Item("RigaT")), _
                                                   drwMovCla.Item("CodartU").ToString, _
                                                   dttMMCLZ) _
                        Then
                            ' AggMovcla2 lists the candidate loads for component CodartU of this
                            ' production row in dttMMCLZ. They are consumed in the order returned.
                            Return False
                        End If

                        ' The loop stops at the end of the list or as soon as the demand reaches
                        ' exactly zero. A full allocation leaves the loop through Continue For
                        ' instead.
                        intIndi = 0

                        While intIndi <> dttMMCLZ.Rows.Count And dbl_QuantRiga <> 0

                            dblQtaTotMagaz = 0
                            ' Example: a load with mm_quant 40 starts dbl_QuantNoBoll at 40,
                            ' before the links of this document are subtracted below.
                            dbl_QuantNoBoll = ArrDbl(NTSCDec(dttMMCLZ.Rows(intIndi).Item("mm_quant")), 3)

                            '
                            ' ESCLUSIONE DEI CARICHI DI CONTO LAVOR AGGIUNTI NEL CORRENTE DOCUMENTO
                            '
                            With dttMMCLZ.Rows(intIndi)

                                ' CERCARE LA SOMMATORIA DELLE DOV.QUANT NON ANCORA DICHIARATE SUL DOCUMENTO CORRENTE
                                ' IN BASE AI DOCUEMNTI A COMPONENTI
                                '
                                If Not oCldBoll.AggMovcla3(strDittaCorrente, _
                                                           strTipo, _
                                                           nAnno, _
                                                           strSerie, _
                                                           lNumdoc, _
                                                           .Item("mm_cltipo").ToString, _
                                                           NTSCInt(.Item("mm_clanno")), _
                                                           .Item("mm_clserie").ToString, _
                                                           NTSCInt(.Item("mm_clnum")), _
                                                           NTSCInt(.Item("mm_clriga")), _
                                                           bNew, _
                                                           dttMMCLFASEZ) _
                                Then
                                    ' AggMovcla3 returns the load's QuantCla in dttMMCLFASEZ. The
                                    ' key of the current document and bNew are passed along with
                                    ' the load key.
                                    Return False
                                End If

                            End With

                            ' Only the first row is read. With no row, the availability stays at 0
                            ' and the load is skipped by the <= 0 test, since the links can only
                            ' lower it further.
                            If dttMMCLFASEZ.Rows.Count > 0 Then
                                dblQtaTotMagaz = ArrDbl(NTSCDec(dttMMCLFASEZ.Rows(0).Item("QuantCla")), 3)
                            End If
                            ' Emptied right after reading, so that the next load starts from an
                            ' empty table.
                            dttMMCLFASEZ.Clear()

                            With dttMMCLZ.Rows(intIndi)

                                ' Recupera tutti gli eventuali riferimenti ai carichi di conto lavoro
                                '
                                drw2 = dttMOVCLA.Select("mc_intipo = '" & .Item("mm_cltipo").ToString & _
                                                        "' AND mc_inanno = " & .Item("mm_clanno").ToString & _
                                                        " AND mc_inserie = '" & .Item("mm_clserie").ToString & _
                                                        "' AND mc_innum = " & .Item("mm_clnum").ToString & _
                                                        " AND mc_inriga = " & .Item("mm_clriga").ToString)

                                ' Links carry mc_carscar -1, so each one already written against
                                ' this load in this call lowers dblQtaTotMagaz by its mc_inquant,
                                ' whatever document row it was written for.
                                For intCntO = 0 To drw2.Length - 1

                                    ' Somma la quantita' gia' processata in piu' documenti per il
                                    ' documento in movimento
                                    '
                                    dblQtaTotMagaz = dblQtaTotMagaz + ArrDbl(NTSCDec(drw2(intCntO).Item("mc_inquant")) * NTSCDec(drw2(intCntO).Item("mc_carscar")), 3)

                                Next intCntO

                            End With

                            ' Somma la quantita' prelevata per i componenti del movimento
                            ' di produzione in movimento
                            '
                            drw2 = dttEC.Select("ec_tipork = '" & strTipo & _
                                                "'  AND ec_cctipo = '" & drwX.Item("TipoT").ToString & _
                                                "' AND ec_ccanno = " & drwX.Item("AnnoT").ToString & _
                                                " AND ec_ccserie = '" & drwX.Item("serieT").ToString & _
                                                "' AND ec_ccnum = " & drwX.Item("NumeroT").ToString & _
                                                " AND ec_ccriga = " & drwX.Item("RigaT").ToString)

                            ' This narrower sum covers only links whose mc_ouriga is a row of this
                            ' document that refers to the same production row. It lowers
                            ' dbl_QuantNoBoll, not dblQtaTotMagaz.
                            For intCntO = 0 To drw2.Length - 1

                                ' Recupera tutti i documenti legati alla quantita' gia' movimentata
                                ' in piu' documenti predecedenti per generare i movimenti di carico/scarico
                                ' nel documento corrente
                                '
                                With dttMMCLZ.Rows(intIndi)

                                    drw2MovClaZ = dttMOVCLA.Select("mc_intipo = '" & .Item("mm_cltipo").ToString & _
                                                                   "' AND mc_inanno = " & .Item("mm_clanno").ToString & _
                                                                   " AND mc_inserie = '" & .Item("mm_clserie").ToString & _
                                                                   "' AND mc_innum = " & .Item("mm_clnum").ToString & _
                                                                   " AND mc_inriga = " & .Item("mm_clriga").ToString & _
                                                                   " AND mc_ouriga = " & drw2(intCntO).Item("ec_riga").ToString)

                                    For intCntF = 0 To drw2MovClaZ.Length - 1

                                        ' Example: QuantCla 50, mm_quant 40, and an earlier link
                                        ' of 15 from a row on the same production row give
                                        ' dblQtaTotMagaz 35 and dbl_QuantNoBoll 25.
                                        dbl_QuantNoBoll = dbl_QuantNoBoll + ArrDbl(NTSCDec(drw2MovClaZ(intCntF).Item("mc_inquant")) * NTSCDec(drw2MovClaZ(intCntF).Item("mc_carscar")), 3)

                                    Next intCntF

                                End With

                            Next intCntO

                            ' A load with nothing left under either measure is passed over, and
                            ' the loop moves to the next candidate.
                            If dblQtaTotMagaz <= 0 Or dbl_QuantNoBoll <= 0 Then
                            Else

                                ' The smaller of the two measures is used. In the example, 25 is
                                ' available.
                                If dblQtaTotMagaz > dbl_QuantNoBoll Then
                                    dblQtaTotMagaz = dbl_QuantNoBoll
                                End If


                                ' The remaining demand fits in this load, so a single link closes
                                ' the component.
                                If dbl_QuantRiga <= dblQtaTotMagaz Then

                                    ' With a zero coefficient, no finished quantity can be
                                    ' derived, so mc_ouquant is written as 0.
                                    If dbl_CoefCons = 0 Then

                                        dblQtaNuova = 0

                                    Else

                                        ' Finished quantity covered by this link. A demand of 10
                                        ' at coefficient 2.5 gives 4.
                                        dblQtaNuova = ArrDbl(dbl_QuantRiga / dbl_CoefCons, 3)

                                    End If

                                    ' The row is appended first and then filled through the last
                                    ' index. Later Selects in this call see it at once.
                                    dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                                    Dim drwMovClaZ As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                                    ' Scrive il record
                                    '
                                    drwMovClaZ.Item("codditt") = strDittaCorrente
                                    ' The mc_ou* fields hold the document being saved, and
                                    ' mc_ouriga holds the returned row.
                                    drwMovClaZ.Item("mc_outipo") = strTipo
                                    drwMovClaZ.Item("mc_ouanno") = nAnno
                                    drwMovClaZ.Item("mc_ouserie") = strSerie
                                    drwMovClaZ.Item("mc_ounum") = lNumdoc

                                    ' The mc_in* fields point at the load row taken from the
                                    ' candidate list.
                                    drwMovClaZ.Item("mc_intipo") = dttMMCLZ.Rows(intIndi).Item("mm_cltipo").ToString
                                    drwMovClaZ.Item("mc_inanno") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clanno"))
                                    drwMovClaZ.Item("mc_inserie") = dttMMCLZ.Rows(intIndi).Item("mm_clserie").ToString
                                    drwMovClaZ.Item("mc_innum") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clnum"))
                                    drwMovClaZ.Item("mc_inriga") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clriga"))
                                    drwMovClaZ.Item("mc_ouriga") = NTSCInt(drwX.Item("ec_riga"))
                                    ' The -1 here is what makes the availability sums above
                                    ' subtract this link.
                                    drwMovClaZ.Item("mc_carscar") = -1  ' Scarico dal conto lavoro

                                    ' mc_incodart and mc_inquant record the component drawn;
                                    ' mc_oucodart and mc_ouquant record the returned article and
                                    ' the finished quantity it accounts for.
                                    drwMovClaZ.Item("mc_incodart") = drwMovCla.Item("CodartU")
                                    drwMovClaZ.Item("mc_inquant") = dbl_QuantRiga
                                    drwMovClaZ.Item("mc_incolli") = 0
                                    drwMovClaZ.Item("mc_oucodart") = drwX.Item("CodartB")
                                    drwMovClaZ.Item("mc_ouquant") = dblQtaNuova
                                    drwMovClaZ.Item("mc_oucolli") = 0
                                    drwMovClaZ.Item("mc_coefcons") = dbl_CoefCons
                                    ' Notes come from the load only when bInsNoteInMovcla is set;
                                    ' otherwise the field is DBNull.
                                    drwMovClaZ.Item("mc_note") = IIf(bInsNoteInMovcla, dttMMCLZ.Rows(intIndi).Item("mm_note"), DBNull.Value)

                                    drwMovClaZ = Nothing

                                    ' The candidate list is emptied because the While is
                                    ' abandoned. Continue For moves to the next component, which
                                    ' also skips the shortfall check for this one.
                                    dttMMCLZ.Clear()

                                    Continue For

                                Else

                                    ' The load is too small, so it is used up entirely and the
                                    ' rest of the demand moves on to the next candidate.
                                    If dbl_CoefCons = 0 Then

                                        dblQtaNuova = 0

                                    Else

                                        ' Example: a demand of 30 against loads of 20 and 50 at
                                        ' coefficient 2.5 writes a link of 20 (8 finished), then
                                        ' one of 10 (4 finished). That totals 12, which is 30 /
                                        ' 2.5.
                                        dblQtaNuova = ArrDbl(dblQtaTotMagaz / dbl_CoefCons, 3)

                                    End If

                                    dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                                    Dim drwMovClaZ As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                                    ' Scrive il record
                                    '
                                    drwMovClaZ.Item("codditt") = strDittaCorrente
                                    drwMovClaZ.Item("mc_outipo") = strTipo
                                    drwMovClaZ.Item("mc_ouanno") = nAnno
                                    drwMovClaZ.Item("mc_ouserie") = strSerie
                                    drwMovClaZ.Item("mc_ounum") = lNumdoc

                                    drwMovClaZ.Item("mc_intipo") = dttMMCLZ.Rows(intIndi).Item("mm_cltipo").ToString
                                    drwMovClaZ.Item("mc_inanno") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clanno"))
                                    drwMovClaZ.Item("mc_inserie") = dttMMCLZ.Rows(intIndi).Item("mm_clserie").ToString
                                    drwMovClaZ.Item("mc_innum") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clnum"))
                                    drwMovClaZ.Item("mc_inriga") = NTSCInt(dttMMCLZ.Rows(intIndi).Item("mm_clriga"))
                                    drwMovClaZ.Item("mc_ouriga") = NTSCInt(drwX.Item("ec_riga"))
                                    drwMovClaZ.Item("mc_carscar") = -1  ' Scarico dal conto lavoro

                                    drwMovClaZ.Item("mc_incodart") = drwMovCla.Item("CodartU")
                                    ' The whole remaining availability of the load is taken.
                                    drwMovClaZ.Item("mc_inquant") = dblQtaTotMagaz
                                    drwMovClaZ.Item("mc_incolli") = 0
                                    drwMovClaZ.Item("mc_oucodart") = drwX.Item("CodartB")
                                    drwMovClaZ.Item("mc_ouquant") = dblQtaNuova
                                    drwMovClaZ.Item("mc_oucolli") = 0
                                    drwMovClaZ.Item("mc_coefcons") = dbl_CoefCons
                                    drwMovClaZ.Item("mc_note") = IIf(bInsNoteInMovcla, dttMMCLZ.Rows(intIndi).Item("mm_note"), DBNull.Value)

                                    drwMovClaZ = Nothing

                                    ' In the example, 30 - 20 leaves 10 for the next candidate.
                                    dbl_QuantRiga = ArrDbl(dbl_QuantRiga - dblQtaTotMagaz, 3)

                                End If

                            End If

                            ' The index only advances here, so every candidate is visited at most
                            ' once per component.
                            intIndi = intIndi + 1

                        End While

                        ' The list is emptied before AggMovcla2 fills it again for the next
                        ' component.
                        dttMMCLZ.Clear()

                        ' Only a remainder above the tolerance counts as missing stock. A
                        ' remainder of exactly zero or within 0.001 is accepted.
                        If dbl_QuantRiga > dblDeltaArrotondQuant Then

                            ' With bRendiBloccantiAlertCLavoro set, the shortfall refuses the save
                            ' outright; otherwise the user may still confirm.
                            If bRendiBloccantiAlertCLavoro Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                     128674037495308750, _
                                                                     "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                     "per l'articolo reso '|" & NTSCStr(drwX.Item("CodartB")) & _
                                                                     "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                     "|, non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato " & _
                                                                     "dell'articolo '|" & NTSCStr(drwMovCla.Item("CodartU")) & _
                                                                     "|'. Quantità mancante |" & dbl_QuantRiga.ToString(oApp.FormatQta) & "|. Salvataggio del documento non consentito.")))
                                Return False

                            Else
                                oEventArgs = New NTSEventArgs( _
                                                              "MSG_NOYES", _
                                                              oApp.Tr(Me, _
                                                                      128673517368906250, _
                                                                      "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                      "per l'articolo reso '|" & NTSCStr(drwX.Item("CodartB")) & _
                                                                      "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                      "|, non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato " & _
                                                                      "dell'articolo '|" & NTSCStr(drwMovCla.Item("CodartU")) & _
                                                                      "|'. Quantità mancante |" & dbl_QuantRiga.ToString(oApp.FormatQta) & "|. Procedere comunque al salvataggio del documento?"))
                                ThrowRemoteEvent(oEventArgs)
                                ' Any answer other than "NO" keeps the links written so far and
                                ' leaves the shortfall uncovered.
                                If oEventArgs.RetValue = "NO" Then
                                    Return False
                                End If
                            End If
                        End If

                    End If

                Next drwMovCla
            Next drwX

            ' The scratch tables are emptied before the phased pass reuses them for different
            ' data.
            dttERRWH.Clear()
            dttMOVCLA_.Clear()
            dttMOVCLAFASE_.Clear()
            dttMMCLZ.Clear()
            dttMMCLFASEZ.Clear()

            '
            ' Imposta i reverse sul conto lavoro attivo (documenti a fase e documenti a componenti)
            '
            drw = dttEC.Select("ec_tipork = '" & strTipo & "' AND ec_fase <> 0  AND (xxo_flclavo = 'C' OR xxo_flclavo = 'X') AND xxo_tipcaum = 'E'")

            ' Phased pass: each row of this document with a non-zero ec_fase, flag 'C' or 'X' and
            ' type 'E' is matched against phased loads found by article, phase and ec_commeca.
            For Each drwX As DataRow In drw

                ' Set when at least one load returned by AggMovcla4 has this row's phase. If none
                ' does, the message after the loop is raised.
                bFasePresente = False

                'Cerco su tutte le bolle di c/l non solo su quelle aperte
                If Not oCldBoll.AggMovcla4(strDittaCorrente, _
                                           drwX.Item("ec_codart").ToString, _
                                           NTSCInt(drwX.Item("ec_fase")), _
                                           NTSCInt(drwX.Item("ec_commeca")), _
                                           dttMOVCLAFASE_) _
                Then
                    ' AggMovcla4 fills dttMOVCLAFASE_ with phased loads carrying mm_fase and
                    ' QuantT.
                    Return False
                End If

                For Each drWX2 As DataRow In dttMOVCLAFASE_.Rows

                    ' The check on quantity already returned is made only for loads whose phase
                    ' equals the row's phase.
                    If NTSCInt(drWX2.Item("mm_fase")) = NTSCInt(drwX.Item("ec_fase")) Then

                        bFasePresente = True

                        ' Restarted for each matching load, so the warning below never carries
                        ' totals from a previous load.
                        dblQtaGiaResa = 0

                        If Not oCldBoll.AggMovcla5(strDittaCorrente, _
                                              strTipo, _
                                              nAnno, _
                                              strSerie, _
                                              lNumdoc, _
                                              drwX.Item("ec_codart").ToString(), _
                                              NTSCInt(drwX.Item("ec_fase")), _
                                              NTSCInt(drwX.Item("ec_commeca")), _
                                              bNew, _
                                              dttMMCLZ) Then
                            ' AggMovcla5 supplies QtaGiaResa for this article, phase and commeca.
                            ' The key of the current document and bNew are passed as well.
                            Return False

                        End If

                        If dttMMCLZ.Rows.Count > 0 Then
                            dblQtaGiaResa = ArrDbl(NTSCDec(dttMMCLZ.Rows(0).Item("QtaGiaResa")), 3)
                        End If

                        ' The Select below adds the other rows of the same document, excluding
                        ' this ec_riga, so that quantities not yet saved are also counted.
                        dttMMCLZ.Clear()

                        'se c'è già stata qta resa su questo articolo/fase/ordine, risottraggo dalla quantità disponibile sulla riga da aggiornare
                        If Not oGroup. _
                        NTSGroupBy(dttEC, _
                        dttMOVCLA_, _
                        "Sum(ec_quant) AS QtaGiaResa", _
                        "ec_tipork = '" & strTipo & "' AND (xxo_flclavo = 'C' OR xxo_flclavo = 'X') AND xxo_tipcaum = 'E' AND ec_riga <> " & _
                        drwX.Item("ec_riga").ToString & " AND ec_codart = " & CStrSQL(drwX.Item("ec_codart")) & " AND ec_fase = " & _
                        drwX.Item("ec_fase").ToString & " AND ec_commeca = " & drwX.Item("ec_commeca").ToString, _
                        "") Then
                            ' The filter quotes the article through CStrSQL, and the phase and
                            ' commeca are written unquoted as numbers.
                            Return False
                        End If

                        ' The grouping gives a single Sum row, read only when present.
                        If dttMOVCLA_.Rows.Count > 0 Then
                            dblQtaGiaResa = ArrDbl((dblQtaGiaResa + NTSCDec(dttMOVCLA_.Rows(0).Item("QtaGiaResa"))), 3)
                        End If

                        ' The returned sum is emptied so the table can be grouped again for the
                        ' next matching load.
                        dttMOVCLA_.Clear()


                        ' Verifica che non siano state rese piu' quantita' di quelle caricate
                        ' e, in questo caso, sollecita l'utente a confermare il salvataggio
                        '
                        If ArrDbl((NTSCDec(drWX2.Item("QuantT")) - ArrDbl((dblQtaGiaResa), 3)), 3) < ArrDbl(NTSCDec(drwX.Item("ec_quant")), 3) Then

                            ' Example: QuantT 100 with 70 already returned leaves 30; returning 40
                            ' on this row triggers this question. It is always a question,
                            ' whatever bRendiBloccantiAlertCLavoro says.
                            oEventArgs = New NTSEventArgs( _
                                                          "MSG_NOYES", _
                                                          oApp.Tr(Me, _
                                                                  128674094480308750, _
                                                                  "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                  "per l'articolo A FASE reso '|" & NTSCStr(drwX.Item("ec_codart")) & _
                                                                  "|', fase |" & drwX.Item("ec_fase").ToString & _
                                                                  "|, riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                  "|, non ci sono sufficienti carichi di produzione. Quantità resa sulla riga corrente |" & _
                                                                  ArrDbl(NTSCDec(drwX.Item("ec_quant")), 3).ToString(oApp.FormatQta) & _
                                                                  "|, quantità caricata |" & _
                                                                  ArrDbl(NTSCDec(drWX2.Item("QuantT")), 3).ToString(oApp.FormatQta) & _
                                                                  "|, quantità già resa |" & _
                                                                  ArrDbl(dblQtaGiaResa, 3).ToString(oApp.FormatQta) & _
                                                                  "|. Procedere comunque al salvataggio del documento?"))

                            ' A "NO" refuses the save; any other answer goes on to allocate
                            ' components.
                            ThrowRemoteEvent(oEventArgs)
                            If oEventArgs.RetValue = "NO" Then
                                Return False
                            End If


                        End If

                    End If

                    ' Seleziona i movimenti di produzione per il documento a riferimento
                    '
                    '
                    ' Dopo aver individuato il carico a fase/componente, lancia la ruotine di determinazione
                    ' dei carichi per scarichi a fase/componente
                    '
                    If Not oCldBoll.AggMovcla6(strDittaCorrente, _
                                               drwX.Item("ec_codart").ToString, _
                                               NTSCInt(drWX2.Item("mm_fase")), _
                                               NTSCInt(drwX.Item("ec_commeca")), _
                                               dttMMCLZ) _
                    Then
                        ' AggMovcla6 runs for every load returned by AggMovcla4, using that load's
                        ' mm_fase, even when it differs from this row's phase. It fills dttMMCLZ
                        ' with components carrying mm_codart and QuantU.
                        Return False
                    End If

                    ' Each component of the phased load is allocated separately, using the same
                    ' split-over-loads logic as the component pass.
                    For Each drwMovClaFase As DataRow In dttMMCLZ.Rows

                        ' Setta il riferimento ai movimenti di produzione
                        '
                        ' Se la riga del movimento di produzione ha delle quantita' che hanno un senso
                        ' allora ne determina il coefficiente di consumo
                        '
                        If NTSCDec(drWX2.Item("QuantT")) <> 0 Then
                            ' Coefficient per finished unit of the phased load. QuantU 60 over
                            ' QuantT 20 gives 3. A QuantT of 0 gives 0.
                            dbl_CoefCons = ArrDbl((NTSCDec(drwMovClaFase.Item("QuantU")) / NTSCDec(drWX2.Item("QuantT"))), 8)
                        Else
                            dbl_CoefCons = 0
                        End If

                        ' Se la quantita' declarata sull'articolo a fase (nel documento in mantenimento)
                        ' coincide con la quantita' totale dichiarata che c'e' nel carico a fase,
                        ' allora la quantita' 'e' quella che risiede nel riga articolo
                        '
                        If ArrDbl(NTSCDec(drWX2.Item("QuantT")), 3) = ArrDbl(NTSCDec(drwX.Item("ec_quant")), 3) Then

                            ' Returning the whole phased quantity (equal at 3 decimals) takes the
                            ' component's QuantU exactly.
                            dbl_QuantRiga = ArrDbl(NTSCDec(drwMovClaFase.Item("QuantU")), 3)

                        Else

                            ' Negli altri casi la quantita' da considerare 'e' quella che deriva dalla quantita' dichiarata
                            ' nel documento in mantenimento moltiplicata per il coefficiente di consumo medio
                            '
                            dbl_QuantRiga = ArrDbl(NTSCDec(drwX.Item("ec_quant")) * dbl_CoefCons, 3)

                        End If

                        ' A zero demand needs no load and raises no shortfall.
                        If dbl_QuantRiga = 0 Then

                            ' Non deve prelevare nulla
                            '

                        Else

                            '
                            ' Cerchiamo i carichi di lavorazione X la fase, in base alla commessa, 
                            ' se previsto dalla proc. manutentiva ul filtro x commessa
                            ' E all'eventuale cliente se previsto dalla proc. di manutenzione Opzione FiltroCliente (Comunicazione Computo Metrico)
                            If Not oCldBoll.AggMovcla7(strDittaCorrente, _
                                                               strTipo, _
                                                               nAnno, _
                                                               strSerie, _
                                                               lNumdoc, _
                                                               drwMovClaFase.Item("mm_codart").ToString, _
                                                               NTSCInt(drwX.Item("ec_commeca")), _
                                                               NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString, _
                                                               bAggMovClaFasiPerCommessa, _
                                                               bNew, _
                                                               dttMMCLFASEZ, bAggMovClaFasiFiltroCliente, lConto) _
                             Then
                                ' AggMovcla7 fills dttMMCLFASEZ with loads for the component. It
                                ' passes the date of the first dttET row as a short-date string in
                                ' the current culture, and the commessa and customer filters with
                                ' lConto.
                                Return False
                            End If

                            ' Here there is no dbl_QuantNoBoll cap; only QuantCar, less the links
                            ' already written, limits each load.
                            intIndF = 0

                            While intIndF <> dttMMCLFASEZ.Rows.Count And dbl_QuantRiga <> 0

                                ' Scorre tutti i componenti
                                '
                                dblQtaTotMagaz = ArrDbl(NTSCDec(dttMMCLFASEZ.Rows(intIndF).Item("QuantCar")), 3)

                                With dttMMCLFASEZ.Rows(intIndF)

                                    ' Cerca eventuali precedenti carico e scarico sullo stesso carico
                                    ' di lavorazione a fase, riferiti allo stesso documento, fase e articolo
                                    '
                                    drw2 = dttMOVCLA.Select("mc_intipo = '" & .Item("mc_intipo").ToString & _
                                                            "' AND mc_inanno = " & .Item("mc_inanno").ToString & _
                                                            " AND mc_inserie = '" & .Item("mc_inserie").ToString & _
                                                            "' AND mc_innum = " & .Item("mc_innum").ToString & _
                                                            " AND mc_inriga = " & .Item("mc_inriga").ToString)

                                End With

                                ' Links written earlier in this call against the same load key
                                ' lower its availability through the -1 in mc_carscar.
                                For intCntO = 0 To drw2.Length - 1

                                    ' Somma la quantita' gia' processata in piu' documenti per il
                                    ' documento in movimento
                                    '
                                    dblQtaTotMagaz = ArrDbl(dblQtaTotMagaz + NTSCDec(drw2(intCntO).Item("mc_inquant")) * NTSCDec(drw2(intCntO).Item("mc_carscar")), 3)

                                Next intCntO

                                ' Se non e' piu' presente il carico verso l'articolo a fase di conto lavoro
                                ' passa al successivo
                                '
                                If dblQtaTotMagaz <= 0 Then

                                Else

                                    ' A load already used up is skipped. Otherwise the component
                                    ' is either completed here or the load is drained.
                                    If dbl_QuantRiga <= dblQtaTotMagaz Then

                                        If dbl_CoefCons = 0 Then

                                            dblQtaNuova = 0

                                        Else

                                            ' Finished quantity covered: a demand of 12 at
                                            ' coefficient 3 gives 4.
                                            dblQtaNuova = ArrDbl(dbl_QuantRiga / dbl_CoefCons, 3)

                                        End If

                                        ' The link is appended first, then filled through the last
                                        ' index, and is visible to later Selects at once.
                                        dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                                        Dim drw2MovCla As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                                        ' Scrive il record
                                        '
                                        drw2MovCla.Item("codditt") = strDittaCorrente
                                        drw2MovCla.Item("mc_outipo") = strTipo
                                        drw2MovCla.Item("mc_ouanno") = nAnno
                                        drw2MovCla.Item("mc_ouserie") = strSerie
                                        drw2MovCla.Item("mc_ounum") = lNumdoc

                                        drw2MovCla.Item("mc_intipo") = dttMMCLFASEZ.Rows(intIndF).Item("mc_intipo").ToString
                                        drw2MovCla.Item("mc_inanno") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_inanno"))
                                        drw2MovCla.Item("mc_inserie") = dttMMCLFASEZ.Rows(intIndF).Item("mc_inserie").ToString
                                        drw2MovCla.Item("mc_innum") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_innum"))
                                        drw2MovCla.Item("mc_inriga") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_inriga"))
                                        drw2MovCla.Item("mc_ouriga") = NTSCInt(drwX.Item("ec_riga"))
                                        drw2MovCla.Item("mc_carscar") = -1  ' Scarico dal conto lavoro

                                        ' The component code comes from the phased load's
                                        ' component, and the returned article from the document
                                        ' row.
                                        drw2MovCla.Item("mc_incodart") = drwMovClaFase.Item("mm_codart")
                                        drw2MovCla.Item("mc_inquant") = dbl_QuantRiga
                                        drw2MovCla.Item("mc_incolli") = 0
                                        drw2MovCla.Item("mc_oucodart") = drwX.Item("ec_codart")
                                        drw2MovCla.Item("mc_ouquant") = dblQtaNuova
                                        drw2MovCla.Item("mc_oucolli") = 0
                                        drw2MovCla.Item("mc_coefcons") = dbl_CoefCons
                                        ' In the phased pass, notes are always left empty,
                                        ' regardless of bInsNoteInMovcla.
                                        drw2MovCla.Item("mc_note") = DBNull.Value

                                        drw2MovCla = Nothing

                                        ' The load list is emptied because the While is abandoned.
                                        ' Continue For goes to the next component and skips the
                                        ' shortfall check.
                                        dttMMCLFASEZ.Clear()

                                        Continue For

                                    Else

                                        If dbl_CoefCons = 0 Then

                                            dblQtaNuova = 0

                                        Else

                                            ' The load is drained. Example: 35 available at
                                            ' coefficient 3 covers 11.667 finished units after
                                            ' rounding to 3 decimals.
                                            dblQtaNuova = ArrDbl(dblQtaTotMagaz / dbl_CoefCons, 3)

                                        End If

                                        dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                                        Dim drw2MovCla As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                                        ' Scrive il record
                                        '
                                        drw2MovCla.Item("codditt") = strDittaCorrente
                                        drw2MovCla.Item("mc_outipo") = strTipo
                                        drw2MovCla.Item("mc_ouanno") = nAnno
                                        drw2MovCla.Item("mc_ouserie") = strSerie
                                        drw2MovCla.Item("mc_ounum") = lNumdoc

                                        drw2MovCla.Item("mc_intipo") = dttMMCLFASEZ.Rows(intIndF).Item("mc_intipo").ToString
                                        drw2MovCla.Item("mc_inanno") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_inanno"))
                                        drw2MovCla.Item("mc_inserie") = dttMMCLFASEZ.Rows(intIndF).Item("mc_inserie").ToString
                                        drw2MovCla.Item("mc_innum") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_innum"))
                                        drw2MovCla.Item("mc_inriga") = NTSCInt(dttMMCLFASEZ.Rows(intIndF).Item("mc_inriga"))
                                        drw2MovCla.Item("mc_ouriga") = NTSCInt(drwX.Item("ec_riga"))
                                        drw2MovCla.Item("mc_carscar") = -1  ' Scarico dal conto lavoro

                                        drw2MovCla.Item("mc_incodart") = drwMovClaFase.Item("mm_codart")
                                        ' The whole remaining availability of this load is taken.
                                        drw2MovCla.Item("mc_inquant") = dblQtaTotMagaz
                                        drw2MovCla.Item("mc_incolli") = 0
                                        drw2MovCla.Item("mc_oucodart") = drwX.Item("ec_codart")
                                        drw2MovCla.Item("mc_ouquant") = dblQtaNuova
                                        drw2MovCla.Item("mc_oucolli") = 0
                                        drw2MovCla.Item("mc_coefcons") = dbl_CoefCons
                                        drw2MovCla.Item("mc_note") = DBNull.Value

                                        drw2MovCla = Nothing

                                        ' The rest of the demand carries on to the next load in
                                        ' the list.
                                        dbl_QuantRiga = ArrDbl(dbl_QuantRiga - dblQtaTotMagaz, 3)

                                    End If

                                End If

                                ' The index only advances here, so each load is examined at most
                                ' once per component.
                                intIndF = intIndF + 1

                            End While

                            ' Emptied before AggMovcla7 runs again for the next component.
                            dttMMCLFASEZ.Clear()

                            ' Same tolerance as the component pass: only a remainder above 0.001
                            ' is reported.
                            If dbl_QuantRiga > dblDeltaArrotondQuant Then

                                If bRendiBloccantiAlertCLavoro Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                                         128674099323277500, _
                                                                         "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                         "per l'articolo A FASE reso '|" & NTSCStr(drwX.Item("ec_codart")) & _
                                                                         "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                         "|, non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato " & _
                                                                         "dell'articolo '|" & NTSCStr(drwMovClaFase.Item("mm_codart")) & _
                                                                         "|'. Quantità mancante |" & dbl_QuantRiga.ToString(oApp.FormatQta) & "|. Salvataggio del documento non consentito.")))
                                    Return False

                                Else
                                    oEventArgs = New NTSEventArgs( _
                                                                  "MSG_NOYES", _
                                                                  oApp.Tr(Me, _
                                                                          128674100195465000, _
                                                                          "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                                          "per l'articolo A FASE reso '|" & NTSCStr(drwX.Item("ec_codart")) & _
                                                                          "|', riga documento |" & drwX.Item("ec_riga").ToString & _
                                                                          "|, non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato " & _
                                                                          "dell'articolo '|" & NTSCStr(drwMovClaFase.Item("mm_codart")) & _
                                                                          "|'. Quantità mancante |" & dbl_QuantRiga.ToString(oApp.FormatQta) & "|. Procedere comunque al salvataggio del documento?"))
                                    ThrowRemoteEvent(oEventArgs)
                                    If oEventArgs.RetValue = "NO" Then
                                        Return False
                                    End If
                                End If
                            End If

                        End If

                    Next drwMovClaFase

                    ' The components are emptied before AggMovcla6 runs for the next phased load.
                    dttMMCLZ.Clear()

                Next drWX2

                ' The phased loads are emptied before AggMovcla4 runs for the next document row.
                dttMOVCLAFASE_.Clear()

                ' No load returned by AggMovcla4 had the row's phase. The messages report a loaded
                ' quantity of 0 against the returned quantity.
                If Not bFasePresente Then

                    ' Se la fase non e' presente tra i carichi di produzione, allora,
                    ' se ci sono problemi, li segnala
                    '
                    If bRendiBloccantiAlertCLavoro Then
                        ' With bRendiBloccantiAlertCLavoro set, this refuses the save; otherwise
                        ' the user is asked.
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, _
                                                             128674087436402500, _
                                                             "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                             "per l'articolo A FASE reso '|" & NTSCStr(drwX.Item("ec_codart")) & _
                                                             "|', fase |" & drwX.Item("ec_fase").ToString & _
                                                             "|, riga documento |" & drwX.Item("ec_riga").ToString & _
                                                             "|, non sono stati trovati carichi di produzione. Quantità resa |" & _
                                                             NTSCDec(drwX.Item("ec_quant")).ToString(oApp.FormatQta) & _
                                                             "|, quantità caricata |" & CInt(0).ToString(oApp.FormatQta) & "|. Salvataggio del documento non consentito.")))

                        Return False

                    Else
                        oEventArgs = New NTSEventArgs( _
                                                      "MSG_NOYES", _
                                                      oApp.Tr(Me, _
                                                                         128674087451715000, _
                                                             "Determinazione dei riferimenti alle bolle di carico in conto lavoro attivo: " & _
                                                             "per l'articolo A FASE reso '|" & NTSCStr(drwX.Item("ec_codart")) & _
                                                             "|', fase |" & drwX.Item("ec_fase").ToString & _
                                                             "|, riga documento |" & drwX.Item("ec_riga").ToString & _
                                                             "|, non sono stati trovati carichi di produzione. Quantità resa |" & _
                                                             NTSCDec(drwX.Item("ec_quant")).ToString(oApp.FormatQta) & _
                                                             "|, quantità caricata |" & CInt(0).ToString(oApp.FormatQta) & "|. Procedere comunque al salvataggio del documento?"))
                        ThrowRemoteEvent(oEventArgs)
                        If oEventArgs.RetValue = "NO" Then
                            Return False
                        End If
                    End If

                End If

            Next drwX

            '
            ' Imposta gli scarichi di conto lavoro attivo (documenti a componenti)
            '
            drw2 = dttEC.Select("ec_tipork = '" & strTipo & "' AND (xxo_flclavo = 'C' OR xxo_flclavo = 'X')  AND xxo_tipcaum = 'K'")

            ' Each row of this document with type 'K' and flag 'C' or 'X' becomes a load of its
            ' own. These rows are written after the allocation passes, so the availability sums of
            ' those passes do not see them.
            For intCntO = 0 To drw2.Length - 1

                ' One load row is written per matching document row, with no grouping.
                dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                Dim drw2MovCla As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                ' Scrive il record
                '
                drw2MovCla.Item("codditt") = strDittaCorrente

                drw2MovCla.Item("mc_outipo") = strTipo
                drw2MovCla.Item("mc_ouanno") = nAnno
                drw2MovCla.Item("mc_ouserie") = strSerie
                drw2MovCla.Item("mc_ounum") = lNumdoc

                ' The in and out keys both point to this document and to the same ec_riga, because
                ' the row both creates and describes the load.
                drw2MovCla.Item("mc_intipo") = strTipo
                drw2MovCla.Item("mc_inanno") = nAnno
                drw2MovCla.Item("mc_inserie") = strSerie
                drw2MovCla.Item("mc_innum") = lNumdoc

                drw2MovCla.Item("mc_inriga") = NTSCInt(drw2(intCntO).Item("ec_riga"))
                drw2MovCla.Item("mc_ouriga") = NTSCInt(drw2(intCntO).Item("ec_riga"))
                ' The +1 marks a load, which any later sum of mc_inquant * mc_carscar against this
                ' key adds.
                drw2MovCla.Item("mc_carscar") = 1

                drw2MovCla.Item("mc_incodart") = NTSCStr(drw2(intCntO).Item("ec_codart"))
                drw2MovCla.Item("mc_inquant") = NTSCDec(drw2(intCntO).Item("ec_quant"))
                drw2MovCla.Item("mc_incolli") = NTSCDec(drw2(intCntO).Item("ec_colli"))
                drw2MovCla.Item("mc_oucodart") = NTSCStr(drw2(intCntO).Item("ec_codart"))
                drw2MovCla.Item("mc_ouquant") = NTSCDec(drw2(intCntO).Item("ec_quant"))
                drw2MovCla.Item("mc_oucolli") = NTSCDec(drw2(intCntO).Item("ec_colli"))
                ' One-to-one: quantities and packages are copied unchanged on both sides, so the
                ' coefficient is 1.
                drw2MovCla.Item("mc_coefcons") = 1
                drw2MovCla.Item("mc_note") = DBNull.Value

                drw2MovCla = Nothing

            Next intCntO

            ' Tratta movimenti sulla fase

            drw2 = dttEC.Select("ec_tipork = '" & strTipo & "' AND (xxo_flclavo = 'C' OR xxo_flclavo = 'X') AND xxo_tipcaum = 'F' AND ec_clnum <> 0")

            ' Each 'F' row that names a load (ec_clnum not 0) becomes a discharge against the load
            ' key stored on the row itself, with no search and no availability check.
            For intCntO = 0 To drw2.Length - 1

                dttMOVCLA.Rows.Add(dttMOVCLA.NewRow())
                Dim drwX As DataRow = dttMOVCLA.Rows(dttMOVCLA.Rows.Count - 1)

                ' Scrive il record
                '
                drwX.Item("codditt") = strDittaCorrente

                drwX.Item("mc_outipo") = strTipo
                drwX.Item("mc_ouanno") = nAnno
                drwX.Item("mc_ouserie") = strSerie
                drwX.Item("mc_ounum") = lNumdoc

                ' The load key is copied from the row's ec_cl* fields.
                drwX.Item("mc_intipo") = NTSCStr(drw2(intCntO).Item("ec_cltipo"))
                drwX.Item("mc_inanno") = NTSCInt(drw2(intCntO).Item("ec_clanno"))
                drwX.Item("mc_inserie") = NTSCStr(drw2(intCntO).Item("ec_clserie"))
                drwX.Item("mc_innum") = NTSCInt(drw2(intCntO).Item("ec_clnum"))
                drwX.Item("mc_inriga") = NTSCInt(drw2(intCntO).Item("ec_clriga"))
                drwX.Item("mc_ouriga") = NTSCInt(drw2(intCntO).Item("ec_riga"))
                ' The -1 makes this a discharge of the full ec_quant from the named load.
                drwX.Item("mc_carscar") = -1  ' Scarico dal conto lavoro

                drwX.Item("mc_incodart") = NTSCStr(drw2(intCntO).Item("ec_codart"))
                drwX.Item("mc_inquant") = NTSCDec(drw2(intCntO).Item("ec_quant"))
                drwX.Item("mc_incolli") = NTSCDec(drw2(intCntO).Item("ec_colli"))
                drwX.Item("mc_oucodart") = NTSCStr(drw2(intCntO).Item("ec_codart"))
                drwX.Item("mc_ouquant") = NTSCDec(drw2(intCntO).Item("ec_quant"))
                drwX.Item("mc_oucolli") = NTSCDec(drw2(intCntO).Item("ec_colli"))
                drwX.Item("mc_coefcons") = 1
                drwX.Item("mc_note") = DBNull.Value

                drwX = Nothing

            Next intCntO

            ' The rows written in this call become Unchanged instead of Added. On any earlier
            ' Return False, the rows already added stay in dttMOVCLA without this step.
            dttMOVCLA.AcceptChanges()

            ' The only path that returns True after building links.
            Return True

        Catch ex As Exception

            ' Depending on GestErrorCallThrow, the error is rethrown as NTSException or raised as
            ' a remote event. In the event case, execution reaches End Function and returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If

        Finally

            ' Only the local scratch tables are emptied here, on every exit; dttMOVCLA keeps
            ' whatever rows were added before the exit.
            dttERRWH.Clear()

            dttMOVCLA_.Clear()
            dttMOVCLAFASE_.Clear()

            dttMMCLZ.Clear()
            dttMMCLFASEZ.Clear()

        End Try

    End Function

#End Region

End Class
