' Checks a document's totals before it goes ahead and decides whether the current document should
' carry the collection expenses. ControllaCastelletti reads the header row dttET.Rows(0) and the
' counter-entry table dttEC. It compares VAT taxable totals with counter-entries plus expenses,
' first in local currency and then in foreign currency, and then compares row values with
' counter-entries. Each mismatch raises a MSG_NOYES remote event, and a "NO" reply stops the
' check. SpeseIncSoloSuPrimaFatt applies the "only on first invoice of the month" rule to new "A"
' documents, using the payment table and a month-range query through oCldBoll.
Option Strict Off
Option Explicit On

Imports System.Data.OleDb
Imports SytaVan.CLN__STD
Imports SytaVan.CLS__CpLite
Imports System.Data.SqlClient

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Metodo per il controllo delle somme dei castelletti con i totali della dttET
    ''' </summary>
    ''' <param name="dTotImpIVA"></param>
    ''' <param name="dTotImpCont"></param>
    ''' <param name="dTotImpIVAval"></param>
    ''' <param name="dTotImpContval"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Overridable Function ControllaCastelletti(ByVal dTotImpIVA As Decimal, ByVal dTotImpCont As Decimal, ByVal dTotImpIVAval As Decimal, ByVal dTotImpContval As Decimal) As Boolean
        Dim e As NTSEventArgs = Nothing
        Dim dDiff As Decimal = 0
        Dim dTotRighe As Decimal = 0
        Dim nIndRow As Integer = 0
        Dim dTotSpIncasso As Decimal = 0
        Dim dTotSpeTrasp As Decimal = 0
        Dim dTotSpeImballo As Decimal = 0
        Dim dTotSpIncassoVal As Decimal = 0
        Dim dTotSpeTraspVal As Decimal = 0
        Dim dTotSpeImballoVal As Decimal = 0

        Try
            With dttET.Rows(0)
                dTotSpIncasso = NTSCDec(.Item("et_speinc"))
                dTotSpeTrasp = NTSCDec(.Item("et_speacc"))
                dTotSpeImballo = NTSCDec(.Item("et_speimb"))
                ' With document-level scorporo and the global flag set, the header expense amounts
                ' are treated as VAT-inclusive. Each one is passed to oCldBoll.Scorporo together
                ' with a VAT code before any comparison is made.
                If NTSCStr(.Item("et_scorpo")) = "S" AndAlso oApp.oGvar.bSpesePiedeIvateDocScorporo Then
                    '
                    Dim dDiffSpeciali As Decimal = 0
                    Dim nCodiciiva15 As Integer = 0
                    Dim CodIva As Integer = 0
                    Dim CodIvaSpeInc As Integer = 0
                    ' Issued documents use the nPeve* settings and other documents use the nPeac*
                    ' settings. The date tests run from the oldest end date down. A document dated
                    ' before strPeveIvaInc3Fine gets nPeveIvaInc3 even if it is also before
                    ' strPeveIvaInc2Fine. Only documents on or after both end dates get
                    ' nPeveIvaInc.
                    If bDocEmesso Then
                        nCodiciiva15 = nPeveIva15
                        CodIva = nPeveIvaInc
                        If NTSCDate(dttET.Rows(0).Item("et_datdoc")) < NTSCDate(strPeveIvaInc3Fine) Then
                            CodIva = nPeveIvaInc3
                        ElseIf NTSCDate(dttET.Rows(0).Item("et_datdoc")) < NTSCDate(strPeveIvaInc2Fine) Then
                            CodIva = nPeveIvaInc2
                        Else
                            CodIva = nPeveIvaInc
                        End If
                    Else
                        nCodiciiva15 = nPeacIva15
                        CodIva = nPeacIvainc
                        If NTSCDate(dttET.Rows(0).Item("et_datdoc")) < NTSCDate(strPeacIvaInc3Fine) Then
                            CodIva = nPeacIvaInc3
                        ElseIf NTSCDate(dttET.Rows(0).Item("et_datdoc")) < NTSCDate(strPeacIvaInc2Fine) Then
                            CodIva = nPeacIvaInc2
                        Else
                            CodIva = nPeacIvainc
                        End If
                    End If
                    '
                    CodIvaSpeInc = CodIva
                    If oApp.oGvar.bIvaSpeseIncassoDaImponibMaggiore Then
                        Dim oGroup As New CLEGROUPBY
                        Dim dtColl As New DataTable
                        Dim drRow As DataRow = Nothing
                        ' Groups the counter-entries by ec_codiva with summed ec_valore and walks
                        ' the groups from the largest total down. The first code for which
                        ' AliquotaIva is non-zero is taken. Example: code A totals 2000 with rate
                        ' 0 and code B totals 1000 with a non-zero rate, so B is chosen. If every
                        ' code returns 0, or the grouping fails, CodIva stays in use.
                        If oGroup.NTSGroupBy(dttEC, dtColl, "ec_codiva AS CODIVA, SUM(ec_valore) AS IMPONIBILE", "", "ec_codiva") Then
                            Dim drRowSpeInc As DataRow() = Nothing
                            drRowSpeInc = dtColl.Select("", "IMPONIBILE DESC")
                            For Each drRow In drRowSpeInc
                                If oCldBoll.AliquotaIva(NTSCInt(drRow("CODIVA"))) = 0 Then
                                    Continue For
                                Else
                                    CodIvaSpeInc = NTSCInt(drRow("CODIVA"))
                                    Exit For
                                End If
                            Next
                        End If
                    End If
                    '
                    'scorporo spese e bolli
                    oCldBoll.Scorporo(dTotSpeTrasp, CodIva, dTotSpeTrasp, dDiffSpeciali, -1)

                    oCldBoll.Scorporo(dTotSpeImballo, CodIva, dTotSpeImballo, dDiffSpeciali, -1)

                    'scorporo
                    oCldBoll.Scorporo(dTotSpIncasso, CodIvaSpeInc, dTotSpIncasso, dDiffSpeciali, -1)
                End If
                ' Foreign-currency expenses are read only after the scorporo block, so they are
                ' never adjusted by it.
                dTotSpIncassoVal = NTSCDec(.Item("et_speincv"))
                dTotSpeTraspVal = NTSCDec(.Item("et_speaccv"))
                dTotSpeImballoVal = NTSCDec(.Item("et_speimbv"))

                'CONTROLLO IMPONIBILE---------------------------------------------------------
                If ArrDbl(dTotImpIVA, oCldBoll.TrovaNdec(0)) _
                    <> ArrDbl(dTotImpCont + dTotSpIncasso + dTotSpeTrasp + NTSCDec(.Item("et_bolli")) + dTotSpeImballo, oCldBoll.TrovaNdec(0)) Then

                    dDiff = ArrDbl(ArrDbl(dTotImpIVA, oCldBoll.TrovaNdec(0)) _
                        - ArrDbl(dTotImpCont + dTotSpIncasso + dTotSpeTrasp + NTSCDec(.Item("et_bolli")) + dTotSpeImballo, oCldBoll.TrovaNdec(0)), oCldBoll.TrovaNdec(0))

                    e = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128666546457343750, "La somma degli imponibili IVA (|" & dTotImpIVA.ToString(oApp.FormatImporti) & "|) è diversa dalla somma tra gli importi delle contropartite (|" & dTotImpCont.ToString(oApp.FormatImporti) & "|) + spese trasporti (|" & dTotSpeTrasp.ToString(oApp.FormatImporti) & "|) + spese incasso (|" & dTotSpIncasso.ToString(oApp.FormatImporti) & "|) + spese bolli (|" & NTSCDec(.Item("et_bolli")).ToString(oApp.FormatImporti) & "|) + spese imballi (|" & dTotSpeImballo.ToString(oApp.FormatImporti) & "|)." & vbCrLf & vbCrLf & "La differenza è di |" & dDiff.ToString(oApp.FormatImporti) & "|." & vbCrLf & vbCrLf & "Procedere ugualmente?"))
                    ThrowRemoteEvent(e)

                    If e.RetValue = "NO" Then
                        Return False
                    End If
                End If


                ' Controllo importo in valuta se la valuta è espressa
                If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                    If ArrDbl(dTotImpIVAval, oCldBoll.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta")))) _
                        <> ArrDbl(dTotImpContval + dTotSpIncassoVal + dTotSpeTraspVal + NTSCDec(.Item("et_bolliv")) + dTotSpeImballoVal, oCldBoll.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta")))) Then

                        ' The difference is the rounded taxable total minus the rounded sum.
                        ' Unlike the local-currency check, it is not rounded again as a whole.
                        dDiff = ArrDbl(dTotImpIVAval, oCldBoll.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta")))) _
                            - ArrDbl(dTotImpContval + dTotSpIncassoVal + dTotSpeTraspVal + NTSCDec(.Item("et_bolliv")) + dTotSpeImballoVal, oCldBoll.TrovaNdec(NTSCInt(dttET.Rows(0).Item("et_valuta"))))

                        e = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128666549587968750, "La somma degli imponibili IVA (|" & dTotImpIVAval.ToString(oApp.FormatImpVal) & "|) è diversa dalla somma tra gli importi delle contropartite (|" & dTotImpContval.ToString(oApp.FormatImpVal) & "|) + spese trasporti (|" & dTotSpeTraspVal.ToString(oApp.FormatImpVal) & "|) + spese incasso (|" & dTotSpIncassoVal.ToString(oApp.FormatImpVal) & "|) + spese bolli (|" & NTSCDec(.Item("et_bolliv")).ToString(oApp.FormatImpVal) & "|) + spese imballi (|" & dTotSpeImballoVal.ToString(oApp.FormatImpVal) & "|)." & vbCrLf & vbCrLf & "La differenza è di |" & dDiff.ToString(oApp.FormatImpVal) & "|." & vbCrLf & vbCrLf & "Procedere ugualmente?"))
                        ThrowRemoteEvent(e)

                        If e.RetValue = "NO" Then
                            Return False
                        End If
                    End If
                End If
            End With

            ' Documents with et_tipork "T" skip the row check. For all other types, every dttEC
            ' row's ec_valore is summed and compared with dTotImpCont after local-currency
            ' rounding. Expenses and bolli are not part of this comparison.
            If dttET.Rows(0).Item("et_tipork").ToString <> "T" Then
                'segnalazione in caso di importo delle righe diverso dalle contropartite
                dTotRighe = 0
                For nIndRow = 0 To dttEC.Rows.Count - 1
                    dTotRighe = dTotRighe + NTSCDec(dttEC.Rows(nIndRow)("ec_valore"))
                Next
                If ArrDbl(dTotRighe, oCldBoll.TrovaNdec(0)) <> ArrDbl(dTotImpCont, oCldBoll.TrovaNdec(0)) Then
                    e = New NTSEventArgs("MSG_NOYES", oApp.Tr(Me, 128666550970468750, "La somma del valore delle righe (|" & dTotRighe.ToString(oApp.FormatImporti) & "|) è diverso dalla somma degli importi delle contropartite (|" & dTotImpCont.ToString(oApp.FormatImporti) & "|)." & vbCrLf & vbCrLf & "Procedere ugualmente?"))
                    ThrowRemoteEvent(e)
                    If e.RetValue = "NO" Then Return False
                End If
            End If
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when all header conditions hold, the payment code exists in TABPAGA with
    ''' tb_tippaga 1 or 2, and CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt returns True for the
    ''' customer account lContoCF over the document's month. Every other path returns False.
    ''' </summary>
    Public Overridable Function SpeseIncSoloSuPrimaFatt() As Boolean
        Dim dttSupp As New DataTable
        Dim strFineMese As String = ""
        Dim strDaData As String = ""
        Try
            ' The conditions are joined with And rather than AndAlso, so all four are evaluated
            ' even when an earlier one is already false.
            If dttET.Rows(0).Item("et_flspinc").ToString = "S" _
                And bSpeseIncSoloSuPrimaFatt _
                And dttET.Rows(0).Item("et_tipork").ToString = "A" _
                And bNew = True Then
                ' controlla che la condizione di pagamento
                ' non sia BB o vista
                oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0).Item("et_codpaga")).ToString, strDittaCorrente, "TABPAGA", "N", "", dttSupp, "", "", "")
                ' An unknown payment code gives False right away, and so does any tb_tippaga other
                ' than 1 or 2.
                If dttSupp.Rows.Count = 0 Then
                    SpeseIncSoloSuPrimaFatt = False
                    Exit Function
                Else
                    If NTSCInt(dttSupp.Rows(0).Item("tb_tippaga")) <> 1 And _
                       NTSCInt(dttSupp.Rows(0).Item("tb_tippaga")) <> 2 Then
                        SpeseIncSoloSuPrimaFatt = False
                        Exit Function
                    End If
                    dttSupp.Clear()
                End If
                ' definisce il periodo di ricerca della prima fattura emessa nel periodo
                strDaData = IntSetDate("01/" & NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToString("MM/yy"))
                strFineMese = FineMese(NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString)
                ' ricerca la prima fattura dopo il primo del mese e prima dell'ultimo del mese escluse quelle generate in automatico
                If oCldBoll.CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(strDittaCorrente, lContoCF, strDaData, strFineMese) Then
                    SpeseIncSoloSuPrimaFatt = True
                    Exit Function
                End If
            End If
            SpeseIncSoloSuPrimaFatt = False
        Catch ex As Exception
            ' When the error is not rethrown, it is reported through a remote event and the
            ' function returns the Boolean default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            dttSupp.Clear()
        End Try
    End Function

End Class
