' Builds document lines of a CLEVEBOLL document from c/to visione balances and keeps a selection
' grid over those balances consistent while the user edits it. CreaSaldiCtoVisione picks a
' warehouse from the header causals and has oCldBoll fill the SALDI table of dsSaldi. It then
' subtracts what lines already in dttEC take from each balance, drops exhausted rows and attaches
' the two column-change handlers. While those handlers are attached, editing mm_quadaeva sets
' xx_selez, and setting xx_selez copies or clears the quantities to evade; strPrevCelValue carries
' an "unchanged value" marker from the Before handler to the After handler. InserisciDaCtoVisione
' then detaches the handlers and turns every SALDI row with a nonzero mm_quadaeva into a saved
' dttEC line. Every method handles errors the same way, rethrowing them as NTSException or raising
' them as a remote event, so the Boolean functions return False after a reported error.
Imports System.Data.SqlClient.SqlConnection
Imports System.Data.SqlClient.SqlCommand
Imports System.Data.SqlClient.SqlDataReader
Imports System.Data.SqlClient.SqlException
Imports System.Data.SqlClient.SqlParameter
Imports System.Data.SqlClient.SqlParameterCollection
Imports System.Data.SqlClient.SqlDataAdapter
Imports RSTampa = SytaVan.CLE__STAMPA
Imports RVDoc = SytaVan.CLEVEDOCU



Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU


    ''' <summary>
    ''' Passes the given row straight to oCldBoll, which fills dttOut; the result is whatever that
    ''' call returns.
    ''' </summary>
    Public Overridable Function TCOOrdiniCollegati(ByVal dtrRow As System.Data.DataRow, _
                                                   ByRef dttOut As DataTable) As Boolean
        Try
            Return oCldBoll.TCOOrdiniCollegati(dtrRow, dttOut)
        Catch exc As Exception

            ' When GestErrorCallThrow is set the error reaches the caller as an NTSException;
            ' otherwise it is only reported through a remote event and the function falls through
            ' to its default False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            ' No Return follows, so a Boolean function ends here with False.
            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Same delegation as TCOOrdiniCollegati, but the current company code is added in front of the
    ''' caller's filter values.
    ''' </summary>
    Public Overridable Function GetOrdiniPerAutoevasione(ByVal strCodart As String, _
                                        ByVal nFase As Integer, _
                                        ByVal lConto As Integer, _
                                        ByVal nValuta As Integer, _
                                        ByVal strScorpo As String, _
                                        ByRef dttOut As System.Data.DataTable) As Boolean
        Try
            Return oCldBoll.GetOrdiniPerAutoevasione(Me.strDittaCorrente, _
                                                     strCodart, nFase, lConto, nValuta, _
                                                     strScorpo, dttOut)
        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' dsSaldi must come back with a "SALDI" table, since every later step addresses it by that
    ''' name.
    ''' </summary>
    Public Overridable Function CreaSaldiCtoVisione(ByRef dsSaldi As System.Data.DataSet) As Boolean

        Dim nCausaleMag As Integer = 0
        Dim dttTabUcaMag As New System.Data.DataTable
        Dim RowSaldoCVSel() As System.Data.DataRow = Nothing
        Dim RowRichOrdSel() As System.Data.DataRow = Nothing
        Dim nRigaOrdRich As Integer = 0
        Dim RowET As System.Data.DataRow
        Try
            ' Assumes the header table holds at least one row; an empty dttET throws and goes to
            ' the error path.
            RowET = dttET.Rows(0)

            ' Header documents of type "T" are refused before any lookup is made.
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                MyBase.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129605732295898437, "Funzione non utilizzabile nei Carichi da produzione")))
                Return False
            End If

            '---------------------------------------
            '--- Individua causale per lo scarico ---
            '---------------------------------------
            oCldBoll.ValCodiceDb(CLN__STD.NTSCInt(dttET.Rows(0).Item("et_causale")).ToString, _
                                 Me.strDittaCorrente, "TABCAUM", "N", _
                                 "", dttTabUcaMag, "", "", "")

            ' Assumes the causal lookup returned a row. With a "U" type causal the warehouse comes
            ' from et_magaz, e.g. causal "U" and et_magaz 3 give nCausaleMag 3, and the linked
            ' causal below is never examined.
            If dttTabUcaMag.Rows(0).Item("tb_tipcaum").ToString = "U" Then
                nCausaleMag = CLN__STD.NTSCInt(dttET.Rows(0).Item("et_magaz"))
                If nCausaleMag = 0 Then
                    MyBase.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129605718270263672, "ATTENZIONE: Indicare prima in testata documento il magazzino 1 da cui scaricare il c/to visione. Operazione annullata")))
                    Return False
                End If
            End If

            ' The linked causal tb_causec is tried only when the first causal yielded no
            ' warehouse, and only if it is nonzero.
            If nCausaleMag = 0 And CLN__STD.NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec")) <> 0 Then
                oCldBoll.ValCodiceDb(CLN__STD.NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec")).ToString, _
                                     Me.strDittaCorrente, "TABCAUM", "N", _
                                     "", dttTabUcaMag, "", "", "")

                If dttTabUcaMag.Rows(0).Item("tb_tipcaum").ToString = "U" Then
                    ' For the linked causal the warehouse is taken from the second header
                    ' warehouse et_magaz2 instead.
                    nCausaleMag = CLN__STD.NTSCInt(dttET.Rows(0).Item("et_magaz2"))
                    If nCausaleMag = 0 Then
                        MyBase.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129605718864892578, "ATTENZIONE: Indicare prima in testata documento il magazzino 2 da cui scaricare il c/to visione. Operazione annullata")))
                        Return False
                    End If
                End If
            End If

            ' Reached with 0 when neither causal has type "U", so no balances are requested.
            If nCausaleMag = 0 Then
                MyBase.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129605717632509766, "ATTENZIONE: nessuna delle causali di magazzino di testata scaricano il c/to visione. Operazione annullata")))
                Return False
            End If

            ' nCausaleMag is passed as the warehouse whose balances are loaded, together with the
            ' document key and customer/destination.
            If Not oCldBoll.CreaSaldiCtoVisione(Me.strDittaCorrente, _
                                    RowET("et_tipork").ToString, _
                                    CLN__STD.NTSCInt(RowET("et_anno")), _
                                    RowET("et_serie").ToString, _
                                    CLN__STD.NTSCInt(RowET("et_numdoc")), _
                                    nCausaleMag, _
                                    CLN__STD.NTSCInt(RowET("et_conto")), _
                                    CLN__STD.NTSCInt(RowET("et_coddest")), "", 0, _
                                    dsSaldi) Then
                Return False
            Else
                RowET = Nothing
                ' An empty SALDI table skips the subtraction but still gets AcceptChanges and the
                ' handlers.
                If dsSaldi.Tables.Item("SALDI").Rows.Count > 0 Then

                    ' Only lines that come from a c/to visione (ec_cvnum nonzero) and move the
                    ' chosen warehouse on either side reduce a balance.
                    For Each RowBCO As System.Data.DataRow In dttEC.Rows
                        '---------------------------------------------------------
                        '--- Se riga evasione da c/to visione sul magazzino
                        '--- scaricato, tolgo la quantita' gia' in documento
                        '---------------------------------------------------------
                        If CLN__STD.NTSCInt(RowBCO.Item("ec_cvnum")) <> 0 And _
                           (nCausaleMag = CLN__STD.NTSCInt(RowBCO.Item("ec_magaz")) Or _
                            nCausaleMag = CLN__STD.NTSCInt(RowBCO.Item("ec_magaz2"))) Then
                            ' Matches the balance by article, phase and the full origin key down
                            ' to the line; CStrSQL quotes the string values for the filter
                            ' expression. Select skips rows already deleted, so a second document
                            ' line pointing at an exhausted balance changes nothing.
                            RowSaldoCVSel = dsSaldi.Tables.Item("SALDI").Select( _
                                                "mm_codart = " & CLN__STD.CStrSQL(CLN__STD.NTSCStr(RowBCO.Item("ec_codart"))) & _
                                                " AND mm_fase = " & CLN__STD.NTSCInt(RowBCO.Item("ec_fase")) & _
                                                " AND mm_cvtipo = " & CLN__STD.CStrSQL(RowBCO.Item("ec_cvtipo")) & _
                                                " AND mm_cvanno = " & CLN__STD.NTSCInt(RowBCO.Item("ec_cvanno")) & _
                                                " AND mm_cvserie = " & CLN__STD.CStrSQL(RowBCO.Item("ec_cvserie")) & _
                                                " AND mm_cvnum = " & CLN__STD.NTSCInt(RowBCO.Item("ec_cvnum")) & _
                                                " AND mm_cvriga = " & CLN__STD.NTSCInt(RowBCO.Item("ec_cvriga")))

                            ' For example, 10 still on approval minus 4 already in the document
                            ' leaves 6. A line of 10 leaves 0 and the row is dropped. A
                            ' negative remainder drops the row too.
                            If RowSaldoCVSel.Length > 0 Then
                                RowSaldoCVSel(0).Item("mm_qtares") = CLN__STD.NTSCDec(RowSaldoCVSel(0).Item("mm_qtares")) - _
                                                                     CLN__STD.NTSCDec(RowBCO.Item("ec_quant"))
                                ' In the bModTCO case the 24 per-slot residuals are reduced too,
                                ' using the dttECTC row with the same document key and line.
                                If bModTCO Then
                                    RowRichOrdSel = Me.dttECTC.Select( _
                                                        "ec_tipork = " & CLN__STD.CStrSQL(RowBCO.Item("ec_tipork")) & _
                                                        " AND ec_anno = " & CLN__STD.NTSCInt(RowBCO.Item("ec_anno")) & _
                                                        " AND ec_serie = " & CLN__STD.CStrSQL(RowBCO.Item("ec_serie")) & _
                                                        " AND ec_numdoc = " & CLN__STD.NTSCInt(RowBCO.Item("ec_numdoc")) & _
                                                        " AND ec_riga = " & CLN__STD.NTSCInt(RowBCO.Item("ec_riga")))
                                    If RowRichOrdSel.Length > 0 Then
                                        ' Slots run 01 to 24, pairing mm_qtares_NN with
                                        ' ec_quantNN; a missing dttECTC row leaves the slot
                                        ' residuals untouched.
                                        For nRigaOrdRich = 1 To 24
                                            RowSaldoCVSel(0).Item("mm_qtares_" & nRigaOrdRich.ToString("00")) = CLN__STD.NTSCDec(RowSaldoCVSel(0).Item("mm_qtares_" & nRigaOrdRich.ToString("00"))) - _
                                                                                                                CLN__STD.NTSCDec(RowRichOrdSel(0).Item("ec_quant" & nRigaOrdRich.ToString("00")))
                                        Next
                                    End If
                                End If
                                '--------------------------------------------------
                                '--- Cancella righe dove non c'è più nulla da scaricare
                                '--------------------------------------------------
                                If CLN__STD.NTSCDec(RowSaldoCVSel(0).Item("mm_qtares")) <= 0 Then
                                    ' Delete only marks the row; the total residual alone decides,
                                    ' whatever the slot residuals hold.
                                    RowSaldoCVSel(0).Delete()
                                End If
                            End If
                        End If
                    Next

                End If

                ' Commits the subtractions and physically removes the deleted rows, so the grid
                ' starts from a clean state with no pending changes.
                dsSaldi.AcceptChanges()

                '-------------------------------------
                '--- Riabilito gestione eventi
                '-------------------------------------
                AddHandler dsSaldi.Tables.Item("SALDI").ColumnChanging, AddressOf Me.BeforeColUpdate_SALDICV
                ' Handlers are attached only after all the adjustments above, so those writes
                ' never reached them; InserisciDaCtoVisione detaches the same pair.
                AddHandler dsSaldi.Tables.Item("SALDI").ColumnChanged, AddressOf Me.AfterColUpdate_SALDICV

                Return True
            End If
        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        Finally
            dttTabUcaMag.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Expects the SALDI table prepared by CreaSaldiCtoVisione, with mm_quadaeva filled in through
    ''' the selection handlers.
    ''' </summary>
    Public Overridable Function InserisciDaCtoVisione(ByRef dttSaldi As System.Data.DataTable) As Boolean
        Dim nQtaEvasa As Decimal = 0
        Dim strMsgBox As String = ""
        Dim nRigaOrdRich As Integer = 0
        Dim dttMovmagDaCV As New System.Data.DataTable
        Try

            '------------------------------------------
            '--- Toglie gestione eventi per accellerare
            '------------------------------------------
            RemoveHandler dttSaldi.ColumnChanging, AddressOf Me.BeforeColUpdate_SALDICV
            ' Once removed, later edits of dttSaldi fire no handlers until CreaSaldiCtoVisione
            ' attaches them again.
            RemoveHandler dttSaldi.ColumnChanged, AddressOf Me.AfterColUpdate_SALDICV

            '------------------------------------------------------------------
            '--- Selezione righe con Quantità da evadere per righe con c/to visione
            '------------------------------------------------------------------
            Dim RowSaldoCVSel() As System.Data.DataRow = _
                dttSaldi.Select("mm_quadaeva <> 0", "mm_codart, mm_fase")

            For indexExtract As Integer = 0 To RowSaldoCVSel.Length - 1
                Dim RowSaldoCV As System.Data.DataRow = RowSaldoCVSel(indexExtract)

                '-----------------------------------------------------------
                '--- Inserimento in tabella EC nuova riga da c/to visione
                '-----------------------------------------------------------

                bInInsertArticoDaZoom = True
                ' The new row is always the last one, so it is addressed by Count - 1 here and
                ' further down.
                Me.dttEC.Rows.Add(Me.dttEC.NewRow)
                With Me.dttEC.Rows(Me.dttEC.Rows.Count - 1)
                    '----------------------------------
                    .Item("codditt") = "."
                    .Item("codditt") = Me.strDittaCorrente
                    .Item("ec_codart") = RowSaldoCV.Item("mm_codart")
                    .Item("ec_descr") = RowSaldoCV.Item("mm_descr")
                    .Item("ec_desint") = RowSaldoCV.Item("mm_desint")
                    .Item("ec_note") = RowSaldoCV.Item("mm_note")
                    .Item("ec_fase") = RowSaldoCV.Item("mm_fase")
                    .Item("ec_quant") = CLN__STD.NTSCDec(RowSaldoCV.Item("mm_quadaeva"))
                    ' Converts ec_quant from ec_ump into ec_unmis using the measures already in
                    ' the new row; on a False result ec_colli keeps whatever value it had.
                    If Me.oCleComm.ConvQuantUM(Me.strDittaCorrente, .Item("ec_codart").ToString, .Item("ec_ump").ToString, _
                                               CLN__STD.NTSCDec(.Item("ec_quant")), _
                                               CLN__STD.NTSCDec(.Item("ec_misura1")), _
                                               CLN__STD.NTSCDec(.Item("ec_misura2")), _
                                               CLN__STD.NTSCDec(.Item("ec_misura3")), _
                                               .Item("ec_unmis").ToString, nQtaEvasa, strMsgBox, oApp.NDecQta, ".", ".", -1, ".", -1, ".", ".") = True Then
                        bInValidazQuant = True
                        ' bInValidazQuant is raised only around this one assignment.
                        .Item("ec_colli") = nQtaEvasa
                        bInValidazQuant = False
                    End If

                    '------------------------------------------------
                    '--- Lotto/Commessa/ Ripartizione a priorita'
                    '------------------------------------------------
                    .Item("xxo_lottox") = RowSaldoCV.Item("mm_lotto")

                    '----------------------------
                    '--- Dati c/to visione di origine
                    '----------------------------
                    .Item("ec_commeca") = RowSaldoCV.Item("mm_commeca")
                    .Item("ec_subcommeca") = RowSaldoCV.Item("mm_subcommeca")
                    .Item("ec_cvtipo") = RowSaldoCV.Item("mm_cvtipo")
                    .Item("ec_cvanno") = RowSaldoCV.Item("mm_cvanno")
                    .Item("ec_cvserie") = RowSaldoCV.Item("mm_cvserie")
                    .Item("ec_cvnum") = RowSaldoCV.Item("mm_cvnum")
                    .Item("ec_cvriga") = RowSaldoCV.Item("mm_cvriga")

                    '-----------------------------------------------------
                    '--- Imposto prezzo e sconto del carico da c/to visione
                    '-----------------------------------------------------
                    If bUsaPrezziScontiCtoVisione Then
                        ' Reads the origin stock movement line to copy its prices and discounts; a
                        ' failed read stops the whole run, leaving lines saved in earlier
                        ' iterations in place.
                        If Me.oCldBoll.GetMovmagRiga(Me.strDittaCorrente, RowSaldoCV.Item("mm_cvtipo").ToString, _
                                                     CLN__STD.NTSCInt(RowSaldoCV.Item("mm_cvanno")), _
                                                     RowSaldoCV.Item("mm_cvserie").ToString, _
                                                     CLN__STD.NTSCInt(RowSaldoCV.Item("mm_cvnum")), _
                                                     CLN__STD.NTSCInt(RowSaldoCV.Item("mm_cvriga")), _
                                                     dttMovmagDaCV) = False Then
                            Return False
                        End If

                        If dttMovmagDaCV.Rows.Count > 0 Then
                            .Item("ec_prelist") = dttMovmagDaCV.Rows(0).Item("mm_prelist")
                            .Item("ec_prezvalc") = dttMovmagDaCV.Rows(0).Item("mm_prezvalc")
                            ' Header et_scorpo "S" copies mm_preziva into ec_preziva; any other
                            ' value copies mm_prezzo into ec_prezzo, so only one of the two prices
                            ' is set.
                            If CLN__STD.NTSCStr(Me.dttET.Rows(0).Item("et_scorpo")) = "S" Then
                                .Item("ec_preziva") = dttMovmagDaCV.Rows(0).Item("mm_preziva")
                            Else
                                .Item("ec_prezzo") = dttMovmagDaCV.Rows(0).Item("mm_prezzo")
                            End If
                            .Item("ec_scont1") = dttMovmagDaCV.Rows(0).Item("mm_scont1")
                            .Item("ec_scont2") = dttMovmagDaCV.Rows(0).Item("mm_scont2")
                            .Item("ec_scont3") = dttMovmagDaCV.Rows(0).Item("mm_scont3")
                            .Item("ec_scont4") = dttMovmagDaCV.Rows(0).Item("mm_scont4")
                            .Item("ec_scont5") = dttMovmagDaCV.Rows(0).Item("mm_scont5")
                            .Item("ec_scont6") = dttMovmagDaCV.Rows(0).Item("mm_scont6")
                        End If
                    End If
                End With

                '-----------------------------
                '--- Aggiorno qta da evadere riga Richieste ordini/produzione
                '-----------------------------
                If bModTCO And CLN__STD.NTSCInt(Me.dttEC.Rows(Me.dttEC.Rows.Count - 1).Item("xxo_codtagl")) <> 0 Then
                    ' Only when bModTCO and the new line has a nonzero xxo_codtagl; the last
                    ' dttECTC row is taken as the one belonging to the new line, and its 24 slots
                    ' get the slot quantities to evade.
                    For nRigaOrdRich = 1 To 24
                        Me.dttECTC.Rows(Me.dttECTC.Rows.Count - 1).Item("ec_quant" & nRigaOrdRich.ToString("00")) = _
                            CLN__STD.NTSCDec(RowSaldoCV.Item("mm_quadaeva_" & nRigaOrdRich.ToString("00")))
                    Next
                End If

                ' On a failed save the new row, and its dttECTC row in the bModTCO case, are
                ' deleted and the loop stops; earlier lines stay saved.
                If Me.RecordSalva(Me.dttEC.Rows.Count - 1, False) = False Then
                    If bModTCO And CLN__STD.NTSCInt(Me.dttEC.Rows(Me.dttEC.Rows.Count - 1).Item("xxo_codtagl")) <> 0 Then
                        Me.dttECTC.Rows(Me.dttECTC.Rows.Count - 1).Delete()
                    End If
                    Me.dttEC.Rows(Me.dttEC.Rows.Count - 1).Delete()
                    Return False
                End If
            Next

            ' Also returned when no row had a quantity to evade.
            Return True

        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        Finally
            dttMovmagDaCV.Clear()
            bInInsertArticoDaZoom = False
        End Try
    End Function

    ''' <summary>
    ''' Runs before any SALDI column changes. It routes the change to a method named
    ''' BeforeColUpdate_SALDICV_ plus the lowercase column name, when one exists.
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_SALDICV(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim strMsgBox As String = ""
        Dim methInfoGrid As System.Reflection.MethodInfo
        Dim strProcName As String

        Try
            '-------------------------------
            '--- Ctrl Valore Modifica cella
            '-------------------------------

            If CLN__STD.ValoriUguali(e.ProposedValue.ToString, e.Row.Item(e.Column.ColumnName).ToString) Then
                ' An unchanged value leaves the marker "COLUMN;" (e.g. "XX_SELEZ;") for the After
                ' handler and skips validation and dispatch. The assignment replaces any marker
                ' already there.
                strPrevCelValue = e.Column.ColumnName.ToUpper + ";"
                Exit Sub
            End If

            ' A failing cell check becomes an NTSException that goes through this method's own
            ' Catch.
            If CLN__STD.CheckCellaShort(e, strMsgBox) = False Then
                Throw New NTSException(strMsgBox)
            End If

            '-----------------------------------------
            strProcName = "BeforeColUpdate_SALDICV_" + e.Column.ColumnName.ToLower
            ' GetMethod finds only public members and matches the name case-sensitively, so a
            ' column mm_quadaeva reaches BeforeColUpdate_SALDICV_mm_quadaeva.
            methInfoGrid = Me.GetType.GetMethod(strProcName)
            If Not methInfoGrid Is Nothing Then
                methInfoGrid.Invoke(Me, New Object() {sender, e})
            End If
            '-----------------------------
        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Keeps the selection flag in step with the typed quantity, e.g. 6 gives "S" and 0 gives "N".
    ''' </summary>
    Public Overridable Sub BeforeColUpdate_SALDICV_mm_quadaeva(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Try
            ' The proposed value is tested, since the row still holds the old quantity at this
            ' point.
            If CLN__STD.NTSCDec(e.ProposedValue) = 0 Then
                e.Row.Item("xx_selez") = "N"
            Else
                e.Row.Item("xx_selez") = "S"
            End If
        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Sub
    ''' <summary>
    ''' Runs after any SALDI column changes; skipped when the Before handler left the marker for
    ''' this column, in which case the marker is removed.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_SALDICV(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim methInfoGrid As System.Reflection.MethodInfo
        Dim strProcName As String

        Try
            ' Removing the marker keeps it from also skipping a later real change of the same
            ' column.
            If Me.strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";") > -1 Then
                Me.strPrevCelValue = strPrevCelValue.Remove(strPrevCelValue.IndexOf(e.Column.ColumnName.ToUpper + ";"), _
                                                            e.Column.ColumnName.ToUpper.Length + 1)
                Exit Sub
            End If

            ' Tells the client which grid cell changed, as "table§column", e.g. "SALDI§xx_selez".
            Me.ThrowRemoteEvent(New NTSEventArgs("GRIAGG", e.Column.Table.TableName + "§" + e.Column.ColumnName))
            e.Row.EndEdit()
            '-----------------------------------------
            e.Row.EndEdit()
            ' Dispatches by the same naming rule as the Before handler, with prefix
            ' AfterColUpdate_SALDICV_.
            strProcName = "AfterColUpdate_SALDICV_" + e.Column.ColumnName.ToLower
            methInfoGrid = Me.GetType.GetMethod(strProcName)
            If Not methInfoGrid Is Nothing Then
                methInfoGrid.Invoke(Me, New Object() {sender, e})
            End If
            '-------------------------
        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Sub

    ''' <summary>
    ''' Selecting a row fills the quantities to evade from the residuals; deselecting clears them,
    ''' the total and all 24 slots alike.
    ''' </summary>
    Public Overridable Sub AfterColUpdate_SALDICV_xx_selez(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs)
        Dim nRigaOrdRich As Integer = 0
        Try
            If CLN__STD.NTSCStr(e.ProposedValue) = "S" Then
                ' Writing mm_quadaeva fires the Before handler again, which sets xx_selez back to
                ' "S"; when ValoriUguali reports that value equal, the marker path stops the chain
                ' there. E.g. residual 6 gives a quantity to evade of 6.
                e.Row.Item("mm_quadaeva") = CLN__STD.NTSCDec(e.Row.Item("mm_qtares"))
                For nRigaOrdRich = 1 To 24
                    e.Row.Item("mm_quadaeva_" & nRigaOrdRich.ToString("00")) = CLN__STD.NTSCDec(e.Row.Item("mm_qtares_" & nRigaOrdRich.ToString("00")))
                Next
            Else
                ' Zero makes the mm_quadaeva handler propose "N", which matches the value just
                ' set, so the chain stops the same way.
                e.Row.Item("mm_quadaeva") = 0
                For nRigaOrdRich = 1 To 24
                    e.Row.Item("mm_quadaeva_" & nRigaOrdRich.ToString("00")) = 0
                Next
            End If

        Catch exc As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(exc, Me, , oApp.InfoError))
            End If

            MyBase.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(exc, Me, , oApp.InfoError)))
        End Try
    End Sub
End Class
