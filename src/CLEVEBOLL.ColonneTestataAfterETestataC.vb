' Handlers that run before or after a column change in the header rows of the TESTA (et_*) and
' TESTAC (tm_*) tables. The "Before" handlers normalise or validate e.ProposedValue. The "After"
' handlers spread the change to other columns, to dttMOVCONA or to totals, mostly after calling
' the base implementation. The TESTAC promotion handlers share the flag bNoCambioDataContratto: a
' refused date or time change sets it, and AfterColUpdate_TESTAC_tm_datpromo reads and clears it.
' Errors are routed through GestError, except in the promotion handlers, which only log them.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__APP
Imports SytaVan.CLD__BASE
Imports SytaVan.CLD_VEBOLL
Imports SytaVan.CLE__BASE
Imports System.Data.SqlClient
Imports SytaVan.CLE_VEBOLL


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU


    ''' <summary>
    ''' Uppercases the proposed code, then passes it to ValCodice with the key "EROG", the column
    ''' xx_coderog and a translated message that embeds the value. True is returned only when no
    ''' exception occurred.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_coderog(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            ' Rewrites ProposedValue only when uppercasing changes it, so "ab1" becomes "AB1"
            ' while "AB1" is left untouched.
            If NTSCStr(e.ProposedValue) <> NTSCStr(e.ProposedValue).ToUpper Then
                e.ProposedValue = e.ProposedValue.ToString.ToUpper
            End If
            ValCodice(e, "EROG", "xx_coderog", oApp.Tr(Me, 129457984765928359, "Codice MODALITA' DI EROGAZIONE |'" & NTSCStr(e.ProposedValue) & "'| non corretto"), "S", Nothing)
            BeforeColUpdate_TESTA_et_coderog = True
        Catch ex As Exception
            ' When GestErrorCallThrow is true the formatted error is thrown to the caller.
            ' Otherwise it is raised as a remote event and the function ends without a Return, so
            ' it yields the Boolean default False. All the et_* and tm_codtes* handlers below use
            ' the same pattern.
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same uppercase-then-validate sequence as the et_coderog handler, using the key "MODI" and
    ''' the column xx_codmodi.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_codmodi(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try

            If NTSCStr(e.ProposedValue) <> NTSCStr(e.ProposedValue).ToUpper Then
                e.ProposedValue = e.ProposedValue.ToString.ToUpper
            End If
            ValCodice(e, "MODI", "xx_codmodi", oApp.Tr(Me, 129457985473838515, "Codice MODALITA' DI INCASSO |'" & NTSCStr(e.ProposedValue) & "'| non corretto"), "S", Nothing)
            BeforeColUpdate_TESTA_et_codmodi = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Passes the proposed series through TestSerieMaxLen with False. ProposedValue is replaced
    ''' only when the returned string differs from the original.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_alfpar(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strVal As String = ""
        Try
            strVal = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If strVal <> NTSCStr(e.ProposedValue) Then e.ProposedValue = strVal
            BeforeColUpdate_TESTA_et_alfpar = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Same series normalisation as et_alfpar, applied to et_alffat.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTA_et_alffat(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strVal As String = ""
        Try
            strVal = TestSerieMaxLen(NTSCStr(e.ProposedValue), False)
            If strVal <> NTSCStr(e.ProposedValue) Then e.ProposedValue = strVal
            BeforeColUpdate_TESTA_et_alffat = True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' A non-zero amount is allowed only when et_flspinc is "S". Otherwise both et_speincv and the
    ''' proposed amount are forced to 0 and a warning is raised. Example: proposing 5 with
    ''' et_flspinc "N" stores 0, while with "S" the 5 is kept. The base handler runs in both cases,
    ''' with whichever value survived.
    ''' </summary>
    Public Overrides Function AfterColUpdate_TESTA_et_speinc(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If NTSCDec(e.ProposedValue) <> 0 And e.Row("et_flspinc").ToString <> "S" Then
                e.Row("et_speincv") = 0
                e.ProposedValue = 0
                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128665680036250000, "Le spese incasso devono essere a 0 quando è disattivata l'opzione di addebito delle spese incasso.")))
            End If
            Return MyBase.AfterColUpdate_TESTA_et_speinc(sender, e)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Any change to et_flscdb triggers a full CalcolaTotali recomputation.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_flscdb(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            CalcolaTotali()
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Keeps et_proforma and et_causale consistent. Switching et_proforma to "S" clears et_causale
    ''' to 0 when CheckCausaleProforma returns False. Any other new value leaves et_causale alone.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_proforma(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If e.ProposedValue.ToString = "S" Then
                If CheckCausaleProforma() = False Then e.Row("et_causale") = 0
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Counterpart of the et_proforma handler. After any causale change, et_proforma is forced to
    ''' "N" whenever CheckCausaleProforma returns False.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTA_et_causale(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            If CheckCausaleProforma() = False Then e.Row("et_proforma") = "N"
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' The base handler runs first, and a False from it stops processing before any dttMOVCONA row
    ''' is touched.
    ''' </summary>
    Public Overrides Function AfterColUpdate_TESTA_et_cambio(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim i As Integer = 0
        Try
            If Not MyBase.AfterColUpdate_TESTA_et_cambio(sender, e) Then Return False

            If dttEt_conto.Rows.Count > 0 Then
                ' The operands are joined with And, not AndAlso, so all of them are evaluated.
                ' dttET must therefore have a row whenever dttEt_conto has one. Recalculation
                ' happens only when bConai and bDocEmesso are set, an_gescon is not "N", et_tipork
                ' is not "W" and et_scorpo is "N".
                If bConai And dttEt_conto.Rows(0).Item("an_gescon").ToString <> "N" And bDocEmesso And dttET.Rows(0).Item("et_tipork").ToString <> "W" And dttET.Rows(0).Item("et_scorpo").ToString = "N" Then
                    For i = 0 To dttMOVCONA.Rows.Count - 1
                        ' Each mma_prezval is recomputed from that row's mma_prezzo through
                        ' ConvImpEur. The call uses the header's et_valuta, et_datdoc and the new
                        ' et_cambio, so every row follows the new rate.
                        dttMOVCONA.Rows(i).Item("mma_prezval") = oCldDocu.ConvImpEur(True, NTSCDec(dttMOVCONA.Rows(i).Item("mma_prezzo")), NTSCInt(dttET.Rows(0).Item("et_valuta")), NTSCDate(dttET.Rows(0).Item("et_datdoc")), NTSCDec(dttET.Rows(0).Item("et_cambio")), False)
                    Next i
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Warns about a manual change to et_pagato only for a new, emitted document not coming from
    ''' retail, with bIncassoTotalePagContanti set, and only when et_codpaga passes
    ''' VerificaCodicePagamentoContanti. The base handler runs whether or not the warning is shown.
    ''' </summary>
    Public Overrides Function AfterColUpdate_TESTA_et_pagato(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttYesNo As New DataTable
        Try
            If bIncassoTotalePagContanti And bDocEmesso And bNew And Not bDocDaRetail Then
                If VerificaCodicePagamentoContanti(NTSCInt(dttET.Rows(0).Item("et_codpaga"))) Then
                    ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128665633247812500, "Attenzione! il campo incassato, per i pagamenti di tipo 'Contanti', viene calcolato automaticamente pertanto le modifiche apportate manualmente andranno perse.")))
                End If
            End If
            Return MyBase.AfterColUpdate_TESTA_et_pagato(sender, e)
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Under bIncassoTotalePagContanti, choosing a non-zero payment code that fails
    ''' VerificaCodicePagamentoContanti resets et_pagato to 0 before the base handler runs. A code
    ''' of 0 skips both this reset and the lookup further down.
    ''' </summary>
    Public Overrides Function AfterColUpdate_TESTA_et_codpaga(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim dttYesNo As New DataTable
        Try
            If bIncassoTotalePagContanti AndAlso NTSCInt(e.ProposedValue) <> 0 Then
                If Not VerificaCodicePagamentoContanti(NTSCInt(e.ProposedValue)) Then
                    dttET.Rows(0).Item("et_pagato") = 0
                End If
            End If
            If Not MyBase.AfterColUpdate_TESTA_et_codpaga(sender, e) Then Return False

            ' Single-bit test on the company module mask. If ModuliDittaDitt returns 262145, And
            ' 262144 gives 262144, which is non-zero, so et_codmodi is filled from the TABPAGA
            ' row's tb_codmodi. If ValCodiceDb leaves dttYesNo empty, et_codmodi keeps its value.
            If (Me.ModuliDittaDitt(strDittaCorrente) And 262144) <> 0 And NTSCInt(e.ProposedValue) <> 0 Then
                oCldBoll.ValCodiceDb(e.ProposedValue.ToString, strDittaCorrente, "TABPAGA", "N", "", dttYesNo, "", "", "")
                If dttYesNo.Rows.Count > 0 Then
                    e.Row("et_codmodi") = NTSCStr(dttYesNo.Rows(0).Item("tb_codmodi"))
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' dttYesNo is cleared on every exit path, including returns and errors.
            dttYesNo.Clear()
        End Try
    End Function


    ''' <summary>
    ''' Replaces the proposed contract code with the value ValidaContratto returns for the column
    ''' pair tm_codtes and xx_codtes. The five tm_codtes2–6 handlers below repeat this, each with
    ''' its own numbered pair.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes", "xx_codtes")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same ValidaContratto step for tm_codtes2 and xx_codtes2.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes2(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes2", "xx_codtes2")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same ValidaContratto step for tm_codtes3 and xx_codtes3.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes3(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes3", "xx_codtes3")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same ValidaContratto step for tm_codtes4 and xx_codtes4.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes4(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes4", "xx_codtes4")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same ValidaContratto step for tm_codtes5 and xx_codtes5.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes5(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes5", "xx_codtes5")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function


    ''' <summary>
    ''' Same ValidaContratto step for tm_codtes6 and xx_codtes6.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_codtes6(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Try
            e.ProposedValue = ValidaContratto(e.Row, NTSCInt(e.ProposedValue), "tm_codtes6", "xx_codtes6")
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Asks for confirmation only when bModCCC is set and dttEC already has rows; otherwise the new
    ''' date is accepted silently. Any answer other than "YES" puts the row's stored tm_datpromo
    ''' back into ProposedValue. It also sets bNoCambioDataContratto, so the following After handler
    ''' skips CaricaContrattiCliente. Exceptions are logged to oApp.ErrorLogFile and are not
    ''' rethrown.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_datpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim evnt As SOLNONEXEventArgs
        Dim strErr As String
        Try
            If Not bModCCC Then Return True
            If dttEC.Rows.Count = 0 Then Return True
            evnt = New SOLNONEXEventArgs("MSG_YESNO", oApp.Tr(Me, 130597599410480073, "Il cambio della data promozione comporterà il caricamento dei contratti validi a quella data e l'annullamento delle promozioni precedentemente applicate." & vbCrLf & "Procedere con il cambio di data?"))
            ThrowRemoteEvent(evnt)
            If evnt.RetValue = "YES" Then Return True
            e.ProposedValue = e.Row("tm_datpromo")
            bNoCambioDataContratto = True
            Return True
        Catch ex As Exception
            strErr = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Function


    ''' <summary>
    ''' Same confirm-or-restore logic as the tm_datpromo handler, applied to the promotion time. On
    ''' refusal it sets the same bNoCambioDataContratto flag.
    ''' </summary>
    Public Overridable Function BeforeColUpdate_TESTAC_tm_orpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim evnt As SOLNONEXEventArgs
        Dim strErr As String
        Try
            If Not bModCCC Then Return True
            If dttEC.Rows.Count = 0 Then Return True
            evnt = New SOLNONEXEventArgs("MSG_YESNO", oApp.Tr(Me, 130597607273744390, "Il cambio dell'ora promozione comporterà il caricamento delle promozioni valide in quella fascia oraria e quindi l'annullamento delle promozioni precedentemente applicate." & vbCrLf & "Procedere con il cambio di orario?"))
            ThrowRemoteEvent(evnt)
            If evnt.RetValue = "YES" Then Return True
            e.ProposedValue = e.Row("tm_orpromo")
            bNoCambioDataContratto = True
            Return True
        Catch ex As Exception
            strErr = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        End Try
    End Function

    ''' <summary>
    ''' Reloads the customer's contracts unless the preceding Before handler recorded a refusal.
    ''' </summary>
    Public Overridable Function AfterColUpdate_TESTAC_tm_datpromo(ByVal sender As Object, ByVal e As System.Data.DataColumnChangeEventArgs) As Boolean
        Dim strErr As String
        Try
            If Not bNoCambioDataContratto Then
                CaricaContrattiCliente()
            End If
        Catch ex As Exception
            strErr = GestError(ex, Me, "", oApp.InfoError, oApp.ErrorLogFile, True)
        Finally
            ' The flag is reset in Finally, even after an error. A refused change therefore
            ' suppresses only a single reload.
            bNoCambioDataContratto = False
        End Try
    End Function

End Class
