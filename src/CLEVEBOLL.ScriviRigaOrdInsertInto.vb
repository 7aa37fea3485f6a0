' Fills the last row of a document body table with the data of one order row, so that a document
' line is created from an order line. The caller supplies the causals, warehouses, VAT code,
' packages, quantity and prices, and the rest is copied from the order row. Prices, discounts and
' commissions already on the row are kept or replaced according to the recalculation flags and the
' header row dttET.Rows(0). The code then computes the row's remaining value and writes
' back-references to the order. ScriviRigaOrd_Pers is an overridable hook that returns True
' without touching its rows.
Imports SytaVan.CLN__STD
Imports System.Math
Imports SytaVan.CLN_DI
Imports System.Data.SqlClient
Imports SytaVan.CLN_SDF
Imports System.IO.Path
Imports SytaVan.CLE__STD


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region " Dichiarazioni "
#End Region

#Region " Metodi "
    ''' <summary>
    ''' Neither row is read or written here, so unless a subclass overrides it the call always
    ''' succeeds and changes nothing.
    ''' </summary>
    Public Overridable Function ScriviRigaOrd_Pers( _
                                    ByRef dtrNew As DataRow, _
                                    ByRef dtrOld As DataRow) As Boolean
        Try


            'Riportare qua la funzione ScriviRigaOrd_Pers che c'è in clevepl.vb, 
            'per poi aggiungervi le modifche personalizzate.

            Return True

        Catch ex As Exception
            ' When GestErrorCallThrow is false, the error is raised as a remote event instead and
            ' the function ends without a Return, so it yields False.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        End Try
    End Function

    ''' <summary>
    ''' Writes into dttCorpo.Rows(Count - 1), so the caller must append the new row before calling.
    ''' With an empty table Rows(-1) throws, and the catch turns that into an NTSException.
    ''' </summary>
    Public Overridable Function ScriviRigaOrd_InsertInto(ByRef dttCorpo As DataTable, _
                                    ByRef dtrMovord As DataRow, _
                                    ByVal bDocumentoU As Boolean, _
                                    ByVal lRifRigaT As Integer, _
                                    ByVal strFlevas As String, _
                                    ByVal nCau1 As Integer, ByVal nCau2 As Integer, _
                                    ByVal nMag1 As Integer, ByVal nMag2 As Integer, _
                                    ByVal ncodiva As Integer, _
                                    ByVal dColli As Decimal, ByVal dQuant As Decimal, _
                                    ByVal dPrezzo As Decimal, ByVal dPrezvalc As Decimal) As Boolean
        'Riportare qua la funzione ScriviRigaOrd_InsertInto che c'è in clevepl.Vb, così può essere modificate per l'utente
        Dim dImpDisimp As Decimal = 0

        Try

            Dim dtrMovorTemp As DataRow
            ' The target is always the most recently added row, taken by position and not by key.
            dtrMovorTemp = dttCorpo.Rows(dttCorpo.Rows.Count - 1)

            ' The "." is overwritten at once, so only strDittaCorrente stays in codditt.
            dtrMovorTemp("codditt") = "."
            dtrMovorTemp("codditt") = strDittaCorrente

            dtrMovorTemp("ec_causale") = nCau1
            dtrMovorTemp("ec_causale2") = nCau2

            'allocazione magazzini
            dtrMovorTemp("ec_magaz") = nMag1
            ' Both warehouse and causal values come from the caller, not from the order row.
            dtrMovorTemp("ec_magaz2") = nMag2

            'articolo
            dtrMovorTemp("ec_codart") = dtrMovord("mo_codart").ToString

            'fase
            dtrMovorTemp("ec_fase") = NTSCInt(dtrMovord("mo_fase"))

            'descrizioni
            dtrMovorTemp("ec_descr") = dtrMovord("mo_descr")
            dtrMovorTemp("ec_desint") = dtrMovord("mo_desint")

            'aliquote iva
            dtrMovorTemp("ec_codiva") = ncodiva
            '---

            dtrMovorTemp("ec_controp") = dtrMovord("mo_controp")
            dtrMovorTemp("ec_codtpro") = dtrMovord("mo_codtpro")

            ' Just below, ec_stasino is forced to "N" when the caller passes quantity 0 with
            ' strFlevas "S" while the order quantity is nonzero; otherwise the order's own
            ' mo_stasino is copied.
            dtrMovorTemp("ec_note") = dtrMovord("mo_note")

            '***IL FLAG STASINO SCARICO NON E' STATO ANCORA SCARICATO SULL'ORDINE ALL'INTERNO DELLA TRANSAZIONE
            dtrMovorTemp("ec_stasino") = IIf((dQuant = 0 And strFlevas = "S") And (NTSCDec(dtrMovord("mo_quant")) <> 0), "N", dtrMovord("mo_stasino"))

            'flag kit
            dtrMovorTemp("ec_flkit") = dtrMovord("mo_flkit")
            'riga iniziale del kit se mo_flkit = A oppure S
            'altrimenti proprio valore di mo_ktriga
            dtrMovorTemp("ec_ktriga") = NTSCInt(IIf(dtrMovord("mo_flkit").ToString = "A" Or dtrMovord("mo_flkit").ToString = "S", dtrMovord("mo_riga"), dtrMovord("mo_ktriga")))

            ' The serial number is copied only when the order value is not a single space;
            ' otherwise the row keeps whatever ec_matric it had.
            If Not NTSCStr(dtrMovord("mo_matric")) = " " Then dtrMovorTemp("ec_matric") = dtrMovord("mo_matric")

            'commessa
            dtrMovorTemp("ec_commen") = dtrMovord("mo_commen")

            ' IIf evaluates both branches, so ec_anno, ec_serie and ec_numdoc are read even when
            ' bDocumentoU is False. The previous-document reference points to the row's own year,
            ' series and number, so those columns must already be set on the new row.
            dtrMovorTemp("ec_prtipo") = IIf(bDocumentoU, "T", DBNull.Value)
            dtrMovorTemp("ec_pranno") = IIf(bDocumentoU, dtrMovorTemp("ec_anno"), 0)
            dtrMovorTemp("ec_prserie") = IIf(bDocumentoU, dtrMovorTemp("ec_serie"), DBNull.Value)
            dtrMovorTemp("ec_prnum") = IIf(bDocumentoU, dtrMovorTemp("ec_numdoc"), 0)

            ' For example, bDocumentoU True with lRifRigaT 3 stores 3; with bDocumentoU False it
            ' stores 0 whatever lRifRigaT is.
            dtrMovorTemp("ec_prriga") = IIf(bDocumentoU, lRifRigaT, 0)

            dtrMovorTemp("ec_codcfam") = dtrMovord("mo_codcfam")

            dtrMovorTemp("ec_codcena") = dtrMovord("mo_codcena")

            dtrMovorTemp("ec_commeca") = dtrMovord("mo_commeca")
            dtrMovorTemp("ec_subcommeca") = dtrMovord("mo_subcommeca")

            dtrMovorTemp("ec_coddivi") = dtrMovord("mo_coddivi")
            dtrMovorTemp("ec_codcfam") = dtrMovord("mo_codcfam")
            dtrMovorTemp("ec_ubicaz") = dtrMovord("mo_ubicaz")

            ' Measures go through NTSCDec and the unit through NTSCStr, unlike most other columns,
            ' which are copied as raw objects.
            dtrMovorTemp("ec_misura1") = NTSCDec(dtrMovord("mo_misura1"))
            dtrMovorTemp("ec_misura2") = NTSCDec(dtrMovord("mo_misura2"))
            dtrMovorTemp("ec_misura3") = NTSCDec(dtrMovord("mo_misura3"))
            dtrMovorTemp("ec_unmis") = NTSCStr(dtrMovord("mo_unmis"))

            dtrMovorTemp("ec_colli") = dColli
            dtrMovorTemp("ec_quant") = dQuant

            dtrMovorTemp("ec_flprznet") = dtrMovord("mo_flprznet")

            dtrMovorTemp("ec_umprz") = dtrMovord("mo_umprz")

            dtrMovorTemp("ec_pmtaskid") = dtrMovord("mo_pmtaskid")

            'prezzi
            If (((nRicalcPrezziOrd <> 0) _
                And ((dttET.Rows(0).Item("et_tipork").ToString() <> "T") _
                         Or ((dttET.Rows(0).Item("et_tipork").ToString() = "T") _
                                 And (bDocumentoU))))) _
                And (NTSCDec(dtrMovorTemp("ec_prezzo")) <> 0) Then

            Else
                ' The empty Then branch keeps the row's current prices. That happens when
                ' nRicalcPrezziOrd is nonzero, the header type is not "T" (or is "T" with
                ' bDocumentoU), and ec_prezzo is already nonzero. Otherwise prices come from the
                ' order and from dPrezzo/dPrezvalc. Example: nRicalcPrezziOrd 1, et_tipork "T",
                ' bDocumentoU False leads here.
                dtrMovorTemp("ec_prezivav") = NTSCDec(dtrMovord("mo_prezivav"))
                dtrMovorTemp("ec_preziva") = NTSCDec(dtrMovord("mo_preziva"))

                dtrMovorTemp("ec_prezvalc") = dPrezvalc
                dtrMovorTemp("ec_prezzo") = dPrezzo

                dtrMovorTemp("ec_prelist") = NTSCDec(dtrMovord("mo_prelist"))

            End If

            'sconti e spese
            If (((nRicalcScontiOrd <> 0) _
                And (dttET.Rows(0).Item("et_tipork").ToString() <> "T")) _
                And ((NTSCDec(dtrMovorTemp("ec_scont1")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_scont2")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_scont3")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_scont4")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_scont5")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_scont6")) <> 0))) Then

            Else
                ' Same rule as for prices, but a "T" header always takes the order discounts here.
                ' ec_scontv is reset to 0 rather than copied.
                dtrMovorTemp("ec_scont1") = NTSCDec(dtrMovord("mo_scont1"))
                dtrMovorTemp("ec_scont2") = NTSCDec(dtrMovord("mo_scont2"))
                dtrMovorTemp("ec_scont3") = NTSCDec(dtrMovord("mo_scont3"))
                dtrMovorTemp("ec_scont4") = NTSCDec(dtrMovord("mo_scont4"))
                dtrMovorTemp("ec_scont5") = NTSCDec(dtrMovord("mo_scont5"))
                dtrMovorTemp("ec_scont6") = NTSCDec(dtrMovord("mo_scont6"))
                dtrMovorTemp("ec_scontp") = NTSCDec(dtrMovord("mo_scontp"))
                dtrMovorTemp("ec_scontv") = 0
            End If

            'se legenda al netto
            If dtrMovord("mo_flprznet").ToString = "S" Then
                ' Net-price lines zero the six row discounts after the branch above. ec_scontp and
                ' ec_scontv are left as they are.
                dtrMovorTemp("ec_scont1") = 0
                dtrMovorTemp("ec_scont2") = 0
                dtrMovorTemp("ec_scont3") = 0
                dtrMovorTemp("ec_scont4") = 0
                dtrMovorTemp("ec_scont5") = 0
                dtrMovorTemp("ec_scont6") = 0
            End If

            If bDocumentoU Then
                ' For bDocumentoU every row discount is cleared, including scontp and scontv, so
                ' the value computed below applies only the header discounts.
                dtrMovorTemp("ec_scont1") = 0
                dtrMovorTemp("ec_scont2") = 0
                dtrMovorTemp("ec_scont3") = 0
                dtrMovorTemp("ec_scont4") = 0
                dtrMovorTemp("ec_scont5") = 0
                dtrMovorTemp("ec_scont6") = 0
                dtrMovorTemp("ec_scontp") = 0
                dtrMovorTemp("ec_scontv") = 0
            End If

            'report & righe
            dtrMovorTemp("ec_codrepr1") = dtrMovord("mo_codrepr1")
            ' Report codes, their "out" counterparts, the line type and the modification flags are
            ' copied unchanged from the order.
            dtrMovorTemp("ec_codrepr2") = dtrMovord("mo_codrepr2")
            dtrMovorTemp("ec_codrepr3") = dtrMovord("mo_codrepr3")
            dtrMovorTemp("ec_codrepr4") = dtrMovord("mo_codrepr4")
            dtrMovorTemp("ec_codrepr5") = dtrMovord("mo_codrepr5")
            dtrMovorTemp("ec_codrepr6") = dtrMovord("mo_codrepr6")

            dtrMovorTemp("ec_codrepr1out") = dtrMovord("mo_codrepr1out")
            dtrMovorTemp("ec_codrepr2out") = dtrMovord("mo_codrepr2out")
            dtrMovorTemp("ec_codrepr3out") = dtrMovord("mo_codrepr3out")
            dtrMovorTemp("ec_codrepr4out") = dtrMovord("mo_codrepr4out")
            dtrMovorTemp("ec_codrepr5out") = dtrMovord("mo_codrepr5out")
            dtrMovorTemp("ec_codrepr6out") = dtrMovord("mo_codrepr6out")
            '---

            'tipo riga
            dtrMovorTemp("ec_tiporiga") = dtrMovord("mo_tiporiga")

            'nuove colonne
            dtrMovorTemp("ec_flprzmod") = dtrMovord("mo_flprzmod")

            ' These flags and the percentage differences below are copied even when the price or
            ' discount values above were kept rather than replaced.
            dtrMovorTemp("ec_flsc1mod") = dtrMovord("mo_flsc1mod")
            dtrMovorTemp("ec_flsc2mod") = dtrMovord("mo_flsc2mod")
            dtrMovorTemp("ec_flsc3mod") = dtrMovord("mo_flsc3mod")
            dtrMovorTemp("ec_flsc4mod") = dtrMovord("mo_flsc4mod")
            dtrMovorTemp("ec_flsc5mod") = dtrMovord("mo_flsc5mod")
            dtrMovorTemp("ec_flsc6mod") = dtrMovord("mo_flsc6mod")

            dtrMovorTemp("ec_flprov1mod") = dtrMovord("mo_flprov1mod")
            dtrMovorTemp("ec_flprov2mod") = dtrMovord("mo_flprov2mod")

            dtrMovorTemp("ec_scpercdiff") = dtrMovord("mo_scpercdiff")
            dtrMovorTemp("ec_prov1percdiff") = dtrMovord("mo_prov1percdiff")
            dtrMovorTemp("ec_prov2percdiff") = dtrMovord("mo_prov2percdiff")

            'provvigioni
            If (((nRicalcProvvOrd <> 0) _
                And (dttET.Rows(0).Item("et_tipork").ToString() <> "T")) _
                And ((NTSCDec(dtrMovorTemp("ec_provv")) <> 0) _
                         Or (NTSCDec(dtrMovorTemp("ec_provv2")) <> 0))) Then

            Else
                ' Kept when nRicalcProvvOrd is nonzero, the header type is not "T" and either
                ' commission is nonzero. ec_ricimp is only copied together with the commissions.
                dtrMovorTemp("ec_ricimp") = dtrMovord("mo_ricimp")

                dtrMovorTemp("ec_provv") = dtrMovord("mo_provv")
                dtrMovorTemp("ec_provv2") = dtrMovord("mo_provv2")
            End If

            dtrMovorTemp("ec_codclie") = dtrMovord("mo_codclie")

            'conta periodi e competenze
            If bNonEreditareDateCompDaOrd Then
                'se non eredito le date di competenza dall'ordine: le automatizzo nella maschera
                'queste sono solo impostazioni di default che l'utente può cambiare a piacimento.
                If nDatiniCompMese = -1 Then
                    'altrimenti se eredito dall'ordine
                    'metto primo e ultimo giorno del mese di competenza delle righe di magazzino/effetti
                    'facendo un confronto con il mese del documento
                    'faccio la stessa cosa prima per effetti ed effetti sospesi
                    dtrMovorTemp("ec_datini") = NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1)
                    ' The start date goes back Day-1 days from the document date, and the end date
                    ' is one month after that minus one day. Example: et_datdoc 15 March gives
                    ' ec_datini 1 March and ec_datfin 31 March.
                    dtrMovorTemp("ec_datfin") = NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1).AddMonths(1).AddDays(-1)
                Else
                    'altrimenti se eredito la data documento sull'ordine
                    dtrMovorTemp("ec_datini") = dttET.Rows(0).Item("et_datdoc")
                    ' Any nDatiniCompMese other than -1 puts the document date in both fields.
                    dtrMovorTemp("ec_datfin") = dttET.Rows(0).Item("et_datdoc")
                End If
            Else
                'prendo dall'ordine la data inizio e fine della maschera della pulsantiera delle date di cpmpetenza ***(finestra periodo)***
                dtrMovorTemp("ec_datini") = dtrMovord("mo_datini")
                ' When order dates are inherited, both competence dates come straight from the
                ' order row, with no check against the document date.
                dtrMovorTemp("ec_datfin") = dtrMovord("mo_datfin")
            End If

            '---
            If NTSCStr(dtrMovorTemp("ec_umprz")) <> "S" Then
                ' Row value uses quantity, unless ec_umprz is "S" (the branch below). Price ×
                ' quantity / ec_perqta is reduced by each row discount as (100 - s)/100, then
                ' ec_scontv is subtracted and the result rounded to TrovaNdec(0) decimals. Header
                ' discounts et_scont1, et_scont2 and et_scopag then apply and the result is
                ' rounded again. Example: price 10, qty 5, perqta 1, scont1 10, others 0: 45; with
                ' et_scont1 5: 42.75.
                dImpDisimp = ArrDbl(ArrDbl(dPrezzo * dQuant / NTSCDec(dtrMovorTemp("ec_perqta")) _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont1"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont2"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont3"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont4"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont5"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont6"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scontp"))) / 100 _
                                           - NTSCDec(dtrMovorTemp("ec_scontv")), oCldBoll.TrovaNdec(0)) _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldBoll.TrovaNdec(0))
            Else
                ' Identical to the formula above but multiplies by packages (dColli) instead of
                ' quantity. The discounts read here are the final ones, after the zeroing steps.
                dImpDisimp = ArrDbl(ArrDbl(dPrezzo * dColli / NTSCDec(dtrMovorTemp("ec_perqta")) _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont1"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont2"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont3"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont4"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont5"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scont6"))) / 100 _
                                           * (100 - NTSCDec(dtrMovorTemp("ec_scontp"))) / 100 _
                                           - NTSCDec(dtrMovorTemp("ec_scontv")), oCldBoll.TrovaNdec(0)) _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 _
                                    * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, oCldBoll.TrovaNdec(0))
            End If

            ' Links the line back to the order by type, year, series, number and line, so the
            ' order row can be found again.
            dtrMovorTemp("ec_ortipo") = dtrMovord("mo_tipork")
            dtrMovorTemp("ec_oranno") = dtrMovord("mo_anno")
            dtrMovorTemp("ec_orserie") = dtrMovord("mo_serie")
            dtrMovorTemp("ec_ornum") = dtrMovord("mo_numord")
            dtrMovorTemp("ec_orriga") = dtrMovord("mo_riga")

            ' The remaining packages, quantity and value take the values passed in and the value
            ' just computed, not the order's figures.
            dtrMovorTemp("ec_salcon") = strFlevas
            dtrMovorTemp("ec_coldisimp") = dColli
            dtrMovorTemp("ec_qtadisimp") = dQuant

            dtrMovorTemp("ec_valdisimp") = dImpDisimp

            'lotto di magazzino
            If NTSCInt(dtrMovorTemp("ec_lotto")) = 0 Then
                ' A lot already on the row is kept; only a zero lot is replaced by the order's.
                dtrMovorTemp("ec_lotto") = dtrMovord("mo_lotto")
            End If

            'data ultima modifica dell'ordine
            dtrMovorTemp("xxo_orultagg") = dtrMovord("mo_ultagg")

            'modulo project management
            If bModPM Then
                ' If the project-management step fails, whatever row is last in dttCorpo after
                ' that call is deleted and False is returned. The fields set after this point are
                ' then never written.
                If Not ScriviRigaOrdNota_InsertIntoPM(dttCorpo, bDocumentoU, lRifRigaT, NTSCInt(dtrMovorTemp("ec_commeca")), NTSCInt(dtrMovorTemp("ec_pmtaskid"))) Then
                    dttCorpo.Rows(dttCorpo.Rows.Count - 1).Delete()
                    Return False
                End If
            End If


            'tipo e durata agli com
            dtrMovorTemp("ec_tctaglia") = dtrMovord("mo_tctaglia")
            ' The type and duration of the order's cut-off date are copied for every line; the
            ' computed "f" variants are copied only for bDocumentoU.
            dtrMovorTemp("ec_tcindtagl") = dtrMovord("mo_tcindtagl")

            'tipo e durata agli com calcolata
            If bDocumentoU Then
                dtrMovorTemp("xxo_tcindtaglf") = dtrMovord("xxo_tcindtaglf")
                dtrMovorTemp("xxo_tctagliaf") = dtrMovord("xxo_tctagliaf")
            End If
            ' Clearing the local reference does not remove the row; it stays filled in dttCorpo.
            dtrMovorTemp = Nothing

            Return True
        Catch ex As Exception
            ' Unlike ScriviRigaOrd_Pers, every error here is rethrown as an NTSException, so the
            ' function never returns False through the catch.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try
    End Function

#End Region
End Class
