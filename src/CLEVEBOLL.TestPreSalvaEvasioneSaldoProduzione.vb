' Runs save-time checks on how production orders are closed (evasion) by the document's lines.
' First, it compares each load row in dttEC with the unload rows in dttECIMP that are linked to it
' through ec_prriga. When their balance/partial flags (ec_salcon) disagree, it asks the user
' through ThrowRemoteEvent to go on or cancel. It then builds groups from dttLAVCENT with
' CLEGROUPBY, using dttResultAppo as a scratch table, and checks three things: a phase is closed
' at balance at most once; a phase must be closed once the quantity worked reaches the remaining
' quantity that oCldBoll returns; and work tied to an advancement document stays within that
' document's remaining quantities and times. Any False result stops the save.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD
Imports System.Math


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "TestPreSalva"

    ''' <summary>
    ''' Returns True only when every check passes. It returns False when the user cancels, a
    ''' blocking message is raised, or a grouping or data call fails. After an exception is handled
    ''' in Catch, no value is assigned, so the function also returns False.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckEvasioneSaldo2() As Boolean

        Dim aResult() As DataRow = Nothing
        Dim aResultLavAss() As DataRow = Nothing
        Dim dttResult As DataTable
        Dim oSOLNONEXEventArgs As SOLNONEXEventArgs = Nothing
        Dim oSOLNONEXGroupBy As New CLEGROUPBY
        Dim i As Integer
        Dim dttResultAppo As DataTable

        dttResultAppo = New DataTable
        dttResult = New DataTable

        ' These amounts are passed to the oCldBoll calls and are added back to the differences
        ' only when an existing document is being edited (bNew False).
        Dim nQtaevaPrec As Decimal = 0
        Dim nQtascartPrec As Decimal = 0
        Dim nTattEvadiPrec As Decimal = 0
        Dim nTeseEvadiPrec As Decimal = 0

        Dim nDiffQtaevaPrec As Decimal = 0
        Dim nDiffQtascartPrec As Decimal = 0
        Dim nDiffTattEvadiPrec As Decimal = 0
        Dim nDiffTeseEvadiPrec As Decimal = 0

        i = 0

        Try
            '****************************** Seleziono le righe di SCARICO DEL PRODOTTO ************************************************************
            If bModTCO = False Then
                aResult = dttEC.Select("ec_salcon = 'C' AND ec_ornum > 0")
                For Each rowRig As DataRow In aResult
                    ' Only the first linked 'S' unload row is named in the message, even when
                    ' several match.
                    aResultLavAss = dttECIMP.Select("ec_salcon = 'S' AND ec_ornum > 0 AND ec_prriga = " & NTSCInt(rowRig("ec_riga")).ToString)
                    If aResultLavAss.Length > 0 And bNpienpSaltaControlli = False Then
                        oSOLNONEXEventArgs = New SOLNONEXEventArgs("MSG_CANCOK", oApp.Tr(Me, 128668207093906250, "Controllo evasione ordini di produzione: la riga |" & aResultLavAss(0)("ec_riga").ToString _
                                         & "| dello SCARICO DI PRODUZIONE è evasa a SALDO, mentre la riga |" & rowRig("ec_riga").ToString & "| del CARICO DI PRODUZIONE (a cui è collegata) è evasa in CONTO." & ControlChars.CrLf & ControlChars.CrLf & _
                                                              "Premere OK per proseguire comunque o ANNULLA per annullare il salvataggio."))
                        ThrowRemoteEvent(oSOLNONEXEventArgs)

                        If oSOLNONEXEventArgs.RetValue = "CANCEL" Then
                            Return False
                        End If
                    End If
                Next
            End If

            ' Reverse check: load rows closed at balance whose linked unload rows are still
            ' partial. This check runs whatever bModTCO and bNpienpSaltaControlli are set to.
            aResult = dttEC.Select("ec_salcon = 'S' AND ec_ornum > 0")
            For Each rowRig As DataRow In aResult
                ' Rows are sorted by order line and then by ec_salcon descending, so an 'S' row
                ' comes before the 'C' rows of the same order line.
                aResultLavAss = dttECIMP.Select("ec_ornum > 0 AND ec_prriga = " & NTSCInt(rowRig("ec_riga")).ToString, "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga, ec_salcon DESC")
                If aResultLavAss.Length > 0 Then
                    For i = 0 To aResultLavAss.Length - 1
                        If aResultLavAss(i)("ec_salcon").ToString = "C" Then
                            ' A 'C' row that directly follows a row of the same order line is
                            ' skipped. So order line rows S,C give no prompt, and C,C give one
                            ' prompt, for the first row only.
                            If i > 0 Then
                                If NTSCInt(aResultLavAss(i)("ec_ornum")) = NTSCInt(aResultLavAss(i - 1)("ec_ornum")) And NTSCInt(aResultLavAss(i)("ec_oranno")) = NTSCInt(aResultLavAss(i - 1)("ec_oranno")) And _
                                    NTSCInt(aResultLavAss(i)("ec_orriga")) = NTSCInt(aResultLavAss(i - 1)("ec_orriga")) And NTSCStr(aResultLavAss(i)("ec_orserie")) = NTSCStr(aResultLavAss(i - 1)("ec_orserie")) And _
                                    NTSCStr(aResultLavAss(i)("ec_ortipo")) = NTSCStr(aResultLavAss(i - 1)("ec_ortipo")) Then
                                    Continue For
                                End If
                            End If
                            oSOLNONEXEventArgs = New SOLNONEXEventArgs("MSG_CANCOK", oApp.Tr(Me, 128668207112656250, "Controllo evasione ordini di produzione: la riga |" & aResultLavAss(i)("ec_riga").ToString _
                                            & "| dello SCARICO DI PRODUZIONE è evasa IN CONTO," & ControlChars.CrLf & "mentre la riga |" & rowRig("ec_riga").ToString & "| del CARICO DI PRODUZIONE (a cui è collegata) è evasa A SALDO." & ControlChars.CrLf & ControlChars.CrLf & _
                                                                "Premere OK per proseguire comunque o ANNULLA per annullare il salvataggio."))
                            ThrowRemoteEvent(oSOLNONEXEventArgs)

                            If oSOLNONEXEventArgs.RetValue = "CANCEL" Then
                                Return False
                            End If
                        End If
                    Next
                End If
            Next


            dttResultAppo.Clear()
            ' Groups only the rows closed at balance (lce_flevas='S') by order phase, so the count
            ' in each group is the number of times that phase was closed. If the grouping fails,
            ' the save is stopped.
            If oSOLNONEXGroupBy.SOLNONEXGroupBy(dttLAVCENT, dttResultAppo, "Min(lce_ortipo) AS Tipo, Min(lce_oranno), Min(lce_orserie) AS Serie, Min(lce_ornum) AS Num, Min(lce_orriga) AS Riga, Min(lce_orfase) AS Fase, Min(lce_flevas), Count(lce_ortipo) AS NumDuplicati, Min(lce_riga) AS RigaT, Min(lce_rigaa) AS Rigaa, count(lce_flevas) as CountDuplicati ", "lce_flevas='S'", "lce_ortipo, lce_oranno, lce_orserie, lce_ornum, lce_orriga, lce_orfase, lce_flevas") = False Then Return False
            ' Any phase closed two or more times blocks the save. Only the first offending group
            ' is reported.
            aResult = dttResultAppo.Select("NumDuplicati > 1 AND CountDuplicati > 1")
            If aResult.Length > 0 Then
                ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668209709375000, "La fase |" & aResult(0)("FASE").ToString() & "| dell'ATTIVITA' n° |" & aResult(0)("num").ToString() & "|, riga |" & aResult(0)("RIGA").ToString() & "|, è stata evasa a saldo |" & aResult(0)("NumDuplicati").ToString() & "| volte nelle LAVORAZIONI COLLEGATE associato alla riga di carico n° |" & aResult(0)("RigaT").ToString & "|. E' possibile evadere solo una volta a saldo.")))
                Return False
            End If

            dttResultAppo.Clear()

            ' Groups work that is not tied to an advancement document (lce_gnumdoc = 0) by order
            ' phase, adding up good and scrapped quantities. Max(lce_flevas) gives 'S' if any row
            ' of the group is closed, because "S" sorts after "C".
            If oSOLNONEXGroupBy.SOLNONEXGroupBy(dttLAVCENT, dttResultAppo, "lce_ortipo, lce_oranno, lce_orserie, lce_ornum, lce_orriga, lce_orfase, Sum(lce_qtaes) AS QuantBuonaEva, Sum(lce_qtascart) AS QuantScartEva, Min(lce_riga) AS RigaT, Min(lce_rigaa) AS Rigaa, Max(lce_flevas) AS Salcon", "lce_ornum > 0 AND lce_gnumdoc = 0", "lce_ortipo, lce_oranno, lce_orserie, lce_ornum, lce_orriga, lce_orfase") = False Then Return False

            For Each row As DataRow In dttResultAppo.Rows
                ' For a new document, number 0 is passed in place of et_numdoc. dttResult is
                ' refilled by each call and then read from its first row.
                If oCldBoll.GetQuaevaAttivit(strDittaCorrente, dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), dttET.Rows(0)("et_serie").ToString, NTSCInt(IIf(bNew, 0, dttET.Rows(0)("et_numdoc"))), _
                                             row("lce_ortipo").ToString, NTSCInt(row("lce_oranno")), row("lce_orserie").ToString, NTSCInt(row("lce_ornum")), NTSCInt(row("lce_orriga")), NTSCInt(row("lce_orfase")), nQtaevaPrec, 0, dttResult) = False Then Return False

                If dttResult.Rows.Count > 0 Then

                    ' Remaining quantity minus (good + scrapped), rounded to 3 decimals. For
                    ' example, QuantDiff 10, good 8 and scrapped 2 give 0, which forces closure.
                    nDiffQtaevaPrec = ArrDbl(NTSCDec(dttResult.Rows(0)("QuantDiff")) - (NTSCDec(row("QuantBuonaEva")) + NTSCDec(row("QuantScartEva"))), 3)

                    If bNew = False Then
                        nDiffQtaevaPrec = ArrDbl(nDiffQtaevaPrec + nQtaevaPrec, 3)
                    End If


                    ' A difference of zero or less on a phase that is still partial ('C') requires
                    ' closing it at balance.
                    If nDiffQtaevaPrec <= 0 And NTSCStr(row("Salcon")) = "C" Then
                        If bNpienpSaltaControlli = True Then
                            ' With the bypass flag set, the phase is closed automatically instead
                            ' of blocking the save. The flag is set on the first matching
                            ' dttLAVCENT row. That row exists because the group was built from
                            ' this same table.
                            dttLAVCENT.Select("lce_ortipo = " & CStrSQL(row("lce_ortipo")) & " AND lce_oranno = " & row("lce_oranno").ToString & " AND lce_orserie = " & CStrSQL(row("lce_orserie")) & " AND " & _
                                              "lce_ornum = " & row("lce_ornum").ToString & " AND lce_orriga = " & row("lce_orriga").ToString & " AND lce_orfase = " & row("lce_orfase").ToString)(0).Item("lce_flevas") = "S"
                        Else
                            ' The difference is negated, so the message shows the excess as a
                            ' positive amount.
                            ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668224471250000, "E' obbligatorio evadere a saldo la fase |" & row("lce_orfase").ToString() & "|, riga |" & row("lce_orriga").ToString() & "| dell'ATTIVITA' n° |" & row("lce_ornum").ToString() & "|, nelle LAVORAZIONI associato alla riga n° |" & row("RigaT").ToString & "| del carico, in quanto la quantità lavorata (buona + scartata) è uguale o supera quella originariamente preventivata (differenza |" + (nDiffQtaevaPrec * -1).ToString(oApp.FormatQta) + "|).")))
                            Return False
                        End If
                    End If
                End If
            Next

            dttResultAppo.Clear()

            ' Groups work that is tied to advancement document lines (lce_gnumdoc > 0), adding up
            ' quantities and attended and execution times for each document line and sub-line.
            If oSOLNONEXGroupBy.SOLNONEXGroupBy(dttLAVCENT, dttResultAppo, "lce_gtipork, lce_ganno, lce_gserie, lce_gnumdoc, lce_griga, lce_grigaa, Sum(lce_qtaes) AS QuaEva, Sum(lce_qtascart) AS QuascaEva, Sum(lce_tempatte) AS TattEva, Sum(lce_tempese) AS TeseEva", "lce_gnumdoc > 0", "lce_gtipork, lce_ganno, lce_gserie, lce_gnumdoc, lce_griga, lce_grigaa") = False Then Return False

            For Each row As DataRow In dttResultAppo.Rows
                If oCldBoll.GetQuaevaLavcentG(strDittaCorrente, dttET.Rows(0)("et_tipork").ToString, NTSCInt(dttET.Rows(0)("et_anno")), dttET.Rows(0)("et_serie").ToString, NTSCInt(IIf(bNew, 0, _
                    dttET.Rows(0)("et_numdoc"))), row("lce_gtipork").ToString, NTSCInt(row("lce_ganno")), row("lce_gserie").ToString, NTSCInt(row("lce_gnumdoc")), NTSCInt(row("lce_griga")), _
                                              NTSCInt(row("lce_grigaa")), dttResult, nQtaevaPrec, nQtascartPrec, nTattEvadiPrec, nTeseEvadiPrec) = False Then Return False

                If dttResult.Rows.Count > 0 Then
                    ' Quantities are rounded to 3 decimals here and times to 4. The amounts added
                    ' below for edited documents are not rounded again.
                    nDiffQtaevaPrec = ArrDbl(NTSCDec(dttResult.Rows(0)("QuaDiff")) - NTSCDec(row("QUAEVA")), 3)
                    nDiffQtascartPrec = ArrDbl(NTSCDec(dttResult.Rows(0)("QuascaDiff")) - NTSCDec(row("QuascaEva")), 3)
                    nDiffTattEvadiPrec = ArrDbl(NTSCDec(dttResult.Rows(0)("TattDiff")) - NTSCDec(row("TattEva")), 4)
                    nDiffTeseEvadiPrec = ArrDbl(NTSCDec(dttResult.Rows(0)("TeseDiff")) - NTSCDec(row("TeseEva")), 4)

                    If bNew = False Then
                        nDiffQtaevaPrec = nDiffQtaevaPrec + nQtaevaPrec
                        nDiffQtascartPrec = nDiffQtascartPrec + nQtascartPrec
                        nDiffTattEvadiPrec = nDiffTattEvadiPrec + nTattEvadiPrec
                        nDiffTeseEvadiPrec = nDiffTeseEvadiPrec + nTeseEvadiPrec
                    End If

                    ' Any negative difference blocks the save. Zero is allowed here, unlike the ≤
                    ' 0 rule used for closing phases.
                    If nDiffTattEvadiPrec < 0 Or nDiffTeseEvadiPrec < 0 Or nDiffQtaevaPrec < 0 Or nDiffQtascartPrec < 0 Then
                        ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668239501406250, "I tempi e/o le quantità indicate nelle LAVORAZIONI superano quelli indicati originariamente nell'AVANZAMENTO DI LAVORAZIONE n° |" & row("lce_gnumdoc").ToString & "|, Riga |" & row("lce_griga").ToString & "|, Progr. |" & _
                                          row("lce_grigaa").ToString & "|")))
                        Return False
                    End If

                End If

            Next

            Return True
        Catch ex As Exception
            ' Depending on GestErrorCallThrow, the error is either rethrown as SOLNONEXException
            ' or only reported to the caller through an event.
            If GestErrorCallThrow() = True Then
                Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            End If
        Finally
            ' Runs on every exit, including the early Return False paths, so the reused work
            ' tables are left empty.
            dttResult.Clear()
            dttResultAppo.Clear()
        End Try
    End Function

#End Region

End Class
