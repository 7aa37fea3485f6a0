' Opens a delivery-note style document, new or existing, into the caller's DataSet and prepares it
' for editing. The data layer object oCldBoll loads the tables, and each table then gets its
' default values. The tables are renamed to the TESTA/CORPO names with et_/ec_ prefixes, and
' lookup and display fields are filled in. ApriDocumento(ds) then binds the reshaped data, and the
' column-change handlers are wired to the shared dataset dsShared. For an existing document, the
' method also works out the payment date, updates evasion data, checks and takes the concurrency
' lock, validates contracts and loads promotions. The load flag bCaricamentoDocumentoOrdine is
' true for the whole call and is always cleared in Finally.
Imports SytaVan.CLN__STD
Imports SytaVan.CLDJobInfo
Imports SytaVan.CLDConstNum
Imports bdveapro24.CLDEventLog
Imports SytaVan.CL__STD
Imports System.Data.SqlClient
Imports SytaVan.NTSCalcoli
Imports System.Math

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNew As Boolean, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet) As Boolean

        Dim bRes As Boolean
        Dim bOk As Boolean = False

        Dim strTmp As String = ""

        Dim strNBolli As String = ""

        Dim bIsDocRetail As Boolean = False

        Try
            ' Set before any loading so that code reacting to the changes below can tell a
            ' document load from user edits. The Finally block resets it on every exit path,
            ' including the early Return False statements.
            bCaricamentoDocumentoOrdine = True

            'QUI SICURAMENTE TESTATA, CORPO (NOMI TABELLE)
            If lNumdoc <> 0 Then LeggiRegistroDoc(strTipoDoc)

            ' Stored here because the barcode check, the lookups and the lock calls further down
            ' read strDittaCorrente rather than the parameter.
            strDittaCorrente = strDitta
            '-------------------------------------------
            If Not bDocDaRetail Then
                ' The retail check runs only for an existing document (lNumdoc not 0), only with
                ' the RET or GPV module active, and only when the document was not opened from
                ' retail itself. The result is kept in a local flag and copied to bDocRetail only
                ' after the open succeeds.
                If (bModRET Or bModGPV) And Not lNumdoc = 0 Then
                    If oCldBoll.IsDocRetail(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc) Then
                        ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128523795520642000, "Attenzione!" & vbCrLf & "Il documento selezionato è stato creato con il programma" & vbCrLf & "'Gestione Unificata Documenti' o 'Gestione Punto Vendita'." & vbCrLf & "Non sarà possibile salvare e/o cancellare il documento." & vbCrLf & "Alcune informazione specifiche del retail non saranno visualizzate")))
                        bIsDocRetail = True
                    End If
                End If
            End If

            ' For a new document, fills the two flags by reference, recording whether the barcode
            ' and codarfo tables are empty.
            If lNumdoc = 0 Then oCldDocu.CheckBarcodeCodarfo(strDittaCorrente, bTableBarcodeEmpty, bTableCodarfoEmpty)

            ' Loads every document table into ds. The success flag is not checked until after the
            ' tables have been reshaped, so the preparation steps below run even when loading
            ' fails.
            bOk = oCldBoll.ApriDocumento(strDitta, bNew, strTipoDoc, nAnno, strSerie, lNumdoc, ds, bModTCO, bModPM, nOrdrig)
            ' Unless bTmp501 is set, every MOVCLA row has its mc_note cleared to DBNull.
            If Not bTmp501 And ds.Tables("MOVCLA").Rows.Count > 0 Then
                For x As Integer = 0 To ds.Tables("MOVCLA").Rows.Count - 1
                    ds.Tables("MOVCLA").Rows(x)("mc_note") = DBNull.Value
                Next
            End If

            ' Defaults are applied while the tables still have their database names and tm_/mm_
            ' prefixes, because the renaming below changes both. The TC tables exist only with
            ' bModTCO, and PROESEC only with bModPM.
            SetDefaultValueTestmag(ds)
            SetDefaultValueMovmag(ds, False)
            SetDefaultValueMovmag(ds, True)
            SetDefaultValueLavcent(ds)
            If bModTCO Then
                SetDefaultValueMovmagTC(ds)
                SetDefaultValueMovmagIMPTC(ds)
            End If
            If bModPM Then
                SetDefaultValueProesec(ds)
            End If

            oCldBoll.SetTableDefaultValueFromDB("MOVCLA", ds)
            oCldBoll.SetTableDefaultValueFromDB("MOVCONA", ds)
            oCldBoll.SetTableDefaultValueFromDB("MOVMATR", ds)
            oCldBoll.SetTableDefaultValueFromDB("SCHETRASP", ds)

            ' For an existing document other than type "W" that has no TESTMAGC row, a row is
            ' created with the document key and with contract counters 1 to 20 (tm_ccontr_n,
            ' tm_impcont_n, tm_impcontv_n) set to 0. This has to happen before TESTMAGC is renamed
            ' to TESTAC.
            If Not bNew And strTipoDoc <> "W" Then
                If ds.Tables("TESTMAGC").Rows.Count = 0 Then
                    ds.Tables("TESTMAGC").Rows.Add(ds.Tables("TESTMAGC").NewRow)
                    With ds.Tables("TESTMAGC").Rows(ds.Tables("TESTMAGC").Rows.Count - 1)
                        .Item("codditt") = strDittaCorrente
                        .Item("tm_tipork") = strTipoDoc
                        .Item("tm_anno") = nAnno
                        .Item("tm_serie") = strSerie
                        .Item("tm_numdoc") = lNumdoc
                    End With

                    For x As Integer = 1 To 20
                        ds.Tables("TESTMAGC").Rows(ds.Tables("TESTMAGC").Rows.Count - 1)("tm_ccontr_" + x.ToString) = 0
                        ds.Tables("TESTMAGC").Rows(ds.Tables("TESTMAGC").Rows.Count - 1)("tm_impcont_" + x.ToString) = 0
                        ds.Tables("TESTMAGC").Rows(ds.Tables("TESTMAGC").Rows.Count - 1)("tm_impcontv_" + x.ToString) = 0
                    Next
                End If
            End If

            ' Each call renames a table and swaps its column prefix, for example TESTMAG with tm_
            ' becomes TESTA with et_. All later code relies on the new names, so any failed rename
            ' stops the open with False.
            If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("TESTMAG"), "TESTMAG", "TESTA", "tm_", "et_") Then Return False
            If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("TESTMAGC"), "TESTMAGC", "TESTAC", "tm_", "tm_") Then Return False
            If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("MOVMAG"), "MOVMAG", "CORPO", "mm_", "ec_") Then Return False
            If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("MOVMAGIMP"), "MOVMAGIMP", "CORPOIMP", "mm_", "ec_") Then Return False
            If bModTCO Then
                If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("MOVMAGTC"), "MOVMAGTC", "CORPOTC", "mm_", "ec_") Then Return False
                If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("MOVMAGIMPTC"), "MOVMAGIMPTC", "CORPOIMPTC", "mm_", "ec_") Then Return False
            End If

            If Not CLN__STD.CambiaPrefissoCampiDatatable(ds.Tables("SCHETRASP"), "SCHETRASP", "SCHETRASP", "sct_", "et_") Then Return False

            ' These columns are renamed after the prefix swap because their old names already
            ' carry the new prefix.
            ds.Tables("TESTA").Columns("et_flbolli").ColumnName = "et_flboll"
            ds.Tables("CORPO").Columns("ec_flstat").ColumnName = "ec_ricimp"
            ds.Tables("CORPOIMP").Columns("ec_flstat").ColumnName = "ec_ricimp"

            ' Reads the customer/supplier account from the header and looks it up in ANAGRACF.
            ' When found, it fills xx_tipo and builds the multi-line xx_conto text as "descr1
            ' descr2", then address, then "cap city (prov)   (stato)". It also caches the
            ' account's agent, discount class, commission class and language codes.
            If ds.Tables("TESTA").Rows.Count > 0 Then
                lContoCF = NTSCInt(ds.Tables("TESTA").Rows(0)("et_conto"))
                bRes = oCldBoll.ValCodiceDb(ds.Tables("TESTA").Rows(0)("et_conto").ToString, strDittaCorrente, "ANAGRACF", "N", strTmp, dttEt_conto)
                If bRes Then
                    If dttEt_conto.Rows.Count > 0 Then
                        ds.Tables("TESTA").Rows(0)("xx_tipo") = dttEt_conto.Rows(0)("an_tipo").ToString

                        ds.Tables("TESTA").Rows(0)("xx_conto") = dttEt_conto.Rows(0)("an_descr1").ToString & " " & dttEt_conto.Rows(0)("an_descr2").ToString & vbCrLf & _
                        dttEt_conto.Rows(0)("an_indir").ToString & vbCrLf & dttEt_conto.Rows(0)("an_cap").ToString & " " & dttEt_conto.Rows(0)("an_citta").ToString & " (" & _
                        dttEt_conto.Rows(0)("an_prov").ToString & ")   (" & dttEt_conto.Rows(0)("an_stato").ToString & ")"

                        lAgControp = NTSCInt(dttEt_conto.Rows(0)("an_agcontrop"))
                        nClscan = NTSCInt(dttEt_conto.Rows(0)("an_clascon"))
                        nClpran = NTSCInt(dttEt_conto.Rows(0)("an_claprov"))
                        nTabling = NTSCInt(dttEt_conto.Rows(0)("an_codling"))
                    End If
                End If

                ' When the account is lConclpriv and the header carries its own name, xx_conto is
                ' rebuilt from the et_an* fields stored on the document instead. This version has
                ' no state part.
                If lContoCF = lConclpriv And NTSCStr(ds.Tables("TESTA").Rows(0)("et_andescr1")).Trim <> "" Then 'Privato
                    ds.Tables("TESTA").Rows(0)("xx_conto") = ds.Tables("TESTA").Rows(0)("et_andescr1").ToString & " " & ds.Tables("TESTA").Rows(0)("et_andescr2").ToString & vbCrLf & _
                    ds.Tables("TESTA").Rows(0)("et_anindir").ToString & vbCrLf & ds.Tables("TESTA").Rows(0)("et_ancap").ToString & " " & ds.Tables("TESTA").Rows(0)("et_ancitta").ToString & " (" & _
                    ds.Tables("TESTA").Rows(0)("et_anprov").ToString & ")"
                End If
            End If

            ' With nInibisciTipiArticoliDiversi = 1, adds the column xxo_art62 to both body tables
            ' if it is missing. Each row is then filled with the ARTICO column named by
            ' strNomeCampoArtico for that row's article code. The same dttTabart is reused for
            ' every lookup.
            If nInibisciTipiArticoliDiversi = 1 Then
                'recupero tipo articolo 62 all'avvio----------------------
                '-------------------------------------------------------
                Dim dttTabart As New DataTable
                'prima aggiungo colonna alla table col codice articolo se non già presente
                If Not ds.Tables("CORPO").Columns.Contains("xxo_art62") Then ds.Tables("CORPO").Columns.Add("xxo_art62")
                If Not ds.Tables("CORPOIMP").Columns.Contains("xxo_art62") Then ds.Tables("CORPOIMP").Columns.Add("xxo_art62")

                'poi riempio i dati
                For i As Integer = 0 To ds.Tables("CORPO").Rows.Count - 1
                    oCldBoll.ValCodiceDb(NTSCStr(ds.Tables("CORPO").Rows(i)("ec_codart")), strDittaCorrente, _
                    "ARTICO", "S", "", dttTabart)

                    If dttTabart.Rows.Count > 0 Then
                        ds.Tables("CORPO").Rows(i)("xxo_art62") = dttTabart.Rows(0)(strNomeCampoArtico)
                    End If
                Next

                'poi riempio i dati corpo imponibile
                For i As Integer = 0 To ds.Tables("CORPOIMP").Rows.Count - 1
                    oCldBoll.ValCodiceDb(NTSCStr(ds.Tables("CORPOIMP").Rows(i)("ec_codart")), strDittaCorrente, _
                    "ARTICO", "S", "", dttTabart)

                    If dttTabart.Rows.Count > 0 Then
                        ds.Tables("CORPOIMP").Rows(i)("xxo_art62") = dttTabart.Rows(0)(strNomeCampoArtico)
                    End If
                Next
                '--------------------------------------------------------------
                '--------------------------------------------------------------
            End If

            ' Computed here, before ApriDocumento(ds), from the document type alone.
            bDocEmesso = IsDocumentoEmesso(strTipoDoc, False)

            'Poi apro gli altri oggetti
            bNew = False

            ' The data layer result is checked only now. ApriDocumento(ds) then works on the
            ' tables already renamed above.
            If Not bOk Then Return False
            If Not ApriDocumento(ds) Then Return False

            bDocRetail = bIsDocRetail

            ' A header row with no matching TESTAC row raises a warning event, and the open fails.
            If ds.Tables("TESTA").Rows.Count > 0 And ds.Tables("TESTAC").Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128657033946875000, "La tabella TESTMAGC o TESTPRBC non è allineata con la rispettiva tabella. (TESTMAG / TESTPRB). Procedo ugualmente.")))
                Return False
            End If

            ' These steps run only when dttET holds a header row. Accconf_CheckVis can stop the
            ' open.
            If dttET.Rows.Count > 0 Then
                If Not Accconf_CheckVis() Then Return (False)

                ' For type "T" with bCarichiProdDaAvmg set, records whether this document key is
                ' found by CheckInAvlavp.
                If strTipoDoc = "T" And bCarichiProdDaAvmg Then
                    bCarProdInAvlavp = oCldBoll.CheckInAvlavp(strDittaCorrente, NTSCStr(ds.Tables("TESTA").Rows(0)("et_tipork")), _
                    NTSCInt(ds.Tables("TESTA").Rows(0)("et_anno")), NTSCStr(ds.Tables("TESTA").Rows(0)("et_serie")), NTSCInt(ds.Tables("TESTA").Rows(0)("et_numdoc")), _
                    0, 0)
                End If


                ' A non-zero causale is looked up in TABCAUM, and the result is kept in
                ' dttTabucamTesta.
                If NTSCInt(dttET.Rows(0)("et_causale")) <> 0 Then
                    oCldDocu.ValCodiceDb(dttET.Rows(0)("et_causale").ToString, strDittaCorrente, _
                        "TABCAUM", "N", "", dttTabucamTesta)
                End If
            End If

            ' Handlers are removed before they are added again so that reopening a document on the
            ' same dsShared does not stack extra subscriptions. Stacked subscriptions would make
            ' each column change run its handler more than once.
            If Not dsShared Is Nothing Then
                RemoveHandler dsShared.Tables("MOVMATR").ColumnChanging, AddressOf BeforeColUpdate_MOVMATR
                RemoveHandler dsShared.Tables("MOVMATR").ColumnChanged, AddressOf AfterColUpdate_MOVMATR
                RemoveHandler dsShared.Tables("MOVCLA").ColumnChanging, AddressOf BeforeColUpdate_MOVCLA
                RemoveHandler dsShared.Tables("MOVCLA").ColumnChanged, AddressOf AfterColUpdate_MOVCLA
                RemoveHandler dsShared.Tables("MOVCONA").ColumnChanging, AddressOf BeforeColUpdate_MOVCONA
                RemoveHandler dsShared.Tables("MOVCONA").ColumnChanged, AddressOf AfterColUpdate_MOVCONA
            End If

            AddHandler dsShared.Tables("MOVMATR").ColumnChanging, AddressOf BeforeColUpdate_MOVMATR
            AddHandler dsShared.Tables("MOVMATR").ColumnChanged, AddressOf AfterColUpdate_MOVMATR

            AddHandler dsShared.Tables("MOVCLA").ColumnChanging, AddressOf BeforeColUpdate_MOVCLA
            AddHandler dsShared.Tables("MOVCLA").ColumnChanged, AddressOf AfterColUpdate_MOVCLA

            AddHandler dsShared.Tables("MOVCONA").ColumnChanging, AddressOf BeforeColUpdate_MOVCONA
            AddHandler dsShared.Tables("MOVCONA").ColumnChanged, AddressOf AfterColUpdate_MOVCONA

            ' For a type "T" document, stores the timestamp of the "U" document with the same
            ' year, series and number.
            If dttET.Rows.Count > 0 Then
                If dttET.Rows(0)("et_tipork").ToString = "T" Then
                    dtTimeStampDocU = oCldBoll.GetTimeStampTestmag(strDittaCorrente, "U", NTSCInt(dttET.Rows(0)("et_anno")), _
                    NTSCStr(dttET.Rows(0)("et_serie")), NTSCInt(dttET.Rows(0)("et_numdoc")))
                End If

                ' Only bit 1 of et_ccambiati is tested. For example, 3 And 1 = 1 sets
                ' bModifCastScad, while 2 And 1 = 0 clears it.
                If (NTSCInt(dttET.Rows(0)("et_ccambiati")) And 1) = 1 Then
                    bModifCastScad = True 'se la l'ho permesso durante la creazione allora ricalcolo sempre il castelletto e lo scadenziario
                Else
                    bModifCastScad = False
                End If
            End If

            ' A new document (lNumdoc = 0) stops here after AcceptChanges. The payment date,
            ' evasion update, lock, TestaBlocchi, cell colouring, contract checks and unbound
            ' columns are all skipped.
            If lNumdoc = 0 Then
                ds.AcceptChanges()

                Return (True)
            End If

            If dttET.Rows.Count > 0 Then
                ' An empty et_datapag is filled by CalcolaDataScadenza, using the document type,
                ' et_datpar and the document date as a short date string.
                If NTSCStr(dttET.Rows(0)("et_datapag")) = "" Then
                    dttET.Rows(0)("et_datapag") = CalcolaDataScadenza(NTSCStr(dttET.Rows(0)("et_tipork")), _
                    NTSCStr(dttET.Rows(0)("et_datpar")), _
                    NTSCDate(dttET.Rows(0)("et_datdoc")).ToShortDateString)
                End If

                If Not bNew Then

                    ' Either update failing ends the open. For type "T", the "U" document with the
                    ' same year, series and number is updated too.
                    Dim bRet As Boolean = ApriDocumentoAggUnicaEvasioneSaldo(strTipoDoc, nAnno, strSerie, lNumdoc)

                    If Not bRet Then Return False

                    If strTipoDoc = "T" Then
                        bRet = ApriDocumentoAggUnicaEvasioneSaldo("U", nAnno, strSerie, lNumdoc)
                        If Not bRet Then
                            Return False
                        End If
                    End If
                End If
                If bModPM Then
                    FileApriCaricaPM()
                End If

                '-------------------------------------------------------
                'Controllo Lock
                '-------------------------------------------------------
                DocumentLockCheck(dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), _
                dttET.Rows(0)("et_serie").ToString, NTSCInt(dttET.Rows(0)("et_numdoc")), 0, strNBolli)

                ' With nControllaConcorrenzaOggetti = -1, the user is only warned. With 1,
                ' bDocumentLockNoSave is set and the message says saving will not be possible. Any
                ' other value shows nothing.
                If strNBolli.Trim <> "" Then
                    If nControllaConcorrenzaOggetti = -1 Then
                        ThrowRemoteEvent(New NTSEventArgs("", strNBolli & vbCrLf & oApp.Tr(Me, 129176064247451172, "Potrebbe non essere possibile salvare il documento in apertura se il primo operatore apporterà delle modifiche." & vbCrLf & "Diversamente se modifichiamo il documento sarà il primo operatore a perdere il lavoro svolto.")))
                    End If

                    If nControllaConcorrenzaOggetti = 1 Then
                        bDocumentLockNoSave = True
                        ThrowRemoteEvent(New NTSEventArgs("", strNBolli & vbCrLf & oApp.Tr(Me, 129176039613408203, "Non sarà possibile salvare il documento in apertura.")))
                    End If
                End If

                ' A lock of its own is registered only when saving has not been blocked by the
                ' check above.
                If bDocumentLockNoSave Then
                Else
                    DocumentLockAdd(dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), _
                    dttET.Rows(0)("et_serie").ToString, NTSCInt(dttET.Rows(0)("et_numdoc")), 0, True)
                End If
            End If

            ' Skipped when the document is being reopened right after a save.
            If Not bInRiapriDopoSalva Then TestaBlocchi(bNew)

            NetProCheckOrdModifCanc(True)

            ' Colours every row of the shared body table, which is the one bound after
            ' ApriDocumento.
            For Each row As DataRow In dsShared.Tables("CORPO").Rows
                ColoraCelle(row)
            Next

            ' Runs only for an existing document with bModCCC and not opened from retail. Each of
            ' the six contract codes tm_codtes to tm_codtes6 is validated only when it is
            ' non-zero, and its description goes into the matching xx_ field. Promotions are then
            ' loaded and coloured.
            If Not bNew AndAlso bModCCC AndAlso Not bDocDaRetail Then
                If ds.Tables("TESTA").Rows.Count > 0 Then
                    If NTSCInt(dttETC.Rows(0)("tm_codtes")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes")), "tm_codtes", "xx_codtes")
                    End If
                    If NTSCInt(dttETC.Rows(0)("tm_codtes2")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes2")), "tm_codtes2", "xx_codtes2")
                    End If
                    If NTSCInt(dttETC.Rows(0)("tm_codtes3")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes3")), "tm_codtes3", "xx_codtes3")
                    End If
                    If NTSCInt(dttETC.Rows(0)("tm_codtes4")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes4")), "tm_codtes4", "xx_codtes4")
                    End If
                    If NTSCInt(dttETC.Rows(0)("tm_codtes5")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes5")), "tm_codtes5", "xx_codtes5")
                    End If
                    If NTSCInt(dttETC.Rows(0)("tm_codtes6")) <> 0 Then
                        ValidaContratto(dttETC.Rows(0), NTSCInt(dttETC.Rows(0)("tm_codtes6")), "tm_codtes6", "xx_codtes6")
                    End If

                    CaricaPromozioni()
                    ColoraGrigliaPromozioni()
                End If
            End If

            ' Runs after the contracts and promotions, just before the changes are accepted.
            AggiungiColonneUnbound(ds)

            ' Clears the header change flag and commits every row and column change made while
            ' loading. Defaults, renames and computed fields then show as Unchanged, so they are
            ' not treated as user edits.
            bHasChangesET = False
            ds.AcceptChanges()

            Return True
        Catch ex As Exception
            ' On an error, either an NTSException is thrown or the message is raised as an event.
            ' In the event case the function falls through and returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError)))
            End If
        Finally
            ' Runs on every exit, including the early returns and the error path.
            bCaricamentoDocumentoOrdine = False
        End Try
    End Function

End Class
