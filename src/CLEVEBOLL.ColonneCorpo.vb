' Validates and completes columns of the document body rows, and removes VAT from a row's price.
' Each BeforeColUpdate_CORPO_* handler receives the column change event, may rewrite
' e.ProposedValue or fill the related xxo_* and ec_* columns of e.Row, and returns True to accept
' or False to reject. ScorporaPrezzo is called separately with a body row and writes the net price
' back into ec_prezzo. All methods read header values from the first row of dttET and check codes
' through ValCodice or ValCodiceDb, collecting any result in a local scratch DataTable that is
' cleared in Finally. On error, GestErrorCallThrow decides whether to rethrow as NTSException or
' to raise a remote event; in the second case the function falls through and returns the Boolean
' default, False.
Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports SytaVan.CLN__STD
Imports SytaVan.CLN_SQL
Imports SytaVan.CLA_INI
Imports SytaVan.CLN_TIPOANAGR
Imports SytaVan.CLE__APP

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Starts from the row's own VAT code (ec_codiva) and replaces it with the article's code only
    ''' through the chain of lookups below. The header guard requires type not "T", scorporo flag
    ''' "N", and nonzero fiscal year and price list.
    ''' </summary>
    Public Overridable Function ScorporaPrezzo(ByRef dtrC As DataRow) As Boolean
        Dim intAliq As Integer = 0
        Dim decPrezzo As Decimal = 0
        Dim decIVA As Decimal = 0
        Dim dttDati As New DataTable

        Try
            intAliq = NTSCInt(dtrC("ec_codiva"))
            '''''''''''''''''''''''''''''''''''''''''''' 
            'Non scorpora se:
            'Tipo Recepito <> Trading
            'Scorporo Check Off e Listino da Testata
            'Codice Esercizio
            'Listino
            '''''''''''''''''''''''''''''''''''''''''''' 
            If dttET.Rows(0).Item("et_tipork").ToString <> "T" And dttET.Rows(0).Item("et_scorpo").ToString = "N" And _
                NTSCInt(dttET.Rows(0).Item("et_codese")) <> 0 And NTSCInt(dttET.Rows(0).Item("et_listino")) <> 0 Then
                '''''''''''''''''''''''''''''''''''''''''''' 
                'Cerca %IVA nell'esercizio
                '''''''''''''''''''''''''''''''''''''''''''' 
                oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_codese")).ToString, strDittaCorrente, "TABCIVA", "N", , dttDati)
                ' The TABCIVA lookup is keyed by the header's et_codese value. If it returns no
                ' row, intAliq keeps the row's own VAT code.
                If dttDati.Rows.Count > 0 Then
                    '''''''''''''''''''''''''''''''''''''''''''' 
                    'Verifica se IVA uguale a Zero
                    '''''''''''''''''''''''''''''''''''''''''''' 
                    If NTSCDec(dttDati.Rows(0).Item("tb_aliq")) = 0 Then
                        ' The shared table is emptied before the next lookup reuses it, so Rows(0)
                        ' below refers only to the TABLIST result.
                        dttDati.Clear()
                        '''''''''''''''''''''''''''''''''''''''''''' 
                        'verifica se Listino i.v.a. Compresa
                        '''''''''''''''''''''''''''''''''''''''''''' 
                        oCldBoll.ValCodiceDb(dttET.Rows(0).Item("et_listino").ToString, strDittaCorrente, "TABLIST", "N", , dttDati)
                        If dttDati.Rows.Count > 0 Then
                            ' Only a price list marked "S" (VAT included) lets the article's VAT
                            ' code replace the row's code.
                            If dttDati.Rows(0).Item("tb_ivato").ToString = "S" Then
                                dttDati.Clear()
                                '''''''''''''''''''''''''''''''''''''''''''' 
                                'Prende IVA dell'articolo
                                '''''''''''''''''''''''''''''''''''''''''''' 
                                oCldBoll.ValCodiceDb(dtrC("ec_codart").ToString, strDittaCorrente, "ARTICO", "S", , dttDati)
                                If dttDati.Rows.Count > 0 Then
                                    ' An article VAT code of 0 is treated as "not set", and the
                                    ' row's code is kept.
                                    If NTSCInt(dttDati.Rows(0).Item("ar_codiva")) <> 0 Then
                                        '''''''''''''''''''''''''''''''''''''''''''' 
                                        'Aggiorna l'aliquota IVA dell'articolo
                                        '''''''''''''''''''''''''''''''''''''''''''' 
                                        intAliq = NTSCInt(dttDati.Rows(0).Item("ar_codiva"))
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
                ' Emptied after the whole chain, whichever branch stopped it.
                dttDati.Clear()
            End If

            ' Runs whether or not the guard above matched, using intAliq as finally chosen.
            ' Scorporo splits the gross ec_prezzo into net decPrezzo and decIVA, with the
            ' unit-price decimals from TrovaNdecSuPrzUn(0).
            oCldBoll.Scorporo(NTSCDec(dtrC("ec_prezzo")), intAliq, decPrezzo, decIVA, oCldBoll.TrovaNdecSuPrzUn(0))
            ' Only the net price is stored, rounded again to the same decimals. decIVA is not
            ' written to the row.
            dtrC("ec_prezzo") = ArrDbl(decPrezzo, oCldBoll.TrovaNdecSuPrzUn(0))

            Return True
        Catch Err As Exception

            ' When not rethrown, the error becomes a remote event and the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        Finally

            dttDati.Clear()

        End Try

    End Function

    ''' <summary>
    ''' When the proposed causale equals the header causale and the row is not being changed from
    ''' P.M., attributes are copied from the cached header causale row (dttTabucamTesta) with no
    ''' lookup. Otherwise the code is checked against CAUM.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_causale(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Dim dttDati As New DataTable
        Dim strTestCi As String = ""
        Dim strOldDR As String = ""

        Try
            '''''''''''''''''''''''''''''''''''''''''''
            ' Controllo Causale magazzino 
            '''''''''''''''''''''''''''''''''''''''''''
            If NTSCInt(e.ProposedValue) = NTSCInt(dttET.Rows(0).Item("et_causale")) And bModPM = False Then
                ' The description comes from the header's xx_causale, not from dttTabucamTesta.
                e.Row("xxo_causale") = NTSCStr(dttET.Rows(0).Item("xx_causale"))
                e.Row("ec_causale2") = NTSCStr(dttTabucamTesta.Rows(0)("tb_causec"))
                e.Row("xxo_causec") = NTSCStr(dttTabucamTesta.Rows(0)("tb_causec"))
                e.Row("xxo_testci") = NTSCStr(dttTabucamTesta.Rows(0)("tb_testci"))
                e.Row("xxo_esist") = NTSCInt(dttTabucamTesta.Rows(0)("tb_esist"))
                e.Row("xxo_tipcaum") = dttTabucamTesta.Rows(0)("tb_tipcaum")
                e.Row("xxo_codcacadd") = NTSCStr(dttTabucamTesta.Rows(0)("tb_codcacadd"))
                e.Row("xxo_codcacalv") = NTSCStr(dttTabucamTesta.Rows(0)("tb_codcacalv"))
            Else
                ' Kept so the description can be restored if the causale is rejected below.
                strOldDR = NTSCStr(e.Row("xxo_causale"))
                ' ValCodice reports the given message on a bad code and fills dttDati with the
                ' causale row. Nothing below runs when it returns False.
                If ValCodice(e, "CAUM", "xxo_causale", Tr("Codice causale di magazzino non corretto"), "N", dttDati) = True Then
                    If dttDati.Rows.Count > 0 Then
                        '''''''''''''''''''''''''''''''''''''''''''''''''' 
                        ' se Modifica Riga da P.M. : Controlla il segno Dare Avere con quello del Task
                        '''''''''''''''''''''''''''''''''''''''''''''''''' 
                        If bModPM = True Then
                            ' Maps the causale's tb_testci to a sign: " " stays " ", A/B become
                            ' "A", D/E become "D". Any other value leaves strFDarave as it was
                            ' before this call.
                            strTestCi = dttDati.Rows(0)("tb_testci").ToString
                            If strTestCi = " " Then
                                strFDarave = " "
                            ElseIf strTestCi = "A" OrElse strTestCi = "B" Then
                                strFDarave = "A"
                            ElseIf strTestCi = "D" OrElse strTestCi = "E" Then
                                strFDarave = "D"
                            End If
                            ' The sign check applies only to rows linked to a task (ec_pmtaskid
                            ' nonzero).
                            If NTSCInt(e.Row("ec_pmtaskid")) <> 0 Then
                                If strFDarave <> NTSCStr(e.Row("xxo_darave")) Then
                                    '''''''''''''''''''''''''''''''''''''''''''''''''' 
                                    'mette il vecchio valore  e esce
                                    '''''''''''''''''''''''''''''''''''''''''''''''''' 
                                    ThrowRemoteEvent(New NTSEventArgs(, Tr("Causale magazzino avente Segno Dare/avere non compatibile con quello del Task indicato nella riga corrente. Causale non ammessa.")))
                                    ' Rejects the change: the proposed value is reset to the
                                    ' current ec_causale, the old description is restored, and
                                    ' False is returned.
                                    e.ProposedValue = e.Row("ec_causale")
                                    e.Row("xxo_causale") = strOldDR
                                    Return False
                                End If
                            End If
                        End If
                        ' The second causale defaults to the counterpart code tb_causec of the new
                        ' causale, and the movement attributes are copied into the xxo_* columns.
                        e.Row("ec_causale2") = NTSCStr(dttDati.Rows(0)("tb_causec"))
                        e.Row("xxo_causec") = NTSCStr(dttDati.Rows(0)("tb_causec"))
                        e.Row("xxo_testci") = NTSCStr(dttDati.Rows(0)("tb_testci"))
                        e.Row("xxo_esist") = NTSCInt(dttDati.Rows(0)("tb_esist"))
                        e.Row("xxo_tipcaum") = dttDati.Rows(0)("tb_tipcaum")
                        e.Row("xxo_codcacadd") = NTSCStr(dttDati.Rows(0)("tb_codcacadd"))
                        e.Row("xxo_codcacalv") = NTSCStr(dttDati.Rows(0)("tb_codcacalv"))
                        ' Unless either causale (first or second) has type "V" or "U", the cv*
                        ' reference fields are cleared. Text columns become DBNull and numeric
                        ' columns become 0.
                        If NTSCStr(e.Row("xxo_tipcaum")) <> "V" And NTSCStr(e.Row("xxo_tipcaum")) <> "U" And _
                           NTSCStr(e.Row("xxo_tipcaum2")) <> "V" And NTSCStr(e.Row("xxo_tipcaum2")) <> "U" Then
                            e.Row("ec_cvtipo") = System.DBNull.Value
                            e.Row("ec_cvanno") = 0
                            e.Row("ec_cvserie") = System.DBNull.Value
                            e.Row("ec_cvnum") = 0
                            e.Row("ec_cvriga") = 0
                        End If
                    End If
                End If
            End If

            ' Reached both on acceptance and when ValCodice rejected the code.
            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        Finally

            dttDati.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Same CAUM check as ec_causale, but it fills the "2" set of xxo_* columns. It has no P.M.
    ''' sign check and no clearing of the cv* fields.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_causale2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Dim dttDati As New DataTable

        Try
            '''''''''''''''''''''''''''''''''''''''''''''''''
            ' Controllo Causale magazzino 2 per secondo movimento
            '''''''''''''''''''''''''''''''''''''''''''''''''
            If ValCodice(e, "CAUM", "xxo_causale2", Tr("Codice causale di magazzino 2 non corretto"), "N", dttDati) = True Then
                ' A failed check leaves the previous xxo_*2 values unchanged.
                If dttDati.Rows.Count > 0 Then
                    e.Row("xxo_testci2") = NTSCStr(dttDati.Rows(0)("tb_testci"))
                    e.Row("xxo_esist2") = NTSCInt(dttDati.Rows(0)("tb_esist"))
                    e.Row("xxo_tipcaum2") = dttDati.Rows(0)("tb_tipcaum")
                    e.Row("xxo_codcacadd2") = NTSCStr(dttDati.Rows(0)("tb_codcacadd"))
                    e.Row("xxo_codcacalv2") = NTSCStr(dttDati.Rows(0)("tb_codcacalv"))
                End If
            End If
            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        Finally

            dttDati.Clear()

        End Try

    End Function

    ''' <summary>
    ''' A blank or whitespace code is accepted with no checks and does not change ec_proorig.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_codnomc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttDati As New DataTable

        Try
            If NTSCStr(e.ProposedValue).Trim <> "" Then
                '''''''''''''''''''''''''''''''''''''''''''''''''
                ' Codice nomenclatura combinata
                '''''''''''''''''''''''''''''''''''''''''''''''''
                If oCldDocu.ValCodiceDb(NTSCStr(e.ProposedValue), strDittaCorrente, "TARIC", "S", ,) = False Then
                    ' An unknown TARIC code is reported and blanked. Execution continues, so
                    ' ec_proorig is still recomputed from the article below.
                    ThrowRemoteEvent(New NTSEventArgs(, Tr("Codice nomenclatura combinata |" _
                                                           & e.ProposedValue.ToString & "| non corretto")))
                    e.ProposedValue = ""
                End If

                '''''''''''''''''''''''''''''''''''''''''''''''''
                ' se " S." 
                '''''''''''''''''''''''''''''''''''''''''''''''''
                If NTSCStr(e.ProposedValue).PadRight(2).ToUpper.Substring(0, 2) = "S." Then
                    ' PadRight(2) keeps Substring from failing on one-character values (e.g. "S"
                    ' becomes "S " and does not match). ToUpper makes "s." match as well. The
                    ' origin comes from the country of the header's account, using the TABSTAT ISO
                    ' code when that country is found.
                    oCldBoll.ValCodiceDb(NTSCStr(dttEt_conto.Rows(0)("an_stato")), strDittaCorrente, "TABSTAT", "S", , dttDati)
                    If dttDati.Rows.Count > 0 Then
                        e.Row("ec_proorig") = Microsoft.VisualBasic.Left(NTSCStr(dttDati.Rows(0)("tb_siglaiso")), 2)
                    Else
                        ' Fallback when the country is not in TABSTAT: the first two characters of
                        ' an_stato itself.
                        e.Row("ec_proorig") = Microsoft.VisualBasic.Left(NTSCStr(dttEt_conto.Rows(0)("an_stato")), 2)
                    End If
                Else
                    ' Otherwise the origin comes from the article: ar_prorig for an issued
                    ' document, ar_paeorig for any other.
                    If bDocEmesso Then
                        e.Row("ec_proorig") = GetMemDttArti(e.Row("ec_codart").ToString).Rows(0)("ar_prorig")
                    Else
                        e.Row("ec_proorig") = GetMemDttArti(e.Row("ec_codart").ToString).Rows(0)("ar_paeorig")
                    End If
                End If
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        Finally
            dttDati.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Any value other than "C" is forced to "C" when the row has no order number (ec_ornum = 0).
    ''' The change is always accepted.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_salcon(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            If e.ProposedValue.ToString <> "C" Then
                If NTSCInt(e.Row("ec_ornum")) = 0 Then
                    e.ProposedValue = "C"
                End If
            End If

            Return True

        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Same rule as ec_salcon, but it depends on ec_npnum.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_npsalcon(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean

        Try
            If e.ProposedValue.ToString <> "C" Then
                If NTSCInt(e.Row("ec_npnum")) = 0 Then
                    e.ProposedValue = "C"
                End If
            End If

            Return True

        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' 0 is allowed, and any other year must be in 1900–2099. For example, 1899 is reset to 0,
    ''' reported, and the change returns False, while 2024 is accepted.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_clanno(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            'Controllo anno
            If NTSCInt(e.ProposedValue) <> 0 And (NTSCInt(e.ProposedValue) < 1900 Or NTSCInt(e.ProposedValue) > 2099) Then
                e.ProposedValue = 0
                ThrowRemoteEvent(New NTSEventArgs(, Tr("Inserire un numero compreso tra 1900 e 2099 (oppure 0).")))
                Return False
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' TestSerieMaxLen(value, True) returns the serie cut to its allowed length. The proposed value
    ''' is replaced only when it differs.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_orserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strStringaTroncata As String = ""

        Try
            strStringaTroncata = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)

            If strStringaTroncata <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strStringaTroncata
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Same serie-length truncation as ec_orserie, applied to ec_prserie.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_prserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strStringaTroncata As String = ""

        Try
            strStringaTroncata = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)

            If strStringaTroncata <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strStringaTroncata
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Same serie-length truncation as ec_orserie, applied to ec_clserie.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_clserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strStringaTroncata As String = ""

        Try
            strStringaTroncata = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)

            If strStringaTroncata <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strStringaTroncata
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Function

    ''' <summary>
    ''' Same serie-length truncation as ec_orserie, applied to ec_npserie.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_CORPO_ec_npserie(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strStringaTroncata As String = ""

        Try
            strStringaTroncata = TestSerieMaxLen(NTSCStr(e.ProposedValue), True)

            If strStringaTroncata <> NTSCStr(e.ProposedValue) Then
                e.ProposedValue = strStringaTroncata
            End If

            Return True
        Catch Err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs(, GestError(Err, Me, , oApp.InfoError)))
            End If

        End Try
    End Function


End Class
