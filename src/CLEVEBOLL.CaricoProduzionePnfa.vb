' Adds production-related helpers to the delivery-note document entity. One blocks editing or
' deleting a document whose linked orders are being fulfilled through the external link named by
' strNetProDB. One builds a production load by copying the stock movements of an already issued
' document into this document's body. Others lazily create the accounting entity and hold two
' small checks or forwarders. Data access goes through oCldBoll with strDittaCorrente, while the
' load routines work on the in-memory tables dttET, dttEC, dttMOVMATR and dttECTC, so dttET must
' already hold the header row. Every method handles errors the same way: GestErrorCallThrow
' decides whether to rethrow as NTSException or to raise a remote event, and in the second case
' the function returns False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports System.Data.SqlClient
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
    ' DICHIARAZIONE OGGETTI CLASSE



#Region " Funzioni per Net@Pro "

    ' *******************************************************************************
    ' Effettua un ulteriore controllo per Net@Pro:
    ' se il documento contiene degli ordini in evasione su Net@Pro allora lo 
    ' blocco per evitare che si possa incorrere in un'incoerenza 
    ' *******************************************************************************
    Overridable Function NetProCheckOrdModifCanc(ByVal bOpen As Boolean) As Boolean
        ' dttWork receives the grouped order references that are queried one by one below.
        Dim dttWork As New DataTable()
        Dim groupByOrdini As New CLEGROUPBY
        Try
            ' An empty strNetProDB means no external link is configured, so there is nothing to
            ' check and the document passes.
            If strNetProDB = "" Then
                ' in agganci tradizionali non deve comunque passare di qui
                Return True
            ElseIf bInBNNPIENP Then       'delegato a CSomDocu
                ' With bInBNNPIENP set, the inline note says another component does this check, so
                ' the document passes here.
                Return True
            End If

            'Non mi servo di GetFlagEvasNetPro perchè considera solo lo status, io al
            'momento devo verificare solo se è in corso di evasione, quindi aggiungo una
            'verifica al quantita residua sulla pren
            If dttET.Rows.Count = 0 Then
                ' Se il documento non ha righe è sicuramente coerente
                Return True
            End If
            ' Only documents whose first header row has et_tipork "T" are checked. Among those,
            ' subcontracting (bTerzista) is skipped. Any other type returns True at the Else
            ' branch.
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                If bTerzista Then
                    ' per subfornitura non esegue controlli
                    Return True
                End If
            Else
                Return True
            End If

            ' Se sto aprendo il documento, devo chiamare
            ' la routine solo una volta
            If bNetProOrdLock Then
                ' A previous call already found a locked order and set bNetProOrdLock, so later
                ' calls fail at once with the same message without querying again. Nothing in this
                ' file resets the flag.
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129932150324547199, _
                                 "Documento non modificabile/cancellabile: contiene degli ordini che su Net@Pro sono in corso di evasione. " & _
                                 "Per poterlo modificare riportare su Net@Pro lo status su 'REL'")))
                Return False
            End If

            ' Fa prima il group by e poi fa le query
            groupByOrdini = New CLEGROUPBY
            ' Collapses body rows to one row per order line (type, year, series, number, line),
            ' keeping only rows with a non-zero order number and type R, O or H. If three body
            ' rows point to the same order line, it is queried once. A failing group-by returns
            ' False without a message.
            dttWork.Clear()

            ' Sui guasti il comando non arriva mai qui perché è filtrato da rowstate
            If Not groupByOrdini.NTSGroupBy(dttEC, dttWork, "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga", _
                                            "ec_ornum <> 0 AND ec_ortipo IN ('R', 'O', 'H')", _
                                            "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga") Then Return False

            ' The first order line for which GetStatusEXEOrdineNetpro returns True shows the
            ' message and stops the loop, so later lines are not queried.
            For Each drEC As DataRow In dttWork.Rows
                'RECUPERO LO STATO DEL ORDINE
                If oCldBoll.GetStatusEXEOrdineNetpro(strDittaCorrente, CLN__STD.NTSCStr(drEC("ec_ortipo")), _
                                                    CLN__STD.NTSCInt(drEC("ec_oranno")), CLN__STD.NTSCStr(drEC("ec_orserie")), _
                                                    CLN__STD.NTSCInt(drEC("ec_ornum")), CLN__STD.NTSCInt(drEC("ec_orriga"))) Then

                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129932143269873695, _
                                        "Documento non modificabile/cancellabile: contiene degli ordini che su Net@Pro sono in corso di evasione. " & _
                                        "Per poterlo modificare riportare su Net@Pro lo status su 'REL'")))
                    ' Remembers the lock so that the early exit above fires on later calls.
                    bNetProOrdLock = True
                    Return False
                End If
            Next

            Return True

        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is rethrown to the caller or shown as a
            ' remote event with a False result.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
                Return False
            End If
        End Try
    End Function


#End Region

#Region " Crea Carico di Produzione "

    ''' <summary>
    ''' Short overload for callers that do not need the TAB_CON grid: it passes Nothing for
    ''' dttTCOut. The movement and serial tables set by the full overload reach the caller through
    ''' the ByRef parameters.
    ''' </summary>
    Overridable Function GetMovmagPerAutoCarprod(ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                    ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                    ByVal bTestEsist As Boolean, _
                                                    ByRef dttMMOut As DataTable, ByRef dttMatrOut As DataTable) As Boolean
        Try
            Return GetMovmagPerAutoCarprod(strTipoDoc, nAnno, strSerie, lNumdoc, bTestEsist, dttMMOut, dttMatrOut, Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Overridable Function GetMovmagPerAutoCarprod(ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                 ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                 ByVal bTestEsist As Boolean, _
                                                 ByRef dttMMOut As DataTable, ByRef dttMatrOut As DataTable, _
                                                 ByRef dttTCOut As DataTable) As Boolean
        Dim retObj As Object = Nothing
        ' Arguments are packed so a custom implementation can replace them. Positions 5, 6 and 7
        ' hold the three output tables and are read back after the custom call.
        Dim args As New ArrayList(New Object() {strTipoDoc, nAnno, strSerie, lNumdoc, _
                                    bTestEsist, dttMMOut, dttMatrOut, dttTCOut})
        Try
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), args, retObj) Then
                ' The custom function may have put new tables into args, so they are copied back
                ' to the ByRef outputs before its result is returned.
                dttMMOut = CType(args(5), DataTable)
                dttMatrOut = CType(args(6), DataTable)
                dttTCOut = CType(args(7), DataTable)
                Return CBool(retObj)
            End If

            ' Without a custom override, the data layer loads the movements, serial numbers and
            ' TAB_CON rows of the source document for the current company.
            Return oCldBoll.GetMovmagPerAutoCarprod(strDittaCorrente, strTipoDoc, nAnno, strSerie, _
                            lNumdoc, bTestEsist, dttMMOut, dttMatrOut, dttTCOut)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    ' *******************************************************************************
    ' Crea un carico o una vendita di produzione a partire da una copia del documento gia esistente
    ' strTipoDoc = tipo documento
    ' nAnno = anno documento
    ' strSerie = serie documento
    ' lNumdoc = numero documento
    ' nCarProdInVendita = se 1 il carico di produzione verra considerato come vendita di prod
    ' dttTestaCopy = recordset con la testata del documento da copiare
    ' NB: questa dataTable viene utilizzata in caso provenga da ClieCOpy (x copiare le proprietà)
    '     altrimenti è Nothing
    ' dttMM = datatable con le righe dei movmag
    ' dttMatr = datatable con le righe dei movmatr
    ' dttTc = datatable della TAB_CON (x ClieCON)
    ' *******************************************************************************
    Overridable Function CreaCarprodDaDocEmesso(ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                ByVal nCarProdInVendita As Integer, _
                                                ByRef dttTestaCopy As DataTable, _
                                                ByRef dttMM As DataTable, ByRef dttMatr As DataTable) As Boolean
        Try
            ' Short overload with no TAB_CON table: dttTc is passed as Nothing to the full
            ' version.
            Return CreaCarprodDaDocEmesso(strTipoDoc, nAnno, strSerie, lNumdoc, _
                                    nCarProdInVendita, dttTestaCopy, dttMM, dttMatr, Nothing)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    Overridable Function CreaCarprodDaDocEmesso(ByVal strTipoDoc As String, ByVal nAnno As Integer, _
                                                ByVal strSerie As String, ByVal lNumdoc As Integer, _
                                                ByVal nCarProdInVendita As Integer, _
                                                ByVal dttTestaCopy As DataTable, _
                                                ByVal dttMM As DataTable, ByVal dttMatr As DataTable, _
                                                ByVal dttTc As DataTable) As Boolean
        Dim drRow As DataRow
        Dim drRig() As DataRow = Nothing
        Dim nTipobf As Integer = 0

        Dim args As ArrayList
        Dim retObj As Object = Nothing

        Try
            args = New ArrayList(New Object() {strTipoDoc, nAnno, strSerie, lNumdoc, _
                                nCarProdInVendita, dttTestaCopy, dttMM, dttMatr, dttTc})
            ' A custom override returns its result directly. Since the parameters here are ByVal,
            ' nothing is copied back.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod(), args, retObj) Then
                Return CBool(retObj)
            End If

            ' Seleziona il primo magazzino di tipo "Merce propria"
            drRig = dsTabmaga.Tables("TABMAGA").Select("tb_flclavo = ' ' AND tb_magconto <> 0", "tb_codmaga ASC")
            If drRig.Length = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", _
                            oApp.Tr(Me, 129948589296554823, "Creazione carico da produzione interrotto. " & _
                                    "Nella tabella dei magazzini non è stato trovato nessun magazzino " & _
                                    "di tipo 'Merce propria' con un codice cliente/fornitore diverso da 0")))
                Return False
            End If

            ' The header row of this document is edited in place, so dttET must already contain
            ' it.
            drRow = dttET.Rows(0)

            nTipobf = CLN__STD.NTSCInt(drRow("et_tipobf"))

            drRow("et_datdoc") = dttTestaCopy.Rows(0)("et_datdoc")
            ' The reference joins type, year, series and number with dashes: type A, series X,
            ' number 12 give "A-<year>-X-12".
            drRow("et_riferim") = strTipoDoc & "-" & nAnno.ToString & "-" & strSerie & "-" & lNumdoc.ToString
            drRow("et_conto") = CLN__STD.NTSCInt(drRig(0)("tb_magconto"))

            ' Replaces the document's bolla/fattura type with the one returned by
            ' GetTipoBfProdInterna. A result of 0 means none was found: creation stops, but the
            ' header fields set just above stay changed.
            If nTipobf = CLN__STD.NTSCInt(drRow("et_tipobf")) Then
                ' Cerca un tipo bolla-fattura con magazzino impegni diverso da 0
                ' di tipo "Merci proprie" (Impegni: 0 - Magazzino: 1)
                nTipobf = oCldBoll.GetTipoBfProdInterna(strDittaCorrente)

                If nTipobf = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", _
                                oApp.Tr(Me, 129948639609629013, "Creazione carico da produzione interrotto. " & _
                                        "Nella tabella dei tipi bolle/fatture non è stato trovato nessun codice " & _
                                        "con magazzino impegni diverso da 0 e magazzino 1 di tipo 'Merce propria'")))
                    Return False
                End If

                drRow("et_tipobf") = nTipobf
            End If

            ' Stock and commitment warehouse both take the source et_magaz, so the load moves and
            ' commits on the same warehouse.
            drRow("et_magaz") = dttTestaCopy.Rows(0)("et_magaz")
            drRow("et_magimp") = dttTestaCopy.Rows(0)("et_magaz")
            drRow("et_codcena") = dttTestaCopy.Rows(0)("et_codcena")
            drRow("et_codcfam") = dttTestaCopy.Rows(0)("et_codcfam")
            drRow("et_commeca") = dttTestaCopy.Rows(0)("et_commeca")
            drRow("et_subcommeca") = dttTestaCopy.Rows(0)("et_subcommeca")
            drRow("et_coddivi") = dttTestaCopy.Rows(0)("et_coddivi")

            ' Cod. cliente
            drRow("et_codcli") = dttTestaCopy.Rows(0)("et_codcli")

            ' *** Inserisce i movimenti di magazzino ***
            For Each drTmp As DataRow In dttMM.Rows

                ' AggiungiRigaCorpo appends a new body row at the end of dttEC. The code below
                ' relies on the last row of dttEC being that new row.
                AggiungiRigaCorpo(False, CLN__STD.NTSCStr(drTmp("mm_codart")), CLN__STD.NTSCInt(drTmp("mm_fase")), 0, 0, 0)

                Dim drRowg As DataRow = dttEC.Rows(dttEC.Rows.Count - 1)

                ' Aggiorna riga EC
                drRowg("ec_unmis") = CLN__STD.NTSCStr(drTmp("mm_unmis"))
                ' Quantities, measures, lot, location and cost or order fields are copied from the
                ' source movement, with NTSC conversions turning missing values into defaults.
                drRowg("ec_colli") = CLN__STD.NTSCDec(drTmp("mm_colli"))
                drRowg("ec_misura1") = CLN__STD.NTSCDec(drTmp("mm_misura1"))
                drRowg("ec_misura2") = CLN__STD.NTSCDec(drTmp("mm_misura2"))
                drRowg("ec_misura3") = CLN__STD.NTSCDec(drTmp("mm_misura3"))
                drRowg("ec_quant") = CLN__STD.NTSCDec(drTmp("mm_quant"))
                drRowg("ec_lotto") = CLN__STD.NTSCInt(drTmp("mm_lotto"))
                drRowg("ec_ubicaz") = CLN__STD.NTSCStr(drTmp("mm_ubicaz"))
                drRowg("ec_codcena") = CLN__STD.NTSCInt(drTmp("mm_codcena"))
                drRowg("ec_codcfam") = CLN__STD.NTSCStr(drTmp("mm_codcfam"))
                drRowg("ec_commeca") = CLN__STD.NTSCInt(drTmp("mm_commeca"))
                drRowg("ec_subcommeca") = CLN__STD.NTSCStr(drTmp("mm_subcommeca"))
                drRowg("ec_coddivi") = CLN__STD.NTSCInt(drTmp("mm_coddivi"))

                ' Copia la matricole
                For Each drMatr As DataRow In dttMatr.Select("mma_riga = " & drTmp("mm_riga").ToString, "mma_rigaa")
                    ' Serial-number rows of the source movement line (mma_riga equal to mm_riga)
                    ' are imported in mma_rigaa order with their original values.
                    dttMOVMATR.ImportRow(drMatr)
                Next

                ' The size/colour quantity grid is copied only when this document keeps dttECTC
                ' and a grid row exists for the new body line.
                If Not dttECTC Is Nothing Then
                    ' Recupera la riga corrispondente della ec_tc
                    Dim drTc() As DataRow
                    drTc = dttECTC.Select("ec_riga = " & drRowg("ec_riga").ToString)

                    If drTc.Length > 0 Then
                        Dim drTcDest() As DataRow
                        drTcDest = dttTc.Select("mm_riga = " & drTmp("mm_riga").ToString)

                        If drTcDest.Length > 0 Then
                            ' Copies the 24 quantity columns one to one: with nIndex 3 the format
                            ' "00" gives ec_quant03 from mm_quant03.
                            For nIndex As Integer = 1 To 24
                                drTc(0)("ec_quant" & nIndex.ToString("00")) = drTcDest(0)("mm_quant" & nIndex.ToString("00"))
                            Next
                        End If
                    End If
                End If

                ' If RecordSalva rejects the new line, the serial rows, grid row and body row just
                ' added are deleted. This keeps only saved lines in the document, and the loop
                ' moves on to the next movement.
                If Not RecordSalva(dttEC.Rows(dttEC.Rows.Count - 1), False, Nothing) Then
                    For Each drDel As DataRow In dttMOVMATR.Select("mma_riga = " & dttEC.Rows(dttEC.Rows.Count - 1)("ec_riga").ToString, "mma_rigaa")
                        drDel.Delete()
                    Next
                    If Not dttECTC Is Nothing Then
                        For Each drDel As DataRow In dttECTC.Select("ec_riga = " & drTmp("mm_riga").ToString)
                            drDel.Delete()
                        Next
                    End If
                    dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                End If
                ' AcceptChanges removes the rows deleted above from the tables and marks the rest
                ' unchanged, so each movement starts from a clean state.
                dttMOVMATR.AcceptChanges()
                If Not dttECTC Is Nothing Then dttECTC.AcceptChanges()
                dttEC.AcceptChanges()
            Next

            ' Returns True even if some lines were rolled back because RecordSalva refused them.
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


#End Region

#Region " Crea PNFA "

    Overridable Function CreaPnfa() As Boolean
        Dim objTmp As Object
        Dim strErrore As String
        Try
            ' The accounting entity is created once and reused; later calls return at once.
            If Not oClePnfa Is Nothing Then Return True

            strErrore = ""
            objTmp = Nothing
            ' Loads the BEVEPNFA entity class from the BEVEBOLL component using the server and
            ' network folders. On failure, the error text is wrapped in an exception and handled
            ' by the Catch below.
            If Not NTSIstanziaDll(oApp.ServerDir, oApp.NetDir, "BEVEBOLL", "BEVEPNFA", _
                                    objTmp, strErrore, False, "", "") Then
                Throw New NTSException(oApp.Tr(Me, _
                                128607611686875000, _
                                "ERRORE in fase di creazione Entity:" & vbCrLf & _
                                "|" & strErrore & "|"))
            End If
            oClePnfa = CType(objTmp, CLEVEPNFA)
            ' The handler is attached before Init, so messages the entity raises while
            ' initialising are already forwarded.
            AddHandler oClePnfa.RemoteEvent, AddressOf GestisciEventiEntityPnfa

            If Not oClePnfa.Init(oApp, oScript, oCleComm, "", False, "", "") Then Return False
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Overridable Sub GestisciEventiEntityPnfa(ByVal sender As Object, ByRef e As NTSEventArgs)
        Dim ex As NTSEventArgs
        Try
            ' Keeps the event type and prefixes the message with a translated header, so the user
            ' can tell it comes from document accounting.
            ex = New NTSEventArgs(e.TipoEvento, oApp.Tr(Me, _
                                                130416134507244696, _
                                                "Messaggio da contabilizzazione documenti:") & _
                                    vbCrLf & _
                                    e.Message)
            Me.ThrowRemoteEvent(ex)
            ' The answer chosen by whoever handled the forwarded event is copied back into the
            ' ByRef argument, so the accounting entity receives the user's choice.
            e.RetValue = ex.RetValue

            ex = Nothing
        Catch ex1 As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex1, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex1, Me, "", oApp.InfoError, "", False)))
        End Try
    End Sub

#End Region

    Overridable Function CheckSoloSerieInTRKTPBF(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal strSerie As String) As Boolean
        Try

            ' The check applies only when the SoloSerieInTRKTPBF option is on; otherwise any
            ' series passes.
            If bSoloSerieInTRKTPBF Then
                ' The data layer must find a bolla/fattura type for this document type and series.
                ' Otherwise the user is told the document will not be created and False is
                ' returned.
                If Not oCldBoll.CheckSoloSerieInTRKTPBF(strDitta, strTipoDoc, strSerie) Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", _
                                oApp.Tr(Me, 130512911001454327, "Con attiva l'opzione SoloSerieInTRKTPBF non " & _
                                            "è presente un tipo bolla/fattura per il doc |'" & _
                                            DescrTipork(strTipoDoc) & "'| serie '|" & strSerie & _
                                            "|'." & vbCrLf & "Creazione documento annullata.")))
                    Return False
                End If
            End If

            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strTipork As String, ByVal nCodtpbf As Integer, ByVal lConto As Integer, _
   ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, _
   ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean) As Boolean
        Try
            ' Forwards to the longer overload, passing Decimal.Zero and False for its two extra
            ' parameters. The ByRef results reach the caller unchanged.
            Return RitornaCodicePagamentoPerScaglioni(strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, _
                                                      bInferioreAImportoMinimo, Decimal.Zero, False)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

End Class
