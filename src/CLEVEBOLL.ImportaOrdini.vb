' Imports a selection of orders, or of single order lines, into the document being edited, with
' its header in dttET and its body rows in dttEC, through the one function ImportaOrdini. The
' selection is first copied into a temporary table with uniform tt_ columns, so whole orders and
' single lines go through the same loop. Each order's locks can be checked first. Each selected
' entry then adds a free row, or loads the order header, copies it into or compares it with the
' document header, and writes the order lines through ScriviRigaOrd. Production orders going into
' a "T" document also write their linked commitments and work rows. After the loop, task
' validation, kit references, saldo updates, lock registration and totals follow in that order,
' and class flags such as bConsMultiEvasRigheOrdNote and bInImportRigheOrd are restored in
' Finally.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' With strTipo "T", dttOrd holds whole orders read through td_ columns; with any other value
    ''' it holds single order lines read through mo_ and xx_ columns. The function returns True when
    ''' the import finished or there was nothing to import, and False when a check, a user answer or
    ''' a data call stopped it. Exceptions go to GestError and are either rethrown or raised as a
    ''' remote event. dttOrd is declared ByRef but is only read here.
    ''' </summary>
    Public Overridable Function ImportaOrdini(ByVal strTipo As String, ByRef dttOrd As DataTable) As Boolean
        Dim bRigaAggiunta As Boolean = False
        Dim bScaricoLavFasi As Boolean = False
        Dim bQtaInEccesso As Boolean = False
        ' Holds the flag's value on entry so Finally can put it back after it is forced off for
        ' non-"R" imports.
        Dim bConsMultiEvasRigheOrdNoteOld As Boolean = bConsMultiEvasRigheOrdNote
        Dim bScaricoCLavAttivo As Boolean = False
        Dim bScaricoCLavRiga As Boolean = False
        Dim bStessoOrdine As Boolean = False
        Dim bMagimpDiverso As Boolean = False
        Dim bTipoBfReso As Boolean = False
        Dim bSaldaRiga As Boolean = False
        Dim bTaskOk As Boolean
        Dim bSaltaOrdine As Boolean

        Dim dQtaResidua As Decimal = 0
        Dim dQtaDaEvaImp As Decimal = 0
        Dim dRapportoEva As Decimal = 0
        Dim dTaskQtaRes As Decimal = 0
        Dim dTaskCostoRes As Decimal = 0
        Dim dTaskVal1 As Decimal = 0
        Dim dTaskVal2 As Decimal = 0
        Dim dTaskVal3 As Decimal = 0
        Dim dTaskVal4 As Decimal = 0
        Dim dTaskVal5 As Decimal = 0

        Dim rwOrdTaglie() As DataRow = Nothing
        Dim rwRigheT() As DataRow = Nothing
        Dim rwOrdini() As DataRow

        Dim dttTestaOrdini As New DataTable()
        Dim dttTemp As New DataTable()
        Dim dtImportv As New DataTable()
        Dim dttRigheOrdini As New DataTable()
        Dim dttRigheOrdiniTaglie As New DataTable()
        Dim dttImpegniProduzione As New DataTable()
        Dim dttLavorazioni As New DataTable()
        Dim dttGruppiOrd As New DataTable()

        Dim evArgs As NTSEventArgs = Nothing
        Dim oGroupBy As New CLEGROUPBY()

        Dim nI As Integer = 0
        Dim nJ As Integer
        Dim nNumeroPrec As Integer = 0
        Dim nAnnoPrec As Integer = 0
        Dim nModoEvasione As Integer = 1
        ' Despite the name, this holds the highest ec_riga already in the body before the import.
        ' The task checks after the loop use it to pick only the "T" rows added by this call.
        Dim nEc_pmtaskidBk As Integer = 0
        Dim nRigaT As Integer = 0
        ' -1 means the work reference has not been worked out yet. It is computed once, when the
        ' first order reaches that step, and then reused for every later line.
        Dim nRifCLav As Integer = -1
        Dim nRifCLavRiga As Integer = 0
        ' Stays -1 when the body is empty, so the later filter "ec_riga > -1" picks every row;
        ' otherwise it is the highest existing ec_riga.
        Dim nUltimaRiga As Integer = -1

        Dim strMsg As String = ""
        Dim strMsgTesta As String = ""
        Dim strTipoDoc As String = ""
        Dim strTipoPrec As String = ""
        Dim strSeriePrec As String = ""
        Dim strFlEvaSdaEva As String = ""
        Dim strLock As String = ""
        Dim strTaskid As String = ""
        Dim strGruppo As String = ""
        Dim strRilasciato As String = ""
        Dim strDarave As String = ""
        Dim strTipoReg As String = ""
        Dim strGestcosti As String = ""
        Dim strPrevgrup As String = ""

        Try
            ' Cleared here; it becomes True only when a later order has a different commitment
            ' warehouse and the user still confirms the import.
            bMantieniDatiDiTestata = False

            'Abbiamo qualche cliente/fornitore per caso con tipo bolla di reso?
            If ocldBase.ValCodiceDb(dttET.Rows(0).Item("et_tipobf").ToString(), strDittaCorrente, "TABTPBF", "N", "", dtImportv, "", "", "") Then
                ' Looks up the document's et_tipobf in TABTPBF. bTipoBfReso is True when that
                ' row's tb_tprofor is "S", and it later decides whether the order's tipobf may
                ' replace the document's when nIgnoraTipobfTestata1Ordine is -2.
                If dtImportv.Rows.Count > 0 AndAlso NTSCStr(dtImportv.Rows(0)("tb_tprofor")) = "S" Then
                    bTipoBfReso = True
                End If
            End If
            ' The table is emptied because later ValCodiceDb calls fill the same dtImportv again.
            dtImportv.Clear()
            dtImportv.Dispose()

            ' For every strTipo except "R", the note consolidation on multiple evasion is turned
            ' off for the whole import; Finally restores the saved value.
            If strTipo <> "R" Then
                bConsMultiEvasRigheOrdNoteOld = bConsMultiEvasRigheOrdNote
                bConsMultiEvasRigheOrdNote = False
            End If

            ' An empty selection is treated as success. Nothing in the document changes, and
            ' Finally still restores the flags.
            If dttOrd.Rows.Count = 0 Then
                'non esiste alcun ordine: interrompo l'acquisizione
                Return True
            End If

            ' Applies only when whole orders go into a document with no account yet. Comparing
            ' each order with the one before it is enough to prove that all share one account:
            ' with td_conto values 10, 10, 12 the check passes at nI = 1 and fails at nI = 2.
            If strTipo = "T" And NTSCInt(dttET.Rows(0).Item("et_conto")) = 0 And dttOrd.Rows.Count > 1 Then
                'controlliamo che tutti gli ordini siano dello stesso cliente
                For nI = 1 To dttOrd.Rows.Count - 1
                    If NTSCInt(dttOrd.Rows.Item(nI - 1).Item("td_conto")) <> NTSCInt(dttOrd.Rows.Item(nI).Item("td_conto")) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129584705401845703, "Gli ordini selezionati non sono intestati tutti allo stesso cliente/fornitore. Operazione interrotta.")))
                        Return False
                    End If
                Next
            End If

            ' The account and the tipobf come from the first order, since the check above made the
            ' accounts equal. OkTestata then checks the header as it now stands, and a failure
            ' stops the import.
            If strTipo = "T" And NTSCInt(dttET.Rows(0).Item("et_conto")) = 0 And dttOrd.Rows.Count > 0 Then

                'prendo il cliente dell'ordine (qualcunque, comunque uguale al massimo)
                dttET.Rows(0).Item("et_conto") = NTSCInt(dttOrd.Rows(0).Item("td_conto"))
                dttET.Rows(0).Item("et_tipobf") = NTSCInt(dttOrd.Rows(0).Item("td_tipobf")) 'buoni c/materiale

                'controllo il controllabile
                If Not OkTestata() Then
                    Return False
                End If

            End If

            ' bKitDaOrdini is read after the loop to decide whether AggRifKit must run, so it is
            ' cleared before any line is written.
            bKitDaOrdini = False

            nEc_pmtaskidBk = 0
            If dttEC.Rows.Count > 0 Then
                ' Sorting by ec_riga descending and taking row 0 gives the highest row number
                ' already present.
                nEc_pmtaskidBk = NTSCInt(dttEC.Select("", "ec_riga DESC")(0).Item("ec_riga"))
            End If

            ' The normalized selection table has the order key (type, year, series, number, line),
            ' the quantity to evade, the evade/close flag, 24 size quantities tt_quadaeva01 to
            ' tt_quadaeva24, and the article and phase. Both input shapes are mapped onto it.
            dttTemp.Columns.Clear()
            dttTemp.Columns.Add("tt_tipork", GetType(String))
            dttTemp.Columns.Add("tt_anno", GetType(Integer))
            dttTemp.Columns.Add("tt_serie", GetType(String))
            dttTemp.Columns.Add("tt_numero", GetType(Integer))
            dttTemp.Columns.Add("tt_riga", GetType(Integer))
            dttTemp.Columns.Add("tt_quadaeva", GetType(Decimal))
            dttTemp.Columns.Add("tt_flevasdaeva", GetType(String))
            For nI = 1 To 24
                dttTemp.Columns.Add("tt_quadaeva" & nI.ToString("00"), GetType(Decimal))
            Next
            dttTemp.Columns.Add("tt_codart", GetType(String))
            dttTemp.Columns.Add("tt_fase", GetType(Integer))

            For Each rwOrdSel As DataRow In dttOrd.Rows
                dttTemp.Rows.Add(dttTemp.NewRow())
                With dttTemp.Rows(dttTemp.Rows.Count - 1)
                    If strTipo = "T" Then
                        !tt_tipork = rwOrdSel!td_tipork
                        !tt_anno = rwOrdSel!td_anno
                        !tt_serie = rwOrdSel!td_serie
                        !tt_numero = rwOrdSel!td_numord
                        !tt_riga = 0
                        !tt_quadaeva = 0
                        !tt_flevasdaeva = "C"
                        !tt_codart = ""
                        !tt_fase = 0
                        For nI = 1 To 24
                            dttTemp.Rows(dttTemp.Rows.Count - 1)("tt_quadaeva" & nI.ToString("00")) = 0
                        Next
                    Else
                        !tt_tipork = rwOrdSel!mo_tipork
                        !tt_anno = rwOrdSel!mo_anno
                        !tt_serie = rwOrdSel!mo_serie
                        !tt_numero = rwOrdSel!mo_numord
                        !tt_riga = rwOrdSel!mo_riga
                        !tt_quadaeva = rwOrdSel!xx_quadaeva
                        !tt_flevasdaeva = rwOrdSel!xx_flevasdaeva
                        !tt_codart = rwOrdSel!mo_codart
                        !tt_fase = rwOrdSel!mo_fase
                        ' The presence of xx_quadaeva01 is taken to mean that all 24 size columns
                        ' exist. Without it, every size quantity is set to 0.
                        If dttOrd.Columns.Contains("xx_quadaeva01") Then
                            For nI = 1 To 24
                                dttTemp.Rows(dttTemp.Rows.Count - 1)("tt_quadaeva" & nI.ToString("00")) = rwOrdSel("xx_quadaeva" & nI.ToString("00"))
                            Next
                        Else
                            For nI = 1 To 24
                                dttTemp.Rows(dttTemp.Rows.Count - 1)("tt_quadaeva" & nI.ToString("00")) = 0
                            Next
                        End If
                    End If
                End With
            Next
            ' Committing the rows leaves them all Unchanged before they are grouped and selected.
            dttTemp.AcceptChanges()

            ' A value of 0 skips lock checks. Otherwise entries are grouped by order key so that
            ' each order is checked once. With -1 the lock is only reported and the import
            ' continues; with 1 the import is cancelled and bDocumentLockNoSave is set. Any other
            ' nonzero value checks without warning or stopping.
            If nControllaConcorrenzaOggetti <> 0 Then
                If Not oGroupBy.NTSGroupBy(dttTemp, dttGruppiOrd, "tt_tipork, tt_anno, tt_serie, tt_numero", "", "tt_tipork, tt_anno, tt_serie, tt_numero") Then
                    Return False
                End If
                For Each rwGruppo As DataRow In dttGruppiOrd.Rows
                    DocumentLockCheck(rwGruppo!tt_tipork.ToString, NTSCInt(rwGruppo!tt_anno), rwGruppo!tt_serie.ToString, NTSCInt(rwGruppo!tt_numero), 0, strLock)
                    If strLock.Trim <> "" Then
                        If nControllaConcorrenzaOggetti = -1 Then
                            ThrowRemoteEvent(New NTSEventArgs("", strLock & vbCrLf & oApp.Tr(Me, 129179691597675781, "Potrebbe non essere possibile salvare il documento in apertura se il primo operatore apporterà delle modifiche." & vbCrLf & "Diversamente se modifichiamo il documento sarà il primo operatore a perdere il lavoro svolto.")))
                        End If
                        If nControllaConcorrenzaOggetti = 1 Then
                            bDocumentLockNoSave = True
                            ThrowRemoteEvent(New NTSEventArgs("", strLock & vbCrLf & oApp.Tr(Me, 129179691578652344, "Importazione ordini annullata.")))
                            Return False
                        End If
                    End If
                Next
            End If

            ' nUltimaRiga is taken after the lock checks, so a cancelled import leaves it unused.
            If dttEC.Rows.Count > 0 Then nUltimaRiga = NTSCInt(dttEC.Select("", "ec_riga DESC")(0)!ec_riga)

            ' Only with the EreditaRiferimentiChiamata option on does the code find out whether
            ' every selected entry belongs to one order. bStessoOrdine then allows et_codchia to
            ' be copied from the order header; with the option off it stays False.
            If CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "EreditaRiferimentiChiamata", "0", " ", "0")) Then
                ' When the current document is of type "T", only entries with tt_tipork 'H' are
                ' considered, which is the same filter the main loop uses.
                rwOrdini = dttTemp.Select(IIf(dttET.Rows(0)!et_tipork.ToString = "T", " tt_tipork = 'H'", "").ToString, "tt_tipork, tt_anno, tt_serie, tt_numero")
                bStessoOrdine = True
                If rwOrdini.Length > 1 Then
                    For nJ = 1 To rwOrdini.Length - 1
                        ' Every entry is compared with the first one. Type and series are compared
                        ' without regard to case, year and number as text. One difference is
                        ' enough to clear bStessoOrdine.
                        If rwOrdini(nJ)!tt_tipork.ToString.ToUpper <> rwOrdini(0)!tt_tipork.ToString.ToUpper Or _
                           rwOrdini(nJ)!tt_anno.ToString <> rwOrdini(0)!tt_anno.ToString Or _
                           rwOrdini(nJ)!tt_serie.ToString.ToUpper <> rwOrdini(0)!tt_serie.ToString.ToUpper Or _
                           rwOrdini(nJ)!tt_numero.ToString <> rwOrdini(0)!tt_numero.ToString Then
                            bStessoOrdine = False
                            Exit For
                        End If
                    Next
                End If
            End If

            ' The sort on the full key keeps the lines of one order next to each other. The
            ' "previous" key variables depend on this order to notice when a new order starts: the
            ' block warning, the transfer prompt and the header message all appear once per order.
            For Each rwOrd As DataRow In dttTemp.Select(IIf(dttET.Rows(0)!et_tipork.ToString = "T", " tt_tipork = 'H'", "").ToString, "tt_tipork, tt_anno, tt_serie, tt_numero, tt_riga")
                bRigaAggiunta = False
                ' An order number of 0 marks an entry that is not tied to an order. A body row is
                ' built straight from the tt_ fields, with the quantity to evade used for both
                ' colli and quant.
                If NTSCInt(rwOrd!tt_numero) = 0 Then
                    dttEC.Rows.Add(dttEC.NewRow())
                    bRigaAggiunta = True
                    bInImportRigheOrd = True
                    With dttEC.Rows(dttEC.Rows.Count - 1)
                        !codditt = "."
                        !codditt = strDittaCorrente
                        bInImportRigheOrd = False
                        !ec_codart = rwOrd!tt_codart
                        !ec_fase = rwOrd!tt_fase
                        !ec_colli = rwOrd!tt_quadaeva
                        !ec_quant = rwOrd!tt_quadaeva
                        bInImportRigheOrd = True
                        ' The row is marked with ec_stasino "N" only when the flag is "S" and the
                        ' quantity is zero; in every other case it gets "S".
                        If rwOrd!tt_flevasdaeva.ToString = "S" And NTSCDec(rwOrd!tt_quadaeva) = 0 Then
                            !ec_stasino = "N"
                        Else
                            !ec_stasino = "S"
                        End If
                    End With
                    ' RecordSalva validates the new row. If it refuses, only that row is deleted
                    ' and the import stops; rows added earlier in this call stay in dttEC.
                    If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
                        dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                        Return False
                    End If
                    ' Clearing bRigaAggiunta after a successful save stops the Catch block from
                    ' deleting a row that is already valid.
                    bRigaAggiunta = False
                    bInImportRigheOrd = False
                Else
                    ' Loads the header of the order into dttTestaOrdini. If this fails, the whole
                    ' import stops with False rather than skipping the order.
                    If Not oCldBoll.GetTestord(strDittaCorrente, rwOrd!tt_tipork.ToString, NTSCInt(rwOrd!tt_anno), rwOrd!tt_serie.ToString, NTSCInt(rwOrd!tt_numero), dttTestaOrdini) Then
                        Return False
                    End If

                    ' For a "T" document with bTMclav and bTerzista set, each new order number
                    ' brings a prompt for the transfer commitment number. The prompt repeats until
                    ' the reply converts to a value above zero. Only the number is compared here,
                    ' and bTerzista may itself be recomputed further down from the first order's
                    ' header.
                    If bTMclav And dttET.Rows(0)!et_tipork.ToString = "T" And nNumeroPrec <> NTSCInt(rwOrd!tt_numero) And bTerzista Then
                        Do
                            evArgs = New NTSEventArgs("INPUTBOX", oApp.Tr(Me, 128705501011562500, "Inserire il numero dell'Impegno di Trasferimento. (Ordine di produzione n°: |" & rwOrd!tt_numero.ToString & " " & rwOrd!tt_serie.ToString & "|)"))
                            ThrowRemoteEvent(evArgs)
                            lTmNumIT = NTSCInt(evArgs.RetValue)
                        Loop Until IsNumeric(lTmNumIT) And lTmNumIT > 0
                    End If

                    ' The blocked-order warning is raised when any part of the key differs from
                    ' the previous entry and td_blocco is not "N". It is only a notice: the order
                    ' is still evaded.
                    If bSegnalaEvasioneOrdBloccati Then
                        If strTipoPrec <> rwOrd!tt_tipork.ToString Or nAnnoPrec <> NTSCInt(rwOrd!tt_anno) Or strSeriePrec <> rwOrd!tt_serie.ToString Or nNumeroPrec <> NTSCInt(rwOrd!tt_numero) Then
                            If dttTestaOrdini.Rows(0)!td_blocco.ToString <> "N" Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128705506979843750, "Attenzione! Ordine n° |" & NTSCInt(rwOrd!tt_numero) & IIf(rwOrd!tt_serie.ToString = " ", "", "/" & rwOrd!tt_serie.ToString).ToString & "| con blocco |" & DescrBlocco(dttTestaOrdini.Rows(0)!td_blocco.ToString) & "| indicato in testata. Si procede alla sua evasione.")))
                            End If
                        End If
                    End If

                    ' Stores the current order key; the checks above compare the next entry
                    ' against it.
                    strTipoPrec = rwOrd!tt_tipork.ToString
                    nAnnoPrec = NTSCInt(rwOrd!tt_anno)
                    strSeriePrec = rwOrd!tt_serie.ToString
                    nNumeroPrec = NTSCInt(rwOrd!tt_numero)

                    ' The label is used only inside user messages. A type not listed here keeps
                    ' the label of the previous order, or the empty initial value.
                    Select Case strTipoPrec
                        Case "#"
                            strTipoDoc = "IMPEGNO DI COMMESSA"
                        Case "R"
                            strTipoDoc = "IMPEGNO CLIENTE"
                        Case "O"
                            strTipoDoc = "ORDINE FORNITORE"
                        Case "Q"
                            strTipoDoc = "PREVENTIVO"
                        Case "H"
                            strTipoDoc = "ORDINE DI PRODUZIONE"
                        Case "Y"
                            strTipoDoc = "IMPEGNO DI PRODUZIONE"
                        Case "X"
                            strTipoDoc = "IMPEGNO DI TRASFERIMENTO"
                    End Select

                    ' An empty body means this is the first order. Its header fills the document
                    ' header. For every later order the two headers are compared and the user
                    ' decides.
                    If dttEC.Rows.Count = 0 Then
                        With dttTestaOrdini.Rows(0)
                            strMsgTesta = oApp.Tr(Me, 128734887941823839, "Attenzione! I seguenti campi del |" & strTipoDoc & "| serie '|" & !td_serie.ToString & "|' numero |" & !td_numord.ToString & "| differiscono dal documento corrente:" & vbCrLf & vbCrLf)
                            strMsg = ""
                            ' When the exemption code is not carried over, a different td_codese
                            ' needs confirmation. Answering NO skips this selection entry: no
                            ' header field is copied and none of its lines are imported.
                            If Not bRiportaCodeseInEvasione Then
                                If NTSCInt(!td_codese) <> NTSCInt(dttET.Rows(0)!et_codese) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128581071120781250, "- Codice esenzione |" & NTSCInt(!td_codese).ToString & "|" & vbCrLf)
                                End If
                                If strMsg <> "" Then
                                    strMsg = strMsgTesta & strMsg & vbCrLf & oApp.Tr(Me, 128706345495937500, "Forzare l'inserimento dell'|" & strTipoDoc & "|?")
                                    evArgs = New NTSEventArgs("MSG_YESNO", strMsg)
                                    ThrowRemoteEvent(evArgs)
                                    If evArgs.RetValue = "NO" Then
                                        strMsg = ""
                                        Continue For
                                    End If
                                End If
                            End If
                            strMsg = ""

                            ' With 0 the order's tipobf always replaces the document's. With -2 it
                            ' does so only when the document's tipobf is not a return type. Any
                            ' other value keeps the document's tipobf.
                            Select Case nIgnoraTipobfTestata1Ordine
                                Case 0
                                    If NTSCInt(dttET.Rows(0)!et_tipobf) <> NTSCInt(!td_tipobf) Then dttET.Rows(0)!et_tipobf = !td_tipobf
                                Case -2
                                    If Not bTipoBfReso Then
                                        If NTSCInt(dttET.Rows(0)!et_tipobf) <> NTSCInt(!td_tipobf) Then dttET.Rows(0)!et_tipobf = !td_tipobf
                                    End If
                            End Select

                            If bRiportaCambio1Ord Then dttET.Rows(0)!et_cambio = !td_cambio
                            dttET.Rows(0)!et_flspinc = !td_flspinc

                            ' The payment code is taken only when the order has one and is in the
                            ' same account as the document. The due date is then recalculated,
                            ' unless the TABPAGA row has tb_decpaga equal to 4, in which case the
                            ' order's own td_datapag is kept.
                            If NTSCInt(!td_codpaga) > 0 And NTSCInt(!td_conto) = NTSCInt(dttET.Rows(0)!et_conto) Then
                                If NTSCInt(dttET.Rows(0)!et_codpaga) <> NTSCInt(!td_codpaga) Then dttET.Rows(0)!et_codpaga = !td_codpaga
                                dttET.Rows(0)!et_datapag = CalcolaDataScadenza(NTSCStr(dttET.Rows(0)!et_tipork), NTSCStr(dttET.Rows(0)!et_datpar), NTSCDate(dttET.Rows(0)!et_datdoc).ToShortDateString)
                                oCldBoll.ValCodiceDb(NTSCStr(dttET.Rows(0)!et_codpaga), strDittaCorrente, "TABPAGA", "N", "", dtImportv, "", "", "")
                                If dtImportv.Rows.Count > 0 Then
                                    If NTSCInt(dtImportv.Rows(0)!tb_decpaga) = 4 Then dttET.Rows(0)!et_datapag = !td_datapag
                                End If
                            End If

                            dttET.Rows(0)!et_coddest = !td_coddest
                            ' And binds tighter than Or, so this reads as bNew Or Not
                            ' bBloccaAgente1. A new document always takes the agent, and an
                            ' existing one does so only when bBloccaAgente1 is off.
                            If bNew Or Not bNew And Not bBloccaAgente1 Then
                                If NTSCInt(dttET.Rows(0)!et_codagen) <> NTSCInt(!td_codagen) Then dttET.Rows(0)!et_codagen = !td_codagen
                            End If
                            If NTSCInt(dttET.Rows(0)!et_listino) <> NTSCInt(!td_listino) Then dttET.Rows(0)!et_listino = !td_listino
                            If NTSCInt(dttET.Rows(0)!et_controp) <> NTSCInt(!td_controp) Then dttET.Rows(0)!et_controp = !td_controp
                            dttET.Rows(0)!et_scont1 = !td_scont1
                            dttET.Rows(0)!et_scont2 = !td_scont2
                            dttET.Rows(0)!et_scopag = !td_scopag
                            If bRiportaCodeseInEvasione Then dttET.Rows(0)!et_codese = !td_codese

                            ' The first and second warehouse are copied only when the order has a
                            ' nonzero value that differs from the document's, and not at all when
                            ' bIgnoraMagTestata1Ordine is set.
                            If Not bIgnoraMagTestata1Ordine Then
                                If NTSCInt(!td_magaz) <> 0 And NTSCInt(dttET.Rows(0)!et_magaz) <> NTSCInt(!td_magaz) Then dttET.Rows(0)!et_magaz = !td_magaz
                                If NTSCInt(!td_magaz2) <> 0 And NTSCInt(dttET.Rows(0)!et_magaz2) <> NTSCInt(!td_magaz2) Then dttET.Rows(0)!et_magaz2 = !td_magaz2
                            End If

                            ' A production commitment ("Y") evaded into a "Z" or "W" document
                            ' clears et_magimp, and the order's commitment warehouse becomes the
                            ' document's first warehouse. The causale comes from TABTPBF:
                            ' tb_tcauscap when tb_new506 is "S", otherwise nPeacScapro. With no
                            ' TABTPBF row, the causale is left unchanged.
                            If !td_tipork.ToString = "Y" And (dttET.Rows(0)!et_tipork.ToString = "Z" Or dttET.Rows(0)!et_tipork.ToString = "W") Then
                                dttET.Rows(0)!et_magimp = 0
                                If NTSCInt(!td_magimp) > 0 And NTSCInt(dttET.Rows(0)!et_magaz) <> NTSCInt(!td_magimp) Then
                                    If Not bIgnoraMagTestata1Ordine Then dttET.Rows(0)!et_magaz = !td_magimp
                                End If
                                oCldBoll.ValCodiceDb(dttET.Rows(0)!et_tipobf.ToString, strDittaCorrente, "TABTPBF", "N", "", dtImportv, "", "", "")
                                If dtImportv.Rows.Count > 0 Then
                                    If dtImportv.Rows(0)!tb_new506.ToString = "S" Then
                                        dttET.Rows(0)!et_causale = dtImportv.Rows(0)!tb_tcauscap
                                    Else
                                        dttET.Rows(0)!et_causale = nPeacScapro
                                    End If
                                End If
                                dtImportv.Clear()
                            Else
                                ' In the other cases the commitment warehouse is copied when it is
                                ' nonzero and different, unless bIgnoraMagTestata1Ordine is set.
                                If NTSCInt(!td_magimp) <> 0 And NTSCInt(dttET.Rows(0)!et_magimp) <> NTSCInt(!td_magimp) And Not bIgnoraMagTestata1Ordine Then dttET.Rows(0)!et_magimp = !td_magimp
                            End If

                            ' bTerzista is recomputed from the commitment warehouse just copied.
                            ' It feeds the transfer-number prompt for the orders that follow.
                            If dttET.Rows(0)!et_tipork.ToString = "T" Then bTerzista = oCleComm.IsTerzista(strDittaCorrente, NTSCInt(dttET.Rows(0)!et_magimp.ToString))

                            dttET.Rows(0)!et_speaccv = !td_speaccv
                            ' The currency amounts of the accessory and packaging charges are
                            ' always copied. The local amounts are copied only when the document
                            ' has no currency (et_valuta 0) or the currency amount is 0.
                            If NTSCInt(dttET.Rows(0)!et_valuta) = 0 Or NTSCDec(dttET.Rows(0)!et_speaccv) = 0 Then dttET.Rows(0)!et_speacc = !td_speacc
                            dttET.Rows(0)!et_speimbv = !td_speimbv
                            If NTSCInt(dttET.Rows(0)!et_valuta) = 0 Or NTSCDec(dttET.Rows(0)!et_speimbv) = 0 Then dttET.Rows(0)!et_speimb = !td_speimb
                            ' Amounts already paid and the rounding discount are copied only when
                            ' their own option is on; otherwise they are set to 0.
                            dttET.Rows(0)!et_pagatov = NTSCDec(IIf(bRiportaIncassato1Ord, !td_pagatov, 0))
                            dttET.Rows(0)!et_pagato = NTSCDec(IIf(bRiportaIncassato1Ord, !td_pagato, 0))
                            dttET.Rows(0)!et_abbuonov = NTSCDec(IIf(bRiportaAbbuono1Ord, !td_abbuonov, 0))
                            dttET.Rows(0)!et_abbuono = NTSCDec(IIf(bRiportaAbbuono1Ord, !td_abbuono, 0))
                            dttET.Rows(0)!et_vettor = !td_vettor
                            dttET.Rows(0)!et_vettor2 = !td_vettor2
                            dttET.Rows(0)!et_acuradi = !td_acuradi
                            dttET.Rows(0)!et_porto = !td_porto
                            dttET.Rows(0)!et_annotco = !td_annotco
                            dttET.Rows(0)!et_codstag = !td_codstag
                            dttET.Rows(0)!et_codcfam = !td_codcfam
                            dttET.Rows(0)!et_coddest2 = !td_coddest2
                            dttET.Rows(0)!et_codagen2 = !td_codagen2
                            ' Reference and notes are filled from the order only when the document
                            ' field is blank, so text the user already typed is kept.
                            If NTSCStr(dttET.Rows(0)!et_riferim).Trim = "" Then dttET.Rows(0)!et_riferim = NTSCStr(!td_riferim)
                            If NTSCStr(dttET.Rows(0)!et_note).Trim = "" Then dttET.Rows(0)!et_note = NTSCStr(!td_note)
                            dttET.Rows(0)!et_commeca = !td_commeca
                            dttET.Rows(0)!et_subcommeca = !td_subcommeca
                            dttET.Rows(0)!et_codaspe = !td_codaspe
                            dttET.Rows(0)!et_aspetto = !td_aspetto
                            dttET.Rows(0)!et_caustra = !td_caustra
                            dttET.Rows(0)!et_codcena = !td_codcena
                            dttET.Rows(0)!et_coddivi = !td_coddivi
                            dttET.Rows(0)!et_codcli = !td_codcli
                            ' Bank coordinates are copied unless
                            ' bNonRiportareAbiCabBancaInEvasione is set.
                            If Not bNonRiportareAbiCabBancaInEvasione Then
                                dttET.Rows(0)!et_abi = !td_abi
                                dttET.Rows(0)!et_cab = !td_cab
                                dttET.Rows(0)!et_banc1 = NTSCStr(!td_banc1)
                                dttET.Rows(0)!et_banc2 = NTSCStr(!td_banc2)
                                dttET.Rows(0)!et_codbanc = !td_codbanc
                            End If
                            dttET.Rows(0)!et_contfatt = !td_contfatt
                            If bStessoOrdine Then dttET.Rows(0)!et_codchia = !td_codchia
                            dttET.Rows(0)!et_cup = !td_cup
                            dttET.Rows(0)!et_cig = !td_cig
                            dttET.Rows(0)!et_riferimpa = !td_riferimpa
                        End With

                        ' OkTestata runs after all header fields are copied. If the merged header
                        ' is rejected, the import stops with False.
                        If Not OkTestata() Then
                            Return False
                        End If
                    Else
                        ' For later orders the document header is not overwritten. Differences are
                        ' gathered into one message, and the user either accepts the order with
                        ' the current header or skips it.
                        With dttTestaOrdini.Rows(0)
                            strMsgTesta = oApp.Tr(Me, 128705520786718750, "Attenzione! I seguenti campi del |" & strTipoDoc & "| serie '|" & !td_serie.ToString & "|' numero |" & !td_numord.ToString & "| differiscono dal documento corrente:" & vbCrLf & vbCrLf)
                            strMsg = ""
                            If NTSCDec(!td_scont1) <> NTSCDec(dttET.Rows(0)!et_scont1) Then
                                strMsg = strMsg & oApp.Tr(Me, 128581679715156250, "- Sconto 1 di testata |" & NTSCDec(!td_scont1).ToString(oApp.FormatSconti) & "%|" & vbCrLf)
                            End If
                            If NTSCDec(!td_scont2) <> NTSCDec(dttET.Rows(0)!et_scont2) Then
                                strMsg = strMsg & oApp.Tr(Me, 128581679729687500, "- Sconto 2 di testata |" & NTSCDec(!td_scont2).ToString(oApp.FormatSconti) & "%|" & vbCrLf)
                            End If
                            ' A document with no payment code silently takes the order's code. An
                            ' order with payment code 0 is never reported as different.
                            If NTSCInt(!td_codpaga) <> NTSCInt(dttET.Rows(0)!et_codpaga) Then
                                If NTSCInt(dttET.Rows(0)!et_codpaga) = 0 And NTSCInt(!td_codpaga) <> 0 Then
                                    dttET.Rows(0)!et_codpaga = NTSCInt(!td_codpaga)
                                Else
                                    If NTSCInt(!td_codpaga) <> 0 Then
                                        strMsg = strMsg & oApp.Tr(Me, 128734889413257839, "- Codice pagamento |" & NTSCInt(!td_codpaga).ToString & "|" & vbCrLf)
                                    End If
                                End If
                            End If
                            ' A tipobf difference is reported unless nIgnoraTipobfTestata1Ordine
                            ' is -2 and the document's tipobf is a return type.
                            If nIgnoraTipobfTestata1Ordine <> -2 Or Not bTipoBfReso Then
                                If NTSCInt(!td_tipobf) <> NTSCInt(dttET.Rows(0)!et_tipobf) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128734889472537839, "- Codice tipo Bolla/Fattura |" & NTSCInt(!td_tipobf).ToString & "|" & vbCrLf)
                                End If
                            End If
                            If NTSCInt(!td_scopag) <> NTSCInt(dttET.Rows(0)!et_scopag) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889538993839, "- Sconto pagamento |" & NTSCInt(!td_scopag).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_codagen) <> NTSCInt(dttET.Rows(0)!et_codagen) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889603265839, "- Codice agente |" & NTSCInt(!td_codagen).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_codagen2) <> NTSCInt(dttET.Rows(0)!et_codagen2) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889676117839, "- Codice subagente |" & NTSCInt(!td_codagen2).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_codese) <> NTSCInt(dttET.Rows(0)!et_codese) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889740233839, "- Codice esenzione |" & NTSCInt(!td_codese).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_magaz) <> NTSCInt(dttET.Rows(0)!et_magaz) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889809653839, "- Codice 1° magazzino |" & NTSCInt(!td_magaz).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_magaz2) <> NTSCInt(dttET.Rows(0)!et_magaz2) Then
                                strMsg = strMsg & oApp.Tr(Me, 128734889868933839, "- Codice 2° magazzino |" & NTSCInt(!td_magaz2).ToString & "|" & vbCrLf)
                            End If
                            ' The commitment warehouse is compared except for a "Y" order going
                            ' into a "Z" or "W" document, where the first-order branch cleared it
                            ' on purpose. A difference sets bMagimpDiverso, which is not cleared
                            ' again for the rest of the import.
                            If Not (!td_tipork.ToString = "Y" And (dttET.Rows(0)!et_tipork.ToString = "Z" Or dttET.Rows(0)!et_tipork.ToString = "W")) Then
                                If NTSCInt(!td_magimp) <> NTSCInt(dttET.Rows(0)!et_magimp) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128734889887341839, "- Codice magazzino impegni |" & NTSCInt(!td_magimp).ToString & "|" & vbCrLf)
                                    bMagimpDiverso = True
                                End If
                            End If
                            ' Job and sub-job codes are compared only when bNoMsgCommessaDiversa
                            ' is True.
                            If bNoMsgCommessaDiversa Then
                                If NTSCInt(!td_commeca) <> NTSCInt(dttET.Rows(0)!et_commeca) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128700021577500000, "- Codice commessa |" & NTSCInt(!td_commeca).ToString & "|" & vbCrLf)
                                End If
                                If NTSCStr(!td_subcommeca) <> NTSCStr(dttET.Rows(0)!et_subcommeca) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128700021911875000, "- Codice sub-commessa |" & NTSCStr(!td_subcommeca) & "|" & vbCrLf)
                                End If
                            End If
                            ' The first destination counts as a difference only when
                            ' bEvadendoRiportaSempreDatiTrasp is 0. With -1 or 1 it is overwritten
                            ' further down instead.
                            If bEvadendoRiportaSempreDatiTrasp = 0 Then
                                If NTSCInt(!td_coddest) <> NTSCInt(dttET.Rows(0)!et_coddest) Then
                                    strMsg = strMsg & oApp.Tr(Me, 128581684888906250, "- Codice 1° destinazione |" & NTSCInt(!td_coddest).ToString & "|" & vbCrLf)
                                End If
                            End If
                            If NTSCInt(!td_coddest2) <> NTSCInt(dttET.Rows(0)!et_coddest2) Then
                                strMsg = strMsg & oApp.Tr(Me, 128581685136562500, "- Codice 2° destinazione |" & NTSCInt(!td_coddest2).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_codcena) <> NTSCInt(dttET.Rows(0)!et_codcena) Then
                                strMsg = strMsg & oApp.Tr(Me, 128700021042187500, "-  Codice centro C.A. |" & NTSCInt(!td_codcena).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_coddivi) <> NTSCInt(dttET.Rows(0)!et_coddivi) Then
                                strMsg = strMsg & oApp.Tr(Me, 129446833335126953, "-  Codice divisione C.A. |" & NTSCInt(!td_coddivi).ToString & "|" & vbCrLf)
                            End If
                            If NTSCInt(!td_codcli) <> NTSCInt(dttET.Rows(0)!et_codcli) Then
                                strMsg = strMsg & oApp.Tr(Me, 129446833348330078, "-  Codice cliente C.A. |" & NTSCInt(!td_codcli).ToString & "|" & vbCrLf)
                            End If
                            ' NO skips this entry and all its lines. YES keeps the document
                            ' header, and if the commitment warehouse differed,
                            ' bMantieniDatiDiTestata is set.
                            If strMsg <> "" Then
                                strMsg = strMsgTesta & strMsg & vbCrLf & oApp.Tr(Me, 128706363720937500, "Forzare l'inserimento dell'|" & strTipoDoc & "| mantenendo i dati di testata presenti nel documento?")
                                evArgs = New NTSEventArgs("MSG_YESNO", strMsg)
                                ThrowRemoteEvent(evArgs)
                                If evArgs.RetValue = "NO" Then
                                    strMsg = ""
                                    bMantieniDatiDiTestata = False
                                    Continue For
                                End If
                                If bMagimpDiverso Then bMantieniDatiDiTestata = True
                            End If
                            strMsg = ""

                            ' CUP, CIG and the public administration order reference cannot be
                            ' overridden. Any mismatch is only reported, and the entry is skipped
                            ' without a question.
                            If NTSCStr(!td_cup) <> NTSCStr(dttET.Rows(0)!et_cup) Then
                                strMsg = strMsg & oApp.Tr(Me, 130471197067691756, "- Codice CUP |" & NTSCStr(!td_cup).ToString & "|" & vbCrLf)
                            End If
                            If NTSCStr(!td_cig) <> NTSCStr(dttET.Rows(0)!et_cig) Then
                                strMsg = strMsg & oApp.Tr(Me, 130471197083727410, "- Codice CIG |" & NTSCStr(!td_cig).ToString & "|" & vbCrLf)
                            End If
                            If NTSCStr(!td_riferimpa) <> NTSCStr(dttET.Rows(0)!et_riferimpa) Then
                                strMsg = strMsg & oApp.Tr(Me, 130471197224177130, "- Riferimento ordine P.A. |" & NTSCStr(!td_riferimpa).ToString & "|" & vbCrLf)
                            End If
                            If strMsg <> "" Then
                                ThrowRemoteEvent(New NTSEventArgs("", strMsgTesta & strMsg & vbCrLf & oApp.Tr(Me, 130471198248351536, "La riga non verra acquisita")))
                                Continue For
                            End If
                            strMsg = ""

                            ' With -1, transport data and the first destination are always copied
                            ' from this order. With 1, the agent, the exemption code, the
                            ' reference and the second carrier are copied too. This happens even
                            ' though the user chose to keep the header.
                            If bEvadendoRiportaSempreDatiTrasp = -1 Or bEvadendoRiportaSempreDatiTrasp = 1 Then
                                dttET.Rows(0)!et_caustra = !td_caustra
                                dttET.Rows(0)!et_codaspe = !td_codaspe
                                dttET.Rows(0)!et_aspetto = !td_aspetto
                                dttET.Rows(0)!et_vettor = !td_vettor
                                dttET.Rows(0)!et_acuradi = !td_acuradi
                                dttET.Rows(0)!et_porto = !td_porto
                                dttET.Rows(0)!et_coddest = !td_coddest
                                If bEvadendoRiportaSempreDatiTrasp = 1 Then
                                    dttET.Rows(0)!et_codagen = !td_codagen
                                    dttET.Rows(0)!et_codese = !td_codese
                                    dttET.Rows(0)!et_riferim = NTSCStr(!td_riferim)
                                    dttET.Rows(0)!et_vettor2 = !td_vettor2
                                End If
                            End If
                        End With
                    End If

                    ' bNoAttribRifCLav forces reference 0. Otherwise CheckScaricoLavorazione is
                    ' tried first, and only if it returns 0 is CheckScaricoCLavAttivo tried; a
                    ' nonzero result from that call marks the active reference with
                    ' bScaricoCLavAttivo.
                    If nRifCLav = -1 Then
                        If bNoAttribRifCLav Then
                            nRifCLav = 0
                        Else
                            nRifCLav = CheckScaricoLavorazione(bScaricoLavFasi)
                            If nRifCLav = 0 Then
                                nRifCLav = CheckScaricoCLavAttivo()
                                If nRifCLav <> 0 Then bScaricoCLavAttivo = True
                            End If
                        End If
                    End If

                    ' Loads the order lines and their size rows for the selected line (tt_riga). A
                    ' failed load or an empty result skips this entry without a message.
                    If Not oCldBoll.GetMovord(strDittaCorrente, rwOrd!tt_tipork.ToString, NTSCInt(rwOrd!tt_anno), rwOrd!tt_serie.ToString, NTSCInt(rwOrd!tt_numero), NTSCInt(rwOrd!tt_riga), dttRigheOrdini, dttRigheOrdiniTaglie) Then Continue For
                    If dttRigheOrdini.Rows.Count = 0 Then Continue For

                    bSaltaOrdine = False
                    For Each rwMov As DataRow In dttRigheOrdini.Rows
                        If dttET.Rows(0)!et_tipork.ToString = "W" Then
                            ' For "W" documents the residual also subtracts mo_quapre. With
                            ' mo_quant 10, mo_quaeva 3 and mo_quapre 2, the residual is 5 for "W"
                            ' and 7 for any other type.
                            dQtaResidua = NTSCDec(rwMov!mo_quant) - NTSCDec(rwMov!mo_quaeva) - NTSCDec(rwMov!mo_quapre)
                        Else
                            dQtaResidua = NTSCDec(rwMov!mo_quant) - NTSCDec(rwMov!mo_quaeva)
                        End If
                        bQtaInEccesso = False
                        ' Residual and requested quantity are compared after ArrDbl with 3
                        ' decimals. Equal values close the line. A larger request marks it as
                        ' excess: with residual 7, a request of 5 neither closes it nor exceeds,
                        ' while a request of 9 sets bQtaInEccesso.
                        If ArrDbl(dQtaResidua, 3) <> ArrDbl(NTSCDec(rwOrd!tt_quadaeva), 3) Then
                            bSaldaRiga = False
                            If ArrDbl(dQtaResidua, 3) < ArrDbl(NTSCDec(rwOrd!tt_quadaeva), 3) Then bQtaInEccesso = True
                        Else
                            bSaldaRiga = True
                        End If
                        If NTSCInt(rwOrd!tt_riga) = 0 Then bSaldaRiga = True

                        ' Each line starts from the reference found for the import. For
                        ' phase-managed articles (ar_gesfasi "S") an active reference is dropped,
                        ' and with bScaricoLavFasi the reference is zeroed as well.
                        nRifCLavRiga = nRifCLav
                        bScaricoCLavRiga = bScaricoCLavAttivo
                        If rwMov!ar_gesfasi.ToString = "S" And bScaricoCLavAttivo Then
                            nRifCLavRiga = 0
                            bScaricoCLavRiga = False
                        End If
                        If nRifCLav <> 0 And rwMov!ar_gesfasi.ToString = "S" And bScaricoLavFasi Then nRifCLavRiga = 0

                        ' ScriviRigaOrd writes the line into dttEC using the order header's
                        ' discounts and exemption. For "T" documents the work reference is passed
                        ' as 0. The production steps below run only when the line was written.
                        If ScriviRigaOrd(strTipo, dttEC, rwMov, dttRigheOrdiniTaglie.Select("mo_riga = " & rwMov!mo_riga.ToString), NTSCDec(dttTestaOrdini.Rows(0)!td_scont1), NTSCDec(dttTestaOrdini.Rows(0)!td_scont2), NTSCDec(dttTestaOrdini.Rows(0)!td_scopag), NTSCInt(IIf(dttET.Rows(0)!et_tipork.ToString = "T", 0, nRifCLavRiga)), bScaricoCLavRiga, NTSCDec(rwOrd!tt_quadaeva), rwOrd!tt_flevasdaeva.ToString, bSaldaRiga, NTSCInt(dttTestaOrdini.Rows(0)!td_codese), rwOrd, False, 0) Then
                            If dttET.Rows(0)!et_tipork.ToString = "T" Then
                                ' Reads the "Y" commitments with the same year, series, number and
                                ' line as the production order line, together with its work rows.
                                ' A failed read stops the remaining lines of this order, but lines
                                ' already written stay in the body.
                                If Not oCldBoll.GetMovordY(strDittaCorrente, "Y", NTSCInt(rwOrd!tt_anno), rwOrd!tt_serie.ToString, NTSCInt(rwOrd!tt_numero), NTSCInt(rwMov!mo_riga), dttImpegniProduzione, dttLavorazioni) Then
                                    bSaltaOrdine = True
                                    Exit For
                                End If
                                If bModTCO Then
                                    ' With bModTCO, the loaded commitments go through
                                    ' GetMovordY_TC as well, and a failure there skips the rest of
                                    ' the order in the same way.
                                    If Not oCldBoll.GetMovordY_TC(dttImpegniProduzione) Then
                                        bSaltaOrdine = True
                                        Exit For
                                    End If
                                End If
                                ' An empty commitment set is reported, except for article "D" when
                                ' bEsplodiD is off. The line itself stays in the document.
                                If dttImpegniProduzione.Rows.Count = 0 And Not (rwMov!mo_codart.ToString.ToUpper = "D" And Not bEsplodiD) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128708091518906250, "Non esistono impegni collegati ancora aperti per l'ordine di produzione acquisito n. |" & rwMov!mo_numord.ToString & "|, riga |" & rwMov!mo_riga.ToString & "|")))
                                End If

                                rwOrdTaglie = dttRigheOrdiniTaglie.Select("mo_riga = " & rwMov!mo_riga.ToString)
                                For Each rwImp As DataRow In dttImpegniProduzione.Rows
                                    nRifCLavRiga = nRifCLav
                                    bScaricoCLavRiga = bScaricoCLavAttivo
                                    ' Without size handling (bModTCO off, no xxo_codtagl on the
                                    ' row just written, or no size rows), each commitment gets a
                                    ' share in proportion to the order line. With an order line of
                                    ' 10, a commitment of 30 and a request of 4, it gets 30 / 10 ×
                                    ' 4 = 12. A closed line passes 0 with flag "S".
                                    If Not bModTCO Or NTSCInt(dttEC.Rows(dttEC.Rows.Count - 1)!xxo_codtagl) = 0 Or rwOrdTaglie.Length = 0 Then
                                        If Not bSaldaRiga Then
                                            strFlEvaSdaEva = rwOrd!tt_flevasdaeva.ToString
                                            If NTSCDec(rwMov!mo_quant) = 0 Then
                                                dQtaDaEvaImp = 0
                                            Else
                                                dQtaDaEvaImp = ArrDbl(NTSCDec(rwImp!mo_quant) / NTSCDec(rwMov!mo_quant) * NTSCDec(rwOrd!tt_quadaeva), 3)
                                            End If
                                        Else
                                            strFlEvaSdaEva = "S"
                                            dQtaDaEvaImp = 0
                                        End If
                                    Else
                                        ' With sizes, the commitment's mo_tcindtagl picks which
                                        ' size column of the order's size row to use. With a size
                                        ' quantity of 4, a commitment of 8 and 3 requested for
                                        ' that size, the commitment gets 8 / 4 × 3 = 6. A size
                                        ' quantity of 0 gives 0.
                                        If Not bSaldaRiga Then
                                            strFlEvaSdaEva = rwOrd!tt_flevasdaeva.ToString
                                            nI = NTSCInt(rwImp!mo_tcindtagl)
                                            If NTSCDec(rwOrdTaglie(0)("mo_quant" & nI.ToString("00"))) = 0 Then
                                                dQtaDaEvaImp = 0
                                            Else
                                                If nModoEvasione = 1 Or strFlEvaSdaEva = "C" Then
                                                    dQtaDaEvaImp = ArrDbl(NTSCDec(rwImp!mo_quant) / NTSCDec(rwOrdTaglie(0)("mo_quant" & nI.ToString("00"))) * NTSCDec(rwOrd("tt_quadaeva" & nI.ToString("00"))), 3)
                                                Else
                                                    dQtaDaEvaImp = ArrDbl(NTSCDec(rwImp!mo_quant) / NTSCDec(rwOrdTaglie(0)("mo_quant" & nI.ToString("00"))) * (NTSCDec(rwOrdTaglie(0)("mo_quant" & nI.ToString("00"))) - NTSCDec(rwOrdTaglie(0)("mo_quaeva" & nI.ToString("00")))), 3)
                                                End If
                                            End If
                                            ' A "C" flag turns into "S" when the quantity
                                            ' requested for the size equals that size's residual
                                            ' (mo_quant minus mo_quaeva).
                                            If strFlEvaSdaEva = "C" Then
                                                If NTSCDec(rwOrdTaglie(0)("mo_quant" & nI.ToString("00"))) - NTSCDec(rwOrdTaglie(0)("mo_quaeva" & nI.ToString("00"))) = NTSCDec(rwOrd("tt_quadaeva" & nI.ToString("00"))) Then strFlEvaSdaEva = "S"
                                            End If
                                        Else
                                            strFlEvaSdaEva = "S"
                                            dQtaDaEvaImp = 0
                                        End If
                                    End If
                                    ' The reference is zeroed for phase-managed commitment
                                    ' articles. Unless bAttribRifCLavAttSuScarProdArtFasi is set,
                                    ' the same rule also applies when the order line's article is
                                    ' phase-managed.
                                    If nRifCLav <> 0 And rwImp!ar_gesfasi.ToString = "S" And bScaricoLavFasi Then nRifCLavRiga = 0
                                    If Not bAttribRifCLavAttSuScarProdArtFasi Then
                                        If nRifCLav <> 0 And rwMov!ar_gesfasi.ToString = "S" And bScaricoLavFasi Then nRifCLavRiga = 0
                                    End If
                                    ' Commitment rows go into dttECIMP. The ec_riga of the last
                                    ' dttEC row ties them to the line just written, and
                                    ' bQtaInEccesso is passed along with them.
                                    ScriviRigaOrd(strTipo, dttECIMP, rwImp, dttRigheOrdiniTaglie.Select("mo_riga = " & rwMov!mo_riga.ToString), NTSCDec(dttTestaOrdini.Rows(0)!td_scont1), NTSCDec(dttTestaOrdini.Rows(0)!td_scont2), NTSCDec(dttTestaOrdini.Rows(0)!td_scopag), nRifCLavRiga, bScaricoCLavRiga, dQtaDaEvaImp, strFlEvaSdaEva, bSaldaRiga, NTSCInt(dttTestaOrdini.Rows(0)!td_codese), rwOrd, True, NTSCInt(dttEC.Rows(dttEC.Rows.Count - 1)!ec_riga), bQtaInEccesso)
                                Next
                                dttImpegniProduzione.Clear()

                                ' Each work row gets the share of the line's residual being
                                ' evaded. With mo_quant 10, mo_quaeva 2 and 2 requested, the ratio
                                ' is 2 / 8 = 0.25; a zero residual gives 0.
                                For Each rwLav As DataRow In dttLavorazioni.Rows
                                    If Not bSaldaRiga Then
                                        strFlEvaSdaEva = rwOrd!tt_flevasdaeva.ToString
                                        If NTSCDec(rwMov!mo_quant) - NTSCDec(rwMov!mo_quaeva) = 0 Then
                                            dRapportoEva = 0
                                        Else
                                            dRapportoEva = NTSCDec(rwOrd!tt_quadaeva) / (NTSCDec(rwMov!mo_quant) - NTSCDec(rwMov!mo_quaeva))
                                        End If
                                    Else
                                        strFlEvaSdaEva = "S"
                                        dQtaDaEvaImp = 0
                                    End If
                                    ScriviRigaLav(dttEC.Rows(dttEC.Rows.Count - 1), rwLav, NTSCInt(dttEC.Rows(dttEC.Rows.Count - 1)!ec_riga), NTSCDec(rwOrd!tt_quadaeva), strFlEvaSdaEva, bSaldaRiga, dRapportoEva)
                                Next
                                dttLavorazioni.Clear()
                            End If
                        End If
                    Next
                    ' When a production read failed, the remaining lines of this order are dropped
                    ' and the loop moves on to the next selection entry.
                    If bSaltaOrdine Then Continue For

                    ' The line tables are emptied so the next entry's lines are not mixed with
                    ' these.
                    dttRigheOrdini.Clear()
                    dttRigheOrdiniTaglie.Clear()
                End If
            Next

            ' For "T" documents, every row added by this call (ec_riga above the earlier maximum)
            ' gets its production values and row settings once the loop is done.
            If dttET.Rows(0)!et_tipork.ToString = "T" Then
                For Each rwEC As DataRow In dttEC.Select("ec_riga > " & nUltimaRiga, "ec_riga")
                    ValorizzaProduzione(rwEC)
                    SettaValoriRiga(rwEC)
                Next

                ' Only "T" rows added by this call are checked against their project task. Rows
                ' without a task are skipped, apart from the commessa update below.
                rwRigheT = dttEC.Select("ec_tipork = 'T' AND ec_riga > " & nEc_pmtaskidBk.ToString, "ec_riga")
                For nRigaT = 0 To rwRigheT.Length - 1
                    With rwRigheT(nRigaT)
                        If NTSCInt(!ec_pmtaskid) <> 0 Then
                            ' The row's xxo_testci is turned into the expected debit/credit sign:
                            ' "A" or "B" give "A", "D" or "E" give "D", and blank stays blank. Any
                            ' other value keeps the sign left by the previous row.
                            Select Case NTSCStr(!xxo_testci)
                                Case " "
                                    strFDarave = " "
                                Case "A", "B"
                                    strFDarave = "A"
                                Case "D", "E"
                                    strFDarave = "D"
                            End Select
                            ' The class-level F fields hold one task's figures. They are reset
                            ' before each row so no value carries over from the previous task.
                            dFQtarim = 0
                            dFCostorim = 0
                            dFQtares = 0
                            dFCostores = 0
                            dFQtadisda = 0
                            dFValdisda = 0
                            dFQtadis = 0
                            dFValdis = 0
                            strFSalcon = "C"
                            strTaskid = ""
                            strFPrevgrup = "N"
                            strFGestcost = "1"

                            ' LegTaskGr reads the task's sign, registration type, cost management
                            ' and group flags. Signs "R" and "S" count as "A" when compared with
                            ' the causale's sign.
                            bTaskOk = oCldBoll.LegTaskGr(strDittaCorrente, NTSCStr(!ec_commeca), NTSCStr(!ec_pmtaskid), "TASKS", 0, False, strOut, strDarave, strTipoReg, strGestcosti, strPrevgrup, strGruppo, Nothing)

                            If bTaskOk Then
                                Select Case strDarave
                                    Case "R", "S"
                                        strDaravedef = "A"
                                    Case Else
                                        strDaravedef = strDarave
                                End Select
                                If strDaravedef <> strFDarave Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470840996094, "Task |" & NTSCStr(!ec_pmtaskid) & "| ha un segno Dare/avere di C.A. non compatibile con quello della causale! Non ammesso.")))
                                    bTaskOk = False
                                ElseIf strPrevgrup = "S" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470824667969, "Task |" & NTSCStr(!ec_pmtaskid) & "| di preventivazione di gruppo non compatibile con il tipo di registrazioni correnti")))
                                    bTaskOk = False
                                ElseIf strGruppo = "S" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470810029297, "Task |" & NTSCStr(!ec_pmtaskid) & "| di gruppo non compatibile con il tipo di registrazioni correnti")))
                                    bTaskOk = False
                                End If
                            End If

                            ' The task's progress records are loaded into a temporary area, which
                            ' LegTasksCompleteDao then reads.
                            If bTaskOk Then
                                strTaskid = strOut
                                If Not oCldBoll.Caricattproesebappo(strDittaCorrente, lIIttproesebappo, NTSCInt(!ec_commeca), NTSCInt(!ec_pmtaskid), Nothing) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442473191601562, "Problemi a caricare i record di proeseb su ttproesebappo  ! ")))
                                    bTaskOk = False
                                End If
                            End If

                            If bTaskOk Then
                                lEseddaes = 0
                                ' Registration type 1, 3 or 5 is always accepted, 7 only for "B"
                                ' or "W" documents, and 8 only for "A", "B" or "C". Cost
                                ' management must be 2 or 3, a task with both residual cost and
                                ' residual quantity at 0 counts as completed, and
                                ' bPMSoloTaskRilasciatiMG demands a released task.
                                If Not oCldBoll.LegTasksCompleteDao(strDittaCorrente, "TTPROESEC", lIIttproesebappo, lIItttasks, NTSCInt(!ec_commeca), NTSCInt(!ec_pmtaskid), lEseddaes, IntSetDate("31/12/2099"), bPMControllaBaseCostMG, strTaskid, strDarave, strTipoReg, strGestcosti, dTaskQtaRes, dTaskVal1, dTaskCostoRes, dTaskVal2, dTaskVal3, dTaskVal4, dTaskVal5, strPrevgrup, False, strRilasciato) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470787470703, "Task |" & NTSCStr(!ec_pmtaskid) & "| è stato rilevato  un problema in LegTaskCompleteDao ! ")))
                                    bTaskOk = False
                                ElseIf Not (strTipoReg = "1" Or strTipoReg = "3" Or strTipoReg = "5" Or _
                                            (strTipoReg = "7" And (dttET.Rows(0)!et_tipork.ToString = "B" Or dttET.Rows(0)!et_tipork.ToString = "W")) Or _
                                            (strTipoReg = "8" And (dttET.Rows(0)!et_tipork.ToString = "A" Or dttET.Rows(0)!et_tipork.ToString = "B" Or dttET.Rows(0)!et_tipork.ToString = "C"))) Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470763310547, "Task |" & NTSCStr(!ec_pmtaskid) & "| non compatibile con il tipo di registrazioni correnti")))
                                    bTaskOk = False
                                ElseIf Not (strGestcosti = "2" Or strGestcosti = "3") Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470748750000, "Task |" & NTSCStr(!ec_pmtaskid) & "| con tipo gest. costi non compatibile con il tipo di registrazioni correnti")))
                                    bTaskOk = False
                                ElseIf dTaskCostoRes = 0 And dTaskQtaRes = 0 Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470733154297, "Task |" & NTSCStr(!ec_pmtaskid) & "| già completato (costo residuo = 0), non evadibile")))
                                    bTaskOk = False
                                ElseIf bPMSoloTaskRilasciatiMG And strRilasciato <> "S" Then
                                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442470717714844, "Task |" & NTSCStr(!ec_pmtaskid) & "| non ancora rilasciato , non evadibile")))
                                    bTaskOk = False
                                End If
                            End If

                            ' The task's residuals are moved into the F fields before
                            ' SistemaPMSalconDaQta_VarF works out the progress figures from the
                            ' row's quantity and value. CheckCongruenzaDati gives the final
                            ' verdict.
                            If bTaskOk Then
                                strFPrevgrup = strPrevgrup
                                strFGestcost = strGestcosti
                                dFCostores = dTaskCostoRes
                                dFQtares = dTaskQtaRes
                                SistemaPMSalconDaQta_VarF(NTSCDec(!ec_quant), NTSCDec(!ec_valore))
                                bTaskOk = CheckCongruenzaDati(NTSCInt(!ec_commeca), NTSCInt(!ec_pmtaskid), NTSCDec(!ec_valore))
                            End If

                            ' The computed figures are stored on the row, and AcceptChanges marks
                            ' it as unchanged.
                            If bTaskOk Then
                                !ec_pmsalcon = strFSalcon
                                !ec_pmQTADIS = dFQtadis
                                !ec_pmVALDIS = dFValdis
                                !xxo_pmqtadisda = dFQtadisda
                                !xxo_pmvaldisda = dFValdisda
                                !xxo_pmqtares = dFQtares
                                !xxo_pmvalres = dFCostores
                                !xxo_pmqtarim = dFQtarim
                                !xxo_pmvalrim = dFCostorim
                                !xxo_pmtaskid = strTaskid
                                !xxo_darave = strFDarave
                                !xxo_prevgrup = strFPrevgrup
                                !xxo_gestcost = strFGestcost
                                .AcceptChanges()
                            Else
                                ' When any task check fails, the row stays in the document but its
                                ' task reference is cleared, and the user is told.
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442475428134766, "A causa dei problemi riscontrati, nella riga |" & NTSCStr(!ec_riga) & "| del documento corrente, si perderà il riferimento al Task.")))
                                !ec_pmtaskid = 0
                                .AcceptChanges()
                            End If
                        End If

                        ' With bModPM and a task still attached, the job's progress records are
                        ' updated from this row. A failure there only warns. AggResAltriRkCorpo
                        ' then updates the residual figures of the other body rows.
                        If bModPM And NTSCInt(!ec_pmtaskid) <> 0 Then
                            If Not oCldBoll.AggProesebDaMovmagDao(strDittaCorrente, 0, "MMTRANS", 0, "TTPROESEC", lIIttproesebappo, dttET.Rows(0)!et_tipork.ToString, NTSCInt(dttET.Rows(0)!et_anno), dttET.Rows(0)!et_serie.ToString, NTSCInt(dttET.Rows(0)!et_numdoc), NTSCInt(!ec_riga), NTSCDate(dttET.Rows(0)!et_datdoc).ToShortDateString, Nothing, dttEC) Then
                                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129442475836923828, "Attenzione: non è stato possibile aggiornare la commessa (proeseb) sugli archivi !")))
                            End If
                            AggResAltriRkCorpo(0, 0, dttEC, rwRigheT(nRigaT), dQtadispass, dValdispass)
                            .AcceptChanges()
                        End If
                    End With
                Next
            End If

            ' Kit references are set once, after all lines exist, and only when some line set
            ' bKitDaOrdini.
            If bKitDaOrdini Then
                AggRifKit(dttET.Rows(0)!et_tipork.ToString)
                bKitDaOrdini = False
            End If

            ' Updates the single-evasion and saldo state for the document type of the first body
            ' row. A "T" document also updates the related "U" document with the same year, series
            ' and number.
            If dttEC.Rows.Count > 0 Then
                If Not ApriDocumentoAggUnicaEvasioneSaldo(dttEC.Rows(0)!ec_tipork.ToString, NTSCInt(dttET.Rows(0)!et_anno), dttET.Rows(0)!et_serie.ToString, NTSCInt(dttET.Rows(0)!et_numdoc)) Then
                    Return False
                End If
                If dttEC.Rows(0)!ec_tipork.ToString = "T" Then
                    If Not ApriDocumentoAggUnicaEvasioneSaldo("U", NTSCInt(dttET.Rows(0)!et_anno), dttET.Rows(0)!et_serie.ToString, NTSCInt(dttET.Rows(0)!et_numdoc)) Then
                        Return False
                    End If
                End If
            End If

            ' Locks are registered only after everything above succeeded, for the same order
            ' groups that were checked at the start.
            If nControllaConcorrenzaOggetti <> 0 Then
                For Each rwGruppo As DataRow In dttGruppiOrd.Rows
                    DocumentLockAdd(rwGruppo!tt_tipork.ToString, NTSCInt(rwGruppo!tt_anno), rwGruppo!tt_serie.ToString, NTSCInt(rwGruppo!tt_numero), 0, False)
                Next
            End If

            ' Totals are recalculated once, at the end, over all rows added.
            CalcolaTotali()
            Return True

        Catch ex As Exception
            ' Removes a free row that was added but not yet saved successfully, so a half-built
            ' row does not stay in the body.
            If bRigaAggiunta Then dttEC.Rows(dttEC.Rows.Count - 1).Delete()
            ' GestErrorCallThrow decides whether the error is rethrown to the caller or only
            ' raised as a remote event. In the second case execution reaches the final Return
            ' False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, including early returns. It restores the flags, commits the
            ' shared dataset, and empties the local tables.
            bInImportRigheOrd = False
            If strTipo <> "R" Then bConsMultiEvasRigheOrdNote = bConsMultiEvasRigheOrdNoteOld
            ' Commits every pending change in dsShared, whether the import succeeded or stopped
            ' early.
            dsShared.AcceptChanges()
            dttTestaOrdini.Clear()
            dttTemp.Clear()
            dtImportv.Clear()
            dttRigheOrdini.Clear()
            dttRigheOrdiniTaglie.Clear()
            dttImpegniProduzione.Clear()
            dttLavorazioni.Clear()
            dttGruppiOrd.Clear()
        End Try

        ' Reached only when an exception was caught and not rethrown.
        Return False
    End Function

End Class
