' Holds document routines that all read and write the header row dttET.Rows(0), with the body
' tables (dttEC and its related tables) and the account row dttEt_conto alongside it. Database
' lookups go through oCldBoll, and questions or warnings for the user are raised with
' ThrowRemoteEvent, whose RetValue carries the reply back. Before deleting a load document, the
' code checks for unload documents that use it. It also assigns the protocol number, applies
' header discounts, computes rounding, updates commitments and builds the PVR payment string.
' Every method handles errors the same way: GestErrorCallThrow decides whether the error is
' rethrown as NTSException or only reported as an event.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.Linq
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports Microsoft.VisualBasic



Partial Public Class CLEVEBOLL
	Inherits CLEMGDOCU
	
	''' <summary> Restituisce indicazione se alla cancellazione di un documento/riga di carico in c/lavoro attivo esistono
    ''' documenti di scarico bloccanti. </summary> 
    ''' <returns>    False se esistono documenti di scarico e si è scelto di non proseguire </returns> 
    ''' <remarks>    L'opzione di comportamento per questa funzione deriva dal check box 'Rendi bloccanti i messaggi" presente sulla funzione "Gestione clienti lavoro" </remarks> 
    Public Overridable Function CheckCancelDocRiga(	byVal strTipo As String, _
                                                    ByVal nAnno As Integer, _
                                                    ByVal strSerie As String, _
                                                    ByVal lNumdoc As Integer, _
                                                    Optional ByVal lRiga As Integer = 0) As Boolean

        ' The three tables are filled by CheckCancelDocRiga_Ctolavoro and checked one after
        ' another, so the user may see up to three messages. The Finally block clears them on
        ' every exit path.
        Dim dtMovClaCS As New DataTable
        Dim dtEt As New DataTable
        Dim dtEtImp As New DataTable
        Dim objSegn As NTSEventArgs = Nothing
        Dim strMsgExtra As String = ""


        Try
            'ricerca documenti di scarico
            If Not oCldBoll.CheckCancelDocRiga_Ctolavoro(strDittaCorrente, _
                                                                strTipo, _
                                                                nAnno, _
                                                                strSerie, _
                                                                lNumdoc, _
                                                                lRiga, _
                                                                dtMovClaCS, dtEt, dtEtImp) Then
                'errore
                Return False
            End If
            ' Only the first row found is quoted in the message; any further rows do not change
            ' the outcome.
            If dtMovClaCS.Rows.Count > 0 Then
                strMsgExtra = oApp.Tr(Me, 128661150023593750, "Attenzione!" & vbCrLf & vbCrLf & _
                                                        "Questo documento/riga di carico in conto/lavoro ATTIVO è già utilizzato in altri documenti di scarico (primo documento rilevato da MOVCLA: " & _
                                                        "tipo |" & dtMovClaCS.Rows(0)("mc_outipo").ToString & "|, anno |" & dtMovClaCS.Rows(0)("mc_ouanno").ToString & "|, serie '|" & dtMovClaCS.Rows(0)("mc_ouserie").ToString & _
                                                        "|', numero |" & dtMovClaCS.Rows(0)("mc_ounum").ToString & "|, riga |" & dtMovClaCS.Rows(0)("mc_ouriga").ToString & "|).")
                ' When bRendiBloccantiAlertCLavoro is set, the message is only informative and
                ' deletion is refused. Otherwise the user is asked to confirm.
                If bRendiBloccantiAlertCLavoro Then
                    strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128734888552827839, "Impossibile procedere alla cancellazione.")
                    ThrowRemoteEvent(New NTSEventArgs("", strMsgExtra))
                    Return False
                Else
                    strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128661151011718750, "Procedere ugualmente alla cancellazione?")
                    objSegn = New NTSEventArgs("MSG_NOYES", strMsgExtra)
                    ThrowRemoteEvent(objSegn)
                    ' Only an explicit "NO" stops the deletion. Any other reply falls through to
                    ' the next check.
                    If objSegn.RetValue = "NO" Then
                        Return False 'azzera tutte le scelte
                    End If
                End If
            End If
            ' Same pattern as the first check, applied to the document rows returned in dtEt (the
            ' mm_ columns) instead of the movement records.
            If dtEt.Rows.Count > 0 Then
                strMsgExtra = oApp.Tr(Me, 128661151991250000, "Attenzione!" & vbCrLf & vbCrLf & _
                                                        "Questo documento/riga di carico in conto/lavoro è già utilizzato in altri documenti di scarico (primo documento rilevato: " & _
                                                        "tipo |" & dtEt.Rows(0)("mm_tipork").ToString & "|, anno |" & dtEt.Rows(0)("mm_anno").ToString & "|, serie '|" & dtEt.Rows(0)("mm_serie").ToString & _
                                                        "|', numero |" & dtEt.Rows(0)("mm_numdoc").ToString & "|, riga |" & dtEt.Rows(0)("mm_riga").ToString & "|).")
                If bRendiBloccantiAlertCLavoro Then
                    strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128734888616631839, "Impossibile procedere alla cancellazione.")
                    ThrowRemoteEvent(New NTSEventArgs("", strMsgExtra))
                    Return False
                Else
                    strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128734888694943839, "Procedere ugualmente alla cancellazione?")
                    objSegn = New NTSEventArgs("MSG_NOYES", strMsgExtra)
                    ThrowRemoteEvent(objSegn)
                    If objSegn.RetValue = "NO" Then
                        Return False 'azzera tutte le scelte
                    End If
                End If
            End If
            ' The third set of results is checked only for type "T" documents. For other types,
            ' dtEtImp is ignored even if it has rows.
            If strTipo = "T" Then
                If dtEtImp.Rows.Count > 0 Then
                    strMsgExtra = oApp.Tr(Me, 128661156083906250, "Questo documento/riga di carico (produzione) in conto/lavoro è già utilizzato in altri documenti di scarico (primo documento rilevato: " & _
                                                        "tipo |" & dtEtImp.Rows(0)("mm_tipork").ToString & "|, anno |" & dtEtImp.Rows(0)("mm_anno").ToString & "|, serie '|" & dtEtImp.Rows(0)("mm_serie").ToString & _
                                                        "|', numero |" & dtEtImp.Rows(0)("mm_numdoc").ToString & "|, riga |" & dtEtImp.Rows(0)("mm_riga").ToString & "|).")
                    If bRendiBloccantiAlertCLavoro Then
                        strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128661150871562500, "Impossibile procedere alla cancellazione.")
                        ThrowRemoteEvent(New NTSEventArgs("", strMsgExtra))
                        Return False
                    Else
                        strMsgExtra = strMsgExtra & vbCrLf & vbCrLf & oApp.Tr(Me, 128734888713663839, "Procedere ugualmente alla cancellazione?")
                        objSegn = New NTSEventArgs("MSG_NOYES", strMsgExtra)
                        ThrowRemoteEvent(objSegn)
                        If objSegn.RetValue = "NO" Then
                            Return False 'azzera tutte le scelte
                        End If
                    End If
                End If
            End If
            ' Reaching this point means every check found no rows or the user confirmed each one.
            Return True
        Catch Err As System.Exception

            ' The same error is either rethrown or only reported. In the second case the function
            ' still answers False, so callers treat an error like a refusal.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(Err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(Err, Me, "", oApp.InfoError, "", False)))
            End If
            Return False
        Finally
            ' Clear empties the rows but keeps the tables. The clearing runs even after a Return
            ' inside Try.
            dtMovClaCS.Clear()
            dtEt.Clear()
            dtEtImp.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Fills et_nregiva, et_alfpro and et_numprot on the header, but only for types "L" and "J"
    ''' when strAutoNumProt is "S". Every other document is left untouched and the function returns
    ''' True. If an error is reported as an event, the function falls off the end and returns the
    ''' default False.
    ''' </summary>
    Public Overridable Function InizProtocollo() As Boolean

        Dim strTemp As String = ""

        Try

            If (dttET.Rows(0)("et_tipork").ToString = "L" Or dttET.Rows(0)("et_tipork").ToString = "J") And strAutoNumProt = "S" Then

                ' strTemp is filled by the call with the suffix to use for the protocol; the
                ' return value is the VAT register number.
                nRegiva = oCldBoll.GetNregivaPerNumprot(strDittaCorrente, _
                                            dttET.Rows(0)("et_serie").ToString, _
                                            NTSCInt(dttET.Rows(0)("et_anno")), strTemp)
                ' A zero register only produces a warning. The header is still written below, with
                ' et_nregiva set to 0 and strAlfpro and lNumprot keeping the values they already
                ' held.
                If nRegiva = 0 Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 130631255784459802, "ATTENZIONE: nella tabella delle numerazioni ditta non è stato indicato il numero del reg. IVA da utilizzare per questo tipo di documento")))
                End If

                ' A blank suffix becomes one space, so the numbering key keeps a fixed layout. For
                ' example, register 1 with no suffix gives the key "A 001".
                If strTemp = "" Then
                    strTemp = " "
                End If

                If nRegiva > 0 Then

                    strAlfpro = strTemp
                    ' The numbering key is "A", then the suffix, then the register formatted to
                    ' three digits. The year comes from et_anno.
                    lNumprot = oCldBoll.LegNuma(strDittaCorrente, "P", "A" & strAlfpro & nRegiva.ToString("000"), NTSCInt(dttET.Rows(0)("et_anno")), True)
                End If

                dttET.Rows(0)("et_nregiva") = nRegiva
                dttET.Rows(0)("et_alfpro") = strAlfpro
                dttET.Rows(0)("et_numprot") = lNumprot
            End If

            Return True

        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Answers True only for the document types in the list below. Type "Z" is the one exception:
    ''' it answers False when bPercontrop is True.
    ''' </summary>
    Public Overridable Function IsDocumentoEmesso(ByVal strTipoDoc As String, Optional ByVal bPercontrop As Boolean = False) As Boolean

        Try

            ' This test must come before the Select, because "Z" is also in the list that returns
            ' True.
            If strTipoDoc = "Z" And bPercontrop = True Then
                Return False
            End If
            Select Case strTipoDoc
                Case "A", "B", "C", "D", "N", "E", "W", "Z", "F", "I", "S"
                    Return True
                Case Else
                    Return False
            End Select

        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ' Sconti di testata
    Public Overridable Function CalcolaScontiTestata() As Boolean

        ' dSconto1 and dSconto2 start at 0 and are written back only if the lookup makes them
        ' positive.
        Dim dSconto1 As Decimal = 0
        Dim dSconto2 As Decimal = 0
        Dim dQuant As Decimal = 0
        Dim i As Integer = 0
        Dim bIva As Boolean = False


        Try

            ' Header discounts apply only to types "A", "B", "C" and "W". Every other type returns
            ' True with no change.
            If Not (dttET.Rows(0)("et_tipork").ToString = "A" Or dttET.Rows(0)("et_tipork").ToString = "B" Or _
                    dttET.Rows(0)("et_tipork").ToString = "C" Or dttET.Rows(0)("et_tipork").ToString = "W") Then

                Return True
            Else
                ' The discount lookup uses the total quantity of all body rows. For example, rows
                ' of 3 and 2 pass 5.
                For i = 0 To dttEC.Rows.Count - 1
                    dQuant += NTSCDec(dttEC.Rows(i)("ec_quant"))
                Next

                ' With no customer/supplier account (lContoCF = 0), no lookup is done and the
                ' header is left as it was.
                If lContoCF <> 0 Then
                    If Not oCldBoll.CalcolaScontiTestataTrovaSconti(strDittaCorrente, lContoCF, _
                                                                        NTSCStr(dttET.Rows(0)("et_datdoc")), _
                                                                        dQuant, dSconto1, dSconto2, _
                                                                        NTSCInt(dttEt_conto.Rows(0)("an_clascon")), bIva) Then
                        Return False
                    End If

                    ' A zero result does not overwrite an existing et_scont1 or et_scont2.
                    If dSconto1 > 0 Then
                        dttET.Rows(0)("et_scont1") = dSconto1
                    End If

                    If dSconto2 > 0 Then
                        dttET.Rows(0)("et_scont2") = dSconto2
                    End If
                End If

                Return True
            End If
        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Uses only the second decimal digit of dPartedecimale to round et_totdoc to a multiple of
    ''' 0.05. The rounded total is returned in dPrezzoarr and the adjustment in dArrotondamento. For
    ''' example, 2.57 gives dPart 0.7, which falls in the middle band: (0.5 - 0.7) / 10 = -0.02, so
    ''' the total drops by 0.02.
    ''' </summary>
    Public Overridable Function CalcolaArrotondamento(ByVal dPartedecimale As Decimal, ByRef dPrezzoarr As Decimal, ByRef dArrotondamento As Decimal) As Boolean

        Dim dPart As Decimal = 0


        Try

            ' The adjustment is reset first, so the zero-digit path and any value that matches no
            ' band report an adjustment of 0.
            dArrotondamento = 0

            ' Multiplying by 10 and removing the integer part isolates the hundredths. For
            ' example, 0.14 becomes 1.4, which leaves 0.4.
            dPart = dPartedecimale * 10
            dPart = dPart - NTSCDec(Fix(dPart))
            If dPart > 0 And dPart <= NTSCDec(0.2) Then
                ' For 0.12, dPart 0.2 becomes -0.02, so et_totdoc is lowered by 0.02.
                dPart = -dPart / 10

                dPrezzoarr = NTSCDec(dttET.Rows(0)("et_totdoc")) + dPart
                dArrotondamento = dPart
                Return True
            ElseIf dPart > NTSCDec(0.2) And dPart <= NTSCDec(0.7) Then
                ' In the middle band, hundredths from 3 to 7 move to 5. For example, 0.4 gives
                ' (0.5 - 0.4) / 10 = +0.01.
                dPart = NTSCDec((0.5 - CType(dPart, Double)) / 10)
                dPrezzoarr = NTSCDec(NTSCDec(dttET.Rows(0)("et_totdoc"))) + dPart
                dArrotondamento = dPart
                Return True
            ElseIf dPart > NTSCDec(0.7) Then
                ' For 0.18, dPart 0.8 gives (1 - 0.8) / 10 = 0.02, so et_totdoc is raised by 0.02.
                dPart = (1 - dPart) / 10

                dPrezzoarr = NTSCDec(dttET.Rows(0)("et_totdoc")) + dPart
                dArrotondamento = dPart
                Return True
            ElseIf dPart = 0 Then
                ' With no hundredths, the total is already a multiple of 0.1 and is copied
                ' unchanged. A negative dPartedecimale matches no branch, which leaves dPrezzoarr
                ' as the caller passed it.
                dPrezzoarr = NTSCDec(dttET.Rows(0)("et_totdoc"))
            End If


            Return True

        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ' Aggiorna impegnato
    Public Overridable Function AggiornaDisimpegno() As Boolean


        ' The body is processed with the header type. Any False return stops the remaining updates
        ' and skips AcceptChanges.
        Try

            If Not AggDisimpegno(dttET.Rows(0)("et_tipork").ToString, dttEC) Then
                Return False
            End If
            ' Type "T" documents carry a second body in dttECIMP, which is processed as type "U".
            If dttET.Rows(0)("et_tipork").ToString = "T" Then
                If Not AggDisimpegno("U", dttECIMP) Then
                    Return False
                End If
            End If

            'Testata e corpo per tubi+colonnine
            If bModTCO Then
                ' The tables with the "TC" suffix are processed only when bModTCO is set, using
                ' the same header type and "U" pairing as above.
                If Not AggDisimpegnoTc(dttET.Rows(0)("et_tipork").ToString, dttEC, dttECTC) Then
                    Return False
                End If

                If dttET.Rows(0)("et_tipork").ToString = "T" Then
                    If Not AggDisimpegnoTc("U", dttECIMP, dttECIMPTC) Then
                        Return False
                    End If

                End If
            End If

            ' AcceptChanges marks every row of dsShared as unchanged once all updates have
            ' succeeded, so later change tracking starts from this state.
            dsShared.AcceptChanges()

            Return True

        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' Returns an empty string unless the document is type "A" or "L", the account's an_scaden is
    ''' "S", and the payment code has tb_tippaga 4 with exactly one instalment. For "L", it returns
    ''' the concatenation of et_andescr2 and et_anindir. For "A", it builds the line below.
    ''' </summary>
    Public Overridable Function CalcolaStringaPVR() As String
        Dim dtTemp As New DataTable
        '******************************* DICHIARAZIONE VARIABILI (PEDANTE ON) **********************************
        Dim intTemp As Integer
        Dim StrTemp As String
        Dim strFirstTwoDigit As String
        Dim strNumCli As String
        Dim strSerie As String
        '*******************************************************************************************************

        Dim i As Integer
        Dim k As Integer
        Dim j As Integer

        Try

            ' Assigning to the function name lets the string be built step by step in the
            ' function's own return value.
            CalcolaStringaPVR = ""

            If Not (dttET.Rows(0)("et_tipork").ToString = "A" Or dttET.Rows(0)("et_tipork").ToString = "L") Then
                Return ""
            Else

                If dttEt_conto.Rows(0)("an_scaden").ToString <> "S" Then
                    Return ""
                End If

                'devo controllare che il tipo di pagamento sia bonifico a 30 gg - codice 4 con 1 rata

                oCldBoll.ValCodiceDb(NTSCInt(dttET.Rows(0)("et_codpaga")).ToString, strDittaCorrente, "TABPAGA", "N", "", dtTemp, "", "", "")
                ' The lookup reads the first row of the payment table. The check requires both
                ' conditions, so a different type or more than one instalment gives an empty
                ' string.
                If NTSCInt(dtTemp.Rows(0)("tb_tippaga")) <> 4 _
                            Or NTSCInt(dtTemp.Rows(0)("tb_numrate")) <> 1 Then
                    Return ""
                End If

                dtTemp.Clear()

                ' La stringa PVR la devo calcolare per tutti i documenti che vanno nella equivalente fattura ... 
                ' escluse le note di credito in quanto non previsto nella normativa vigente 06/04/2004

                If dttET.Rows(0)("et_tipork").ToString = "L" Then
                    Return dttET.Rows(0)("et_andescr2").ToString & dttET.Rows(0)("et_anindir").ToString
                Else 'Quindi et_tipork=A
                    ' costruisco la stringa PVR
                    strNumCli = oCldBoll.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "NsNumCliPVR", "", " ", "")
                    ' Both settings are padded on the left to six characters. A setting that is
                    ' already longer is left as it is, with no truncation.
                    strFirstTwoDigit = oCldBoll.GetSettingBusDitt(strDittaCorrente, "OPZIONI", ".", ".", "PrefixFreeStringPVR", "", " ", "")

                    For i = 1 To 6 - Len(strNumCli)
                        strNumCli = "0" & strNumCli
                    Next i

                    For j = 1 To 6 - Len(strFirstTwoDigit)
                        strFirstTwoDigit = "0" & strFirstTwoDigit
                    Next j

                    ' The two-digit prefixes depend on whether the document currency (et_valuta =
                    ' 0) and the application currency are EUR. For example, a document in the
                    ' local currency with the application in EUR starts with "21", and the account
                    ' part starts with "03".
                    If NTSCInt(dttET.Rows(0)("et_valuta")) = 0 Then
                        CalcolaStringaPVR = IIf(oApp.ValutaCorrente = "EUR", "21", "01").ToString
                        strNumCli = IIf(oApp.ValutaCorrente = "EUR", "03", "01").ToString & strNumCli
                    Else
                        CalcolaStringaPVR = IIf(oApp.ValutaCorrente = "EUR", "01", "21").ToString
                        strNumCli = IIf(oApp.ValutaCorrente = "EUR", "01", "03").ToString & strNumCli
                    End If

                    ' The check character from CalcolaPVRCheck is appended to the account part,
                    ' after its two-character prefix and six-digit number.
                    strNumCli = strNumCli & CalcolaPVRCheck(strNumCli)

                    With dttET.Rows(0)
                        If NTSCInt(dttET.Rows(0)("et_valuta")) = 0 Then
                            ' The open amount is total minus paid, write-off and the et_totomag
                            ' column, in hundredths. The foreign-currency columns are used when
                            ' et_valuta is not 0. For example, 123.45 open gives 12345.
                            intTemp = NTSCInt((NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_pagato")) - NTSCDec(.Item("et_abbuono")) - NTSCDec(.Item("et_totomag"))) * 100)
                            StrTemp = intTemp.ToString
                        Else
                            intTemp = NTSCInt((NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_pagatov")) - NTSCDec(.Item("et_abbuonov")) - NTSCDec(.Item("et_totomagv"))) * 100)
                            StrTemp = intTemp.ToString
                        End If
                    End With

                    ' Padding to ten digits turns 12345 into "0000012345".
                    For k = 1 To 10 - Len(StrTemp)
                        StrTemp = "0" & StrTemp
                    Next k

                    CalcolaStringaPVR = CalcolaStringaPVR & StrTemp

                    ' The check character covers the two-character prefix and the ten-digit
                    ' amount, so the first 13 characters are fixed before ">" is added.
                    CalcolaStringaPVR = CalcolaStringaPVR & CalcolaPVRCheck(CalcolaStringaPVR)

                    CalcolaStringaPVR = CalcolaStringaPVR & ">"

                    ' Next come the six-character prefix setting, the account number padded to
                    ' nine digits, and the last two digits of the document year.
                    CalcolaStringaPVR = CalcolaStringaPVR & strFirstTwoDigit & lContoCF.ToString("000000000") & NTSCDate(dttET.Rows(0).Item("et_datdoc")).Year.ToString.Substring(2)

                    ' A blank series becomes "00". Otherwise a letter is mapped to one digit
                    ' character: "A" or "a" gives "0", and "B" or "b" gives "1".
                    If dttET.Rows(0)("et_serie").ToString = " " Then
                        strSerie = "00"
                    ElseIf Asc(dttET.Rows(0)("et_serie").ToString) <= 90 Then
                        strSerie = Chr(Asc(dttET.Rows(0)("et_serie").ToString) - 65 + 48)
                    Else
                        strSerie = Chr(Asc(dttET.Rows(0)("et_serie").ToString) - 97 + 48)
                    End If

                    ' Then the document number padded to five digits, followed by "01".
                    CalcolaStringaPVR = CalcolaStringaPVR & strSerie & NTSCInt(dttET.Rows(0)("et_numdoc")).ToString("00000") & "01"

                    ' Position 15 is the first character after the 2 + 10 + 1 characters and the
                    ' ">". The last check character therefore covers only the reference part built
                    ' from the account, year, series and number.
                    CalcolaStringaPVR = CalcolaStringaPVR & CalcolaPVRCheck(Mid(CalcolaStringaPVR, 15, 27))

                    ' The line ends with "+ ", the account part with its own check character, and
                    ' ">".
                    CalcolaStringaPVR = CalcolaStringaPVR & "+ " & strNumCli & ">"

                End If

            End If

            Return CalcolaStringaPVR

        Catch err As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(err, Me, "", oApp.InfoError, "", False))
            Else
                ThrowRemoteEvent(New NTSEventArgs("", GestError(err, Me, "", oApp.InfoError, "", False)))
            End If
            ' On an error reported as an event, the caller receives an empty string, the same as
            ' for documents that need no PVR string.
            Return ""

        End Try
    End Function

End Class
