' Runs four pre-save checks on a document whose header is the single row of dttET and whose lines
' are in dttEC. Each check returns True to let saving go on and False to stop it, and reports
' problems through ThrowRemoteEvent. The checks cover four things: marking lines that have an open
' inspection, checking per-size quantities against their source order or pick-note lines, asking
' for confirmation on zero-price lines, and requiring consignment references. Every method sends
' exceptions to GestError. If GestErrorCallThrow is true the error is rethrown as NTSException;
' otherwise it is raised as an event and the Function ends with the Boolean default, False.
Imports System.Data.Common
Imports SytaVan.CLN__STD
Imports SytaVan.NTSCalc


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Sets ec_flcom on every dttEC row to "S" or "N", depending on whether CercaContrda finds an
    ''' inspection record for the header's type, warehouse, account and date plus the line's
    ''' article, causal and phase. It returns True whether or not records are found.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckCollaudi() As Boolean
        ' These four counters are passed to CercaContrda for every row and are not reset between
        ' rows.
        Dim nQuaOr As Integer = 0
        Dim nQuaOrev As Integer = 0
        Dim nQuaEva As Integer = 0
        Dim nQuaPre As Integer = 0
        Dim oRow As DataRow
        Dim lCallBack As NTSEventArgs

        Try

            'controlli collaudi presenti almeno su un documento
            If ((lModuliDittaDitt And 134217728) = 0) Then Return True

            'Controllo presenza record nella tabella dei tipi di controllI
            If Not oCldBoll.CheckRkinTabtcon(strDittaCorrente) Then
                ' A missing control-type table only produces a warning. The method returns True,
                ' so saving goes on without inspection sheets.
                lCallBack = New NTSEventArgs("", Me.oApp.Tr(Me, 129394988289531250, "Gestione collaudi: nella tabella dei tipi di controlli non sono presenti record. Non verranno generate le eventuali schede collaudo."))
                Me.ThrowRemoteEvent(lCallBack)
                Return True
            End If

            'ciclo su tutte le righe in Entrata Merci
            For Each oRow In Me.dttEC.Rows
                'ricerco se e'esiste collaudo non concluso (ec_flcom='S')
                If Me.oCldBoll.CercaContrda(strDittaCorrente, "BSVEBOLL", Me.dttET.Rows(0)("et_tipork").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_magimp")), CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_conto")), 0, CLN__STD.NTSCStr(oRow("ec_codart")), CLN__STD.NTSCInt(oRow("ec_causale")), CLN__STD.NTSCInt(oRow("ec_fase")), CLN__STD.NTSCDate(Me.dttET.Rows(0)("et_datdoc")).ToShortDateString, bCollaudiSuDocEmessi, nQuaOr, nQuaPre, nQuaEva, nQuaOrev) Then
                    ' When the line has an inspection, its warehouse is replaced by
                    ' nMagAccettazione, but only if that value is nonzero and the document type is
                    ' neither "A" nor "B".
                    oRow("ec_flcom") = "S"
                    With dttET.Rows(0)
                        If nMagAccettazione <> 0 And .Item("et_tipork").ToString <> "A" And .Item("et_tipork").ToString <> "B" Then
                            oRow("ec_magaz") = nMagAccettazione
                        End If
                    End With
                Else
                    oRow("ec_flcom") = "N"
                End If
                oRow.AcceptChanges()
            Next

            Return True


        Catch ex As Exception
            ' Same error routing in every method. When the exception is not rethrown, execution
            ' falls out of the Function, which then returns False.
            If CLN__STD.GestErrorCallThrow() Then Throw New SytaVan.NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError)) Else Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Blocks saving when a size-split line would evade more of a size than its source line still
    ''' allows. The first pass groups dttEC by source order line (ec_or* fields); the second pass
    ''' groups by source pick-note line (ec_np* fields).
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckEvasioneSaldoTC() As Boolean
        Dim dttGroupBy As New DataTable
        Dim dttGroupByTC As New DataTable
        Dim objGroupByEC As New CLEGROUPBY
        Dim strIdRighe As String = ""
        Dim strCampi As String = ""
        Dim indice As Integer = 0
        Dim aRow() As DataRow = Nothing
        ' Slots 1 to 24 are read as per-size adjustments. The array is filled by GetQuaevaORDtc or
        ' GetQuaevaNOTAtc and is not cleared between groups.
        Dim vetCompo(25) As Decimal
        Dim decRes As Decimal = 0

        Try

            'recupera le quantita' evase proveninti da righe in modifica
            If Not objGroupByEC.NTSGroupBy(dttEC, dttGroupBy, "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga, MAX(ec_salcon) as ec_salcon", "ec_ornum > 0 AND xxo_codtagl <> 0", "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga") Then Return False

            ' With no size-split lines that reference an order, the method returns True at once,
            ' so the pick-note pass below is also skipped.
            If dttGroupBy.Rows.Count = 0 Then Return True

            'aggiunge i campi per gestire il totale di evasione e la differenza residua per ogni taglia
            For indice = 1 To 24
                ' Adds two columns per size, from QuaEva01/QuaDiff01 to QuaEva24/QuaDiff24, to
                ' hold the evaded total and the residual returned for each size.
                dttGroupBy.Columns.Add("QuaEva" & indice.ToString("00"), GetType(Double))
                dttGroupBy.Columns.Add("QuaDiff" & indice.ToString("00"), GetType(Double))
                strCampi &= "SUM(ec_quant" & indice.ToString("00") & ") as QuaEva" & indice.ToString("00") & ", "
            Next
            dttGroupBy.AcceptChanges()

            strCampi = strCampi.Substring(0, strCampi.Length - 2)

            'gestione diff. qta'
            For Each oRow1 As DataRow In dttGroupBy.Rows
                strIdRighe = ""
                ' Collects every dttEC line of the same source order line. Unlike the grouping
                ' filter, this select does not require xxo_codtagl <> 0.
                aRow = dttEC.Select("ec_ortipo = " & CStrSQL(oRow1("ec_ortipo")) & " AND ec_oranno = " & oRow1("ec_oranno").ToString & " AND ec_orserie = " & CStrSQL(oRow1("ec_orserie")) & " AND ec_ornum = " & oRow1("ec_ornum").ToString & " AND ec_orriga = " & oRow1("ec_orriga").ToString)

                For indice = 0 To CInt(aRow.Length - 1)
                    ' Joins the line numbers into a list such as "3, 7, " which is trimmed to "3,
                    ' 7" for the IN filter on dttECTC.
                    strIdRighe &= aRow(indice).Item("ec_riga").ToString & ", "
                Next

                If strIdRighe.Length > 0 Then strIdRighe = strIdRighe.Substring(0, strIdRighe.Length - 2)

                'recupera le quantita' evase proveniente da altri documenti
                If Not objGroupByEC.NTSGroupBy(dttECTC, dttGroupByTC, strCampi, "ec_riga IN (" & strIdRighe & ")", "") Then Return False

                For indice = 1 To 24
                    ' A grouping with no key fields yields a single totals row, so Rows(0) holds
                    ' the sums over all the selected lines.
                    oRow1("QuaEva" & indice.ToString("00")) = dttGroupByTC.Rows(0).Item("QuaEva" & indice.ToString("00"))
                Next

                ' Emptied so the next call can fill dttGroupByTC with the residual row.
                dttGroupByTC.Clear()

                ' Receives the current document's type, year, series and number together with the
                ' source line key, and fills vetCompo and dttGroupByTC.
                If Not Me.oCldBoll.GetQuaevaORDtc(strDittaCorrente, Me.dttET.Rows(0)("et_tipork").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_anno")), Me.dttET.Rows(0)("et_serie").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_numdoc")), CLN__STD.NTSCStr(oRow1("ec_ortipo")), CLN__STD.NTSCInt(oRow1("ec_oranno")), CLN__STD.NTSCStr(oRow1("ec_orserie")), CLN__STD.NTSCInt(oRow1("ec_ornum")), CLN__STD.NTSCInt(oRow1("ec_orriga")), vetCompo, dttGroupByTC) Then Return False

                ' When no residual row comes back, the QuaDiff columns keep whatever they held
                ' before this point.
                If dttGroupByTC.Rows.Count > 0 Then
                    For indice = 1 To 24
                        oRow1("QuaDiff" & indice.ToString("00")) = dttGroupByTC.Rows(0).Item("QuaDiff" & indice.ToString("00"))
                    Next
                End If

                'gestione controllo evasione merce
                For indice = 1 To 24
                    ' Residual minus evaded plus adjustment. For example, QuaDiff 10, QuaEva 12
                    ' and vetCompo 0 give -2.
                    decRes = (CLN__STD.NTSCDec(oRow1("QuaDiff" & indice.ToString("00"))) - CLN__STD.NTSCDec(oRow1("QuaEva" & indice.ToString("00")))) + vetCompo(indice)

                    ' A negative result blocks saving only when ec_salcon, taken as MAX over the
                    ' group's lines, is "C". The message shows the excess as a positive number, 2
                    ' in the example.
                    If decRes < 0 And CLN__STD.NTSCStr(oRow1("ec_salcon")) = "C" Then
                        ' Type "W" documents get wording about booking rather than evading;
                        ' otherwise the condition is the same.
                        If Me.dttET.Rows(0)("et_tipork").ToString = "W" Then
                            Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 129560829164482422, "E' obbligatorio prenotare a saldo la riga | " & oRow1("ec_orriga").ToString & "| del |" & Me.DescrTiporkOr(oRow1("ec_ortipo").ToString) & "| n° |" & oRow1("ec_ornum").ToString & "| in quanto la quantità evasa, meno la prenotata, della taglia di indice |" & indice.ToString & "| supera la quantità originariamente ordinata di tale taglia (differenza |" & (decRes * -1).ToString(oApp.FormatImporti) & "|)")))
                        Else
                            Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 129560826879599609, "E' obbligatorio evadere a saldo la riga | " & oRow1("ec_orriga").ToString & "| del |" & Me.DescrTiporkOr(oRow1("ec_ortipo").ToString) & "| n° |" & oRow1("ec_ornum").ToString & "| in quanto la quantità evasa della taglia di indice |" & indice.ToString & "| supera la quantità originariamente ordinata di tale taglia (differenza |" & (decRes * -1).ToString(oApp.FormatImporti) & "|)")))
                        End If

                        ' The first size that fails stops the whole check, so only one message is
                        ' shown.
                        Return False
                    End If
                Next
            Next

            'termine controlli evasione su ordini

            dttGroupBy.Clear()
            ' Resets the shared working variables before the pick-note pass. That pass repeats the
            ' order steps using the ec_np* keys, GetQuaevaNOTAtc and ec_npsalcon.
            dttGroupByTC.Clear()
            strIdRighe = ""
            strCampi = ""
            indice = 0
            decRes = 0

            'recupera le quantita' evase proveninti da righe in modifica
            If Not objGroupByEC.NTSGroupBy(dttEC, dttGroupBy, "ec_nptipo, ec_npanno, ec_npserie, ec_npnum, ec_npriga, MAX(ec_npsalcon) as ec_npsalcon", "ec_npnum > 0 AND xxo_codtagl <> 0", "ec_nptipo, ec_npanno, ec_npserie, ec_npnum, ec_npriga") Then Return False

            ' No size-split lines that reference a pick note means there is nothing more to check.
            If dttGroupBy.Rows.Count = 0 Then Return True

            'aggiunge i campi per gestire il totale di evasione e la differenza residua per ogni taglia
            For indice = 1 To 24
                dttGroupBy.Columns.Add("QuaEva" & indice.ToString("00"), GetType(Double))
                dttGroupBy.Columns.Add("QuaDiff" & indice.ToString("00"), GetType(Double))
                strCampi &= "SUM(ec_quant" & indice.ToString("00") & ") as QuaEva" & indice.ToString("00") & ", "
            Next
            dttGroupBy.AcceptChanges()

            strCampi = strCampi.Substring(0, strCampi.Length - 2)

            'gestione diff. qta'
            For Each oRow1 As DataRow In dttGroupBy.Rows
                strIdRighe = ""
                aRow = dttEC.Select("ec_nptipo = " & CStrSQL(oRow1("ec_nptipo")) & " AND ec_npanno = " & oRow1("ec_npanno").ToString & " AND ec_npserie = " & CStrSQL(oRow1("ec_npserie")) & " AND ec_npnum = " & oRow1("ec_npnum").ToString & " AND ec_npriga = " & oRow1("ec_npriga").ToString)

                For indice = 0 To CInt(aRow.Length - 1)
                    strIdRighe &= aRow(indice).Item("ec_riga").ToString & ", "
                Next

                If strIdRighe.Length > 0 Then strIdRighe = strIdRighe.Substring(0, strIdRighe.Length - 2)

                'recupera le quantita' evase proveniente da altri documenti
                If Not objGroupByEC.NTSGroupBy(dttECTC, dttGroupByTC, strCampi, "ec_riga IN (" & strIdRighe & ")", "") Then Return False

                For indice = 1 To 24
                    oRow1("QuaEva" & indice.ToString("00")) = dttGroupByTC.Rows(0).Item("QuaEva" & indice.ToString("00"))
                Next

                dttGroupByTC.Clear()

                If Not Me.oCldBoll.GetQuaevaNOTAtc(strDittaCorrente, Me.dttET.Rows(0)("et_tipork").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_anno")), Me.dttET.Rows(0)("et_serie").ToString, CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_numdoc")), CLN__STD.NTSCStr(oRow1("ec_nptipo")), CLN__STD.NTSCInt(oRow1("ec_npanno")), CLN__STD.NTSCStr(oRow1("ec_npserie")), CLN__STD.NTSCInt(oRow1("ec_npnum")), CLN__STD.NTSCInt(oRow1("ec_npriga")), vetCompo, dttGroupByTC) Then Return False

                If dttGroupByTC.Rows.Count > 0 Then
                    For indice = 1 To 24
                        oRow1("QuaDiff" & indice.ToString("00")) = dttGroupByTC.Rows(0).Item("QuaDiff" & indice.ToString("00"))
                    Next
                End If

                'gestione controllo evasione merce
                For indice = 1 To 24
                    ' Same formula as the order pass. Here the residual refers to the quantity
                    ' originally booked on the pick note.
                    decRes = (CLN__STD.NTSCDec(oRow1("QuaDiff" & indice.ToString("00"))) - CLN__STD.NTSCDec(oRow1("QuaEva" & indice.ToString("00")))) + vetCompo(indice)

                    If decRes < 0 And CLN__STD.NTSCStr(oRow1("ec_npsalcon")) = "C" Then
                        'errore - deve essere effettuato un inserimento a saldo
                        Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 129560836798134766, "E' obbligatorio evadere a saldo la riga | " & oRow1("ec_npriga").ToString & "| della NOTA DI PRELIEVO n° |" & oRow1("ec_npnum").ToString & "| in quanto la quantità evasa della taglia di indice |" & indice.ToString & "| supera la quantità originariamente prenotata di tale taglia (differenza |" & (decRes * -1).ToString(oApp.FormatImporti) & "|)")))
                        Return False
                    End If
                Next
            Next

            If Me.dttET.Rows(0)("et_tipork").ToString = "T" Then
            End If

            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError)) Else Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Asks the user to confirm saving when some lines carry a zero price. Only an explicit "NO"
    ''' answer stops the save.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckRighePrezzoAZero() As Boolean
        Dim strSel As String = ""
        Dim rowsEC() As DataRow = Nothing
        Dim RetEvent As NTSEventArgs = Nothing

        Try

            ' Runs only when bMsgPrezzoZeroFinale is True and bDisabilitaMsgPrezzoZero is False.
            If bMsgPrezzoZeroFinale = False Or bDisabilitaMsgPrezzoZero Then Return True

            ' Applies only to document types "T" and "U"; every other type passes.
            Select Case dttET.Rows(0)("et_tipork").ToString
                Case "T", "U"

                Case Else
                    Return True
            End Select

            ' Picks zero-price lines, leaving out article code 'D', lines whose ec_stasino is B, D
            ' or N, and kit lines flagged A or T.
            strSel = "ec_prezzo = 0 AND ec_codart <> 'D' AND ec_stasino NOT IN ('B', 'D', 'N') AND ec_flkit NOT IN ('A', 'T')"

            rowsEC = dttEC.Select(strSel)
            If rowsEC.Length = 0 Then Return True

            ' strSel is reused here to hold the message text, starting with a heading and then
            ' adding one line per offending row.
            strSel = Me.oApp.Tr(Me, 130108419666424199, "Attenzione!" & vbCrLf & "Le seguenti righe del documento che si intende salvare, posseggono il prezzo a zero:")
            For Each rowGen As DataRow In rowsEC
                ' Each entry shows the line number and article code so the user can find the row.
                strSel &= Me.oApp.Tr(Me, 130108420452460241, vbCrLf & " . Riga --> '|" & CLN__STD.NTSCStr(rowGen("ec_riga")) & "|' - Articolo '|" & CLN__STD.NTSCStr(rowGen("ec_codart")) & "|'")
            Next

            strSel &= Me.oApp.Tr(Me, 130108422286671297, vbCrLf & "Confermare ugualmente?")

            ' The event handler writes the user's answer into RetValue, which is read once the
            ' event returns.
            RetEvent = New NTSEventArgs("MSG_NOYES", strSel)
            Me.ThrowRemoteEvent(RetEvent)

            ' Any reply other than "NO" counts as confirmation.
            If RetEvent.RetValue = "NO" Then Return False

            Return True

        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError)) Else Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
        End Try

    End Function

    ''' <summary>
    ''' Requires a consignment delivery-note number (ec_cvnum) on lines whose warehouse causal type
    ''' is 'U'. Type "W" documents are exempt.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckContoVisione() As Boolean
        Dim aRows() As DataRow = Nothing
        Try


            If dttET.Rows(0)("et_tipork").ToString = "W" Then
                Return True
            End If

            ' Checks the first causal type. Lines with article code 'D' or 'M' are excluded, and
            ' only the first offending row is named in the message.
            aRows = dttEC.Select("(xxo_tipcaum = 'U') AND ec_cvnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M'")
            If aRows.Length > 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 128734888425063840, "Attenzione!" & vbCrLf & "Mancano i riferimenti alla Bolla di carico in conto visione per la riga |" & aRows(0)("ec_riga").ToString & "|;" & vbCrLf & "il tipo di causale di magazzino li richiede.")))
                Return False
            End If

            ' The same rule is applied to the second causal type field, xxo_tipcaum2, and gives
            ' the same message.
            aRows = dttEC.Select("xxo_tipcaum2 = 'U' AND ec_cvnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M'")
            If aRows.Length > 0 Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 130985539595801450, "Attenzione!" & vbCrLf & "Mancano i riferimenti alla Bolla di carico in conto visione per la riga |" & aRows(0)("ec_riga").ToString & "|;" & vbCrLf & "il tipo di causale di magazzino li richiede.")))
                Return False
            End If

            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                ' For type "T" documents, dttECIMP lines with ec_fase = 0 are checked as well. The
                ' message names both the line and the load line it is linked to through ec_prriga.
                aRows = dttECIMP.Select("xxo_tipcaum = 'U' AND ec_cvnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M' AND ec_fase = 0")
                If aRows.Length > 0 Then
                    Me.ThrowRemoteEvent(New NTSEventArgs("", Me.oApp.Tr(Me, 129082824525634767, "Attenzione!" & vbCrLf & "Mancano i riferimenti alla Bolla di carico in conto visione per la riga |" & aRows(0)("ec_riga").ToString & "|;" & vbCrLf & "dello Scarico di Produzione (associata alla riga |" & aRows(0)("ec_prriga").ToString & "| del carico);" & vbCrLf & "il tipo di causale di magazzino li richiede.")))
                    Return False
                End If
            End If

            Return True


        Catch ex As Exception
            If CLN__STD.GestErrorCallThrow() Then Throw New NTSException(CLN__STD.GestError(ex, Me, "", oApp.InfoError)) Else Me.ThrowRemoteEvent(New NTSEventArgs("", CLN__STD.GestError(ex, Me, "", oApp.InfoError)))
        End Try
    End Function

End Class
