' Turns one source row (dtrMovord) into new rows of dttCorp by working out quantity, warehouse,
' causes, VAT code and price, then passing each new row to ScriviRigaOrd_InsertInto and
' ScriviRigaOrd_SalvaRiga. A custom override, checked first, can replace the whole method. Except
' when the type is "W", rows returned by oCldBoll.GetMovprb go through ScriviRigaNota first, and
' each one uses up part of the requested quantity. When nMagClav is non-zero, equals the chosen
' warehouse and the other checks allow it, the rest is split over the balance rows in dttMagCLM,
' plus one more row for any shortfall. The instance fields bInImportRigheOrd and dtrHT are set
' during the call and cleared in Finally.
Imports System.Reflection
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU


    ''' <summary>
    ''' Returns True when the rows were written or the row was skipped on purpose, and False when a
    ''' helper reports failure. An exception handled by raising a remote event instead of rethrowing
    ''' also ends in False, because the function then reaches its end without a Return. The ByRef
    ''' arguments dttCorp, dtrMovord, dtrMovordTc and dtrSelord are reassigned only on the custom
    ''' override path.
    ''' </summary>
    Public Overridable Function ScriviRigaOrd(ByVal strTipo As String _
                                              , ByRef dttCorp As DataTable _
                                              , ByRef dtrMovord As DataRow _
                                              , ByRef dtrMovordTc() As DataRow _
                                              , ByVal dSc1 As Decimal _
                                              , ByVal dSc2 As Decimal _
                                              , ByVal dScPag As Decimal _
                                              , ByVal nMagClav As Integer _
                                              , ByVal bContoLavoroAttivo As Boolean _
                                              , ByVal dQuaDaEva As Decimal _
                                              , ByVal strFlevasDaeva As String _
                                              , ByVal bTuttoIlResiduo As Boolean _
                                              , ByVal nCodeseOrd As Integer _
                                              , ByRef dtrSelord As DataRow _
                                              , ByVal bDocumentoU As Boolean _
                                              , ByVal lRifRigaT As Integer _
                                              , Optional ByVal bAumentoQta As Boolean = False _
                                              ) As Boolean

        ' Reads the first header row of dttET, so dttET must hold at least one row. The value is
        ' replaced by "U" below when bDocumentoU is set.
        Dim strTipork As String = dttET.Rows(0).Item("et_tipork").ToString()
        Dim nCodiva As Integer = 0
        Dim strOperaz As String = ""
        Dim strMsgErr As String = ""
        Dim bScritoCorp As Boolean = False
        Dim bScritoCorpTC As Boolean = False
        Dim nCausale As Integer = 0
        Dim dttMagCLM As New DataTable
        Dim nCont As Integer = 0
        Dim nQuelot As Integer = 0
        Dim dttMagSaldiMolt As New DataTable
        Dim dttMovmag As New DataTable
        Dim bQuantEvasa As Boolean = False

        ' Running remainder of the requested quantity. ScriviRigaNota calls reduce it, and
        ' whatever is left becomes the quantity of the new dttCorp row.
        Dim dQuantDaEvadereInCorp As Decimal = 0
        Dim dQuanEvaDaClav As Decimal = 0
        Dim strFlevasDaevaRiga As String = ""
        Dim bResiduoTotaleEvaso As Boolean = False

        Dim strFlevas As String
        Dim nMagalz As Integer
        Dim nMagalzCP As Integer
        Dim nCaupre As Integer
        Dim nCaupreCP As Integer
        Dim nQuantrighe As Decimal
        Dim nQuantrigheck As Decimal
        Dim nPrezzo As Decimal
        Dim nPrezzoValu As Decimal

        Try

            ' The order of this list must match the parameter order, because the ByRef arguments
            ' are read back by position: 1, 2, 3 and 13.
            Dim arrParams As New ArrayList(New Object() {strTipo _
                                          , dttCorp _
                                          , dtrMovord _
                                          , dtrMovordTc _
                                          , dSc1 _
                                          , dSc2 _
                                          , dScPag _
                                          , nMagClav _
                                          , bContoLavoroAttivo _
                                          , dQuaDaEva _
                                          , strFlevasDaeva _
                                          , bTuttoIlResiduo _
                                          , nCodeseOrd _
                                          , dtrSelord _
                                          , bDocumentoU _
                                          , lRifRigaT _
                                          , bAumentoQta _
                                          })

            Dim objRet As Object = Nothing
            ' When the override handles the call, its result is returned as is. The Finally block
            ' still runs, so the work tables are cleared and bInImportRigheOrd is reset on this
            ' path too.
            If CheckInvokeCustomFunction(CustomClass, Me, MethodBase.GetCurrentMethod(), arrParams, objRet) Then
                dttCorp = arrParams(1)
                dtrMovord = arrParams(2)
                dtrMovordTc = arrParams(3)
                dtrSelord = arrParams(13)

                Return CBool(objRet)
            End If


            ' dtrHT points at the last row of dttEC for the rest of the call and is reset to
            ' Nothing in Finally. Forcing strTipork to "U" means the "W" checks below are false
            ' for these documents.
            If bDocumentoU Then
                strTipork = "U"
                dtrHT = dttEC.Rows(dttEC.Rows.Count - 1)
            End If

            dQuantDaEvadereInCorp = dQuaDaEva
            bQuantEvasa = False

            With dtrMovord

                ' Type "W" skips this block. In that case bQuantEvasa stays False and the whole of
                ' dQuaDaEva is left for the new row. GetMovprb fills dttMagSaldiMolt and dttMovmag
                ' for the key mo_tipork/mo_anno/mo_serie/mo_numord/mo_riga.
                If strTipork <> "W" Then

                    If Not oCldBoll.GetMovprb(strDittaCorrente _
                                             , True _
                                             , dtrMovord.Item("mo_tipork").ToString() _
                                             , NTSCInt(dtrMovord.Item("mo_anno")) _
                                             , dtrMovord.Item("mo_serie").ToString() _
                                             , NTSCInt(dtrMovord.Item("mo_numord")) _
                                             , NTSCInt(dtrMovord.Item("mo_riga")) _
                                             , dttMagSaldiMolt _
                                             , dttMovmag _
                                             , bModTCO) Then

                        Return False
                    End If

                    ' Each row takes the smaller of the remainder and its own open quantity,
                    ' mm_quant minus mm_nprquaeva. Example: with remainder 10 and a row of 8 with
                    ' 2 already handled, the open quantity is 6, so that row takes 6, is flagged
                    ' "S" and leaves 4. A next row with open quantity 5 takes 4, is flagged "C"
                    ' and leaves 0.
                    For Each dtrMovmag As DataRow In dttMagSaldiMolt.Rows
                        bQuantEvasa = True

                        If Not bTuttoIlResiduo Then
                            If dQuantDaEvadereInCorp < NTSCDec(dtrMovmag.Item("mm_quant")) - NTSCDec(dtrMovmag.Item("mm_nprquaeva")) Then
                                dQuanEvaDaClav = dQuantDaEvadereInCorp
                                dQuantDaEvadereInCorp = 0
                                strFlevasDaevaRiga = "C"
                                bResiduoTotaleEvaso = False
                            Else
                                dQuanEvaDaClav = NTSCDec(dtrMovmag.Item("mm_quant")) - NTSCDec(dtrMovmag.Item("mm_nprquaeva"))
                                dQuantDaEvadereInCorp = dQuantDaEvadereInCorp - dQuanEvaDaClav
                                strFlevasDaevaRiga = "S"
                                bResiduoTotaleEvaso = True
                            End If
                        Else
                            bResiduoTotaleEvaso = True
                        End If

                        ' A caller flag of "S" overrides the per-row "C" computed above.
                        If strFlevasDaeva = "S" Then
                            strFlevasDaevaRiga = "S"
                        End If

                        ' With bModTCO set, only the dttMovmag rows whose mm_riga matches the
                        ' current row are passed. dtrSelord is passed only when strTipo is not
                        ' "T".
                        If bModTCO Then
                            If Not ScriviRigaNota(dttCorp, dtrMovmag, dttMovmag.Select("mm_riga = " & dtrMovmag.Item("mm_riga").ToString()), dSc1, dSc2, dScPag, nMagClav, bContoLavoroAttivo, dQuanEvaDaClav, strFlevasDaeva, strFlevasDaevaRiga, bResiduoTotaleEvaso, NTSCDate(dtrMovord.Item("mo_ultagg")), nCodeseOrd, CType(IIf(strTipo = "T", Nothing, dtrSelord), DataRow), bDocumentoU, lRifRigaT) Then
                                Return False
                            End If
                        Else
                            If Not ScriviRigaNota(dttCorp, dtrMovmag, Nothing, dSc1, dSc2, dScPag, nMagClav, bContoLavoroAttivo, dQuanEvaDaClav, strFlevasDaeva, strFlevasDaevaRiga, bResiduoTotaleEvaso, NTSCDate(dtrMovord.Item("mo_ultagg")), nCodeseOrd, CType(IIf(strTipo = "T", Nothing, dtrSelord), DataRow), bDocumentoU, lRifRigaT) Then
                                Return False
                            End If

                        End If

                        ' Stops as soon as the remainder is used up, so later rows in
                        ' dttMagSaldiMolt are left untouched.
                        If dQuantDaEvadereInCorp <= 0 And Not bTuttoIlResiduo Then
                            Exit For
                        End If

                    Next

                End If

                ' If ScriviRigaNota used up the whole quantity, no dttCorp row is needed and the
                ' method returns True. Two cases go on anyway: mo_tipork "Y", and mo_tipork "H"
                ' when strNetProDB is set and bInNuovoDocSilent is True. On the "W" path this exit
                ' also fires when dQuaDaEva itself is zero or negative.
                If dQuantDaEvadereInCorp <= 0 And Not bTuttoIlResiduo And strFlevasDaeva <> "S" Then
                    If dtrMovord.Item("mo_tipork").ToString = "Y" Then
                        'se è evaso, in modifica, da una riga kit non entro nella scrivirigaOrd_insertinto
                        'nel caso si ottenga quantdaevadere negativo
                    Else
                        If strNetProDB <> "" And bInNuovoDocSilent And dtrMovord.Item("mo_tipork").ToString = "H" Then
                            'vale la stessa condizione di sopra nel caso i documenti vengano importati da netpro
                        Else
                            Return True
                        End If
                    End If
                End If

                'Ordine evaso che ha ancora del preimpegno
                If dtrMovord.Item("mo_flevapre").ToString = "S" Then
                    ' An mo_flevapre of "S" ends the call with True. The one exception is a "U"
                    ' document that raises the quantity (bAumentoQta) while a positive remainder
                    ' is still left and bTuttoIlResiduo is off.
                    If bDocumentoU And dQuantDaEvadereInCorp > 0 And Not bTuttoIlResiduo And bAumentoQta Then
                        'salto la condizione ESCI se è presente del preimpegno... in quel caso si prosegue
                        'per l'articolo copiato dall'ordine selezionato
                    Else
                        Return True
                    End If
                End If

                '----------------------------------------------------------------------
                '-- Reperimento del magazzino sul quale scaricare la merce evasa ------
                '----------------------------------------------------------------------

                If bDocumentoU Then
                    ' For "U" documents the header's et_magimp is used when the row already points
                    ' to it or bMantieniDatiDiTestata is set; otherwise the row keeps mo_magaz.
                    ' The second warehouse and the second cause are always 0 here.
                    If NTSCInt(.Item("mo_magaz")) = NTSCInt(dttET.Rows(0).Item("et_magimp")) Then
                        nMagalz = NTSCInt(dttET.Rows(0).Item("et_magimp"))
                    ElseIf bMantieniDatiDiTestata Then
                        nMagalz = NTSCInt(dttET.Rows(0).Item("et_magimp"))
                    Else
                        nMagalz = NTSCInt(.Item("mo_magaz"))
                    End If
                    nMagalzCP = 0
                    nCaupre = NTSCInt(dttET.Rows(0).Item("et_causcap"))
                    nCaupreCP = 0
                Else
                    ' bMantieniMagRigheOrdine keeps both warehouses of the row. bSegnalaDiffMagaz
                    ' only adds an informational message when the row warehouse differs from
                    ' et_magaz; the row warehouse is still used.
                    If bMantieniMagRigheOrdine Then
                        nMagalz = NTSCInt(.Item("mo_magaz"))
                        nMagalzCP = NTSCInt(.Item("mo_magaz2"))

                        If bSegnalaDiffMagaz Then
                            If nMagalz <> NTSCInt(dttET.Rows(0).Item("et_magaz")) Then
                                ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 129213288174082600, "Attenzione!" & vbCrLf & "L'articolo '|" & NTSCStr(.Item("mo_codart")) & "|' - |" & NTSCStr(.Item("mo_descr")) & "|" & vbCrLf & "è stato ordinato su un altro magazzino.")))
                            End If
                        End If

                    Else
                        nMagalz = NTSCInt(dttET.Rows(0).Item("et_magaz"))
                        nMagalzCP = NTSCInt(dttET.Rows(0).Item("et_magaz2"))
                    End If
                    nCaupre = NTSCInt(dttET.Rows(0).Item("et_causale"))

                    ' nCaupreCP comes from the first dttTabucamTesta row and is 0 when that table
                    ' is empty. Values of tb_testci not listed below leave strOperaz as an empty
                    ' string.
                    If dttTabucamTesta.Rows.Count > 0 Then
                        nCaupreCP = NTSCInt(dttTabucamTesta.Rows(0).Item("tb_causec"))

                        Select Case dttTabucamTesta.Rows(0).Item("tb_testci").ToString()
                            Case " "
                                strOperaz = " "
                            Case "A", "B"
                                strOperaz = "A"
                            Case "D", "E"
                                strOperaz = "D"
                        End Select
                    Else
                        strOperaz = " "
                        nCaupreCP = 0
                    End If
                End If

                '----------------------------------------------------------------------

                If Not bQuantEvasa Then
                    ' Example: with mo_quant 100, mo_quaeva 30 and mo_quapre 20, type "W" takes 50
                    ' while other types take 70. The mo_colli values follow the same rule. The row
                    ' is then marked fully handled with "S".
                    If bTuttoIlResiduo Then

                        'SE HO SPUNTATO LA copia anche residuo prelevo tutto il neg rag pre ( x gestire le offerte dell'impresa)
                        If strTipork = "W" Then
                            nQuantrighe = NTSCDec(dtrMovord.Item("mo_quant")) - NTSCDec(dtrMovord.Item("mo_quaeva")) - NTSCDec(dtrMovord.Item("mo_quapre"))
                            nQuantrigheck = NTSCDec(dtrMovord.Item("mo_colli")) - NTSCDec(dtrMovord.Item("mo_coleva")) - NTSCDec(dtrMovord.Item("mo_colpre"))
                        Else
                            nQuantrighe = NTSCDec(dtrMovord.Item("mo_quant")) - NTSCDec(dtrMovord.Item("mo_quaeva"))
                            nQuantrigheck = NTSCDec(dtrMovord.Item("mo_colli")) - NTSCDec(dtrMovord.Item("mo_coleva"))
                        End If

                        strFlevas = "S"
                    Else
                        ' The second-unit quantity is 0 when mo_colli is 0 and both units match.
                        ' Otherwise ConvQuantUM converts nQuantrighe from mo_ump to mo_unmis using
                        ' mo_misura1 to mo_misura3, and a failure returns False after raising any
                        ' message it produced.
                        nQuantrighe = dQuantDaEvadereInCorp   'ex dQuaDaEva
                        If NTSCDec(dtrMovord.Item("mo_colli")) = 0 And dtrMovord.Item("mo_ump").ToString = dtrMovord.Item("mo_unmis").ToString Then
                            nQuantrigheck = 0
                        Else
                            If Not oCleComm.ConvQuantUM(strDittaCorrente _
                                            , dtrMovord.Item("mo_codart").ToString() _
                                            , dtrMovord.Item("mo_ump").ToString() _
                                            , nQuantrighe _
                                            , NTSCDec(dtrMovord.Item("mo_misura1")) _
                                            , NTSCDec(dtrMovord.Item("mo_misura2")) _
                                            , NTSCDec(dtrMovord.Item("mo_misura3")) _
                                            , dtrMovord.Item("mo_unmis").ToString() _
                                            , nQuantrigheck _
                                            , strMsgErr) Then
                                If strMsgErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                Return False
                            End If
                        End If

                        strFlevas = strFlevasDaeva
                    End If
                Else
                    ' After GetMovprb rows were found, the full open quantity always subtracts
                    ' mo_quapre and mo_colpre, whatever the type.
                    If bTuttoIlResiduo Then
                        nQuantrighe = NTSCDec(dtrMovord.Item("mo_quant")) - NTSCDec(dtrMovord.Item("mo_quaeva")) - NTSCDec(dtrMovord.Item("mo_quapre"))
                        nQuantrigheck = NTSCDec(dtrMovord.Item("mo_colli")) - NTSCDec(dtrMovord.Item("mo_coleva")) - NTSCDec(dtrMovord.Item("mo_colpre"))
                        strFlevas = "S"
                    Else
                        nQuantrighe = dQuantDaEvadereInCorp
                        If NTSCDec(dtrMovord.Item("mo_colli")) = 0 And dtrMovord.Item("mo_ump").ToString = dtrMovord.Item("mo_unmis").ToString Then
                            nQuantrigheck = 0
                        Else
                            If Not oCleComm.ConvQuantUM(strDittaCorrente _
                                            , dtrMovord.Item("mo_codart").ToString() _
                                            , dtrMovord.Item("mo_ump").ToString() _
                                            , nQuantrighe _
                                            , NTSCDec(dtrMovord.Item("mo_misura1")) _
                                            , NTSCDec(dtrMovord.Item("mo_misura2")) _
                                            , NTSCDec(dtrMovord.Item("mo_misura3")) _
                                            , dtrMovord.Item("mo_unmis").ToString() _
                                            , nQuantrigheck _
                                            , strMsgErr) Then
                                If strMsgErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                Return False
                            End If
                        End If

                        strFlevas = strFlevasDaeva
                    End If
                End If
                ' A negative main quantity zeroes both quantities. A negative second quantity
                ' alone is clamped by the next check.
                If nQuantrighe < 0 Then
                    nQuantrighe = 0
                    nQuantrigheck = 0
                End If

                If nQuantrigheck < 0 Then
                    nQuantrigheck = 0
                End If

                ' The second quantity is recomputed from the clamped main quantity whenever the
                ' units differ and mo_unmis is not blank. This replaces any mo_colli-based value
                ' computed above.
                If bModifColliSuQuant Then
                    If dtrMovord.Item("mo_ump").ToString <> dtrMovord.Item("mo_unmis").ToString And dtrMovord.Item("mo_unmis").ToString <> " " Then
                        If Not oCleComm.ConvQuantUM(strDittaCorrente _
                                              , dtrMovord.Item("mo_codart").ToString() _
                                              , dtrMovord.Item("mo_ump").ToString() _
                                              , nQuantrighe _
                                              , NTSCDec(dtrMovord.Item("mo_misura1")) _
                                              , NTSCDec(dtrMovord.Item("mo_misura2")) _
                                              , NTSCDec(dtrMovord.Item("mo_misura3")) _
                                              , dtrMovord.Item("mo_unmis").ToString() _
                                              , nQuantrigheck _
                                              , strMsgErr) Then
                            If strMsgErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                            Return False
                        End If
                    End If
                End If


                ' Example: with nCodeseOrd 5 and an et_codese of 0, nCodiva takes ar_codiva. With
                ' equal values it takes mo_codiva. In every other case it takes et_codese.
                If Not bRiportaCodeseInEvasione Then
                    If nCodeseOrd = NTSCInt(dttET.Rows(0).Item("et_codese")) Then
                        nCodiva = NTSCInt(.Item("mo_codiva"))
                    ElseIf nCodeseOrd > 0 And NTSCInt(dttET.Rows(0).Item("et_codese")) = 0 Then
                        nCodiva = NTSCInt(.Item("ar_codiva"))
                    Else
                        nCodiva = NTSCInt(dttET.Rows(0).Item("et_codese"))
                    End If
                Else
                    nCodiva = NTSCInt(.Item("mo_codiva"))
                End If


                ' nPrezzoValu always keeps mo_prezvalc.
                nPrezzo = NTSCDec(.Item("mo_prezzo"))

                nPrezzoValu = NTSCDec(.Item("mo_prezvalc"))

                ' Aspetti valutari nella riga
                If NTSCDec(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                    ' When the header has a non-zero et_valuta, nPrezzo is recomputed from
                    ' mo_prezvalc with et_valuta, et_datdoc and et_cambio, so mo_prezzo is
                    ' ignored.
                    nPrezzo = oCldDocu.ConvImpValuta(strDittaCorrente, True, NTSCDec(.Item("mo_prezvalc")), NTSCInt(dttET.Rows(0).Item("et_valuta")), NTSCDate(dttET.Rows(0).Item("et_datdoc")), NTSCDec(dttET.Rows(0).Item("et_cambio")), False)
                End If

            End With
            ' The simple path writes a single row. The split path after Else is taken only when
            ' nMagClav is non-zero and equal to nMagalz, mo_codart is neither "D" nor "M", and
            ' bRifClavManuale is off. Example: nMagClav 5, nMagalz 5, code "A1" with that flag off
            ' takes the split path; nMagClav 5 with nMagalz 3 takes the simple path.
            If nMagClav = 0 _
                Or (nMagClav <> 0 And nMagClav <> nMagalz) _
                Or dtrMovord.Item("mo_codart").ToString() = "D" _
                Or dtrMovord.Item("mo_codart").ToString() = "M" _
                Or bRifClavManuale Then

                ' Returns False without adding anything if dttCorp already has a row whose ec_np*
                ' fields are empty and whose ec_or* key matches this source row. This stops a
                ' second call for the same row from writing a duplicate.
                If Not bConsMultiEvasRigheOrdNote Then 'VECCHIA GESTIONE
                    With dtrMovord
                        If dttCorp.Select("ec_nptipo is null AND ec_npanno = 0 " & _
                       " AND ec_npserie is null AND ec_npnum = 0 " & _
                       " AND ec_npriga = 0 AND ec_ortipo = " & CStrSQL(.Item("mo_tipork")) & _
                       " AND ec_oranno = " & .Item("mo_anno").ToString() & _
                       " AND ec_orserie = " & CStrSQL(.Item("mo_serie")) & _
                       " AND ec_ornum = " & .Item("mo_numord").ToString() & _
                       " AND ec_orriga = " & .Item("mo_riga").ToString()).Length > 0 Then Return False
                    End With
                End If

                ' This method only ever sets bKitDaOrdini to True; it never clears it.
                If dtrMovord.Item("mo_flkit").ToString = "A" Or dtrMovord.Item("mo_flkit").ToString = "S" Then
                    'la riga è un componente kit, dunque, in evasione non porto la qta per
                    'fare le eventuali differenze del padre, lo faccio solo se flkit non vale "A" o "S"
                    bKitDaOrdini = True
                End If

                ' The flag stays True during InsertInto and SalvaRiga and is reset in Finally.
                bInImportRigheOrd = True

                ' The blank row is appended before InsertInto fills it. bScritoCorp lets Catch
                ' delete this last row if an exception occurs.
                dttCorp.Rows.Add(dttCorp.NewRow)

                bScritoCorp = True

                If Not ScriviRigaOrd_InsertInto(dttCorp, _
                                              dtrMovord, _
                                              bDocumentoU, _
                                              lRifRigaT, _
                                              strFlevas, _
                                              nCaupre, _
                                              nCaupreCP, _
                                              nMagalz, _
                                              nMagalzCP, _
                                              nCodiva, _
                                              nQuantrigheck, _
                                              nQuantrighe, _
                                              nPrezzo, _
                                              nPrezzoValu) Then
                    Return False
                End If

                ' If an exception occurs after this point with bScritoCorpTC True, Catch also
                ' deletes the last dttECTC row.
                If Not ScriviRigaOrd_SalvaRiga(strTipo, bDocumentoU, _
                                             dtrMovord, _
                                             dttCorp, dtrMovordTc, _
                                             bScritoCorpTC, _
                                             bTuttoIlResiduo, _
                                             dtrSelord) Then
                    Return False
                End If

            Else
                Dim nResiduo As Decimal
                Dim nResiduoche As Decimal
                Dim strUmMov As String

                ' Both remainders are rounded to three decimals, so Saldo comparisons below use
                ' the same precision. A starting remainder of 0 writes no row on this path.
                nResiduo = ArrDbl(nQuantrighe, 3)
                nResiduoche = ArrDbl(nQuantrigheck, 3)

                If bContoLavoroAttivo Then
                    ' If the balances cannot be loaded, control jumps to RB_RECALC_RIGA. There the
                    ' whole remainder becomes one row, preceded by the shortage message.
                    If Not ApriSaldiClavProd(dttET.Rows(0), NTSCStr(dtrMovord.Item("mo_codart")), NTSCInt(dtrMovord.Item("mo_fase")), nMagClav, dttMagCLM) Then GoTo RB_RECALC_RIGA
                Else
                    ' The non-production variant also filters by mo_commeca and passes bTMclav and
                    ' lTmNumIT.
                    If Not ApriSaldiClav(dttET.Rows(0), NTSCStr(dtrMovord.Item("mo_codart")), NTSCInt(dtrMovord.Item("mo_fase")), nMagClav, dttMagCLM, NTSCInt(dtrMovord.Item("mo_commeca")), bTMclav, lTmNumIT) Then GoTo RB_RECALC_RIGA
                End If
                With dtrMovord
                    strUmMov = NTSCStr(dtrMovord.Item("mo_unmis"))
                    nCont = 0
                    ' The loop ends when the balance rows run out or the remainder reaches zero.
                    ' Example: a remainder of 10 over balances of 4 then 8 writes a row of 4,
                    ' leaving 6, then a row of 6, leaving 0.
                    While nCont < dttMagCLM.Rows.Count And nResiduo <> 0
                        strUmMov = NTSCStr(.Item("mo_unmis"))
                        If ArrDbl(NTSCDec(dttMagCLM.Rows(nCont).Item("Saldo")), 3) >= nResiduo Then
                            'prendo tutto dal CL
                            nQuantrighe = nResiduo
                            nQuantrigheck = nResiduoche
                            nResiduo = 0
                            nResiduoche = 0
                        Else
                            'prendo dal CL quello che c'è e prendo dal mag il resto
                            nQuantrighe = ArrDbl(NTSCDec(dttMagCLM.Rows(nCont).Item("Saldo")), 3)
                            nResiduo = ArrDbl(nResiduo - nQuantrighe, 3)
                            ' After a partial take, both the taken quantity and the remainder are
                            ' converted to the second unit. In the full-take branch above, the
                            ' existing second remainder is used as is.
                            If Not oCleComm.ConvQuantUM(strDittaCorrente _
                                             , .Item("mo_codart").ToString() _
                                             , .Item("mo_ump").ToString() _
                                             , nQuantrighe _
                                             , NTSCDec(.Item("mo_misura1")) _
                                             , NTSCDec(.Item("mo_misura2")) _
                                             , NTSCDec(.Item("mo_misura3")) _
                                             , .Item("mo_unmis").ToString() _
                                             , nQuantrigheck _
                                             , strMsgErr) Then
                                If strMsgErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                Return False
                            End If
                            If Not oCleComm.ConvQuantUM(strDittaCorrente _
                                             , .Item("mo_codart").ToString() _
                                             , .Item("mo_ump").ToString() _
                                             , nResiduo _
                                             , NTSCDec(.Item("mo_misura1")) _
                                             , NTSCDec(.Item("mo_misura2")) _
                                             , NTSCDec(.Item("mo_misura3")) _
                                             , .Item("mo_unmis").ToString() _
                                             , nResiduoche _
                                             , strMsgErr) Then
                                If strMsgErr <> "" Then ThrowRemoteEvent(New NTSEventArgs("", strMsgErr))
                                Return False
                            End If
                        End If

                        If nQuantrigheck < 0 Then nQuantrigheck = 0

                        If .Item("mo_flkit").ToString = "A" Or .Item("mo_flkit").ToString = "S" Then
                            'la riga è un componente kit, dunque, in evasione non porto la qta per
                            'fare le eventuali differenze del padre, lo faccio solo se flkit non vale "A" o "S"
                            bKitDaOrdini = True
                        End If

                        ' The row's own mo_lotto wins. Only when it is 0, and
                        ' bNonRiportareLottiDaCLav is off, is the lot read through the balance
                        ' row's mm_cl* key.
                        nQuelot = NTSCInt(.Item("mo_lotto"))
                        If Not bNonRiportareLottiDaCLav Then
                            If nQuelot = 0 Then
                                nQuelot = LeggiLottoRiga(NTSCStr(dttMagCLM.Rows(nCont).Item("mm_cltipo")), _
                                                      NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clanno")), _
                                                      NTSCStr(dttMagCLM.Rows(nCont).Item("mm_clserie")), _
                                                      NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clnum")), _
                                                      NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clriga")))
                            End If
                        End If

                        bInImportRigheOrd = True

                        dttCorp.Rows.Add(dttCorp.NewRow)

                        bScritoCorp = True

                        If Not ScriviRigaOrd_InsertInto(dttCorp, _
                                                        dtrMovord, _
                                                        bDocumentoU, _
                                                        lRifRigaT, _
                                                        strFlevas, _
                                                        nCaupre, _
                                                        nCaupreCP, _
                                                        nMagalz, _
                                                        nMagalzCP, _
                                                        nCodiva, _
                                                        nQuantrigheck, _
                                                        nQuantrighe, _
                                                        nPrezzo, _
                                                        nPrezzoValu) Then
                            Return False
                        End If
                        ' The last dttCorp row is completed here, after InsertInto has filled it.
                        With dttCorp.Rows(dttCorp.Rows.Count - 1)
                            .Item("ec_lotto") = nQuelot
                            ' Example: with strFlevas "S" split over two balances, the first row
                            ' gets "C" and the last row gets "S", because only the last one leaves
                            ' nResiduo at 0. With strFlevas "C", every row gets "C".
                            .Item("ec_salcon") = IIf(strFlevas = "C", "C", IIf(nResiduo = 0, "S", "C")).ToString()
                            ' The balance row's reference goes into the ec_cc* fields for the
                            ' production variant and into the ec_cl* fields otherwise.
                            If bContoLavoroAttivo Then
                                .Item("ec_cctipo") = dttMagCLM.Rows(nCont).Item("mm_cltipo")
                                .Item("ec_ccanno") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clanno"))
                                .Item("ec_ccserie") = dttMagCLM.Rows(nCont).Item("mm_clserie")
                                .Item("ec_ccnum") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clnum"))
                                .Item("ec_ccriga") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clriga"))
                            Else
                                .Item("ec_cltipo") = dttMagCLM.Rows(nCont).Item("mm_cltipo")
                                .Item("ec_clanno") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clanno"))
                                .Item("ec_clserie") = dttMagCLM.Rows(nCont).Item("mm_clserie")
                                .Item("ec_clnum") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clnum"))
                                .Item("ec_clriga") = NTSCInt(dttMagCLM.Rows(nCont).Item("mm_clriga"))
                            End If
                        End With

                        If Not ScriviRigaOrd_SalvaRiga(strTipo, bDocumentoU, _
                                                       dtrMovord, _
                                                       dttCorp, dtrMovordTc, _
                                                       bScritoCorpTC, _
                                                       bTuttoIlResiduo, _
                                                       dtrSelord) Then
                            Return False
                        End If

                        nCont = nCont + 1
                    End While

                    ' Clearing here lets the table be reloaded by a later call. Finally also
                    ' clears it.
                    dttMagCLM.Clear()
                End With
RB_RECALC_RIGA:
                ' This block is reached after the loop or through the GoTo. Example: balances
                ' totalling 7 against a remainder of 10 give a message reporting 3 and one more
                ' row of 3, with no lot or balance reference set.
                If nResiduo <> 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("MSG_INFO", oApp.Tr(Me, 128734888020759839, "Articolo |" & dtrMovord.Item("mo_codart").ToString() & "|, magazzino |" & nMagalz.ToString() & "|: non ci sono sufficienti carichi di conto lavorazione nel magazzino indicato. Quantità mancante: |" & nResiduo.ToString(oApp.FormatQta) & "|")))
                    nQuantrighe = nResiduo
                    nQuantrigheck = nResiduoche
                    If dtrMovord.Item("mo_flkit").ToString = "A" Or dtrMovord.Item("mo_flkit").ToString = "S" Then
                        'la riga è un componente kit, dunque, in evasione non porto la qta per
                        'fare le eventuali differenze del padre, lo faccio solo se flkit non vale "A" o "S"
                        bKitDaOrdini = True
                    End If

                    bInImportRigheOrd = True

                    dttCorp.Rows.Add(dttCorp.NewRow)

                    bScritoCorp = True

                    If Not ScriviRigaOrd_InsertInto(dttCorp, _
                                                    dtrMovord, _
                                                    bDocumentoU, _
                                                    lRifRigaT, _
                                                    strFlevas, _
                                                    nCaupre, _
                                                    nCaupreCP, _
                                                    nMagalz, _
                                                    nMagalzCP, _
                                                    nCodiva, _
                                                    nQuantrigheck, _
                                                    nQuantrighe, _
                                                    nPrezzo, _
                                                    nPrezzoValu) Then
                        Return False
                    End If
                    If Not ScriviRigaOrd_SalvaRiga(strTipo, _
                                                   bDocumentoU, _
                                                   dtrMovord, _
                                                   dttCorp, dtrMovordTc, _
                                                   bScritoCorpTC, _
                                                   bTuttoIlResiduo, _
                                                   dtrSelord) Then
                        Return False
                    End If
                End If
            End If

            bScritoCorp = False
            Return True

        Catch ex As Exception
            ' Only the last dttCorp row is removed. Rows already written by earlier loop passes
            ' stay in the table.
            If bScritoCorp = True Then dttCorp.Rows(dttCorp.Rows.Count - 1).Delete()
            If bScritoCorpTC = True Then dttECTC.Rows(dttECTC.Rows.Count - 1).Delete()
            ' GestErrorCallThrow decides between rethrowing as NTSException and reporting through
            ' a remote event. In the event case the function returns False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            End If
        Finally

            ' Finally runs on every exit, including the early returns and the override path. That
            ' keeps dtrHT, the work tables and bInImportRigheOrd from carrying over into the next
            ' call.
            If bDocumentoU Then
                dtrHT = Nothing
            End If
            dttMagCLM.Clear()
            dttMagSaldiMolt.Clear()
            dttMovmag.Clear()

            bInImportRigheOrd = False
        End Try


    End Function

End Class
