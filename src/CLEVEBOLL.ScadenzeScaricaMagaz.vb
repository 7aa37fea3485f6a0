' Adds three operations on the document's shared header table dttET and body table dttEC (plus the
' per-size table dttECTC), each saved row by row through RecordSalva. ScriviRigaDaConai appends
' one body row built from an input row's quantity and contribution values. ApriScadenze checks the
' payment code and the document type before handing off to CalcolaScadenzeStandard. ScaricaMagaz
' validates the movement reason and the warehouses, loads stock through
' oCldBoll.ScaricaMagazGetEsist and writes one body row per item with nonzero stock. Errors go to
' GestError and are either rethrown as NTSException or raised as a remote event, depending on
' GestErrorCallThrow; in the second case the function returns its default False.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Data.SqlClient

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Appends one body row from dtrIn, saves it, and returns whether the save succeeded; a row
    ''' that fails to save is removed again so dttEC holds no unsaved line.
    ''' </summary>
    Public Overridable Function ScriviRigaDaConai(ByRef dtrIn As DataRow) As Boolean
        Dim dtrECNew As DataRow
        Dim decQuantConai As Decimal = 0
        Try
            bInImportConai = True
            ' The quantity is rounded to 3 decimals. When the account's an_gescon is "E", it is
            ' then cut by the MinPerescon percentage: QuantConai 10 with MinPerescon 20 gives 10 *
            ' (80 / 100) = 8.000.
            decQuantConai = ArrDbl(NTSCDec(dtrIn("QuantConai")), 3)
            If dttEt_conto.Rows(0).Item("an_gescon").ToString = "E" Then
                If NTSCDec(dtrIn("MinPerescon")) <> 0 Then
                    decQuantConai = ArrDbl(decQuantConai * ((100 - NTSCDec(dtrIn("MinPerescon"))) / 100), 3)
                End If
            End If
            ' The new row is always the last one in dttEC, and RecordSalva and the cleanup on
            ' failure both find it by that index.
            dttEC.Rows.Add(dttEC.NewRow)
            dtrECNew = dttEC.Rows(dttEC.Rows.Count - 1)

            dtrECNew("codditt") = "."
            dtrECNew("codditt") = strDittaCorrente
            dtrECNew("ec_codart") = dtrIn("mma_codart").ToString
            dtrECNew("ec_colli") = 0
            dtrECNew("ec_quant") = decQuantConai
            ' The currency price is filled only when the header's et_valuta is greater than zero;
            ' the base-currency price below is always written.
            If NTSCInt(dttET.Rows(0).Item("et_valuta")) > 0 Then
                dtrECNew("ec_prezvalc") = NTSCDec(dtrIn("MinContribv"))
            End If
            dtrECNew("ec_prezzo") = NTSCDec(dtrIn("MinContrib"))
            ' List price, all six discounts and both commissions are zeroed, so the row's value
            ' rests only on the contribution price and the quantity.
            dtrECNew("ec_prelist") = 0
            dtrECNew("ec_scont1") = 0
            dtrECNew("ec_scont2") = 0
            dtrECNew("ec_scont3") = 0
            dtrECNew("ec_scont4") = 0
            dtrECNew("ec_scont5") = 0
            dtrECNew("ec_scont6") = 0
            dtrECNew("ec_provv") = 0
            dtrECNew("ec_provv2") = 0
            dtrECNew = Nothing
            ' RecordSalva takes the row index rather than the row object, which is why the local
            ' reference was dropped just before.
            If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
                dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                Return (False)
            Else
                Return (True)
            End If
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' Reset in Finally, so the flag is cleared even when the save throws.
            bInImportConai = False
        End Try

    End Function
    ''' <summary>
    ''' Runs three checks in turn: the payment code must be set, the document type code must exist
    ''' in TABTPBF, and summary-type documents are refused. If a check fails, the method reports it,
    ''' blanks all 8 installment slots (type, date, amount, currency amount) and returns False.
    ''' Otherwise it returns the result of CalcolaScadenzeStandard(True).
    ''' </summary>
    Public Overridable Function ApriScadenze() As Boolean
        Dim lngElement As Integer = 0
        Dim dttTable As New DataTable
        Try
            If NTSCInt(dttET.Rows(0).Item("et_codpaga")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs ("", oApp.Tr (Me, 128669122852656250, "Inserire il codice pagamento prima di modificare le rate delle scadenze.")))

                ' Installment columns are numbered 1 to 8 by name suffix, for example et_datsca_3.
                ' Dates are set to DBNull rather than zero.
                For lngElement = 1 To 8
                    dttET.Rows(0).Item("et_tippaga_" & lngElement.ToString) = 0
                    dttET.Rows(0).Item("et_datsca_" & lngElement.ToString) = DBNull.Value
                    dttET.Rows(0).Item("et_impsca_" & lngElement.ToString) = 0
                    dttET.Rows(0).Item("et_impscav_" & lngElement.ToString) = 0
                Next
                Return (False)
            End If

            ' The lookup fills dttTable. No rows means the et_tipobf code does not exist for the
            ' current company.
            Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_tipobf")).ToString, strDittaCorrente, "TABTPBF", "N", "", dttTable)
            If dttTable.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669125857031250, "Il codice Tipo Bolla/Fattura inserito non è valido.")))

                For lngElement = 1 To 8
                    dttET.Rows(0).Item("et_tippaga_" & lngElement.ToString) = 0
                    dttET.Rows(0).Item("et_datsca_" & lngElement.ToString) = DBNull.Value
                    dttET.Rows(0).Item("et_impsca_" & lngElement.ToString) = 0
                    dttET.Rows(0).Item("et_impscav_" & lngElement.ToString) = 0
                Next
                Return (False)
            End If

            ' tb_flresocl "S" or "F" blocks editing only when et_tipork is B, F, M or T; other
            ' document kinds with such a type code go on to the standard calculation.
            If (dttTable.Rows(0).Item("tb_flresocl").ToString = "S" Or dttTable.Rows(0).Item("tb_flresocl").ToString = "F") Then
                If dttET.Rows(0).Item("et_tipork").ToString = "B" Or dttET.Rows(0).Item("et_tipork").ToString = "F" Or dttET.Rows(0).Item("et_tipork").ToString = "M" Or dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669126719843750, "Non è possibile modificare le rate scadenze su documenti da riepilogare.")))

                    For lngElement = 1 To 8
                        dttET.Rows(0).Item("et_tippaga_" & lngElement.ToString) = 0
                        dttET.Rows(0).Item("et_datsca_" & lngElement.ToString) = DBNull.Value
                        dttET.Rows(0).Item("et_impsca_" & lngElement.ToString) = 0
                        dttET.Rows(0).Item("et_impscav_" & lngElement.ToString) = 0
                    Next
                    Return (False)
                End If
            End If

            dttTable.Clear()

            If Not CalcolaScadenzeStandard(True) Then Return (False)
            Return (True)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            dttTable.Clear()
        End Try

    End Function

    ''' <summary>
    ''' Builds the document body from the stock of one warehouse. It first validates the document
    ''' kind, the movement reason (and any linked second reason) and the warehouse pair, and
    ''' requires an empty body. After the user confirms, it loads stock rows, optionally drops
    ''' negative ones, and appends and saves one dttEC row per nonzero quantity. Processing can be
    ''' capped by a row limit. User refusals and "nothing found" return True; validation failures
    ''' return False.
    ''' </summary>
    Public Overridable Function ScaricaMagaz() As Boolean
        Dim bIncludNegativi As Boolean = False
        Dim bInCauSemplice As Boolean = False
        Dim intNrMaxRighe As Integer = 0
        Dim dttCausale As New DataTable
        Dim dttEsist As New DataTable
        Dim dttMagTrasf As New DataTable

        Dim dtrResult() As DataRow
        Dim dtrESRow As DataRow
        Dim dtcResult() As DataRow

        Dim mssg As NTSEventArgs = Nothing
        Dim intMagEsist As Integer = 0
        Dim intMagNoEsist As Integer = 0
        Dim intCauSorg As Integer = NTSCInt(dttET.Rows(0).Item("et_causale"))
        Dim intCausEsist As Integer = 0
        Dim intMagPartenza As Integer = NTSCInt(dttET.Rows(0).Item("et_magaz"))
        Dim intMagDestinaz As Integer = NTSCInt(dttET.Rows(0).Item("et_magaz2"))
        Dim intTag As Integer = 0
        Dim bPrevInsert As Boolean = False
        Dim nrArticoliElaborati As Integer = 0
        Dim dtrNewEC As DataRow

        Try
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698288089218750, "Funzionalità non disponibile sui documenti di tipo 'Carico di produzione'.")))
                Return (False)
            End If

            Call oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_causale")).ToString, strDittaCorrente, "TABCAUM", "N", "", dttCausale)
            ' tb_esist = 0 means the reason does not move stock, so there would be nothing to
            ' unload.
            If NTSCInt(dttCausale.Rows(0).Item("tb_esist")) = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698292701093750, "Non è possibile eseguire l'elaborazione in quanto la causale |" & NTSCInt(dttET.Rows(0).Item("et_causale")).ToString & "| non movimenta l'esistenza")))
                Return (False)
            End If
            ' Company setting allowing reasons that move a single warehouse.
            bInCauSemplice = Me.oCldBoll.GetSettingBusDitt(Me.strDittaCorrente, "Bsvebolx", "Opzioni", ".", "ABilCausaliSemplici", "0", " ", "0")

            ' A reason with no linked reason (tb_causec = 0) is allowed only when simple reasons
            ' are enabled. In that case the destination warehouse and the second reason are
            ' cleared, and stock is read from the source warehouse.
            If NTSCInt(dttCausale.Rows(0).Item("tb_causec")) = 0 Then
                If bInCauSemplice Then
                    intCausEsist = 0
                    intMagDestinaz = 0
                    intMagNoEsist = 0
                    intMagEsist = intMagPartenza
                Else
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698294111250000, "Non è possibile eseguire l'elaborazione in quanto la causale  |" & NTSCInt(dttET.Rows(0).Item("et_causale")).ToString & "| non movimenta due magazzini")))
                    Return (False)
                End If
            Else
                If intCausEsist = 0 Then
                    intCausEsist = NTSCInt(dttCausale.Rows(0).Item("tb_causec"))
                End If
                ' tb_esist = 1 reads stock from the destination warehouse, any other value from
                ' the source. For example, et_magaz 1, et_magaz2 2 and tb_esist 1 give intMagEsist
                ' 2 and intMagNoEsist 1.
                If NTSCInt(dttCausale.Rows(0).Item("tb_esist")) = 1 Then
                    intMagNoEsist = intMagPartenza
                    intMagEsist = intMagDestinaz
                Else
                    intMagNoEsist = intMagDestinaz
                    intMagEsist = intMagPartenza
                End If
            End If
            dttCausale.Clear()

            ' The linked reason must also move stock, or the second leg of the transfer would have
            ' no effect.
            If intCausEsist <> 0 Then

                Call oCldBoll.ValCodiceDb(intCausEsist.ToString, strDittaCorrente, "TABCAUM", "N", "", dttCausale)
                If NTSCInt(dttCausale.Rows(0).Item("tb_esist")) = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698294914843750, "Non è possibile eseguire l'elaborazione in quanto la causale |" & intCausEsist.ToString & "| non movimenta l'esistenza")))
                    Return (False)
                End If
                dttCausale.Clear()
            End If

            ' Single-warehouse mode needs only a nonzero source warehouse. Transfer mode needs two
            ' nonzero warehouses that differ.
            If bInCauSemplice And intCausEsist = 0 Then
                If intMagPartenza = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698295259218750, "Non è possibile eseguire l'elaborazione in quanto il magazzino ha codice = 0")))
                    Return (False)
                End If
            Else
                If intMagPartenza = 0 Or intMagDestinaz = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698295538125000, "Non è possibile eseguire l'elaborazione in quanto uno dei due magazzini ha codice = 0")))
                    Return (False)
                End If
                If intMagPartenza = intMagDestinaz Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698295677656250, "Non è possibile eseguire l'elaborazione in quanto il magazzino di carico e scarico sono identici")))
                    Return (False)
                End If
            End If

            ' The body must be empty, because generated rows are appended and never merged with
            ' existing ones.
            If dttEC.Rows.Count > 0 Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128698296177812500, "Non è possibile eseguire l'elaborazione in quanto nel corpo del documento sono presenti delle righe")))
                Return (False)
            End If

            ' Answering NO is treated as a normal exit and returns True, not a failure.
            mssg = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128698290195937500, "Procedere con lo scarico delle giacenze?"))
            ThrowRemoteEvent(mssg)
            If mssg.RetValue = "NO" Then
                Return (True)
            End If

            bIncludNegativi = Me.oCldBoll.GetSettingBusDitt(Me.strDittaCorrente, "Bsvebolx", "Opzioni", ".", "IncludiNegativi", "0", " ", "0")
            intNrMaxRighe = Me.oCldBoll.GetSettingBusDitt(Me.strDittaCorrente, "Bsvebolx", "Opzioni", ".", "ScaricaMagazMaxRighe", "0", " ", "0")

            ' carico i dati su cui lavorare
            If Not oCldBoll.ScaricaMagazGetEsist(Me.strDittaCorrente, intMagEsist, dttEsist) Then Return (False)

            If Not bIncludNegativi Then
                ' When negative stock is excluded, the user is warned only if such rows exist. The
                ' rows are then marked deleted, and AcceptChanges removes them from Rows before
                ' both the empty check and the loop.
                dtrResult = dttEsist.Select("lp_esist < 0")
                If dtrResult.Length > 0 Then
                    mssg = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128698300834687500,
                                                                           "Sul magazzino |" & intMagEsist.ToString & "| sono presenti articoli con esistenza negativa. Questi articoli non verranno considerati dall'elaborazione. Proseguo ugualmente? "))
                    ThrowRemoteEvent(mssg)
                    If mssg.RetValue = "NO" Then
                        Return (True)
                    End If

                End If

                For intTag = 0 To dtrResult.Length - 1
                    dtrResult(intTag).Delete()
                Next
            End If

            dttEsist.AcceptChanges()

            ' An empty stock set, including one emptied by removing negative rows, is reported as
            ' information and returns True.
            If dttEsist.Rows.Count = 0 Then
                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128698299830781250, "Nessun articolo trovato.")))
                Return (True)
            End If

            bInImportKit = True
            For Each dtrESRow In dttEsist.Rows
                nrArticoliElaborati += 1

                ' Rows whose stock rounds to zero at 3 decimals (for example 0.0004) are skipped
                ' but still counted in nrArticoliElaborati.
                If ArrDbl(NTSCDec(dtrESRow("lp_esist")), 3) <> 0 Then
                    dttEC.Rows.Add(dttEC.NewRow)
                    ' Marks a row that has been added but not yet settled, so the Catch block can
                    ' remove it if anything in between throws.
                    bPrevInsert = True
                    dtrNewEC = dttEC.Rows(dttEC.Rows.Count - 1)
                    dtrNewEC("codditt") = "."
                    dtrNewEC("codditt") = strDittaCorrente
                    dtrNewEC("ec_magaz") = intMagPartenza
                    dtrNewEC("ec_magaz2") = intMagDestinaz
                    dtrNewEC("ec_causale") = intCauSorg
                    dtrNewEC("ec_causale2") = intCausEsist
                    dtrNewEC("ec_codart") = NTSCStr(dtrESRow("lp_codart"))
                    dtrNewEC("ec_fase") = NTSCInt(dtrESRow("lp_fase"))
                    dtrNewEC("ec_quant") = ArrDbl(NTSCDec(dtrESRow("lp_esist")), 3)
                    dtrNewEC("ec_commeca") = NTSCInt(dtrESRow("lp_commeca"))
                    dtrNewEC("ec_lotto") = NTSCInt(dtrESRow("lp_lotto"))
                    dtrNewEC("ec_ubicaz") = dtrESRow("lp_ubicaz")

                    ' For items with a size code, the matching dttECTC row is found by the new
                    ' row's ec_riga. Its 24 per-size quantities ec_quant01 to ec_quant24 are
                    ' copied from lp_esist01 to lp_esist24.
                    If NTSCInt(dtrESRow("ar_codtagl")) <> 0 Then
                        dtcResult = dttECTC.Select("ec_riga = " & NTSCInt(dtrNewEC("ec_riga")))
                        For intTag = 1 To 24
                            dtcResult(0)("ec_quant" & intTag.ToString("00")) = dtrESRow("lp_esist" & intTag.ToString("00"))
                        Next
                    End If

                    dtrNewEC = Nothing
                    ' A failed save discards only this item, with a message; the loop continues
                    ' with the next stock row.
                    If Not RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
                        ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128698331542031250, "L'articolo |" & NTSCStr(dtrESRow("lp_codart")) & "| verrà scartato")))
                        dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                    End If

                    bPrevInsert = False
                End If

                ' The limit counts every stock row visited, including skipped zero rows and
                ' discarded items. With ScaricaMagazMaxRighe 50, the loop stops after the 50th
                ' row; 0 means no limit.
                If intNrMaxRighe <> 0 And intNrMaxRighe = nrArticoliElaborati Then
                    Exit For
                End If
            Next

            ' The reported count is rows visited, not rows saved.
            ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128698332776875000, "Elaborazione completata: trattati |" & nrArticoliElaborati.ToString & "| articoli")))
            Return (True)
        Catch ex As Exception
            ' Removes the half-built last row so a failed run leaves no unsaved line in the body.
            If bPrevInsert Then
                dttEC.Rows(dttEC.Rows.Count - 1).Delete()
            End If
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally
            ' The flag and both work tables are reset in Finally, whatever the exit path.
            bInImportKit = False
            dttEsist.Clear()
            dttCausale.Clear()
        End Try

    End Function

End Class
