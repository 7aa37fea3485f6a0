' Validates, before a document is saved, how its rows close ("evade a saldo") order lines and
' pick-note (nota di prelievo) lines. The rows in dttIn are grouped in turn with CLEGROUPBY into
' the shared dttTemp. The first grouping finds any order or pick-note line closed at saldo more
' than once. Later groupings total the quantity each line receives and compare it, through
' oCldBoll, with what remains on that line. The first breach raises a remote event with a
' translated message and returns False, except that for types other than "W" a company setting can
' instead switch the row to saldo in place.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Runtime.InteropServices

Imports SytaVan.CLN__STD
Imports SytaVan.CLS__STD
Imports SytaVan.CLS_MATH


Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Returns True only when every check passes. When an exception is handled without rethrowing,
    ''' no Return is reached, so the Boolean default False comes back. dttIn is ByRef and may have
    ''' ec_salcon rewritten and its changes accepted.
    ''' </summary>
    Public Overridable Function TestPreSalvaTestmag_CheckEvasioneSaldo(ByVal strTipork As String, ByRef dttIn As DataTable) As Boolean
        Dim oGroupBy As New CLEGROUPBY
        Dim dttTemp As New DataTable
        Dim dtr() As DataRow = Nothing
        Dim nCont As Integer = 0
        Dim dttAllocaz As New DataTable
        Dim decObbPrenot As Decimal = 0
        Dim decQuaEvaAut As Decimal = 0

        Try

            If strTipork = "W" Then
                ' For "W" documents, a row flagged 'C' fails when its quantity is no greater than
                ' ec_nprquaeva. For example, ec_quant 5 with ec_nprquaeva 5 fails, while 6 with 5
                ' passes, and a zero in either field skips the row. Only the first offending row
                ' is reported.
                dtr = dttIn.Select("ec_nprflevas = 'C' AND ec_quant <= ec_nprquaeva AND ec_quant <> 0 AND ec_nprquaeva <> 0")
                If dtr.Length > 0 Then
                    Dim strLegameCLA As String = oApp.Tr(Me, 129078537123439212, "dello SCARICO A PRODUZIONE collegata alla riga |" & dtr(0).Item("ec_prriga").ToString & "| del CARICO DI PRODUZIONE ")
                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668056453750000, "La riga |" & dtr(0).Item("ec_riga").ToString & "| " & "|" & IIf(strTipork = "U", strLegameCLA, "").ToString & "| non può essere evasa parzialmente (in conto), quando la quantità prenotata è inferiore o uguale alla quantità evasa.")))
                    Return False
                End If
            End If

            'PER IL WMS NELLA BOLLA POSSONO ESSERE PRESENTI
            'PIù RIGHE DI SCARICO PER UN SINGOLO ORDINE
            dttTemp.Clear()
            ' Groups rows with ec_salcon 'S' by their order key plus ec_prriga, so NumDuplicati
            ' counts how many rows close the same order line. Because ec_prriga is in the key,
            ' rows with different ec_prriga values are counted separately. Rows with ec_ornum 0
            ' have no order link and are left out.
            If oGroupBy.SOLNONEXGroupBy(dttIn, dttTemp, "Min(ec_ortipo) AS Tipo, Min(ec_oranno), Min(ec_orserie) AS Serie, Max(ec_riga) as RIGAU, Min(ec_ornum) AS Num, Min(ec_orriga) AS Riga, Min(ec_salcon), Min(ec_prriga) as RigaT, Count(ec_ortipo) AS NumDuplicati, Count(ec_salcon) as NumSalcon", "ec_salcon='S' AND ec_ornum > 0", "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga, ec_salcon, ec_prriga") = False Then Return False
            ' Two rows closing the same order line give NumDuplicati 2 and fail. Only the first
            ' such group is named, with RIGAU as its highest document row.
            dtr = dttTemp.Select("NumDuplicati > 1 AND NumSalcon > 1")
            If dtr.Length > 0 Then
                Dim strLegameCLA As String = oApp.Tr(Me, 129082836083066407, " Collegata a riga |" & dtr(0).Item("RIGAT").ToString & "| del carico a produzione")
                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668064422812500, "La riga |" & dtr(0).Item("RIGA").ToString & "| del |" & DescrTiporkOr(dtr(0).Item("TIPO").ToString) & "| n° |" & dtr(0).Item("num").ToString & "| è stata evasa a saldo |" & dtr(0).Item("NumDuplicati").ToString & "| volte in questo Documento. E' possibile evadere solo una volta una riga d'ordine a saldo." & vbCrLf & "(Riga documento |" & dtr(0).Item("RIGAU").ToString & IIf(strTipork = "U", strLegameCLA, "").ToString & "|)")))
                Return False
            End If

            dttTemp.Clear()
            ' Same duplicate check, keyed on the pick-note fields ec_np* instead of the order
            ' fields.
            If oGroupBy.SOLNONEXGroupBy(dttIn, dttTemp, "Min(ec_nptipo) AS Tipo, Min(ec_npanno), Min(ec_npserie) AS Serie, Max(ec_riga) as RIGAU, Min(ec_npnum) AS Num, Min(ec_npriga) AS Riga, Min(ec_npsalcon), Min(ec_prriga) as RigaT, Count(ec_nptipo) AS NumDuplicati, Count(ec_npsalcon) as NumSalcon", "ec_npsalcon='S' AND ec_npnum > 0", "ec_nptipo, ec_npanno, ec_npserie, ec_npnum, ec_npriga, ec_npsalcon, ec_prriga") = False Then Return False
            dtr = dttTemp.Select("NumDuplicati > 1 AND NumSalcon > 1")
            If dtr.Length > 0 Then
                Dim strLegameCLA As String = oApp.Tr(Me, 129078529440549364, " Collegata a riga |" & dtr(0).Item("RIGAT").ToString & "| del carico a produzione")
                Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668064437812500, "La riga |" & dtr(0).Item("RIGA").ToString & "| della NOTA DI PRELIEVO n° |" & dtr(0).Item("num").ToString & "| è stata evasa a saldo |" & dtr(0).Item("NumDuplicati").ToString & "| volte in questo Documento. E' possibile evadere solo una volta una riga d'ordine a saldo." & vbCrLf & "(Riga documento |" & dtr(0).Item("RIGAU").ToString & IIf(strTipork = "U", strLegameCLA, "").ToString & "|)")))
                Return False
            End If

            'Recupero le righe della bolla raggruppate per ORDINE
            dttTemp.Clear()
            ' Here ec_salcon is not in the key, so the rows of one order line are summed into
            ' QuaEva whatever their flag. Max(ec_salcon) yields 'C' only when no row of the group
            ' sorts above 'C', so a single 'S' row makes the whole group count as closed.
            If oGroupBy.SOLNONEXGroupBy(dttIn, dttTemp, "Min(ec_ortipo) as Tipo, Min(ec_oranno) as Anno, Min(ec_orserie) as Serie, Max(ec_riga) as RIGAU, Min(ec_prriga) as RigaT, Min(ec_ornum) as Num, Min(ec_orriga) as Riga, Sum(ec_quant) as QuaEva, Max(ec_salcon) AS Salcon ", "ec_ornum > 0", "ec_ortipo, ec_oranno, ec_orserie, ec_ornum, ec_orriga, ec_prriga") = False Then Return False
            'per ogni riga
            For nCont = 0 To dttTemp.Rows.Count - 1
                ' The current document is identified by company, type, year, series and number,
                ' with number 0 passed for a new document. The first row of dttAllocaz supplies
                ' QuaDiff, and an empty result skips the line.
                If oCldBoll.GetQuaevaORD(strDittaCorrente, strTipork, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(IIf(bNew, 0, dttET.Rows(0).Item("et_numdoc"))), _
                                                    dttTemp.Rows(nCont).Item("tipo").ToString, NTSCInt(dttTemp.Rows(nCont).Item("anno")), dttTemp.Rows(nCont).Item("serie").ToString, NTSCInt(dttTemp.Rows(nCont).Item("num")), NTSCInt(dttTemp.Rows(nCont).Item("riga")), _
                                                    decQuaEvaAut, 0, 0, 0, dttAllocaz) = False Then Return False
                ' decObbPrenot is QuaDiff minus the quantity this document gives the line, rounded
                ' to three decimals. For example, QuaDiff 10 and QuaEva 12 give -2, and the
                ' message later shows the difference as 2.
                If dttAllocaz.Rows.Count > 0 Then
                    'prenoto riga a saldo se res. or. - evas. bolla = 0
                    decObbPrenot = ArrDbl(NTSCDec(dttAllocaz.Rows(0).Item("QuaDiff")) - NTSCDec(dttTemp.Rows(nCont).Item("QUAEVA")), 3)
                    ' For an existing document decQuaEvaAut is added back after the call, so -2
                    ' plus 3 gives 1, which no longer requires closing.
                    If bNew = False Then decObbPrenot = ArrDbl(decObbPrenot + decQuaEvaAut, 3)
                    ' The line must be closed when nothing remains (decObbPrenot zero or below)
                    ' yet the group is still flagged 'C'.
                    If decObbPrenot <= 0 And NTSCStr(dttTemp.Rows(nCont).Item("Salcon")) = "C" Then
                        ' No check at all is made when bIgnoraDisponibilita is set and the caller
                        ' is "BNORGNNP".
                        If Not (bIgnoraDisponibilita And strProgChiamante = "BNORGNNP") Then
                            Dim strLegameCLA As String = oApp.Tr(Me, 129078532274830665, " Collegata a riga |" & dttTemp.Rows(nCont).Item("RIGAT").ToString & "| del carico a produzione")

                            If strTipork = "W" Then
                                ' Only an exact zero is let through for this caller; a negative
                                ' value, meaning more than remains, still fails.
                                If strProgChiamante = "BNORGNNP" And decObbPrenot = 0 Then
                                    'passa: è il caso di chiusura affrettata di NP da produzione,
                                    'che vuole forzare la prenotazione a saldo della riga.

                                Else
                                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668075507500000, "E' obbligatorio prenotare a saldo la riga |" & NTSCInt(dttTemp.Rows(nCont).Item("riga")).ToString & "| del |" & DescrTiporkOr(dttTemp.Rows(nCont).Item("TIPO").ToString) & "| n° |" & NTSCInt(dttTemp.Rows(nCont).Item("num")).ToString & "| in quanto la quantità evasa, meno la prenotata, è uguale o supera la quantità originariamente ordinata (differenza |" & (decObbPrenot * -1).ToString(oApp.FormatQta) & "|)." & vbCrLf & "(Riga documento |" & dttTemp.Rows(nCont).Item("RIGAU").ToString & IIf(strTipork = "U", strLegameCLA, "").ToString & "|)")))
                                    Return False
                                End If
                            Else
                                'SI PUò LASCIARE IL TGT_MAG SENZA OBBLIGO DI EVADERE A SALDO
                                If CBool(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "EvadiRigaAutomNoMsg", "-1", " ", "-1")) = False Then
                                    Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668080676406250, "E' obbligatorio evadere a saldo la riga |" & NTSCInt(dttTemp.Rows(nCont).Item("riga")).ToString & "| del |" & DescrTiporkOr(dttTemp.Rows(nCont).Item("TIPO").ToString) & "| n° |" & NTSCInt(dttTemp.Rows(nCont).Item("num")).ToString & "| in quanto la quantità evasa, è uguale o supera la quantità originariamente ordinata (differenza |" & (decObbPrenot * -1).ToString(oApp.FormatQta) & "|)." & vbCrLf & "(Riga documento |" & dttTemp.Rows(nCont).Item("RIGAU").ToString & IIf(strTipork = "U", strLegameCLA, "").ToString & "|)")))
                                    Return False
                                Else
                                    ' Searches dttIn for the row of this document whose ec_riga
                                    ' equals RIGAU, the highest document row of the group. Only
                                    ' that row is switched to saldo, and the loop stops at the
                                    ' first match.
                                    For nCont1 As Integer = 0 To dttIn.Rows.Count - 1
                                        If (NTSCStr(dttIn.Rows(nCont1).Item("ec_tipork")) = strTipork _
                                        And NTSCInt(dttIn.Rows(nCont1).Item("ec_anno")) = NTSCInt(dttET.Rows(0).Item("et_anno")) _
                                        And NTSCStr(dttIn.Rows(nCont1).Item("ec_serie")) = NTSCStr(dttET.Rows(0).Item("et_serie")) _
                                        And NTSCInt(dttIn.Rows(nCont1).Item("ec_numdoc")) = NTSCInt(dttET.Rows(0).Item("et_numdoc")) _
                                        And NTSCInt(dttIn.Rows(nCont1).Item("ec_riga")) = NTSCInt(dttTemp.Rows(nCont).Item("RIGAU"))) Then
                                            ' bSalvaRicalcolaDisimpegno records that an automatic
                                            ' closure happened, and
                                            ' SettaSaldoRigaScarichiELavorazioni then carries the
                                            ' saldo to the row's linked processing and production
                                            ' movements.
                                            dttIn.Rows(nCont1).Item("ec_salcon") = "S"
                                            bSalvaRicalcolaDisimpegno = True
                                            'quando lo metto a saldo con questo automatismo ricalcolo
                                            'anche le lavorazioni ed eventuali scarichi o carichi da produzione.
                                            SettaSaldoRigaScarichiELavorazioni(dttIn.Rows(nCont1))
                                            ' AcceptChanges applies to the whole of dttIn, setting
                                            ' every row's state to Unchanged, not just the row
                                            ' edited here.
                                            dttIn.AcceptChanges()
                                            Exit For
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If

            Next

            ' Pick-note quantities are checked here only for types other than "W"; "W" documents
            ' had their pick-note check at the start.
            If Not strTipork = "W" Then
                'Recupero le righe della bolla raggruppate per NOTA DI PRELIEVO
                dttTemp.Clear()
                ' Same per-line total as for orders, keyed on the ec_np* fields, with
                ' Max(ec_npsalcon) as the group's flag.
                If oGroupBy.SOLNONEXGroupBy(dttIn, dttTemp, "Min(ec_nptipo) as Tipo, Min(ec_npanno) as Anno, Min(ec_npserie) as Serie, Max(ec_riga) as RIGAU, Min(ec_prriga) as RigaT, Min(ec_npnum) as Num, Min(ec_npriga) as Riga, Sum(ec_quant) as QuaEva, Max(ec_npsalcon) AS Salcon ", "ec_npnum > 0", "ec_nptipo, ec_npanno, ec_npserie, ec_npnum, ec_npriga, ec_prriga") = False Then Return False
                'per ogni riga
                For nCont = 0 To dttTemp.Rows.Count - 1
                    Dim strLegameCLA As String = oApp.Tr(Me, 129078539242258982, " Collegata a riga |" & dttTemp.Rows(nCont).Item("RIGAT").ToString & "| del carico a produzione")

                    ' GetQuaevaNOTA takes the same arguments as GetQuaevaORD, and its first result
                    ' row gives QuaDiff for the pick-note line.
                    If oCldBoll.GetQuaevaNOTA(strDittaCorrente, strTipork, NTSCInt(dttET.Rows(0).Item("et_anno")), dttET.Rows(0).Item("et_serie").ToString, NTSCInt(IIf(bNew, 0, dttET.Rows(0).Item("et_numdoc"))), _
                                                    dttTemp.Rows(nCont).Item("tipo").ToString, NTSCInt(dttTemp.Rows(nCont).Item("anno")), dttTemp.Rows(nCont).Item("serie").ToString, NTSCInt(dttTemp.Rows(nCont).Item("num")), NTSCInt(dttTemp.Rows(nCont).Item("riga")), _
                                                    decQuaEvaAut, 0, 0, 0, dttAllocaz) = False Then Return False
                    If dttAllocaz.Rows.Count > 0 Then
                        'prenoto riga a saldo se res. or. - evas. bolla = 0
                        decObbPrenot = ArrDbl(NTSCDec(dttAllocaz.Rows(0).Item("QuaDiff")) - NTSCDec(dttTemp.Rows(nCont).Item("QUAEVA")), 3)
                        If bNew = False Then decObbPrenot = ArrDbl(decObbPrenot + decQuaEvaAut, 3)
                        ' Unlike orders, a pick-note line with nothing left and flag 'C' always
                        ' fails here; there is no caller exception and no automatic closure.
                        If decObbPrenot <= 0 And NTSCStr(dttTemp.Rows(nCont).Item("Salcon")) = "C" Then
                            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", oApp.Tr(Me, 128668088560000000, "E' obbligatorio evadere a saldo la riga |" & NTSCInt(dttTemp.Rows(nCont).Item("riga")).ToString & "| della NOTA DI PRELIEVO n° |" & NTSCInt(dttTemp.Rows(nCont).Item("num")).ToString & "| in quanto la quantità evasa è uguale o supera la quantità originariamente prenotata (differenza |" & (decObbPrenot * -1).ToString(oApp.FormatQta) & "|)." & vbCrLf & "(Riga documento |" & dttTemp.Rows(nCont).Item("RIGAU").ToString & IIf(strTipork = "U", strLegameCLA, "").ToString & "|)")))
                            Return False
                        End If
                    End If
                Next
            End If

            Return True
        Catch ex As Exception
            ' When GestErrorCallThrow is true, the formatted error is rethrown as
            ' SOLNONEXException. Otherwise it goes out as a remote event and the function returns
            ' False.
            If GestErrorCallThrow() Then Throw New SOLNONEXException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New SOLNONEXEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        Finally
            ' Both working tables are emptied whatever the outcome, including after a Return False
            ' inside the loops.
            dttAllocaz.Clear()
            dttTemp.Clear()

        End Try
    End Function
End Class
