' Builds reference text and filter clauses, and imports fiscal receipts into the current document
' as reference lines, in a partial class that inherits CLEMGDOCU. Every method reads the first row
' of dttET as the document header. ImportaRicevuteFiscali also appends rows to dttEC, saves each
' one through RecordSalva and recalculates totals with CalcolaTotali at the end.
' LeggiOpzioneRifAcc turns the per-language text in strDescrLinguaRifAcc into a reference string
' split over two description fields bounded at 40 characters. The two GetWhere methods pass header
' values to oCldBoll and return its clause, and every method routes exceptions through GestError.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports SytaVan.CLN__STD
Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU

    'Metodo che legge un riferimento ad un documento accompagnatorio fornito di serie, numdoc e data
    'in fase di inserimento. Il testo del riferimento viene poi salvato in ET_RIFACC
    Public Overridable Function LeggiOpzioneRifAcc(ByRef strOuSerie2 As String, ByRef lOuNumdoc2 As Integer, ByRef dtOuDatdoc2 As Date, ByVal nCodLing As Integer, ByRef strDescr1 As String, ByRef strDescr2 As String) As Boolean

        ' Results come back through the ByRef strDescr1 and strDescr2. The return value is True
        ' both when a string is built and when nothing applies; it is False, the Boolean default,
        ' only when an exception is reported by event rather than rethrown.
        Try
            'Se descrizione non e' riempita esci subito
            If Me.strDescrLinguaRifAcc.Trim = "" Then

                ' With no configured text, the output parameters are left exactly as the caller
                ' passed them.
                LeggiOpzioneRifAcc = True
                Exit Function
            End If

            Dim arrDescrizLing() As String
            Dim intRc As Boolean
            Dim i As Integer
            Dim nFinestra As Integer

            'Crea array e salva valore dei singoli parametri
            arrDescrizLing = Split(strDescrLinguaRifAcc, ";")
            'Determina all'interno dell'array, se esiste, gia' e' codificata per quella lingua
            intRc = False
            ' The setting alternates language code and text, separated by ";". Even indexes hold
            ' codes and the following odd index holds the text. For "0;A;1;B" and nCodLing 1,
            ' index 2 matches and strDescr1 becomes "B".
            For i = 0 To arrDescrizLing.Length - 1
                If i Mod 2 = 0 Then
                    If NTSCInt(arrDescrizLing(i)) = nCodLing Then
                        intRc = True
                        ' A trailing code with no text after it still counts as found. In that
                        ' case strDescr1 keeps its incoming value, and the number and date are
                        ' appended to that.
                        If i + 1 <= arrDescrizLing.Length - 1 Then
                            strDescr1 = arrDescrizLing(i + 1)
                        End If
                        Exit For
                    End If
                End If

            Next i

            ' When there is no entry for this language, no reference text is produced and the
            ' outputs stay untouched.
            If intRc = False Then
                LeggiOpzioneRifAcc = True
                Exit Function
            End If

            'Costruisci stringa riferimento
            If strOuSerie2 = " " Or strOuSerie2 = "" Then

                ' Without a series (blank or a single space), the form is text, number, then the
                ' date in parentheses; otherwise the number is followed by "/" and the series.
                strDescr1 = strDescr1 & " " & lOuNumdoc2 & " (" & dtOuDatdoc2 & ")"
            Else
                'Else : costruzione  stringa riferimento completa di serie
                strDescr1 = strDescr1 & " " & lOuNumdoc2 & "/" & strOuSerie2 & " (" & dtOuDatdoc2 & ")"
            End If
            ' Over 40 characters, strDescr1 is cut just after the space that precedes " (", and
            ' the parenthesised date moves to strDescr2. For example, a 45-character string whose
            ' " (" starts at position 30 keeps its first 30 characters.
            If Len(strDescr1) > 40 Then
                nFinestra = InStr(1, strDescr1, " (")
                strDescr1 = Mid(strDescr1, 1, nFinestra)
                strDescr2 = "(" & dtOuDatdoc2 & ")"
            Else
                strDescr2 = ""
            End If


            Return True
        Catch ex As Exception
            ' When GestErrorCallThrow is true, the error is rethrown wrapped in an NTSException.
            ' Otherwise it is sent out as a remote event and execution falls through to the end of
            ' the method.
            If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function
    'Metodo di comodo che restituisce la clausola Where per la lettura degli HLTM della fattura figurativa corrente
    Public Overridable Function GetWhereHltmFatturaFigurativa() As String
        Try
            ' The account, year and et_scorpo flag from the header row are handed to oCldBoll. Any
            ' failure, such as dttET having no rows, is reported and an empty clause is returned.
            Return oCldBoll.GetWhereHltmFatturaFigurativa(strDittaCorrente, NTSCInt(dttET.Rows(0).Item("et_conto")), NTSCInt(dttET.Rows(0).Item("et_anno")), NTSCStr(dttET.Rows(0).Item("et_scorpo")))
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return ""
        End Try
    End Function
    'Metodo di comodo che restituisce la clausola Where per la lettura degli HLRI della fattura attiva/figurativa corrente
    Public Overridable Function GetWhereHlri() As String
        Dim dttTmp As New DataTable
        Try
            ' Looks up the et_tipobf code in TABTPBF and loads the row into dttTmp, whose
            ' tb_prestserv value is passed on below. If no row is loaded, Rows(0) throws and the
            ' method returns "".
            oCldBoll.ValCodiceDb(dttET.Rows(0).Item("et_tipobf").ToString, strDittaCorrente, "TABTPBF", "N", "", dttTmp, "", "", "")
            ' The document date is passed as a short date string, so its format follows the
            ' current culture.
            Return oCldBoll.GetWhereHlri(strDittaCorrente, _
                                    NTSCInt(dttET.Rows(0).Item("et_valuta")), _
                                    NTSCInt(dttET.Rows(0).Item("et_conto")), _
                                    dttET.Rows(0).Item("et_scorpo").ToString, _
                                    NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString, _
                                    dttTmp.Rows(0).Item("tb_prestserv").ToString)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return ""
        Finally
            ' Runs on both the success and the error path, so the lookup table is emptied before
            ' the method returns.
            dttTmp.Clear()
        End Try
    End Function
    ''' <summary>
    ''' Adds one line with article "D" to dttEC for each row of dttRi and saves each line
    ''' immediately. Rows already referenced, or whose CUP, CIG or P.A. order reference differ from
    ''' the header, are skipped. Returns False if article "D" is not coded or a save fails.
    ''' </summary>
    Public Overridable Function ImportaRicevuteFiscali(ByRef dttRi As DataTable) As Boolean
        Dim strDescr As String = ""
        Dim intPosiz As Integer = 0
        Dim strDescr2 As String = ""
        Dim dttTemp As New DataTable
        Dim strErr As String = ""
        Dim myEventArgs As NTSEventArgs = Nothing
        ' Despite the prefix, these hold Decimal amounts: the currency price, the VAT-inclusive
        ' price and the plain price written to each new line.
        Dim sngValDaInc As Decimal = 0
        Dim sngValDaDec As Decimal = 0
        Dim sngImpDaInc As Decimal = 0
        Dim strCampiDiversi As String = ""
        Dim blnCorped As Boolean = False
        Dim strTmp As String = ""
        Try

            'Recupera codice articolo x TFI
            If dttRi.Rows.Count = 0 Then Return True
            ' The article must exist because every inserted line uses code "D".
            If oCldBoll.ValCodiceDb("D", strDittaCorrente, "ARTICO", "S", "", Nothing, "", "", "") = False Then
                Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128704591385937500, "Attenzione! non è codificato l'articolo 'D' utilizzato per i riferimenti alle ricevute fiscali da riemettere.")))
                Return False
            End If

            'inserisci in ET ogni ricevuta della tabella passata
            Dim row As DataRow

            For Each row In dttRi.Rows
                'imposta descrizione
                With row
                    ' A blank series gives "number del date"; otherwise the text reads
                    ' "number/series del date".
                    If .Item("tm_serie").ToString.Trim = "" Then
                        strDescr = "Riem. Ric. fisc. " & NTSCInt(.Item("tm_numdoc")).ToString & " del " & NTSCDate(.Item("tm_datdoc")).ToShortDateString
                    Else
                        strDescr = "Riem. Ric. fisc. " & NTSCInt(.Item("tm_numdoc")).ToString & "/" & .Item("tm_serie").ToString & " del " & NTSCDate(.Item("tm_datdoc")).ToShortDateString
                    End If
                    'Se troppo grande spezza descrizione
                    If Len(strDescr) > 40 Then
                        ' Over 40 characters, the text is cut after the space before " del ", "
                        ' del " is appended again, and the date goes to strDescr2 as the second
                        ' description line.
                        intPosiz = InStr(1, strDescr, " del ")
                        strDescr = Mid(strDescr, 1, intPosiz) & " del "
                        strDescr2 = NTSCDate(.Item("tm_datdoc")).ToShortDateString
                    Else
                        strDescr2 = ""
                    End If

                    'Prima di provare ad inserire le ricevute fiscali controlla se non sono state gia' inserite e avvisa
                    If dttEC.Select("ec_prtipo = " & CStrSQL(.Item("tm_tipork")) & " AND ec_pranno = " _
                    & .Item("tm_anno").ToString & " AND ec_prserie = " & CStrSQL(.Item("tm_serie")) & " AND ec_prnum = " _
                    & .Item("tm_numdoc").ToString & " AND ec_prriga = " & .Item("xx_riga").ToString).Length > 0 Then
                        ' dttEC already holds a line with the same type, year, series, number and
                        ' line number as this receipt row, so the receipt is reported and skipped.
                        Me.ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734887877239839, "Ricevuta fiscale |" & NTSCInt(.Item("tm_numdoc")).ToString & "/" & .Item("tm_serie").ToString & " del " & NTSCDate(.Item("tm_datdoc")).ToShortDateString & "| già inserita.")))
                        GoTo SaltaRiga
                    Else
                        'Cup/Cig
                        'Se il documento da importare e' il primo riempi i dati del documento altrimenti controlla
                        'che i campi coincidano altrimenti avverti
                        If dttEC.Rows.Count = 0 Then
                            ' While dttEC is still empty, the receipt seeds CUP, CIG and P.A.
                            ' reference on the header, so later receipts are checked against these
                            ' values.
                            dttET.Rows(0).Item("et_cup") = .Item("tm_cup")
                            dttET.Rows(0).Item("et_cig") = .Item("tm_cig")
                            dttET.Rows(0).Item("et_riferimpa") = .Item("tm_riferimpa")
                        Else
                            strErr = oApp.Tr(Me, 130471260645227503, "Attenzione! I seguenti campi della RICEVUTA FISCALE serie '|" & .Item("tm_serie").ToString & "|' numero |" & .Item("tm_numdoc").ToString & "| differiscono dal documento corrente:" & vbNewLine & vbNewLine)
                            If NTSCStr(.Item("tm_cup")) <> NTSCStr(dttET.Rows(0).Item("et_cup")) Then strCampiDiversi &= oApp.Tr(Me, 130471260664167952, "- Codice CUP |" & NTSCStr(.Item("tm_cup")).ToString & "|" & vbNewLine)
                            If NTSCStr(.Item("tm_cig")) <> NTSCStr(dttET.Rows(0).Item("et_cig")) Then strCampiDiversi &= oApp.Tr(Me, 130471260678487946, "- Codice CIG |" & NTSCStr(.Item("tm_cig")).ToString & "|" & vbNewLine)
                            If NTSCStr(.Item("tm_riferimpa")) <> NTSCStr(dttET.Rows(0).Item("et_riferimpa")) Then strCampiDiversi &= oApp.Tr(Me, 130471260694399660, "- Riferimento ordine P.A. |" & NTSCStr(.Item("tm_riferimpa")).ToString & "|" & vbNewLine)

                            ' Any difference lists every mismatched field in one message and skips
                            ' the receipt. strCampiDiversi is reset on both branches so text does
                            ' not carry over to the next row.
                            If strCampiDiversi <> "" Then
                                Me.ThrowRemoteEvent(New NTSEventArgs("", strErr & strCampiDiversi & vbNewLine & oApp.Tr(Me, 130471243884036946, "La riga non verra acquisita")))
                                strCampiDiversi = ""
                                GoTo SaltaRiga
                            End If
                            strCampiDiversi = ""
                        End If

                        ' Where the amounts go depends on the header. With et_scorpo "S",
                        ' xx_valdainc goes to ec_preziva and xx_impdainc to ec_prezzo. Otherwise a
                        ' nonzero et_valuta puts xx_impdainc in ec_prezvalc, and with valuta 0 it
                        ' goes to ec_prezzo.
                        If dttET.Rows(0).Item("et_scorpo").ToString = "S" Then
                            sngValDaInc = NTSCDec(.Item("xx_valdainc"))
                            sngValDaDec = 0
                            sngImpDaInc = NTSCDec(.Item("xx_impdainc"))
                        Else
                            If NTSCInt(dttET.Rows(0).Item("et_valuta")) <> 0 Then
                                sngValDaInc = 0
                                sngValDaDec = NTSCDec(.Item("xx_impdainc"))
                            Else
                                sngValDaInc = 0
                                sngValDaDec = 0
                                sngImpDaInc = NTSCDec(.Item("xx_impdainc"))
                            End If
                        End If

                    End If


                End With

                'Aggiungi la riga di riferimento alla ricevuta fiscale
                dttEC.Rows.Add(dttEC.NewRow())
                ' blnCorped marks the just-added row as not yet saved, so the Catch block removes
                ' it if anything fails before RecordSalva succeeds.
                blnCorped = True
                With dttEC.Rows(dttEC.Rows.Count - 1)
                    .Item("codditt") = "."
                    .Item("codditt") = strDittaCorrente
                    .Item("ec_codart") = "D"
                    .Item("ec_descr") = strDescr
                    .Item("ec_desint") = strDescr2
                    .Item("ec_codiva") = NTSCInt(row.Item("xx_codiva"))
                    .Item("ec_controp") = row.Item("xx_ccontr_1")
                    .Item("ec_colli") = 1
                    .Item("ec_quant") = 1
                    .Item("ec_prezvalc") = sngValDaDec
                    .Item("ec_preziva") = sngValDaInc
                    .Item("ec_prezzo") = sngImpDaInc
                    .Item("ec_scont1") = 0
                    .Item("ec_scont2") = 0
                    .Item("ec_scont3") = 0
                    .Item("ec_scont4") = 0
                    .Item("ec_scont5") = 0
                    .Item("ec_scont6") = 0
                    .Item("ec_scontp") = 0
                    .Item("ec_scontv") = 0
                    .Item("ec_provv") = 0
                    .Item("ec_provv2") = 0
                    ' These five origin fields are the ones the duplicate check filters on, which
                    ' is what lets a second import of the same receipt be detected.
                    .Item("ec_prtipo") = row.Item("tm_tipork")
                    .Item("ec_pranno") = row.Item("tm_anno")
                    .Item("ec_prserie") = row.Item("tm_serie")
                    .Item("ec_prnum") = row.Item("tm_numdoc")
                    .Item("ec_prriga") = row.Item("xx_riga")
                    .Item("xxo_orultagg") = row.Item("tm_ultagg")
                End With
                ' On a failed save only the current row is removed. Lines already saved for
                ' earlier receipts stay, and CalcolaTotali is not run.
                If Not Me.RecordSalva(dttEC.Rows.Count - 1, False, Nothing) Then
                    dttEC.Rows(dttEC.Rows.Count - 1).Delete()
                    Return False
                End If
                blnCorped = False
SaltaRiga:
            Next
            ' Totals are recalculated once, after all lines are in, rather than per line.
            Me.CalcolaTotali()


            Return True

        Catch ex As Exception
            If blnCorped Then
                dttEC.Rows(dttEC.Rows.Count - 1).Delete()
            End If
            If GestErrorCallThrow() Then Throw New SytaVan.NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        Finally
            ' Runs on every exit from the Try block, including the early returns, so the caller's
            ' dttRi is emptied whether or not anything was imported.
            dttRi.Clear()
        End Try
    End Function

End Class
