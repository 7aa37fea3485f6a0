' Adds document-building routines to the class: evading one order row with a chosen quantity
' through ImportaOrdini, checking a project task's closure fields before saving, testing the
' header state against strCallPnfa, returning the header warehouse code when the warehouse and
' causal pass their flag checks, relinking kit rows through ec_ktriga, and generating body rows
' from the CONAI detail. They share instance state loaded elsewhere: the header dttET (read at row
' 0), the body dttEC or dttECIMP, dttMOVCONA, dsTabmaga and task fields such as dFCostorim and
' strFSalcon. Every method handles errors alike: rethrown as SOLNONEXException when
' GestErrorCallThrow is true, otherwise raised as a remote event, with the function then returning
' its default False or 0.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLD__BASE
Imports SytaVan.CLE__APP
Imports System.Data.Common

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Loads the order row identified by type, year, series, number and row through
    ''' GetRigaOrdineDaEvadereLikeHLMO, sets its xx_quadaeva to dQtaDaEva and hands it to
    ''' ImportaOrdini with mode "R", so the quantity evaded is the one passed in, whatever the
    ''' loaded row held. Only row 0 of the loaded table is used.
    ''' </summary>
    Public Overridable Function EvadiRigaOrdineDkkons(ByVal strRipork As String, ByVal nAnno As Integer, ByVal strSerie As String, _
                                                      ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal dQtaDaEva As Decimal) As Boolean
        Dim dttRiga As New DataTable
        Try
            ' A failed load is reported as False.
            If Not oCldBoll.GetRigaOrdineDaEvadereLikeHLMO(strDittaCorrente, strRipork, nAnno, strSerie, lNumord, lRiga, dttRiga) Then
                Return False
            End If

            ' No matching row is not an error: nothing is evaded and True is returned, so callers
            ' cannot tell this case from a real evasion by the return value alone.
            If dttRiga.Rows.Count = 0 Then
                Return True
            End If

            dttRiga.Rows(0).Item("xx_quadaeva") = dQtaDaEva
            ImportaOrdini("R", dttRiga)

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        Finally
            ' Runs on every exit path, the early returns included, emptying the row table.
            dttRiga.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Esegue i controlli aggiuntivi per i documenti
    ''' generati da ordini di vendita e a livello di
    ''' righe
    ''' </summary>
    Public Overridable Function CheckCongruenzaDati(ByVal lCommessa As Integer _
                                            , ByVal lTaskid As Integer _
                                            , ByVal dmmvalore As Decimal) As Boolean

        Dim strAppo As String
        Dim strErr As String = ""
        strAppo = ""

        ' The checks below run in a fixed order and stop at the first failure: each raises a
        ' translated message naming lTaskid as a remote event and returns False, so one problem is
        ' reported per call. They read the task fields dFCostorim, dFQtarim, dBasecost,
        ' strFSalcon, strFPrevgrup and strFGestcost, which must be loaded beforehand; dmmvalore is
        ' used only in the budget check.
        Try

            ' 1) Chiusura in conto
            If dFCostorim = 0 And _
                dBasecost <> 0 And _
                strFSalcon = "C" Then
                ' Reached when closure is "C" on a task with a base cost but no remaining value,
                ' e.g. dBasecost 500 and dFCostorim 0.
                strErr = oApp.Tr(Me, 129442457584531250L, "Sul Task |" & lTaskid & "| non è coerente un valore rimanente di zero con una evasione task in conto." & vbCrLf _
                                                                        & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 2) A saldo di valore ma ho già fatto una chiusura parziale
            If dFCostorim <> 0 And _
                (strFSalcon = "S" Or _
                 strFSalcon = "V") Then
                ' Closure "S" or "V" requires a zero remaining value; any non-zero dFCostorim,
                ' negative included, stops here.
                strErr = oApp.Tr(Me, 129442457597167969L, "Sul Task |" & lTaskid & "| non è coerente un valore rimanente diverso da zero con una evasione task a saldo per valori." & vbCrLf _
                                                                        & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 3) Controllo col legame se è padre o figlio ed aventi totale come prev/cons
            If dFQtarim <> 0 And _
                (strFSalcon = "S" Or _
                (strFSalcon = "Q" And _
                    oCldBoll.LegGestCostPadreDao(strDittaCorrente, lCommessa, lTaskid) = "2")) Then
                ' Closure "S" needs zero remaining quantity; for "Q" this applies only when
                ' LegGestCostPadreDao returns "2". Because VB And/Or evaluate both sides, that
                ' lookup runs each time this check is reached, whatever strFSalcon holds.
                strErr = oApp.Tr(Me, 129442457616523437L, "Sul Task |" & lTaskid & "| non è coerente una qta rimanente diversa da " & _
                                                                        " zero con una evasione task a saldo per quantità." & vbCrLf _
                                                                        & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 4) dFCostorim = 0 se saldo costo totale
            If dFCostorim = 0 And _
                dBasecost <> 0 And dFQtarim <> 0 And _
                strFSalcon <> "V" Then

                ' Zero remaining value with non-zero remaining quantity is refused unless closure
                ' is "V"; e.g. "Q" with dFCostorim 0, dBasecost 500, dFQtarim 3 and a link code
                ' other than "2" passes the earlier checks and fails here.
                strErr = oApp.Tr(Me, 129442457642041016L, "Sul Task |" & lTaskid & "| non è coerente un valore rimanente di zero con una qta rimanente " _
                                                                        & "diversa da zero." & vbCrLf _
                                                                        & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 5) task a preventivazione di gruppo con evasione q non congruente
            If (strFSalcon = "Q" Or strFSalcon = "V") And strFPrevgrup = "N" Then
                ' "Q" and "V" closures are accepted only when strFPrevgrup is not "N".
                strErr = oApp.Tr(Me, 129442457657968750L, "Sul Task |" & lTaskid & "| non è coerente un valore SaldoQuantità (Q) o SaldoBudget (B) su flag saldo task su task non Figlio " _
                                              & "di task preventivazione di gruppo! " & vbCrLf _
                                              & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 6) controllo chiusura fatture
            If (strFSalcon = "Q" And dFCostorim = 0 And dBasecost <> 0) Or (strFSalcon = "V" And dFQtarim = 0 And strFGestcost = "3") Then
                ' Refused: "Q" with zero remaining value on a task with base cost, or "V" with
                ' zero remaining quantity when strFGestcost is "3".
                strErr = oApp.Tr(Me, 129442457678359375L, "Sul Task |" & lTaskid & "| non è coerente un valore SaldoQuantità (Q) o SaldoBudget (B) con i campi importo rimanente o qta rimanente = 0 ! " & vbCrLf _
                                              & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' "V" is also refused when strFGestcost is "2".
            If strFSalcon = "V" And strFGestcost = "2" Then
                strErr = oApp.Tr(Me, 129442457692041016L, "Sul Task |" & lTaskid & "| non è coerente un valore SaldoBudget (B) con task gestito a solo costo ! " & vbCrLf _
                                              & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 7) Minore di zero
            If dFCostorim < 0 Then
                ' Catches negative remaining values for closures other than "S" and "V", which
                ' already stopped on any non-zero value.
                strErr = oApp.Tr(Me, 129442457715800781L, "Sul Task |" & lTaskid & "| non è ammesso un valore rimanente minore di zero ." & vbCrLf _
                                                                        & " Correggere.")
                ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                Return False
            End If

            ' 8) controllo costo preventivato superato
            If bPMControllaBaseCostMG Then
                ' Runs only when bPMControllaBaseCostMG is set. The amount compared is dmmvalore
                ' plus its difference from dFValdisda, both sides through ArrDbl with the decimals
                ' from TrovaNdec(0): dmmvalore 100, dFValdisda 30 and dFCostores 150 give 170 >
                ' 150, so saving is refused; an equal amount passes.
                If ArrDbl(dmmvalore + (dmmvalore - dFValdisda), oCldBoll.TrovaNdec(0)) > ArrDbl(dFCostores, oCldBoll.TrovaNdec(0)) Then
                    strErr = oApp.Tr(Me, 129442457731640625L, "Sul Task |" & lTaskid & "| superamento costo a budget: impossibile salvare" & vbCrLf _
                                                                            & " Correggere.")
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                    Return False
                End If
            End If

            ' 9) Valutare se il task stesso è chiuso, o $ o Q, oppure se è un task generico 
            '    che utilizza la preventivazione dalle rilevazioni
            If strFPrevgrup = "F" And strFSalcon = "S" Then
                ' For strFPrevgrup "F" closed with "S", ControllaSalconFratelliDao checks the
                ' other tasks under the same cost budget in TTPROESEC/TTTASKS; on failure strAppo
                ' is appended to the message.
                If Not oCldBoll.ControllaSalconFratelliDao(strDittaCorrente, "TTPROESEC", lIIttproesebappo, "TTTASKS", lIItttasks, lCommessa, lTaskid, False, strAppo, Nothing) Then
                    strErr = oApp.Tr(Me, 129442457754765625L, "Ci sono altri task facenti capo allo stesso budget di costo che non sono chiusi ! ") & strAppo
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", strErr))
                    Return False
                End If

            End If

            ' Reached only after every check has passed.
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Returns True when an emitted document (IsDocumentoEmesso on et_tipork) meets strCallPnfa "S"
    ''' or "A", or a non-emitted one meets "S" or "P"; otherwise False. So "S" gives True in both
    ''' states, while "A" on a non-emitted document or "P" on an emitted one gives False. Needs a
    ''' header row in dttET.
    ''' </summary>
    Public Overridable Function ChiamaPnfa() As Boolean
        Try

            'vendite=S primasota   vendite =P primasopra
            'acquisti=A primasota   acquisti=P primasopra

            'PNFA NON CHIAMATO
            If IsDocumentoEmesso(NTSCStr(dttET.Rows(0).Item("et_tipork"))) = True And "SA".Contains(strCallPnfa) Then
                Return True
            End If

            'PNFA CHIAMATO
            If IsDocumentoEmesso(NTSCStr(dttET.Rows(0).Item("et_tipork"))) = False And "SP".Contains(strCallPnfa) Then
                Return True
            End If

            Return False
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function


    ''' <summary>
    ''' Controlla se il magazzino su testata è di scarico clavo attivo.
    ''' Ritorna 0 se non lo è altrimenti ritorna il codice magaz.
    ''' </summary>
    Public Overridable Function CheckScaricoCLavAttivo() As Integer
        Dim dtrTamaga() As DataRow
        Dim dttApp As New DataTable
        dtrTamaga = Nothing
        Try
            ' 0 is the negative result, so every early exit below returns it.
            CheckScaricoCLavAttivo = 0

            ' Non-emitted documents never qualify.
            If bDocEmesso = False Then
                CheckScaricoCLavAttivo = 0
                Exit Function
            End If

            ' The warehouse is looked up in the cached TABMAGA table of dsTabmaga; et_magaz 5
            ' builds the filter "tb_codmaga = 5".
            dtrTamaga = dsTabmaga.Tables("TABMAGA").Select("tb_codmaga = " & NTSCInt(dttET.Rows(0).Item("et_magaz")).ToString)

            If dtrTamaga.Length = 0 Then
                CheckScaricoCLavAttivo = 0
                Exit Function
            End If

            ' Only warehouses with tb_flclavo "C" or "X" qualify; only the first matching row is
            ' read.
            If dtrTamaga(0).Item("tb_flclavo").ToString <> "C" And dtrTamaga(0).Item("tb_flclavo").ToString <> "X" Then
                CheckScaricoCLavAttivo = 0
                Exit Function
            End If

            ' Loads the header causal from TABCAUM into dttApp; whatever ValCodiceDb returns is
            ' discarded, so a missing causal shows up as the empty table tested below.
            Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_causale")).ToString, _
                                       strDittaCorrente, _
                                       "TABCAUM", _
                                       "N", _
                                       "", _
                                       dttApp)


            If dttApp.Rows.Count = 0 Then
                CheckScaricoCLavAttivo = 0
                Exit Function
            End If

            ' The causal must have tb_tipcaum "E"; only then is the warehouse code returned.
            If dttApp.Rows(0).Item("tb_tipcaum").ToString <> "E" Then
                CheckScaricoCLavAttivo = 0
                Exit Function
            End If

            CheckScaricoCLavAttivo = NTSCInt(dttET.Rows(0).Item("et_magaz"))

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            ' Keeps 0 when the error was raised as an event rather than rethrown.
            CheckScaricoCLavAttivo = 0
        Finally
            dttApp.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Works on dttECIMP for strTipork "U" or "H", on dttEC otherwise. Kit parent rows ("T" or "B")
    ''' get ec_ktriga rewritten to the ec_riga of the first component row ("A" or "S") sharing their
    ''' old ec_ktriga and source reference, matched first on the np fields, then on the order
    ''' fields; finally every component gets ec_ktriga 0. Zeroing must come last, since matching
    ''' reads the components' old ec_ktriga.
    ''' </summary>
    Public Overridable Function AggRifKit(ByVal strTipork As String) As Boolean
        Dim drCorpoExKit As DataRow() = Nothing
        Dim drMaterExKit As DataRow() = Nothing
        Dim dttLav As DataTable
        Dim i As Integer = 0
        dttLav = Nothing
        Try
            'AGGIORNAMENTO CAMPO RIF KIT
            If strTipork <> "U" And strTipork <> "H" Then
                dttLav = Me.dttEC
            Else
                dttLav = Me.dttECIMP
            End If

            ' In DataTable filters AND binds tighter than OR, so this selects every "T" row plus
            ' the "B" rows with ec_npnum > 0.
            drCorpoExKit = dttLav.Select("ec_flkit = 'T' OR ec_flkit = 'B' AND ec_npnum > 0")
            For i = 0 To drCorpoExKit.Length - 1
                ' E.g. a parent with ec_ktriga 7 and an "A" component with ec_ktriga 7, the same
                ' np type, year, series and number, and ec_riga 12 leaves the parent with
                ' ec_ktriga 12.
                drMaterExKit = dttLav.Select("(ec_flkit = 'A' OR ec_flkit = 'S') " & _
                                                " AND ec_ktriga = " & drCorpoExKit(i).Item("ec_ktriga").ToString & _
                                                " AND ec_nptipo = " & CStrSQL(drCorpoExKit(i).Item("ec_nptipo").ToString) & _
                                                " AND ec_npanno = " & drCorpoExKit(i).Item("ec_npanno").ToString & _
                                                " AND ec_npserie = " & CStrSQL(drCorpoExKit(i).Item("ec_npserie").ToString) & _
                                                " AND ec_npnum = " & drCorpoExKit(i).Item("ec_npnum").ToString)
                If drMaterExKit.Length > 0 Then
                    drCorpoExKit(i).Item("ec_ktriga") = drMaterExKit(0).Item("ec_riga")
                End If
            Next

            ' Same precedence: all "T" rows plus "B" rows with ec_ornum > 0; a parent changed in
            ' the first pass is matched here with its new ec_ktriga.
            drCorpoExKit = dttLav.Select("ec_flkit = 'T' OR ec_flkit = 'B' AND ec_ornum > 0")
            For i = 0 To drCorpoExKit.Length - 1
                drMaterExKit = dttLav.Select("(ec_flkit = 'A' OR ec_flkit = 'S') " & _
                                                " AND ec_ktriga = " & drCorpoExKit(i).Item("ec_ktriga").ToString & _
                                                " AND ec_ortipo = " & CStrSQL(drCorpoExKit(i).Item("ec_ortipo").ToString) & _
                                                " AND ec_oranno = " & drCorpoExKit(i).Item("ec_oranno").ToString & _
                                                " AND ec_orserie = " & CStrSQL(drCorpoExKit(i).Item("ec_orserie").ToString) & _
                                                " AND ec_ornum = " & drCorpoExKit(i).Item("ec_ornum").ToString)
                If drMaterExKit.Length > 0 Then
                    drCorpoExKit(i).Item("ec_ktriga") = drMaterExKit(0).Item("ec_riga")
                End If
            Next
            drCorpoExKit = dttLav.Select("ec_flkit = 'S' OR ec_flkit = 'A'")
            For i = 0 To drCorpoExKit.Length - 1
                drCorpoExKit(i).Item("ec_ktriga") = 0

            Next

            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))

        End Try
    End Function

#Region "GESTIONE CONAI DA DETTAGLIO"

    ''' <summary>
    ''' With bFinale False the header is validated first, replacing existing CONAI rows needs
    ''' confirmation and the generated count is shown; with bFinale True those checks and the
    ''' message are skipped and replacement is automatic. Detail rows are grouped by mma_codart,
    ''' each group must carry one contribution and one exemption percentage, each is passed to
    ''' ScriviRigaDaConai, then CalcolaTotali refreshes the totals.
    ''' </summary>
    Public Overridable Function ScriviRigheDaConai(ByVal bFinale As Boolean) As Boolean
        Dim accodamento As String = ""
        Dim bTrovato As Boolean = False
        Dim drMovConai() As DataRow = Nothing
        Dim evnt As SOLNONEXEventArgs
        Dim nCont As Integer = 0
        Dim oGroupBy As New CLEGROUPBY
        Dim dttApp As New DataTable

        Dim nCount As Integer = 0

        Try

            ' Rejected: header failing OkTestata, CONAI module off, account with an_gescon "N",
            ' non-emitted documents or tipork "W", and VAT-inclusive (et_scorpo "S") documents.
            If Not bFinale Then

                If Not OkTestata() Then Return False

                If Not bConai Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697699941406250L, "Modulo CONAI non disponibile.")))
                    Return False
                End If

                If dttEt_conto.Rows(0).Item("an_gescon").ToString = "N" Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697700183750000L, "Il cliente/fornitore indicato in testata, non ha attiva la gestione CONAI.")))
                    Return False
                End If

                If Not bDocEmesso Or (bDocEmesso And dttET.Rows(0).Item("et_tipork").ToString = "W") Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697700347187500L, "Gestione CONAI non attiva su questo tipo di documento.")))
                    Return False
                End If

                If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697700681250000L, "Gestione CONAI non disponibile su documenti di tipo iva compresa (scorporo).")))
                    Return False
                End If

            End If

            'Rilevazione di eventuali componenti CONAI già presenti nel corpo del documento sotto generazione.
            For Each drConai As DataRow In dttMOVCONA.Rows

                ' A body row whose ec_codart equals any detail article counts as an existing CONAI
                ' row; the scan stops at the first hit, so the question is asked at most once.
                If dttEC.Select("ec_codart = " & CStrSQL(drConai.Item("mma_codart"))).Length > 0 Then
                    If bFinale Then
                        accodamento = "YES"
                    Else
                        evnt = New SOLNONEXEventArgs("MSG_NOYES", oApp.Tr(Me, 128697702700000000L, "Nel corpo del documento sono presenti righe di articoli relativi al 'Dettaglio CONAI'. Tali righe verrano rimosse." & vbCrLf & vbCrLf & "Procedere?"))
                        Me.ThrowRemoteEvent(evnt)
                        ' Any answer but "YES" makes the method return False below without
                        ' changes.
                        accodamento = evnt.RetValue
                    End If
                    bTrovato = True
                    Exit For
                End If

            Next

            If bTrovato Then
                If accodamento = "YES" Then
                    ' Rows are deleted for every detail article, not only the one found;
                    ' AcceptChanges then drops them from dttEC, so they no longer show as pending
                    ' deletions.
                    For Each drConai As DataRow In dttMOVCONA.Rows
                        drMovConai = dttEC.Select("ec_codart = " & CStrSQL(drConai.Item("mma_codart")))
                        For nCont = 0 To drMovConai.Length - 1
                            drMovConai(nCont).Delete()
                        Next
                    Next
                    dttEC.AcceptChanges()
                Else
                    Return False
                End If
            End If

            ' One dttApp row per article, with total quantity plus min and max of mma_prezzo and
            ' mma_perescon. E.g. two detail rows for one article with quantities 3 and 5 and
            ' contribution 0.1 give QuantConai 8 and MinContrib = MaxContrib = 0.1.
            If Not oGroupBy.SOLNONEXGroupBy(dttMOVCONA, dttApp, "mma_codart, Sum(mma_quant) AS QuantConai, " & _
                                                            " Min(mma_prezzo) AS MinContrib, Max(mma_prezzo) AS MaxContrib, " & _
                                                            " Min(mma_prezval) AS MinContribv, Min(mma_perescon) AS MinPerescon, " & _
                                                            " Max(mma_perescon) AS MaxPerescon", "", "mma_codart") Then
                Return False
            End If
            ' An empty detail is not an error: True after an info message, writing no rows and
            ' skipping CalcolaTotali.
            If dttApp.Rows.Count = 0 Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("MSG_INFO", oApp.Tr(Me, 128697707109218750L, "Nessun articolo componente CONAI rilevato.")))
                Return True
            End If
            nCount = 0

            For Each drConai As DataRow In dttApp.Rows

                ' Differing min and max, e.g. 0.1 and 0.2, mean the same article carries two
                ' contributions; generation stops with False.
                If NTSCDec(drConai.Item("MinContrib")) <> NTSCDec(drConai.Item("MaxContrib")) Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697708830156250L, "Nel dettaglio CONAI è codificato l'articolo |" & drConai.Item("mma_codart").ToString & _
                                                                  "| più volte con contributi CONAI differenti. Entrare nel 'Dettaglio CONAI' e rettificare i contributi indicati.")))
                    Return False
                End If

                ' Exemption percentages are compared after ArrDbl to 2 decimals.
                If ArrDbl(NTSCDec(drConai.Item("MinPerescon")), 2) <> ArrDbl(NTSCDec(drConai.Item("MaxPerescon")), 2) Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128697709801093750L, "Nel dettaglio CONAI è codificato l'articolo |" & drConai.Item("mma_codart").ToString & _
                                                                  "| più volte con percentuali esenzioni differenti. Entrare nel 'Dettaglio CONAI' e rettificare le percentuali esenzione indicate.")))
                    Return False
                End If

                ' nCount counts only groups for which ScriviRigaDaConai returned True.
                If ScriviRigaDaConai(drConai) Then
                    nCount += 1
                End If

            Next

            CalcolaTotali()

            If Not bFinale Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("MSG_INFO", oApp.Tr(Me, 128697707497187500L, "|" & nCount.ToString & "| riga/e di componenti CONAI generate.")))
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, , oApp.InfoError))
            End If
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        Finally
            ' Empties the grouped table on every exit path.
            dttApp.Clear()
        End Try
    End Function

#End Region

End Class
