' Recomputes the pending quantity, package and value columns on the rows of dttIn, and the pending
' quantity on dttLAVCENT. It works on rows that point at a line of another document through their
' tipo, anno, serie, num and riga columns. Each family is handled in two passes: rows flagged 'C'
' first take their own ec_quant and ec_colli (or lce_qtaes plus lce_qtascart). Rows flagged 'S'
' then get the figures the oCldBoll lookup reports for the referenced line, minus the sum already
' given to the 'C' rows of that same line. The ec_or* family always runs, the ec_np* family runs
' unless strTipork is "W", and the dttLAVCENT family runs only when strTipork is "T". The lookups
' also use the first row of dttET, bNew and strDittaCorrente.
Imports SytaVan.CLN__STD
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True when every pass completes. It returns False as soon as a lookup or a grouping
    ''' call fails, or when an exception is reported through the remote event instead of being
    ''' thrown. Rows are changed in place, so a False result can leave dttIn and dttLAVCENT partly
    ''' updated.
    ''' </summary>
    Public Overridable Function AggDisimpegno(ByVal strTipork As String, ByRef dttIn As DataTable) As Boolean
        Dim aryRow() As DataRow = Nothing, dttDisimp As New DataTable, oRow As DataRow, ii As Integer, QuaEvas As Decimal, ColEvas As Decimal, ValEvas As Decimal
        Dim dttQuaEvas As New DataTable, intREC As Integer = 0, GroupByQuaEvasa As New CLEGROUPBY, QuaEva As Decimal, ColEva As Decimal, ValEva As Decimal
        Dim strFlEvas As String = "", PrzRes As Decimal, QuaRes As Decimal, QuaMagj As Decimal

        Try

            'Aggiorno le quantità e le colli ancora da evadere e non ancora impegnate
            aryRow = dttIn.Select("ec_salcon = 'C' AND ec_ornum > 0 AND (ec_qtadisimp > 0 or ec_quant > 0)")
            ' Every row here ends with ec_qtadisimp and ec_coldisimp equal to its own ec_quant and
            ' ec_colli. Only ec_valdisimp needs work, and it must be computed before ec_qtadisimp
            ' is overwritten because the second branch divides by the old value.
            For intREC = 0 To aryRow.Length - 1

                oRow = aryRow(intREC)

                ' And binds tighter than Or, so this branch runs when ec_qtadisimp is zero, or
                ' when ec_valdisimp is zero while ec_qtadisimp is not. In that case the per-unit
                ' value is taken from PrzRes and QuaMagj as they stand after
                ' GetMovordValoremmQuant.
                If NTSCDec(oRow("ec_valdisimp")) = 0 And NTSCDec(oRow("ec_qtadisimp")) <> 0 Or NTSCDec(oRow("ec_qtadisimp")) = 0 Then
                    Call oCldBoll.GetMovordValoremmQuant(strDittaCorrente, oRow("ec_ortipo").ToString, NTSCInt(oRow("ec_oranno")), oRow("ec_orserie").ToString, NTSCInt(oRow("ec_ornum")), NTSCInt(oRow("ec_orriga")), PrzRes, 0, "", QuaMagj)
                    If PrzRes <> 0 Then
                        ' With TrovaNdec(0) = 0 the per-unit value is cut to a whole number before
                        ' multiplying: QuaMagj 10, PrzRes 3 and ec_quant 2 give Fix(3.33...) * 2 =
                        ' 6. Otherwise the product is cut to two decimals: Fix(333.33... * 2) /
                        ' 100 = 6.66.
                        If oCldBoll.TrovaNdec(0) = 0 Then
                            oRow("ec_valdisimp") = Fix(QuaMagj / PrzRes) * NTSCDec(oRow("ec_quant"))
                        Else
                            oRow("ec_valdisimp") = Fix((QuaMagj / PrzRes * 100) * NTSCDec(oRow("ec_quant"))) / 100
                        End If
                    Else
                        oRow("ec_valdisimp") = 0
                    End If
                Else
                    ' Reaching this branch means both ec_valdisimp and ec_qtadisimp are nonzero,
                    ' so the old value per unit is rescaled to the new quantity. Value 50 on
                    ' quantity 4 with ec_quant 3 gives Fix(12.5) * 3 = 36 with zero decimals, or
                    ' Fix(1250 * 3) / 100 = 37.5 otherwise.
                    If NTSCDec(oRow("ec_qtadisimp")) <> 0 Then
                        If oCldBoll.TrovaNdec(0) = 0 Then
                            oRow("ec_valdisimp") = Fix(NTSCDec(oRow("ec_valdisimp")) / NTSCDec(oRow("ec_qtadisimp"))) * NTSCDec(oRow("ec_quant"))
                        Else
                            oRow("ec_valdisimp") = Fix((NTSCDec(oRow("ec_valdisimp")) / NTSCDec(oRow("ec_qtadisimp")) * 100 * NTSCDec(oRow("ec_quant")))) / 100
                        End If
                    Else
                        oRow("ec_valdisimp") = 0
                    End If
                End If
                oRow("ec_qtadisimp") = NTSCDec(oRow("ec_quant"))
                oRow("ec_coldisimp") = NTSCDec(oRow("ec_colli"))
            Next intREC

            'Aggiorno le quantità e le colli ancora impegnate
            aryRow = dttIn.Select("ec_salcon = 'S' AND ec_ornum > 0", "ec_riga")
            ' 'S' rows are visited in ec_riga order. Each one subtracts the 'C' totals written by
            ' the loop above, so that loop must run first.
            For intREC = 0 To aryRow.Length - 1

                oRow = aryRow(intREC)

                ' For a new document the number passed is 0 instead of et_numdoc. A False result
                ' from the lookup ends the whole method with False.
                If Not oCldBoll.GetQuaevaORD(strDittaCorrente, _
                                                       strTipork, _
                                                       NTSCInt(dttET.Rows(0)("et_anno")), _
                                                       dttET.Rows(0)("et_serie").ToString, _
                                                       NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
                                                       oRow("ec_ortipo").ToString, _
                                                       NTSCInt(oRow("ec_oranno")), _
                                                       oRow("ec_orserie").ToString, _
                                                       NTSCInt(oRow("ec_ornum")), _
                                                       NTSCInt(oRow("ec_orriga")), _
                                                       QuaRes, QuaEvas, ColEvas, ValEvas, dttQuaEvas) Then Return False

                ' When the lookup yields no row, this 'S' row keeps its previous ec_qtadisimp,
                ' ec_coldisimp and ec_valdisimp.
                If dttQuaEvas.Rows.Count > 0 Then

                    strFlEvas = NTSCStr(dttQuaEvas.Rows(0)("mo_flevas")).ToUpper
                    QuaEva = NTSCDec(dttQuaEvas.Rows(0)("QuaDiff"))
                    ColEva = NTSCDec(dttQuaEvas.Rows(0)("ColDiff"))
                    ValEva = NTSCDec(dttQuaEvas.Rows(0)("mo_valore"))

                    ' Negative differences are clamped to zero. A mo_flevas of "S", compared after
                    ' ToUpper, zeroes quantity, packages and value alike.
                    If QuaEva < 0 Or strFlEvas = "S" Then QuaEva = 0
                    If ColEva < 0 Or strFlEvas = "S" Then ColEva = 0
                    If strFlEvas = "S" Then ValEva = 0

                    ' On an existing document the QuaEvas, ColEvas and ValEvas figures from the
                    ' lookup are added. For a new document they are ignored.
                    If Not bNew Then
                        QuaEva = QuaEva + QuaEvas
                        ColEva = ColEva + ColEvas
                        ValEva = ValEva + ValEvas
                    End If

                    ' Sums the three pending columns over the 'C' rows of dttIn that reference the
                    ' same line (tipo, anno, serie, num, riga). String keys go through CStrSQL,
                    ' while numeric keys are concatenated as text.
                    dttDisimp.Clear()
                    If Not GroupByQuaEvasa.SOLNONEXGroupBy(dttIn, dttDisimp, "Sum(ec_qtadisimp) AS QuaEvasa, Sum(ec_coldisimp) AS ColEvasa, Sum(ec_valdisimp) AS ValEvasa", _
                                                "ec_ortipo = " & CStrSQL(aryRow(intREC)("ec_ortipo")) & " AND ec_oranno = " & aryRow(intREC)("ec_oranno").ToString & _
                                                " AND ec_orserie = " & CStrSQL(aryRow(intREC)("ec_orserie")) & " AND ec_ornum = " & aryRow(intREC)("ec_ornum").ToString & _
                                                " AND ec_orriga = " & aryRow(intREC)("ec_orriga").ToString & " AND ec_salcon = 'C'", "") Then
                        Return False
                    End If

                    ' The 'S' row receives what remains. For example, QuaDiff 10 on an existing
                    ' document with QuaEvas 4 gives 14, and 'C' rows summing 6 leave ec_qtadisimp
                    ' at 8.
                    If dttDisimp.Rows.Count > 0 Then
                        QuaEva = QuaEva - NTSCDec(dttDisimp.Rows(0)("QuaEvasa"))
                        ColEva = ColEva - NTSCDec(dttDisimp.Rows(0)("ColEvasa"))
                        ValEva = ValEva - NTSCDec(dttDisimp.Rows(0)("ValEvasa"))
                    End If

                    aryRow(intREC)("ec_qtadisimp") = QuaEva
                    aryRow(intREC)("ec_coldisimp") = ColEva
                    aryRow(intREC)("ec_valdisimp") = ValEva
                End If
            Next intREC

            ' Repeats both passes on the ec_np* columns, using GetQuaevaNOTA and the mm_npr*
            ' fields. Documents of type "W" skip this block.
            If strTipork <> "W" Then
                'Aggiorno le quantità e le colli ancora da evadere e non ancora impegnate
                aryRow = dttIn.Select("ec_npsalcon = 'C' AND ec_npnum > 0 AND (ec_npqtadis > 0 or ec_quant > 0)")
                For intREC = 0 To aryRow.Length - 1

                    ' As in the first pass, ec_npvaldis is rescaled from the old ec_npqtadis
                    ' before that column is overwritten below. A zero ec_npqtadis sets the value
                    ' to 0 without querying a price.
                    If NTSCDec(aryRow(intREC)("ec_npqtadis")) <> 0 Then
                        If oCldBoll.TrovaNdec(0) = 0 Then
                            aryRow(intREC)("ec_npvaldis") = Fix(NTSCDec(aryRow(intREC)("ec_npvaldis")) / NTSCDec(aryRow(intREC)("ec_npqtadis"))) * NTSCDec(aryRow(intREC)("ec_quant"))
                        Else
                            ' With decimals allowed, the rescaled value goes through ArrDbl with
                            ' TrovaNdec(0) as its second argument, rather than the fixed
                            ' two-decimal truncation used for ec_valdisimp.
                            aryRow(intREC)("ec_npvaldis") = ArrDbl((NTSCDec(aryRow(intREC)("ec_npvaldis")) / NTSCDec(aryRow(intREC)("ec_npqtadis"))) * NTSCDec(aryRow(intREC)("ec_quant")), oCldBoll.TrovaNdec(0))
                        End If
                    Else
                        aryRow(intREC)("ec_npvaldis") = 0
                    End If

                    aryRow(intREC)("ec_npcoldis") = NTSCDec(aryRow(intREC)("ec_colli"))
                    aryRow(intREC)("ec_npqtadis") = NTSCDec(aryRow(intREC)("ec_quant"))
                Next intREC

                'Aggiorno le quantità e le colli ancora impegnate
                aryRow = dttIn.Select("ec_npsalcon = 'S' AND ec_npnum > 0", "ec_riga")
                ' Same remainder logic as the ec_or* 'S' loop: clamp, add the lookup figures when
                ' bNew is False, then subtract the 'C' totals for the same ec_np* key.
                For intREC = 0 To aryRow.Length - 1

                    oRow = aryRow(intREC)

                    If Not oCldBoll.GetQuaevaNOTA(strDittaCorrente, _
                                                           strTipork, _
                                                           NTSCInt(dttET.Rows(0)("et_anno")), _
                                                           dttET.Rows(0)("et_serie").ToString, _
                                                           NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
                                                           oRow("ec_nptipo").ToString, _
                                                           NTSCInt(oRow("ec_npanno")), _
                                                           oRow("ec_npserie").ToString, _
                                                           NTSCInt(oRow("ec_npnum")), _
                                                           NTSCInt(oRow("ec_npriga")), _
                                                           QuaRes, QuaEvas, ColEvas, ValEvas, dttQuaEvas) Then Return False


                    If dttQuaEvas.Rows.Count > 0 Then

                        strFlEvas = NTSCStr(dttQuaEvas.Rows(0)("mm_nprflevas")).ToUpper
                        QuaEva = NTSCDec(dttQuaEvas.Rows(0)("QuaDiff"))
                        ColEva = NTSCDec(dttQuaEvas.Rows(0)("ColDiff"))
                        ValEva = NTSCDec(dttQuaEvas.Rows(0)("mm_nprvalore"))

                        If QuaEva < 0 Or strFlEvas = "S" Then QuaEva = 0
                        If ColEva < 0 Or strFlEvas = "S" Then ColEva = 0
                        If strFlEvas = "S" Then ValEva = 0

                        If Not bNew Then
                            QuaEva = QuaEva + QuaEvas
                            ColEva = ColEva + ColEvas
                            ValEva = ValEva + ValEvas
                        End If

                        dttDisimp.Clear()
                        If Not GroupByQuaEvasa.SOLNONEXGroupBy(dttIn, dttDisimp, "Sum(ec_npqtadis) AS QuaEvasa, Sum(ec_npcoldis) AS ColEvasa, Sum(ec_npvaldis) AS ValEvasa", _
                                                    "ec_nptipo = " & CStrSQL(aryRow(intREC)("ec_nptipo")) & " AND ec_npanno = " & aryRow(intREC)("ec_npanno").ToString & _
                                                    " AND ec_npserie = " & CStrSQL(aryRow(intREC)("ec_npserie")) & " AND ec_npnum = " & aryRow(intREC)("ec_npnum").ToString & _
                                                    " AND ec_npriga = " & aryRow(intREC)("ec_npriga").ToString & " AND ec_npsalcon = 'C'", "") Then
                            Return False
                        End If

                        If dttDisimp.Rows.Count > 0 Then
                            QuaEva = QuaEva - NTSCDec(dttDisimp.Rows(0)("QuaEvasa"))
                            ColEva = ColEva - NTSCDec(dttDisimp.Rows(0)("ColEvasa"))
                            ValEva = ValEva - NTSCDec(dttDisimp.Rows(0)("ValEvasa"))
                        End If

                        aryRow(intREC)("ec_npqtadis") = QuaEva
                        aryRow(intREC)("ec_npcoldis") = ColEva
                        aryRow(intREC)("ec_npvaldis") = ValEva
                    End If

                Next intREC
            End If

            ' Only documents of type "T" touch dttLAVCENT. There is a single quantity column here,
            ' and rows are keyed also by lce_orfase.
            If strTipork = "T" Then

                aryRow = dttLAVCENT.Select("lce_flevas = 'C' AND lce_ornum <> 0", "lce_orriga, lce_orfase")
                For intREC = 0 To aryRow.Length - 1

                    ' 'C' rows, selected with lce_ornum <> 0, take the sum of lce_qtaes and
                    ' lce_qtascart, e.g. 8 and 2 give 10.
                    aryRow(intREC)("lce_qtadisimp") = NTSCDec(aryRow(intREC)("lce_qtaes")) + NTSCDec(aryRow(intREC)("lce_qtascart"))

                Next intREC

                ' 'S' rows need lce_ornum > 0, unlike the <> 0 used for 'C' rows. They are not
                ' sorted, since each result depends only on the lookup and the 'C' totals.
                aryRow = dttLAVCENT.Select("lce_flevas = 'S' AND lce_ornum > 0")
                For intREC = 0 To aryRow.Length - 1

                    oRow = aryRow(intREC)

                    If Not oCldBoll.GetQuaevaAttivit(strDittaCorrente, _
                                                        strTipork, _
                                                        NTSCInt(dttET.Rows(0)("et_anno")), _
                                                        dttET.Rows(0)("et_serie").ToString, _
                                                        NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
                                                        oRow("lce_ortipo").ToString, _
                                                        NTSCInt(oRow("lce_oranno")), _
                                                        oRow("lce_orserie").ToString, _
                                                        NTSCInt(oRow("lce_ornum")), _
                                                        NTSCInt(oRow("lce_orriga")), _
                                                        NTSCInt(oRow("lce_orfase")), _
                                                        QuaRes, QuaEvas, dttQuaEvas) Then Return False

                    If dttQuaEvas.Rows.Count > 0 Then

                        QuaEva = NTSCDec(dttQuaEvas.Rows(0)("QuantDiff"))

                        ' A negative QuantDiff or an at_flevas of "S" zeroes the quantity before
                        ' QuaEvas is added for an existing document.
                        If QuaEva < 0 Or NTSCStr(dttQuaEvas.Rows(0)("at_flevas")).ToUpper = "S" Then QuaEva = 0

                        If Not bNew Then QuaEva = QuaEva + QuaEvas

                        dttDisimp.Clear()
                        ' The subtraction uses the 'C' rows that match both the referenced line
                        ' and lce_orfase, so each phase keeps its own remainder.
                        If Not GroupByQuaEvasa.SOLNONEXGroupBy(dttLAVCENT, dttDisimp, "Sum(lce_qtadisimp) AS QuantEva", "lce_ortipo = " & CStrSQL(aryRow(intREC)("lce_ortipo")) & _
                                                          " AND lce_oranno = " & aryRow(intREC)("lce_oranno").ToString & " AND lce_orserie = " & CStrSQL(aryRow(intREC)("lce_orserie")) & _
                                                          " AND lce_ornum = " & aryRow(intREC)("lce_ornum").ToString & " AND lce_orriga = " & aryRow(intREC)("lce_orriga").ToString & _
                                                          " AND lce_orfase = " & aryRow(intREC)("lce_orfase").ToString & " AND lce_flevas = 'C'", "") Then
                            Return False
                        End If

                        If dttDisimp.Rows.Count > 0 Then QuaEva = QuaEva - NTSCDec(dttDisimp.Rows(0)("QuantEva"))

                        aryRow(intREC)("lce_qtadisimp") = QuaEva

                    End If
                Next intREC
            End If

            Return True

        Catch ex As Exception

            ' When GestErrorCallThrow() is True the error leaves as a SOLNONEXException. Otherwise
            ' it is raised as a remote event and the method returns False.
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        Finally

            ' The two work tables are emptied on every exit path: success, a False return or an
            ' exception. dttIn and dttLAVCENT keep whatever changes were already made.
            dttQuaEvas.Clear()
            dttDisimp.Clear()
        End Try
    End Function

End Class
