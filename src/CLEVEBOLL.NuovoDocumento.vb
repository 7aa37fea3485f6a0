' Prepares a new document in two ways: NuovoDocumento builds one from scratch on top of the base
' class, and NuovoDocDaImportExport reopens a stored document and flags it as new. Both map the
' document type to a numbering register letter with the same Select Case. Both then compare the
' document number with the LegNuma result to set bProgrCambiato. Both work on shared header and
' row tables (dttET, dttETC, dttEC, dsShared). Errors are either rethrown as NTSException or
' raised as a remote event, depending on GestErrorCallThrow.
Option Strict Off
Option Explicit On

Imports SytaVan.CLN__STD

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU


#Region " Nuova Gestione dei Numeratori "
    ''' <summary>
    ''' Runs several pre-checks before calling the base NuovoDocumento, then adjusts the header row
    ''' it produced. A failed check raises a remote event and returns False instead of throwing.
    ''' </summary>
    Public Overrides Function NuovoDocumento(ByVal strDitta As String, _
                                             ByVal strTipoDoc As String, _
                                             ByVal nAnno As Integer, _
                                             ByVal strSerie As String, _
                                             ByVal lNumdoc As Integer) As Boolean


        Dim I As Integer = 0
        Dim dttTmp As New DataTable
        Dim strTipoANN As String
        Dim strTipoDocInRegistro_LeggeNumra As String

        Try
            If Not oCleComm.GPVDiscCheckSerieAbilitata(strDitta, strSerie) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 129957197706875667, "La serie '|" & strSerie & "|' non può essere usata in base ai vincoli di Gestione Punti Vendita in Modalità Disconnessa.")))
                Return False
            End If

            ' EsisteDoc fills dttTmp, so its first row's tm_tipork can describe the clashing
            ' document in the message.
            If oCldBoll.EsisteDoc(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc, dttTmp) Then
                ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 127791222099375000, "Esiste già un documento di tipo |'" & DescrTipork(dttTmp.Rows(0)("tm_tipork").ToString) & "'| con le stesse caratteristiche di quello che si desidera creare.")))
                Return False
            End If

            ' bDocEmesso and the register are set before the base call, which builds the document.
            bDocEmesso = IsDocumentoEmesso(strTipoDoc, False)

            LeggiRegistroDoc(strTipoDoc)

            If Not CheckSoloSerieInTRKTPBF(strDitta, strTipoDoc, strSerie) Then Return False

            dttTabucamTesta.Clear()

            ' The stored TCO year and season are read only when both TCO flags are on; otherwise
            ' the previous values stay.
            If bModTCO And bAttivaRecentTCO Then
                nAnnoTCO = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "RECENT", ".", "AnnoTCO", "0", " ", "0"))
                nCodstagTCO = NTSCInt(oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "RECENT", ".", "CodstagTCO", "0", " ", "0"))
            End If

            MyBase.NuovoDocumento(strDitta, strTipoDoc, nAnno, strSerie, lNumdoc)

            ' TESTAC is accepted right after locking, so its freshly built row does not count as a
            ' pending change.
            DocumentLockAdd("", 0, "", 0, 0, True)
            dsShared.Tables("TESTAC").AcceptChanges()

            ' Ci deve essere un solo record nella tabella ETC, tutto quello che e` stato caricato
            ' uscendo dalla conversione valuta va buttato via.
            If dttETC.Rows.Count > 1 Then
                ' Indexes 0 to Count-2 are deleted, so the row at the last index is the one meant
                ' to survive. For example, with 3 rows, rows 0 and 1 go.
                For I = 0 To dttETC.Rows.Count - 2
                    dttETC.Rows(I).Delete()
                Next
                dsShared.Tables("TESTAC").AcceptChanges()
            End If

            ' The start date and time are stamped only on new documents of a type other than "T",
            ' and only when strPeveDatora is "S". The date is either the remembered dtDataNewDoc
            ' or today's.
            If strPeveDatora = "S" And bNew And dttET.Rows(0)("et_tipork").ToString <> "T" Then
                If bRiproponiDataDoc Then
                    dttET.Rows(0)("et_dtiniz") = dtDataNewDoc
                Else
                    dttET.Rows(0)("et_dtiniz") = NTSCDate(System.DateTime.Now.ToShortDateString())
                End If
                ' The current time is formatted as hours and minutes joined by a comma before
                ' conversion to a decimal.
                dttET.Rows(0)("et_oriniz") = NTSCDec(System.DateTime.Now.ToString("HH,mm"))
            End If

            If Trim(strNoteNuoviDocumenti) <> "" Then
                dttET.Rows(0)("et_note") = strNoteNuoviDocumenti
            End If

            ' The VAT competence date starts equal to the document date.
            dttET.Rows(0)("et_dtcomiva") = dttET.Rows(0)("et_datdoc")

            InizProtocollo()

            If bContoNuoviDoc Then
                ' nContoNuoviDocQuale picks the default account. 0 uses lContoNewDoc and 1 uses
                ' lConclpriv, each only if positive. Any other value is itself checked as a code
                ' in ANAGRA. It is used directly when valid, and otherwise lContoNewDoc is used if
                ' positive.
                If nContoNuoviDocQuale = 0 Then
                    If lContoNewDoc > 0 Then
                        dttET.Rows(0)("et_conto") = lContoNewDoc
                    End If
                ElseIf nContoNuoviDocQuale = 1 Then
                    If lConclpriv > 0 Then
                        dttET.Rows(0)("et_conto") = lConclpriv
                    End If
                Else
                    If Not oCldBoll.ValCodiceDb(nContoNuoviDocQuale.ToString, strDittaCorrente, "ANAGRA", "N", "", Nothing, "", "", "") Then
                        If lContoNewDoc > 0 Then
                            dttET.Rows(0)("et_conto") = lContoNewDoc
                        End If
                    Else
                        dttET.Rows(0)("et_conto") = nContoNuoviDocQuale
                    End If
                End If
            End If

            'Si ricalcola, al nuovo doc il progrenv se questo e` <> dall'ultimo.
            strTipoANN = ""
            strTipoDocInRegistro_LeggeNumra = NTSCStr(dttET.Rows(0)("et_tipork"))
            ' Several document types share one numbering register. For example, "D" maps to "A",
            ' "K" maps to "L" and "I" maps to "F". An unlisted type leaves strTipoANN empty.
            Select Case strTipoDocInRegistro_LeggeNumra
                Case "A", "D", "E", "N", "£"
                    strTipoANN = "A"
                Case "B"
                    strTipoANN = "B"
                Case "C"
                    strTipoANN = "C"
                Case "M"
                    strTipoANN = "M"
                Case "Z"
                    strTipoANN = "Z"
                Case "L", "K", "J", "("
                    strTipoANN = "L"
                Case "W"
                    strTipoANN = "W"
                Case "T"
                    strTipoANN = "T"
                Case "U"
                    strTipoANN = "U"
                Case "F", "I"
                    strTipoANN = "F"
                Case "S"
                    strTipoANN = "S"
            End Select
            ' bProgrCambiato records whether the header number differs from the number LegNuma
            ' reads for that register, series and year.
            If NTSCInt(dttET.Rows(0)("et_numdoc")) <> LegNuma(strTipoANN, dttET.Rows(0)("et_serie").ToString, NTSCInt(dttET.Rows(0)("et_anno"))) Then
                bProgrCambiato = True
            Else
                bProgrCambiato = False
            End If

            'Inizializza ora doc con gestione orario doc
            If bModCCC Then
                ' Stores the time as hours plus minutes over 100. For example, 14:35 gives 1435 /
                ' 100 = 14.35.
                dttETC.Rows(0)("tm_orpromo") = (Now.Hour * 100 + Now.Minute) / 100
            End If

            Return True

        Catch ex As Exception
            ' When no exception is thrown, the error goes out as a remote event and the function
            ' falls through to its default False.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try
    End Function


    ''' <summary>
    ''' Reopens an existing document through ApriDoc and marks it as a new, changed document coming
    ''' from import/export. It can optionally recompute every row's values.
    ''' </summary>
    Public Overridable Function NuovoDocDaImportExport(ByVal strDitta As String, _
                                                      ByVal strTipoDoc As String, _
                                                      ByVal nAnno As Integer, _
                                                      ByVal strSerie As String, _
                                                      ByVal lNumdoc As Integer, _
                                                      ByVal bRicalcolaValoriRiga As Boolean) As Boolean
        Dim dts As New DataSet
        Dim nRows As Integer = 0
        Dim nRiga As Integer = 0
        Dim strTipoDocInReg As String = ""

        Try
            ' Resetta le variabili di stato
            ResetVar()

            ' The document must open, must have a header row, and must pass OkTestata. Each
            ' failure returns False without a message here.
            If Not ApriDoc(strDitta, False, strTipoDoc, nAnno, strSerie, lNumdoc, dts) Then Return False
            If dts.Tables("TESTA").Rows.Count = 0 Then Return False
            If Not OkTestata() Then Return False

            bNew = True

            bHasChangesET = True

            ' bProgrCambiato is reset here so that only the comparison below can set it.
            bNuovoDaImportExport = True
            bProgrCambiato = False

            strTipoDocInReg = strTipoDoc

            ' Same grouping as in NuovoDocumento, but based on the strTipoDoc argument rather than
            ' the header field.
            Select Case strTipoDoc
                Case "A", "D", "E", "N", "£"
                    strTipoDocInReg = "A"
                Case "B"
                    strTipoDocInReg = "B"
                Case "C"
                    strTipoDocInReg = "C"
                Case "M"
                    strTipoDocInReg = "M"
                Case "Z"
                    strTipoDocInReg = "Z"
                Case "L", "K", "J", "("
                    strTipoDocInReg = "L"
                Case "W"
                    strTipoDocInReg = "W"
                Case "T"
                    strTipoDocInReg = "T"
                Case "U"
                    strTipoDocInReg = "U"
                Case "F", "I"
                    strTipoDocInReg = "F"
                Case "S"
                    strTipoDocInReg = "S"
            End Select

            ' nRiga holds the register's number from LegNuma, not a row index.
            nRiga = LegNuma(strTipoDocInReg, strSerie, nAnno)

            If nRiga <> NTSCInt(dts.Tables("TESTA").Rows(0)("et_numdoc")) Then
                bProgrCambiato = True
            End If

            If bRicalcolaValoriRiga Then
                ' For type "T", the ECIMP rows are recomputed first. Then each EC row gets
                ' ValorizzaProduzione before SettaValoriRiga.
                If dttET.Rows(0)("et_tipork").ToString = "T" Then
                    For nRows = 0 To dttECIMP.Rows.Count - 1
                        SettaValoriRiga(dttECIMP.Rows(nRows))
                    Next
                End If
                For nRows = 0 To dttEC.Rows.Count - 1
                    If dttET.Rows(0)("et_tipork").ToString = "T" Then ValorizzaProduzione(dttEC.Rows(nRows))
                    SettaValoriRiga(dttEC.Rows(nRows))
                Next
            End If
            ' Accepting the whole dataset makes the reopened and recomputed values the baseline
            ' for later change tracking.
            dsShared.AcceptChanges()
            Return True

        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Function

#End Region

End Class
