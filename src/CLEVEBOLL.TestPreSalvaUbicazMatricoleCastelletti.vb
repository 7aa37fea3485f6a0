' Runs pre-save checks on a stock document held in the class's DataTables. It checks warehouse
' locations on body rows, stock or net availability per article, phase, warehouse and location,
' and serial-number detail quantities. It also checks processing rows against work centres and
' passes slot totals from dttET and dttETC to ControllaCastelletti. Every function reads the first
' row of dttET, whose et_tipork picks the branches (A, T, W), and type T also examines dttECIMP. A
' failed check raises one message through ThrowRemoteEvent and returns False, while True lets
' saving go on; exceptions pass through GestError and are thrown or raised as events depending on
' GestErrorCallThrow.
Imports System.Data
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__CLI
Imports System.Math
Imports System.Runtime.CompilerServices

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "Funzioni interne"

    ''' <summary>
    ''' Checks run in order and stop at the first offending row, so at most one message is raised
    ''' per call. When an exception is only raised as an event, the function ends without a Return
    ''' and so yields the Boolean default False.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckUbicaz() As Boolean
        Dim dRow() As DataRow = Nothing
        Dim dttNoGesUbic As DataTable = New DataTable()
        Dim dttGesUbic As DataTable = New DataTable()
        Dim nIndR As Integer = 0
        Dim oGr As CLEGROUPBY = Nothing
        Dim sDescrEsist As String = ""
        Dim nEsistente As Decimal = 0.0
        Dim nEsistente2 As Decimal = 0.0
        Dim nEsistente3 As Decimal = 0.0

        Try
            ' The flag skips every check below, including the availability test, and the Finally
            ' block still clears the two work tables.
            If bDisabilitaCheckUbicaz = True Then
                Return True
            End If

            'Controllo delle righe del corpo gestite o NON gestite a ubicazioni e movimentate:
            If Not (dttET.Rows(0)("et_proforma").ToString = "S" And dttET.Rows(0)("et_tipork").ToString = "A") Then
                ' A single space is the value for no location. A row fails if its article is
                ' location-managed (xxo_gesubic 'S') but has no location, or is not managed but
                ' carries one. Only the first match is reported, and proforma documents of type A
                ' skip this test.
                dRow = dttEC.Select("(xxo_gesubic = 'S' AND ec_ubicaz = ' ') OR " & _
                                    "(xxo_gesubic = 'N' AND ec_ubicaz <> ' ')")
                If dRow.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667399665625000, "L'articolo |" & UCase(NTSCStr(dRow(0)("ec_codart"))) & "| nella riga |" & dRow(0)("ec_riga").ToString & "| o è gestito a ubicazioni e non è indicata nessuna ubicazione valida, oppure non è gestito a ubicazioni ed è stata inserita un'ubicazione.")))
                    Return False
                End If
            End If

            'Controllo delle righe degli SCARICHI delle RIPARAZIONI A TERZISTI 
            'NON gestite a ubicazioni e movimentate:
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                ' Type T documents apply the same rule to dttECIMP, and the message also quotes
                ' ec_prriga, the linked load row. This test is not skipped for proforma documents.
                dRow = dttECIMP.Select("(xxo_gesubic = 'S' AND ec_ubicaz = ' ') OR " & _
                                       "(xxo_gesubic = 'N' AND ec_ubicaz <> ' ')")
                If dRow.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667399687656250, "L'articolo |" & UCase(NTSCStr(dRow(0)("ec_codart"))) & "| nella riga |" & dRow(0)("ec_riga").ToString & "| " & _
                                                      " degli SCARICHI DA PRODUZIONE (associata alla riga |" & dRow(0)("ec_prriga").ToString & "| dei CARICHI DA PRODUZIONE)" & _
                                                      " è gestito a ubicazioni e non è indicata nessuna ubicazione valida, oppure non è gestito a ubicazioni ed è stata inserita un'ubicazione.")))
                    Return False
                End If
            End If

            'Controllo della quantità esistente per gli articoli esistenziali gestiti a ubicazioni:
            If nCheckUbicazInScarico <> 0 And bNew Then
                ' Reached only when nCheckUbicazInScarico is non-zero and bNew is True. Rows are
                ' grouped by article, phase, warehouse and location, summing ec_quant into
                ' xx_quant, and a failed NTSGroupBy returns False.
                oGr = New CLEGROUPBY()
                ' For types other than T, both warehouse sides of dttEC are grouped, each keeping
                ' only location-managed rows that have a location and a negative xxo_esist (or
                ' xxo_esist2 for side 2).
                If dttET.Rows(0)("et_tipork").ToString <> "T" Then
                    'Creo una datatable con i totali del documento raggruppati per Codice articolo, Magazzino e Ubicazione 
                    'relativamente alle quantità negative (scarichi) e che evidenziano la quantità esistente negativa,
                    'SOLO PER GLI ARTICOLI GESTITI A UBICAZIONI E MOVIMENTATI a magazzino: 
                    If oGr.NTSGroupBy(dttEC, dttNoGesUbic, "ec_codart, ec_fase, ec_magaz, ec_ubicaz, Sum(ec_quant) as xx_quant, Min(ec_riga) as xx_riga, Min(ec_riga) as xx_rigascar", _
                                                    "xxo_esist < 0 AND xxo_gesubic = 'S' AND ec_ubicaz <> ' '", "ec_codart, ec_fase, ec_magaz, ec_ubicaz") = False Then
                        Return False
                    End If

                    'Come sopra ma per il LATO 2:
                    If oGr.NTSGroupBy(dttEC, dttGesUbic, "ec_codart, ec_fase, ec_magaz2, ec_ubicaz, Sum(ec_quant) as xx_quant, Min(ec_riga) as xx_riga, Min(ec_riga) as xx_rigascar", _
                                                    "xxo_esist2 < 0 AND xxo_gesubic = 'S' AND ec_ubicaz <> ' ' AND ec_magaz2 > 0", "ec_codart, ec_fase, ec_magaz2, ec_ubicaz") = False Then
                        ' The second side groups by ec_magaz2 and also requires ec_magaz2 > 0, so
                        ' rows without a second warehouse add nothing.
                        Return False
                    End If

                    'Faccio diventare "uguali" le tabelle per fare il merge (lo faccio cosi perchè in questo modo uso la stessa routine utilizzata
                    'per gli scarichi da produzione)
                    dttGesUbic.Columns("ec_magaz2").ColumnName = "ec_magaz"

                    'Faccio un merge delle due datatable
                    For nIndR = 0 To dttGesUbic.Rows.Count - 1
                        ' ImportRow matches columns by name, so renaming ec_magaz2 to ec_magaz
                        ' makes side-2 totals land in dttNoGesUbic's ec_magaz column. Rows are not
                        ' re-summed, so a key present on both sides is checked twice, separately.
                        dttNoGesUbic.ImportRow(dttGesUbic.Rows(nIndR))
                    Next
                    ' AcceptChanges marks the imported rows unchanged; the loop below only reads
                    ' them.
                    dttNoGesUbic.AcceptChanges()

                Else
                    'Creo una datatable con i totali del documento raggruppati per Codice articolo, Magazzino e Ubicazione 
                    'relativamente alle quantità negative (scarichi) e che evidenziano la quantità esistente negativa,
                    'SOLO PER GLI ARTICOLI GESTITI A UBICAZIONI E MOVIMENTATI a magazzino: 
                    If oGr.NTSGroupBy(dttECIMP, dttNoGesUbic, "ec_codart, ec_fase, ec_magaz, ec_ubicaz, Sum(ec_quant) as xx_quant, Min(ec_prriga) as xx_riga, min(ec_riga) as xx_rigascar", _
                                      "xxo_esist < 0 AND xxo_gesubic = 'S' AND ec_ubicaz <> ' '", "ec_codart, ec_fase, ec_magaz, ec_ubicaz") = False Then
                        ' For type T only dttECIMP is grouped. Here xx_riga takes the lowest
                        ' ec_prriga (the linked load row) and xx_rigascar the lowest ec_riga, and
                        ' both appear in the message.
                        Return False
                    End If
                End If

                ' Type W is measured against net availability and the other types against existing
                ' quantity; only the message wording and the subtraction below differ.
                If dttET.Rows(0)("et_tipork").ToString = "W" Then
                    sDescrEsist = oApp.Tr(Me, 128667375226406250, "disponibilità netta")
                Else
                    sDescrEsist = oApp.Tr(Me, 128667375317031250, "quantità esistente")
                End If
                Dim oRow As DataRow
                For nIndR = 0 To dttNoGesUbic.Rows.Count - 1
                    oRow = dttNoGesUbic.Rows(nIndR)

                    ' Built for every row but added to the message only for type T.
                    Dim sDescrInsSc$ = oApp.Tr(Me, 129078751165954623, "(riga |" & CLN__STD.NTSCInt(oRow("xx_rigascar")).ToString & "| dello SCARICO DI PRODUZIONE)")

                    ' nEsistente3 is passed as the last argument and is read afterwards only for
                    ' type W.
                    nEsistente = oCleComm.TrovaEsistDaXpro(strDittaCorrente, oRow("ec_codart").ToString, CLN__STD.NTSCInt(oRow("ec_magaz")), 0, 0, NTSCInt(oRow("ec_fase")), oRow("ec_ubicaz").ToString, 0.0, 0.0, nEsistente3)
                    ' Worked example: for type W, nEsistente 10 and nEsistente3 4 give nEsistente2
                    ' = 6. For other types 0 is subtracted, so nEsistente2 equals nEsistente
                    ' passed through ArrDbl with 3.
                    nEsistente2 = CLN__STD.ArrDbl(nEsistente - NTSCDec(IIf(dttET.Rows(0)("et_tipork").ToString = "W", nEsistente3, 0)), 3)

                    ' Only a strictly greater quantity is rejected. For example, xx_quant 7
                    ' against nEsistente2 6 fails, while 6 against 6 passes.
                    If CLN__STD.ArrDbl(CLN__STD.NTSCDec(oRow("xx_quant")), 3) > nEsistente2 Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667395757031250, "La |" & sDescrEsist & "| per l'ubicazione |" & oRow("ec_ubicaz").ToString & "|" & _
                                                         " dell'articolo |" & oRow("ec_codart").ToString & "| (fase |" & CLN__STD.NTSCInt(oRow("ec_fase")).ToString & "|" & _
                                                         ") nel magazzino |" & CLN__STD.NTSCInt(oRow("ec_magaz")).ToString & "| (|" & nEsistente2.ToString(oApp.FormatQta) & "|)" & _
                                                         " è inferiore alla quantità che sta per essere scaricata (|" & _
                                                         CLN__STD.NTSCDec(oRow("xx_quant")).ToString(oApp.FormatQta) & _
                                                         "|) nella riga |" & CLN__STD.NTSCInt(oRow("xx_riga")).ToString & "| del corpo |" & _
                                                         IIf(dttET.Rows(0)("et_tipork").ToString = "T", sDescrInsSc, "").ToString & "|")))
                        Return False
                    End If

                    oRow = Nothing
                Next
            End If

            Return True

        Catch ex As Exception
            ' GestErrorCallThrow decides whether the formatted error is thrown to the caller as
            ' NTSException or only raised as an event.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        Finally
            ' Runs on every exit path, including the early returns and the disabled-check return,
            ' and empties the grouped tables.
            dttNoGesUbic.Clear()
            dttGesUbic.Clear()
        End Try


    End Function

    ''' <summary>
    ''' For each serial-managed row (xxo_gestmatr 'S') of dttEC, and of dttECIMP for type T, the
    ''' mma_quant values in dttMOVMATR with the same mma_riga and mma_tipork are summed and compared
    ''' with ec_quant. Proforma documents of type A and the bDisabilitaCheckMatricole flag return
    ''' True without checking.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckMatricole() As Boolean
        Dim drq() As DataRow = Nothing
        Dim drqDett As DataRow() = Nothing
        Dim nIdxCar As Integer = 0
        Dim nIdxDett As Integer = 0
        Dim nQuantInDett As Decimal = CDec(0)

        Try
            If bDisabilitaCheckMatricole = True Then Return True

            If dttET.Rows(0)("et_tipork").ToString = "A" And dttET.Rows(0)("et_proforma").ToString = "S" Then
                Return True
            End If

            'Controlli di quantità tra dettaglio matricola e usato/generato:
            drq = dttEC.Select("xxo_gestmatr = 'S'")
            For nIdxCar = 0 To drq.Length - 1
                'Datatable dettaglio movimentazione matricola:
                drqDett = dttMOVMATR.Select("mma_riga = " & drq(nIdxCar)("ec_riga").ToString & _
                                            " AND mma_tipork = " & CStrSQL(drq(nIdxCar)("ec_tipork")))
                ' Example: ec_quant 3 with detail rows of 1 and 1 gives nQuantInDett 2, a
                ' mismatch. A row with no detail sums to 0, so any non-zero ec_quant mismatches.
                nQuantInDett = CDec(0)
                For nIdxDett = 0 To drqDett.Length - 1
                    nQuantInDett = nQuantInDett + NTSCDec(drqDett(nIdxDett)("mma_quant"))
                Next
                If NTSCDec(drq(nIdxCar)("ec_quant")) <> nQuantInDett Then
                    ' A mismatch is fatal for every type except W. For W it is fatal only when
                    ' nGestioneMatricSuNoteDiPrel is 2; with any other value a shortfall in the
                    ' detail is tolerated.
                    If dttET.Rows(0)("et_tipork").ToString <> "W" Or (dttET.Rows(0)("et_tipork").ToString = "W" And Me.nGestioneMatricSuNoteDiPrel = 2) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667413706718750, "Per l'articolo |" & drq(nIdxCar)("ec_codart").ToString & "|, nella riga |" & drq(nIdxCar)("ec_riga").ToString & _
                                                          "|, non sono state indicate quantità corrette nel dettaglio matricole (oppure dettaglio matricole non inserito).")))
                        Return False
                    Else
                        ' Outside silent new or open, W rejects only detail that exceeds ec_quant.
                        ' For example, 4 against 3 fails, while 2 against 3 passes.
                        If Not (bInNuovoDocSilent = True Or bInApriDocSilent = True) Then
                            If nQuantInDett > NTSCDec(drq(nIdxCar)("ec_quant")) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667413694062500, "Per l'articolo |" & drq(nIdxCar)("ec_codart").ToString & "|, nella riga |" & drq(nIdxCar)("ec_riga").ToString & _
                                                          "|, sono state indicate quantità diverse rispetto al dettaglio matricole (oppure dettaglio matricole non inserito).")))
                                Return False
                            End If
                        Else
                            ' In silent mode the first W mismatch returns True at once, so later
                            ' rows are not examined.
                            Return True
                        End If
                    End If
                End If
            Next

            'Controlli per RIPARAZIONI A TERZISTI:
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                ' Serial-managed rows of dttECIMP for type T need exact equality with no W-style
                ' tolerance, and the message quotes the linked load row ec_prriga.
                drq = dttECIMP.Select("xxo_gestmatr = 'S'")
                For nIdxCar = 0 To drq.Length - 1
                    'Datatable dettaglio movimentazione matricola:
                    drqDett = dttMOVMATR.Select("mma_riga = " & drq(nIdxCar)("ec_riga").ToString & _
                                                " AND mma_tipork = " & CStrSQL(drq(nIdxCar)("ec_tipork")))
                    nQuantInDett = CDec(0)
                    For nIdxDett = 0 To drqDett.Length - 1
                        nQuantInDett = nQuantInDett + NTSCDec(drqDett(nIdxDett)("mma_quant"))
                    Next
                    If NTSCDec(drq(nIdxCar)("ec_quant")) <> nQuantInDett Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667419066406250, "Per l'articolo |" & drq(nIdxCar)("ec_codart").ToString & "|, nella riga |" & drq(nIdxCar)("ec_riga").ToString & _
                                                          "| dello SCARICO DI PRODUZIONE (associata alla riga |" & _
                                                          drq(nIdxCar)("ec_prriga").ToString & _
                                                          "| del CARICO DI PRODUZIONE), sono state indicate quantità diverse rispetto al dettaglio matricole.")))
                        Return False
                    End If
                Next
            End If
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Validates processing rows in dttLAVCENT against their work centres. Every row needs a
    ''' non-zero centre code, and the remaining rules split on bTerzista. Each failure reports the
    ''' first offending row by lce_rigaa together with its load row lce_riga.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckMMLavce() As Boolean
        Dim dRow() As DataRow = Nothing
        Dim oGr As CLEGROUPBY = New CLEGROUPBY()
        Dim dttRigheDupl As DataTable = New DataTable()
        Dim dttCheckMagaz As DataTable = New DataTable()
        Dim nIdR As Integer = 0

        Try
            'Controlla che le righe di LAVORAZIONE non abbiano il Codice centro pari a 0:
            dRow = dttLAVCENT.Select("lce_codcent = 0")
            ' Rows with lce_codcent = 0 are rejected before the bTerzista split, so this rule
            ' holds for both kinds of document.
            If dRow.Length > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667442464531250, "La riga di LAVORAZIONE |" & _
                                                      dRow(0)("lce_rigaa").ToString & _
                                                      "|, associata alla riga |" & dRow(0)("lce_riga").ToString & _
                                                      "| del CARICO DI PRODUZIONE, possiede il Codice centro pari a " & _
                                                      "0" & _
                                                      ".")))
                Return False
            End If


            'Se si tratta di un documento A TERZISTI:
            If bTerzista Then
                'Controlla che alle righe del carico NON siano associate più righe di LAVORAZIONE 
                'CON LA STESSA RIGA DI CARICO:
                If oGr.NTSGroupBy(dttLAVCENT, dttRigheDupl, _
                                "First(lce_riga) AS riga, Count(lce_riga) AS NumDuplicati", _
                                "", "lce_riga") = False Then
                    Return False
                End If
                ' dttRigheDupl holds one row per lce_riga with a count of processing rows. For
                ' example, two processing rows on load row 5 give NumDuplicati 2 and fail, since
                ' subcontract work allows one per load row.
                dRow = dttRigheDupl.Select("NumDuplicati > 1")
                If dRow.Length > 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667445152500000, "Associata alla riga |" & dRow(0)("riga").ToString & "| del CARICO DI PRODUZIONE esistono |" & _
                    dRow(0)("NumDuplicati").ToString & "| righe di LAVORAZIONE" & _
                    ". Per le lavorazioni a terzisti è obbligatorio dichiarare una sola lavorazione per riga di carico.")))
                    Return False
                End If

                'Se il magazzino impegni associato al terzista è diverso da quello indicato nel centro 
                'associato alla lavorazione:
                dRow = dttLAVCENT.Select("xx_magterz <> " & NTSCInt(dttET.Rows(0)("et_magimp")).ToString)
                ' xx_magterz of every processing row must equal et_magimp from the first dttET
                ' row, taken through NTSCInt. For example, et_magimp 7 with a row carrying
                ' xx_magterz 3 fails.
                If dRow.Length > 0 Then

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667452207500000, "Per la riga |" & _
                                                          dRow(0)("lce_rigaa").ToString & _
                                                          "| delle LAVORAZIONI, associata alla riga |" & _
                                                          dRow(0)("lce_riga").ToString & _
                                                          "| del CARICO DI PRODUZIONE, il centro indicato non appartiene al terzista che ha eseguito la lavorazione" & _
                                                          " (magazzino impegni di testata diverso dal magazzino indicato nel centro di lavoro collegato alla lavorazione)" & _
                                                          ".")))
                    Return False
                End If

            Else
                'Se NON si tratta di un documento A TERZISTI:

                dttRigheDupl.Clear()
                'Raggruppa in una DataTable i magazzini dei Centri di lavoro
                'allacciati alle Lavorazioni per verificare che nessuno sia un magazzino terzista:
                If oGr.NTSGroupBy(dttLAVCENT, dttRigheDupl, _
                            "xx_magterz", "", "xx_magterz") = False Then
                    Return False
                End If
                ' In the other case, the distinct xx_magterz values are grouped and each warehouse
                ' code is looked up in TABMAGA through ValCodiceDb, whose result is read from
                ' dttCheckMagaz.
                For nIdR = 0 To dttRigheDupl.Rows.Count - 1
                    Dim strDescrMagaz As String = ""
                    oCldBoll.ValCodiceDb(CLN__STD.NTSCInt(dttRigheDupl.Rows(nIdR)("xx_magterz")).ToString, strDittaCorrente, "TABMAGA", "N", strDescrMagaz, dttCheckMagaz, "", "", "")
                    If dttCheckMagaz.Rows.Count > 0 Then
                        ' A tb_flclavo of blank or 'C' passes, and any other value rejects the
                        ' first processing row that uses that warehouse. When the lookup leaves
                        ' dttCheckMagaz empty, the warehouse is not checked.
                        If dttCheckMagaz.Rows(0)("tb_flclavo").ToString <> " " And dttCheckMagaz.Rows(0)("tb_flclavo").ToString <> "C" Then
                            'Il centro associato alla lavorazione è collegato ad un magazzino terzista.

                            dRow = dttLAVCENT.Select("xx_magterz = " & CLN__STD.NTSCInt(dttRigheDupl.Rows(nIdR)("xx_magterz")).ToString)

                            ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128667456535000000, "La riga di LAVORAZIONE |" & dRow(0)("lce_rigaa").ToString & _
                                                                                         "|, associata alla riga |" & dRow(0)("lce_riga").ToString & _
                                                                                         "| del CARICO DI PRODUZIONE, indica un Codice centro con magazzino di " & _
                                                                                         "tipo terzista. Sono consentite solo lavorazioni interne.")))
                            Return False
                        End If
                    End If
                Next
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        Finally
            ' Clears both work tables on every exit path, including the early returns.
            dttRigheDupl.Clear()
            dttCheckMagaz.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Sums the taxable slots of the first dttET row and the payment slots of the first dttETC row,
    ''' each in two parallel series (the columns with a v suffix kept apart). The four totals go to
    ''' ControllaCastelletti, whose result is returned as is.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_ControllaCastelletti() As Boolean
        Dim i As Integer = 0
        Dim nSalTotImp As Decimal = 0
        Dim nSalTotCont As Decimal = 0
        Dim nSalTotImpv As Decimal = 0
        Dim nSalTotContv As Decimal = 0

        Try
            'Calcolo di imponibile e contanti riscossi su registratore di cassa:
            nSalTotImp = CDec(0)
            nSalTotImpv = CDec(0)
            ' Up to 8 slots are read, and the first slot with et_codiva_N = 0 ends the scan. For
            ' example, codes 22, 10, 0 add only imponib_1 and imponib_2, even if a later slot
            ' holds values.
            For i = 1 To 8
                If NTSCInt(dttET.Rows(0)("et_codiva_" & i.ToString)) <> 0 Then
                    nSalTotImp = nSalTotImp + NTSCDec(dttET.Rows(0)("et_imponib_" & i.ToString))
                    nSalTotImpv = nSalTotImpv + NTSCDec(dttET.Rows(0)("et_imponibv_" & i.ToString))
                Else
                    Exit For
                End If
            Next
            nSalTotCont = CDec(0)
            nSalTotContv = CDec(0)
            ' Same pattern over up to 20 payment slots, stopped by the first tm_ccontr_N equal to
            ' 0.
            For i = 1 To 20
                If NTSCInt(dttETC.Rows(0)("tm_ccontr_" & i.ToString)) <> 0 Then
                    nSalTotCont = nSalTotCont + NTSCDec(dttETC.Rows(0)("tm_impcont_" & i.ToString))
                    nSalTotContv = nSalTotContv + NTSCDec(dttETC.Rows(0)("tm_impcontv_" & i.ToString))
                Else
                    Exit For
                End If
            Next

            ' If an exception is only raised as an event below, the function ends without a Return
            ' and yields False.
            Return ControllaCastelletti(nSalTotImp, nSalTotCont, nSalTotImpv, nSalTotContv)

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        End Try
    End Function

#End Region

End Class
