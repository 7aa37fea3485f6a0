' Fills the last row of a document body table (dttCorpo) from one source movement row (dtrMovprb),
' copying its mm_ and mo_ fields into the row's ec_ and xxo_ columns. Price, discounts and
' commissions are each either kept on the row or taken from the movement, depending on class-level
' recalculation flags and the header type in the first row of dttET. U documents get extra
' overrides: a reference to lRifRigaT and all discounts zeroed. Two discounted totals are then
' derived, competence dates are chosen, back-references to the order and to the movement row are
' stored, and an optional PM step may undo the whole row. The caller must append the target row
' and load dttET and the flags before calling.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Math
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__STD
Imports SytaVan.CLD__BASE
Imports BEMGDOCU


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True once the row is filled; False only when the PM step fails, in which case the
    ''' row has been deleted.
    ''' </summary>
    Public Overridable Function ScriviRigaNota_InsertInto(ByRef dttCorpo As DataTable, ByRef dtrMovprb As DataRow, ByVal bDocumentoU As Boolean, ByVal strFlevasVersoOrdine As String, ByVal strFlevasVersoNote As String, ByVal nCau1 As Integer, ByVal nCau2 As Integer, ByVal nMag1 As Integer, ByVal nMag2 As Integer, ByVal lRifRigaT As Integer, ByVal ncodiva As Integer, ByVal dColli As Decimal, ByVal dQuant As Decimal, ByVal dPrezzo As Decimal, ByVal dPrezvalc As Decimal) As Boolean
        Try

            Dim dValDis As Decimal
            Dim dtrCorpo As DataRow

            dValDis = 0

            ' Precondition: the caller has already appended the row to fill. ec_anno, ec_serie,
            ' ec_numdoc and ec_perqta are read from it below, so those must already be set; an
            ' empty table makes Rows(-1) throw.
            dtrCorpo = dttCorpo.Rows(dttCorpo.Rows.Count - 1)
            dtrCorpo.Item("codditt") = "." ' serve per inserire una riga vuota, senza valori nella colonna, altriimenti ecc ricopialo
            dtrCorpo.Item("codditt") = strDittaCorrente
            dtrCorpo.Item("ec_causale") = nCau1
            dtrCorpo.Item("ec_causale2") = nCau2
            dtrCorpo.Item("ec_magaz") = nMag1
            dtrCorpo.Item("ec_magaz2") = nMag2
            dtrCorpo.Item("ec_codart") = dtrMovprb("mm_codart").ToString
            dtrCorpo.Item("ec_fase") = NTSCInt(dtrMovprb("mm_fase"))
            dtrCorpo.Item("ec_descr") = dtrMovprb("mm_descr")
            dtrCorpo.Item("ec_desint") = dtrMovprb("mm_desint")
            dtrCorpo.Item("ec_codiva") = ncodiva
            dtrCorpo.Item("ec_controp") = dtrMovprb("mm_controp")
            dtrCorpo.Item("ec_codtpro") = dtrMovprb("mm_codtpro")
            dtrCorpo.Item("ec_note") = dtrMovprb("mm_note")
            dtrCorpo.Item("ec_stasino") = dtrMovprb("mm_stasino")

            dtrCorpo.Item("ec_flkit") = dtrMovprb("mm_flkit")
            ' Kit rows flagged "A" or "S" point ec_ktriga at their own mm_riga; any other row
            ' keeps the movement's mm_ktriga.
            dtrCorpo.Item("ec_ktriga") = NTSCInt(IIf(dtrMovprb("mm_flkit").ToString = "A" Or dtrMovprb("mm_flkit").ToString = "S", dtrMovprb("mm_riga"), dtrMovprb("mm_ktriga")))
            ' An empty serial number leaves ec_matric as it already is on the row instead of
            ' overwriting it.
            If NTSCStr(dtrMovprb("mm_matric")) <> "" Then
                dtrCorpo.Item("ec_matric") = dtrMovprb("mm_matric")
            End If
            dtrCorpo.Item("ec_commen") = dtrMovprb("mm_commen")
            dtrCorpo.Item("ec_codnomc") = dtrMovprb("mm_codnomc")

            ' inizializzo sempre, altrimenti per 1 articolo poi cancello dalla griglia, 
            ' dtr mantengono dati della routine, e li scrive anche NON A NULL
            ' non è male, ... ma, devo scrivere riga Cliente in toto, quindi anche x ACQU
            dtrCorpo.Item("ec_prtipo") = IIf(bDocumentoU, "T", DBNull.Value)
            ' The ec_pr* reference points at the row's own document and lRifRigaT only on a U
            ' document; otherwise numeric parts become 0 and string parts DBNull.
            dtrCorpo.Item("ec_pranno") = IIf(bDocumentoU, dtrCorpo.Item("ec_anno"), 0)
            dtrCorpo.Item("ec_prserie") = IIf(bDocumentoU, dtrCorpo.Item("ec_serie"), DBNull.Value)
            dtrCorpo.Item("ec_prnum") = IIf(bDocumentoU, dtrCorpo.Item("ec_numdoc"), 0)
            dtrCorpo.Item("ec_prriga") = IIf(bDocumentoU, lRifRigaT, 0)

            dtrCorpo.Item("ec_codcfam") = dtrMovprb("mm_codcfam")
            dtrCorpo.Item("ec_codcena") = dtrMovprb("mm_codcena")
            dtrCorpo.Item("ec_commeca") = dtrMovprb("mm_commeca")
            dtrCorpo.Item("ec_subcommeca") = dtrMovprb("mm_subcommeca")
            dtrCorpo.Item("ec_codcfam") = dtrMovprb("mm_codcfam")
            dtrCorpo.Item("ec_coddivi") = dtrMovprb("mm_coddivi")
            dtrCorpo.Item("ec_misura1") = NTSCDec(dtrMovprb("mm_misura1"))
            dtrCorpo.Item("ec_misura2") = NTSCDec(dtrMovprb("mm_misura2"))
            dtrCorpo.Item("ec_misura3") = NTSCDec(dtrMovprb("mm_misura3"))
            dtrCorpo.Item("ec_unmis") = NTSCStr(dtrMovprb("mm_unmis"))

            ' Packages and quantity come from the arguments, not the movement, so a partial
            ' transfer can carry less than the movement holds.
            dtrCorpo.Item("ec_colli") = dColli
            dtrCorpo.Item("ec_quant") = dQuant

            dtrCorpo.Item("ec_flprznet") = dtrMovprb("mm_flprznet")

            dtrCorpo.Item("ec_umprz") = dtrMovprb("mm_umprz")

            ' ********** sconto movimenti di prebolla

            dtrCorpo.Item("ec_pmtaskid") = dtrMovprb("mm_pmtaskid")

            ' vado a modificare il prezzo
            If Not (nRicalcPrezziNota = 0) _
               And (Not dttET.Rows(0).Item("et_tipork").ToString = "T" _
                    Or dttET.Rows(0).Item("et_tipork").ToString = "T" And bDocumentoU) _
               And Not NTSCDec(dtrCorpo.Item("ec_prezzo")) = 0 Then
            Else
                ' This branch writes the movement's mm_prezivav, mm_preziva and mm_prelist plus
                ' dPrezvalc and dPrezzo. The existing prices are kept only when nRicalcPrezziNota
                ' is nonzero, the row already has a nonzero ec_prezzo, and the header type is not
                ' T or is T on a U document; for example a T header with bDocumentoU False always
                ' lands here.
                dtrCorpo.Item("ec_prezivav") = NTSCDec(dtrMovprb("mm_prezivav"))
                dtrCorpo.Item("ec_preziva") = NTSCDec(dtrMovprb("mm_preziva"))

                dtrCorpo.Item("ec_prezvalc") = dPrezvalc
                dtrCorpo.Item("ec_prezzo") = dPrezzo
                dtrCorpo.Item("ec_prelist") = NTSCDec(dtrMovprb("mm_prelist"))

            End If

            ' vado a modificare lo sconto 
            If Not (nRicalcScontiNota = 0) _
               And Not dttET.Rows(0).Item("et_tipork").ToString = "T" _
               And (NTSCDec(dtrCorpo.Item("ec_scont1")) <> 0 _
                    Or NTSCDec(dtrCorpo.Item("ec_scont2")) <> 0 _
                    Or NTSCDec(dtrCorpo.Item("ec_scont3")) <> 0 _
                    Or NTSCDec(dtrCorpo.Item("ec_scont4")) <> 0 _
                    Or NTSCDec(dtrCorpo.Item("ec_scont5")) <> 0 _
                    Or NTSCDec(dtrCorpo.Item("ec_scont6")) <> 0) Then
            Else
                ' This branch copies the movement's discounts and resets ec_scontv to 0. Existing
                ' discounts are kept only when nRicalcScontiNota is nonzero, the header type is
                ' not T, and any of ec_scont1 to ec_scont6 is already nonzero. Unlike the price
                ' test, a T header never keeps them, even on a U document, and ec_scontp plays no
                ' part in the test.
                dtrCorpo.Item("ec_scont1") = NTSCDec(dtrMovprb("mm_scont1"))
                dtrCorpo.Item("ec_scont2") = NTSCDec(dtrMovprb("mm_scont2"))
                dtrCorpo.Item("ec_scont3") = NTSCDec(dtrMovprb("mm_scont3"))
                dtrCorpo.Item("ec_scont4") = NTSCDec(dtrMovprb("mm_scont4"))
                dtrCorpo.Item("ec_scont5") = NTSCDec(dtrMovprb("mm_scont5"))
                dtrCorpo.Item("ec_scont6") = NTSCDec(dtrMovprb("mm_scont6"))
                dtrCorpo.Item("ec_scontp") = NTSCDec(dtrMovprb("mm_scontp"))
                dtrCorpo.Item("ec_scontv") = 0
            End If
            ' A net-price movement drops the six line discounts whichever branch ran above;
            ' ec_scontp and ec_scontv are left as they stand.
            If dtrMovprb("mm_flprznet").ToString = "S" Then
                dtrCorpo.Item("ec_scont1") = 0
                dtrCorpo.Item("ec_scont2") = 0
                dtrCorpo.Item("ec_scont3") = 0
                dtrCorpo.Item("ec_scont4") = 0
                dtrCorpo.Item("ec_scont5") = 0
                dtrCorpo.Item("ec_scont6") = 0

            End If

            ' On a U document every discount ends up 0, overriding both blocks above. The totals
            ' below then depend only on price, quantity, ec_perqta and header discounts.
            If bDocumentoU Then
                dtrCorpo.Item("ec_scont1") = 0
                dtrCorpo.Item("ec_scont2") = 0
                dtrCorpo.Item("ec_scont3") = 0
                dtrCorpo.Item("ec_scont4") = 0
                dtrCorpo.Item("ec_scont5") = 0
                dtrCorpo.Item("ec_scont6") = 0
                dtrCorpo.Item("ec_scontp") = 0
                dtrCorpo.Item("ec_scontv") = 0
            End If
            ' **********

            ' *** Inizio MODIFICA 1

            dtrCorpo.Item("ec_codrepr1") = dtrMovprb("mm_codrepr1")
            ' Both sets of six codes are copied verbatim, with no check or conversion.
            dtrCorpo.Item("ec_codrepr2") = dtrMovprb("mm_codrepr2")
            dtrCorpo.Item("ec_codrepr3") = dtrMovprb("mm_codrepr3")
            dtrCorpo.Item("ec_codrepr4") = dtrMovprb("mm_codrepr4")
            dtrCorpo.Item("ec_codrepr5") = dtrMovprb("mm_codrepr5")
            dtrCorpo.Item("ec_codrepr6") = dtrMovprb("mm_codrepr6")


            dtrCorpo.Item("ec_codrepr1out") = dtrMovprb("mm_codrepr1out")
            dtrCorpo.Item("ec_codrepr2out") = dtrMovprb("mm_codrepr2out")
            dtrCorpo.Item("ec_codrepr3out") = dtrMovprb("mm_codrepr3out")
            dtrCorpo.Item("ec_codrepr4out") = dtrMovprb("mm_codrepr4out")
            dtrCorpo.Item("ec_codrepr5out") = dtrMovprb("mm_codrepr5out")
            dtrCorpo.Item("ec_codrepr6out") = dtrMovprb("mm_codrepr6out")

            dtrCorpo.Item("ec_tiporiga") = dtrMovprb("mm_tiporiga")

            ' The modified-field markers and percentage differences are copied as they are, so the
            ' row keeps the movement's record of which price, discount and commission values were
            ' changed by hand.
            dtrCorpo.Item("ec_flprzmod") = dtrMovprb("mm_flprzmod")

            dtrCorpo.Item("ec_flsc1mod") = dtrMovprb("mm_flsc1mod")
            dtrCorpo.Item("ec_flsc2mod") = dtrMovprb("mm_flsc2mod")
            dtrCorpo.Item("ec_flsc3mod") = dtrMovprb("mm_flsc3mod")
            dtrCorpo.Item("ec_flsc4mod") = dtrMovprb("mm_flsc4mod")
            dtrCorpo.Item("ec_flsc5mod") = dtrMovprb("mm_flsc5mod")
            dtrCorpo.Item("ec_flsc6mod") = dtrMovprb("mm_flsc6mod")

            dtrCorpo.Item("ec_flprov1mod") = dtrMovprb("mm_flprov1mod")
            dtrCorpo.Item("ec_flprov2mod") = dtrMovprb("mm_flprov2mod")

            dtrCorpo.Item("ec_scpercdiff") = dtrMovprb("mm_scpercdiff")
            dtrCorpo.Item("ec_prov1percdiff") = dtrMovprb("mm_prov1percdiff")
            dtrCorpo.Item("ec_prov2percdiff") = dtrMovprb("mm_prov2percdiff")

            ' Commissions are copied unless recalculation is on, the header type is not T, and
            ' the row already has a nonzero ec_provv or ec_provv2. In that case the existing
            ' values stay.
            If nRicalcProvvNota <> 0 AndAlso dttET.Rows(0).Item("et_tipork").ToString <> "T" AndAlso (NTSCDec(dtrCorpo.Item("ec_provv")) <> 0 OrElse NTSCDec(dtrCorpo.Item("ec_provv2")) <> 0) Then

            Else

                ' ec_ricimp takes mm_flstat only together with the commissions, so it is also left
                ' untouched whenever the existing commissions are kept.
                dtrCorpo.Item("ec_ricimp") = dtrMovprb("mm_flstat")

                dtrCorpo.Item("ec_provv") = dtrMovprb("mm_provv")

                dtrCorpo.Item("ec_provv2") = dtrMovprb("mm_provv2")


            End If

            ' ec_proorig, ec_percvst, ec_coldisimp and ec_qtadisimp are copied unconditionally,
            ' outside the commission test.
            dtrCorpo.Item("ec_proorig") = dtrMovprb("mm_proorig")

            dtrCorpo.Item("ec_percvst") = dtrMovprb("mm_percvst")

            dtrCorpo.Item("ec_coldisimp") = dtrMovprb("mm_coldisimp")
            dtrCorpo.Item("ec_qtadisimp") = dtrMovprb("mm_qtadisimp")
            ' *** Fine MODIFICA 1

            If NTSCStr(dtrCorpo.Item("ec_umprz")) <> "S" Then
                ' ec_valdisimp is dPrezzo times dQuant over ec_perqta, with each row discount
                ' applied as a (100 - d)/100 factor and ec_scontv subtracted, then passed through
                ' ArrDbl with oCldBoll.TrovaNdec(0). Header et_scont1, et_scont2 and et_scopag are
                ' then applied the same way, followed by ArrDbl again. Example before ArrDbl:
                ' price 10, quantity 5, ec_perqta 1 and ec_scont1 10 give 45, and et_scont1 5
                ' gives 42.75. It uses the dPrezzo argument even when the row kept its own
                ' ec_prezzo. A zero ec_perqta makes the Decimal division throw.
                dValDis = ArrDbl(ArrDbl(dPrezzo * dQuant / NTSCDec(dtrCorpo.Item("ec_perqta")) _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont1"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont2"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont3"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont4"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont5"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont6"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scontp"))) / 100 _
                                        - NTSCDec(dtrCorpo.Item("ec_scontv")), _
                                        oCldBoll.TrovaNdec(0)) _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, _
                                 oCldBoll.TrovaNdec(0))
            Else
                ' When ec_umprz (just copied from mm_umprz) is "S", the same formula runs on
                ' dColli instead of dQuant: price 10 on 3 packages with ec_perqta 1 and no
                ' discounts gives 30.
                dValDis = ArrDbl(ArrDbl(dPrezzo * dColli / NTSCDec(dtrCorpo.Item("ec_perqta")) _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont1"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont2"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont3"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont4"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont5"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scont6"))) / 100 _
                                        * (100 - NTSCDec(dtrCorpo.Item("ec_scontp"))) / 100 _
                                        - NTSCDec(dtrCorpo.Item("ec_scontv")), _
                                        oCldBoll.TrovaNdec(0)) _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 _
                                 * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, _
                                 oCldBoll.TrovaNdec(0))

            End If
            ' Stored after all discount overrides, so it matches the discount values now on the
            ' row.
            dtrCorpo.Item("ec_valdisimp") = dValDis


            dtrCorpo.Item("ec_codclie") = dtrMovprb("mm_codclie")

            ' Inizio 2.4.001
            If bNonEreditareDateCompDaOrd Then


                If nDatiniCompMese = -1 Then
                    ' With nDatiniCompMese = -1, both dates move back to the first day of the
                    ' header date's month; a date on the 17th gets AddDays(-16).
                    dtrCorpo.Item("ec_datini") = NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1)
                    dtrCorpo.Item("ec_datfin") = NTSCDate(dttET.Rows(0).Item("et_datdoc")).AddDays((NTSCDate(dttET.Rows(0).Item("et_datdoc")).Day - 1) * -1)
                Else
                    ' Any other nDatiniCompMese value uses the header document date itself for
                    ' both start and end.
                    dtrCorpo.Item("ec_datini") = dttET.Rows(0).Item("et_datdoc")
                    dtrCorpo.Item("ec_datfin") = dttET.Rows(0).Item("et_datdoc")
                End If
            Else
                ' Without bNonEreditareDateCompDaOrd, the competence dates are inherited from the
                ' movement unchanged.
                dtrCorpo.Item("ec_datini") = dtrMovprb("mm_datini")
                dtrCorpo.Item("ec_datfin") = dtrMovprb("mm_datfin")
            End If
            ' Fine 2.4.001

            dtrCorpo.Item("ec_ortipo") = dtrMovprb("mm_ortipo")
            ' The ec_or* columns link the new row to the originating order row exactly as the
            ' movement records it.
            dtrCorpo.Item("ec_oranno") = dtrMovprb("mm_oranno")
            dtrCorpo.Item("ec_orserie") = dtrMovprb("mm_orserie")
            dtrCorpo.Item("ec_ornum") = dtrMovprb("mm_ornum")
            dtrCorpo.Item("ec_orriga") = dtrMovprb("mm_orriga")

            ' The closure flag towards the order comes from the caller; the matching flag towards
            ' the movement row is written separately into ec_npsalcon.
            dtrCorpo.Item("ec_salcon") = strFlevasVersoOrdine

            ' *** TESTATA
            If NTSCStr(dtrMovprb("mo_ultagg")) = "" Then
                ' An empty mo_ultagg is replaced with the date built from "01/01/1900" via
                ' IntSetDate, so xxo_orultagg is never left empty.
                dtrCorpo.Item("xxo_orultagg") = NTSCDate(IntSetDate("01/01/1900"))
            Else
                dtrCorpo.Item("xxo_orultagg") = dtrMovprb("mo_ultagg")
            End If

            ' The ec_np* columns point back at the source movement row (type, year, series,
            ' number, row), so the transferred line can be traced to it.
            dtrCorpo.Item("ec_nptipo") = dtrMovprb("mm_tipork")
            dtrCorpo.Item("ec_npanno") = dtrMovprb("mm_anno")
            dtrCorpo.Item("ec_npserie") = dtrMovprb("mm_serie")
            dtrCorpo.Item("ec_npnum") = dtrMovprb("mm_numdoc")
            dtrCorpo.Item("ec_npriga") = dtrMovprb("mm_riga")
            dtrCorpo.Item("ec_ubicaz") = dtrMovprb("mm_ubicaz")
            dtrCorpo.Item("ec_lotto") = dtrMovprb("mm_lotto")

            ' The quantities taken from the movement row equal the ones written to ec_colli and
            ' ec_quant.
            dtrCorpo.Item("ec_npcoldis") = dColli
            dtrCorpo.Item("ec_npqtadis") = dQuant

            ' ec_npvaldis repeats the valdisimp formula on the row's ec_prezzo, which is either
            ' the kept value or dPrezzo. It always uses dQuant, whatever ec_umprz says, so the two
            ' totals can differ when prices are by package or the price was kept.
            dtrCorpo.Item("ec_npvaldis") = _
                ArrDbl(ArrDbl(NTSCDec(dtrCorpo.Item("ec_prezzo")) * dQuant / NTSCDec(dtrCorpo.Item("ec_perqta")) _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont1"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont2"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont3"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont4"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont5"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scont6"))) / 100 _
                              * (100 - NTSCDec(dtrCorpo.Item("ec_scontp"))) / 100 _
                              - NTSCDec(dtrCorpo.Item("ec_scontv")), _
                              oCldBoll.TrovaNdec(0)) _
                       * (100 - NTSCDec(dttET.Rows(0).Item("et_scont1"))) / 100 _
                       * (100 - NTSCDec(dttET.Rows(0).Item("et_scont2"))) / 100 _
                       * (100 - NTSCDec(dttET.Rows(0).Item("et_scopag"))) / 100, _
                       oCldBoll.TrovaNdec(0))

            ' Closure flag towards the movement row, supplied by the caller like ec_salcon.
            dtrCorpo.Item("ec_npsalcon") = strFlevasVersoNote

            ' *** TESTATA
            dtrCorpo.Item("xxo_npultagg") = dtrMovprb("mm_ultagg")

            ' Inserisco anche i dati della Prima Manutenzione
            If bModPM Then
                ' The PM step gets the whole table plus the ec_commeca and ec_pmtaskid values read
                ' back from the row just filled, so those columns must be written before this
                ' point.
                If Not ScriviRigaOrdNota_InsertIntoPM(dttCorpo, bDocumentoU, lRifRigaT, NTSCInt(dtrCorpo("ec_commeca")), NTSCInt(dtrCorpo("ec_pmtaskid"))) Then
                    ' On PM failure, whatever row is last at this moment is deleted, and the
                    ' ec_tctaglia fields below are never written.
                    dttCorpo.Rows(dttCorpo.Rows.Count - 1).Delete()
                    Return False
                End If
            End If

            dtrCorpo.Item("ec_tctaglia") = dtrMovprb("mo_tctaglia")
            dtrCorpo.Item("ec_tcindtagl") = dtrMovprb("mo_tcindtagl")

            ' The xxo_ size fields are only carried on a U document; otherwise they keep whatever
            ' the row already had.
            If bDocumentoU Then
                dtrCorpo.Item("xxo_tcindtaglf") = dtrMovprb("xxo_tcindtaglf")
                dtrCorpo.Item("xxo_tctagliaf") = dtrMovprb("xxo_tctagliaf")
            End If


            ' Only clears the local reference; the row stays in dttCorpo with every value written
            ' above.
            dtrCorpo = Nothing

            Return True

        Catch ex As Exception
            ' Every exception, such as an empty dttET or a zero ec_perqta, goes through GestError
            ' and is rethrown as NTSException. Failures therefore reach the caller as exceptions,
            ' never as a False result.
            Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
        End Try

    End Function


End Class
