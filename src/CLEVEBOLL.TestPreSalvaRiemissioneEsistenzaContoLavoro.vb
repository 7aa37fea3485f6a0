' Pre-save validations for a document, reading the header row in dttET (always row 0) and the line
' rows in dttEC and dttECIMP. Each method returns True to let the save continue, or raises a
' remote event with a translated message and returns False, stopping at the first problem found.
' The fiscal receipt reissue check also writes the computed reissue totals back into the header
' row, so it changes data as well as testing it. On an exception, GestErrorCallThrow decides
' between rethrowing as NTSException and raising the error as an event; in the event case the
' function returns its default value, False.
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLDCOMMON
Imports System.Data.SqlClient
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
    Public Overridable Function TestPreSalvaTestmag_CheckRiemissione() As Boolean
        ' *** Controlla la correttta registrazione della riemissione della rcevuta fiscale
        ' *** (NON conetmple il controllo sui totali da riemettere che è fatto inTestPreSalvaVE_CheckRiemissione)
        Dim dblTotRiemrf As Decimal = 0
        Dim dblTotRiemrfv As Decimal = 0
        Dim dblDaIncassare As Decimal = 0
        Dim dblImponib As Decimal = 0
        Dim dtrowTemp() As DataRow = Nothing
        Try
            With dttET.Rows(0)
                If .Item("et_tipork").ToString = "F" Then
                    ' Existing receipts that IsRFsalvabile rejects cannot be saved, while new ones
                    ' skip this test. Both operands of And are evaluated, so IsRFsalvabile runs
                    ' even when bNew is True.
                    If Not IsRFsalvabile() And Not bNew Then
                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668956162031250, "La Ricevuta fiscale non può essere aggiornata in quanto è stata parzialmente o totalmente riemessa. E' possibile solo ripristinare.")))
                        TestPreSalvaTestmag_CheckRiemissione = False
                        Exit Function
                    End If
                    If IsRFdaRiemettere() Then
                        ' Only the first matching row is named in the message.
                        dtrowTemp = dttEC.Select("ec_stasino = 'O' OR ec_stasino ='M' OR ec_stasino ='X'")
                        If dtrowTemp.Length > 0 Then
                            Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668957733437500, "Per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "| non possono essere indicati omaggi di tipo 'Sconto merce', 'Sconto merce NC' o 'Omaggio impon.' in quanto si tratta di Ricevuta fiscale da riemettere.")))
                            TestPreSalvaTestmag_CheckRiemissione = False : Exit Function
                        End If
                        ' Both totals are reset here, so the currency total stays 0 when the
                        ' document has no currency.
                        dblTotRiemrf = 0 : dblTotRiemrfv = 0
                        ' Base-currency amount still to collect: document total minus free goods,
                        ' both payments and discount, plus change returned.
                        dblDaIncassare = NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_totomag")) - NTSCDec(.Item("et_pagato")) - NTSCDec(.Item("et_pagato2")) + NTSCDec(.Item("et_resto")) - NTSCDec(.Item("et_abbuono"))
                        dblImponib = NTSCDec(.Item("et_imponib_1")) + NTSCDec(.Item("et_imponib_2")) + NTSCDec(.Item("et_imponib_3")) + NTSCDec(.Item("et_imponib_4")) + _
                                     NTSCDec(.Item("et_imponib_5")) + NTSCDec(.Item("et_imponib_6")) + NTSCDec(.Item("et_imponib_7")) + NTSCDec(.Item("et_imponib_8"))
                        ' A zero document total is tested first so the proportion never divides by
                        ' zero.
                        If NTSCDec(.Item("et_totdoc")) <> 0 Then
                            ' Taxable amount minus its unpaid share. Example: et_totdoc 122,
                            ' taxable 100, still to collect 61, so 61*100/122 = 50 is passed to
                            ' ArrDbl with the TrovaNdec(0) precision, and et_totriemrf becomes 100
                            ' - 50 = 50.
                            dblTotRiemrf = dblImponib - ArrDbl(dblDaIncassare * dblImponib / NTSCDec(.Item("et_totdoc")), oCldBoll.TrovaNdec(0))
                        Else
                            dblTotRiemrf = 0
                        End If
                        ' The same proportion is repeated in currency only when et_valuta is above
                        ' 0. This formula has no et_pagato2 or et_resto terms.
                        If NTSCInt(.Item("et_valuta")) > 0 Then
                            dblDaIncassare = NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_totomagv")) - NTSCDec(.Item("et_pagatov")) - NTSCDec(.Item("et_abbuonov"))
                            dblImponib = NTSCDec(.Item("et_imponibv_1")) + NTSCDec(.Item("et_imponibv_2")) + NTSCDec(.Item("et_imponibv_3")) + NTSCDec(.Item("et_imponibv_4")) + _
                                         NTSCDec(.Item("et_imponibv_5")) + NTSCDec(.Item("et_imponibv_6")) + NTSCDec(.Item("et_imponibv_7")) + NTSCDec(.Item("et_imponibv_8"))
                            If NTSCDec(.Item("et_totdocv")) <> 0 Then
                                ' Rounding here uses the TrovaNdec precision for the document's
                                ' own currency code, not 0.
                                dblTotRiemrfv = dblImponib - ArrDbl(dblDaIncassare * dblImponib / NTSCDec(.Item("et_totdocv")), oCldBoll.TrovaNdec(NTSCInt(.Item("et_valuta"))))
                            Else
                                dblTotRiemrfv = 0
                            End If
                        End If
                        .Item("et_totriemrf") = dblTotRiemrf
                        .Item("et_totriemrfv") = dblTotRiemrfv
                    Else
                        ' A receipt not to be reissued gets the flag "N" and both reissue totals
                        ' cleared, so no earlier value is kept.
                        .Item("et_salriemrf") = "N"
                        .Item("et_totriemrf") = 0 : .Item("et_totriemrfv") = 0
                    End If
                End If
                If .Item("et_tipork").ToString = "I" Then
                    ' Either a base-currency or a currency residual that is not zero blocks the
                    ' save. The two residual formulas match those at 31 and 40.
                    If NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_pagato")) - NTSCDec(.Item("et_pagato2")) + NTSCDec(.Item("et_resto")) - NTSCDec(.Item("et_abbuono")) - NTSCDec(.Item("et_totomag")) <> 0 _
                            Or NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_pagatov")) - NTSCDec(.Item("et_abbuonov")) - NTSCDec(.Item("et_totomagv")) <> 0 Then
                        Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128668958599843750, "Una documento di Riemissione ricev. fiscali deve essere completamente incassato.")))
                        TestPreSalvaTestmag_CheckRiemissione = False : Exit Function
                    End If
                End If
            End With
            ' Reached only when no check above has exited.
            TestPreSalvaTestmag_CheckRiemissione = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    Public Overridable Function TestPreSalvaTestmag_CheckEsistFinale() As Boolean
        ' *** Controlla che Le righe con q.ta fatturata e/o fattura
        '  *** diversa da 0 abbiano riferimento a righe esistenti su BAMOVMAG
        Try
            ' Delegates entirely to TestPreSalvaSTD_CheckEsistFinale; being Overridable, a
            ' subclass can replace this step without touching the shared one.
            TestPreSalvaTestmag_CheckEsistFinale = TestPreSalvaSTD_CheckEsistFinale()
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
    ''' <summary>
    ''' Checks that lines whose warehouse and cause types require work-on-commission references have
    ''' them and that those references point to existing rows. Rows with ec_codart 'D' or 'M' are
    ''' excluded throughout. Type "W" headers skip every check.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckContoLavoro() As Boolean
        Dim dtrowTemp() As DataRow = Nothing
        ' Despite its prefix, this is an integer loop index reused by the loops below.
        Dim bAttr As Integer = 0 ' *** (INP 27) per gestione articolo legato ad un padre con figli a fasi con delle distinte differenti
        Dim bPrese As Boolean = False ' *** (INP 27) per gestione articolo legato ad un padre con figli a fasi con delle distinte differenti
        Try
            If dttET.Rows(0).Item("et_tipork").ToString = "W" Then TestPreSalvaTestmag_CheckContoLavoro = True : Exit Function
            ' Lines on the first warehouse with flag C, F or X and cause type S, F, Y or X must
            ' carry an ec_clnum reference; 0 counts as missing.
            dtrowTemp = dttEC.Select("(xxo_flclavo = 'C' OR xxo_flclavo = 'F' OR xxo_flclavo = 'X') AND (xxo_tipcaum = 'S' OR xxo_tipcaum = 'F' OR xxo_tipcaum = 'Y' OR xxo_tipcaum = 'X') AND ec_clnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M'")
            If dtrowTemp.Length > 0 Then _
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734888425063839, "Mancano i riferimenti alla bolla di carico in conto lavoro per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "|; il tipo di causale di magazzino e il tipo del magazzino li richiedono."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
            ' Same rule for the second warehouse, applied only when one is set (ec_magaz2 not 0).
            dtrowTemp = dttEC.Select("ec_magaz2 <> 0 AND (xxo_flclavo2 = 'C' OR xxo_flclavo2 = 'F' OR xxo_flclavo2 = 'X') AND (xxo_tipcaum2 = 'S' OR xxo_tipcaum2 = 'F' OR xxo_tipcaum2 = 'Y' OR xxo_tipcaum2 = 'X') AND ec_clnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M'")
            If dtrowTemp.Length > 0 Then _
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669168533125000, "Mancano i riferimenti alla bolla di carico in conto lavoro per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "|; il tipo di causale di magazzino e il tipo del magazzino li richiedono."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
            ' For type "T" headers the rows in dttECIMP with ec_fase = 0 are checked as well.
            If dttET.Rows(0).Item("et_tipork").ToString = "T" Then ' *** (INP 27) articoli legati
                ' Flag F with cause S fails at once when the reference is missing.
                dtrowTemp = dttECIMP.Select("xxo_flclavo = 'F' AND xxo_tipcaum = 'S' AND ec_clnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M' AND ec_fase = 0")
                If dtrowTemp.Length > 0 Then _
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129082824525634766, "Mancano i riferimenti alla bolla di carico in conto lavoro per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "| dello scarico di produzione (associata alla riga |" & dtrowTemp(0).Item("ec_prriga").ToString & "|del carico); il tipo di causale di magazzino e il tipo del magazzino li richiedono."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
                ' For flag C or X the failure depends on bAttribRifCLavAttSuScarProdArtFasi: when
                ' it is set, any match fails. Otherwise a match fails only if its ec_prriga points
                ' to a dttEC row with ec_fase = 0 that is not 'D' or 'M'.
                dtrowTemp = dttECIMP.Select("(xxo_flclavo = 'C' OR xxo_flclavo = 'X') AND xxo_tipcaum = 'S' AND ec_clnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M' AND ec_fase = 0")
                If dtrowTemp.Length > 0 Then
                    If bAttribRifCLavAttSuScarProdArtFasi Then
                        bPrese = True
                    Else
                        bPrese = False
                        For bAttr = 0 To dtrowTemp.Length - 1
                            ' The filter is built by joining ec_prriga's text into the expression,
                            ' and the loop stops at the first linked row found.
                            If dttEC.Select("ec_riga = " & dtrowTemp(bAttr).Item("ec_prriga").ToString & " AND ec_codart <> 'D' AND ec_codart <> 'M' AND ec_fase = 0").Length > 0 Then bPrese = True : Exit For
                        Next bAttr
                    End If
                    ' The message always names the first matched row, whichever row set bPrese.
                    If bPrese Then Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129082824849384766, "Mancano i riferimenti alla bolla di carico in conto lavoro per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "| dello scarico di produzione (associata alla riga |" & dtrowTemp(0).Item("ec_prriga").ToString & "|del carico); il tipo di causale di magazzino e il tipo del magazzino li richiedono."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
                End If
            End If
            ' For flag C with cause E on articles without phases (xxo_gesfasi 'N'), ec_ccnum must
            ' not be 0.
            dtrowTemp = dttEC.Select("xxo_flclavo = 'C' AND xxo_tipcaum = 'E' AND ec_ccnum = 0 AND ec_codart <> 'D' AND ec_codart <> 'M' AND xxo_gesfasi = 'N'")

            If dtrowTemp.Length > 0 Then _
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669172834062500, "Mancano i riferimenti al carico di produzione, per il conto lavoro attivo, per la riga |" & dtrowTemp(0).Item("ec_riga").ToString & "|; il tipo di causale di magazzino e il tipo del magazzino li richiedono."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
            ' The lines that do carry ec_ccnum are then checked one by one against stored rows.
            ' EsisteMovmagRiga receives the current company and the type, year, series, number and
            ' row of the reference, and the first missing one stops the save.
            dtrowTemp = dttEC.Select("xxo_flclavo = 'C' AND xxo_tipcaum = 'E' AND ec_ccnum <> 0 AND ec_codart <> 'D' AND ec_codart <> 'M' AND xxo_gesfasi = 'N'")
            For bAttr = 0 To dtrowTemp.Length - 1
                If Not oCldBoll.EsisteMovmagRiga(strDittaCorrente, dtrowTemp(bAttr).Item("ec_cctipo").ToString, NTSCInt(dtrowTemp(bAttr).Item("ec_ccanno")), dtrowTemp(bAttr).Item("ec_ccserie").ToString, NTSCInt(dtrowTemp(bAttr).Item("ec_ccnum")), NTSCInt(dtrowTemp(bAttr).Item("ec_ccriga"))) Then
                    Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669177024375000, "I riferimenti al carico di produzione, per il conto lavoro attivo, per la riga |" & dtrowTemp(bAttr).Item("ec_riga").ToString & "|, fanno riferimento ad una riga di carico di produzione inesistente."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
                End If
            Next
            ' Phase-managed articles (xxo_gesfasi 'S') with flag C or X and cause E must also have
            ' xxo_gescomm equal to 'S'. This test applies to every such line, whatever its
            ' references.
            dtrowTemp = dttEC.Select("(xxo_flclavo = 'C' OR xxo_flclavo = 'X') AND xxo_tipcaum = 'E' AND xxo_gesfasi = 'S' AND xxo_gescomm <> 'S'")
            If dtrowTemp.Length > 0 Then _
                Call ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128669174491875000, "Articolo '|" & dtrowTemp(0).Item("ec_codart").ToString & "|', riga |" & dtrowTemp(0).Item("ec_riga").ToString & "|: è obbligatorio utilizzare una gestione a commessa su 'Ordini/impegni/magazzino' su questo articolo gestito a fasi, quando si gestisce il conto/lavoro attivo con causali di magazzino di tipo 'Reso lavorato con trasform. c/lav (att)'."))) : TestPreSalvaTestmag_CheckContoLavoro = False : Exit Function
            ' Reached only after every group of lines has passed.
            TestPreSalvaTestmag_CheckContoLavoro = True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Call ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function
End Class
