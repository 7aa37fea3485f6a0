' Lets a document already loaded into a dataset take a new key (type, number, series, year), and
' answers questions about the current header row `dttET.Rows(0)`. `CambiaNumdoc` can first ask
' `oCldBoll` whether the new key is taken, then writes the key into the header, body and linked
' tables so every row stays tied to the header. `IsRFsalvabile` depends on `IsRFdaRiemettere`, and
' both work from the header's totals and payments. `GetQueryStampaPdf` and `GetDettaglioEvasione`
' pass the header key and `strDittaCorrente` to `oCldBoll`. `DemoApri` attaches column-change
' handlers to a DEMO table and keeps the dataset in `dsDemoShared`. Each method sends its errors
' through `GestErrorCallThrow`, which either rethrows them as `NTSException` or raises a remote
' event.
Imports BEMGDOCU.CLEMGDOCU
Imports System.Windows.Forms
Imports SytaVan.CLN__STD
Imports SytaVan.CLE__APP
Imports BEVEPNFA.CLEVEPNFA

Imports BE__BASN.CLE__BASN

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "Variablili Demo"
#End Region

    ' Cambia Numdoc
    Public Overridable Function CambiaNumdoc(ByRef ds As DataSet, _
                                    ByVal strNewTipork As String, _
                                    ByVal lNewProgr As Integer, _
                                    Optional ByVal strNewSerie As String = "", _
                                    Optional ByVal nNewAnno As Integer = 0, _
                                    Optional ByVal bTestNumdoc As Boolean = False) As Boolean

        ' `lIdx` is still 0 when the TESTA and TESTAC series and year lines run, so those lines
        ' write row 0 like their neighbours. The loops below then reuse it as their row counter.
        Dim lIdx As Integer = 0
        ' `EsisteDoc` fills this table, and the message reads `tm_tipork` from its first row to
        ' name the type of the clashing document.
        Dim dtbClone As New DataTable

        Try

            ' Each parameter acts on its own: an empty string or a zero leaves that column alone
            ' everywhere. When all four are at their defaults there is nothing to change, so the
            ' method returns True without touching ds.
            If strNewTipork = "" And lNewProgr = 0 And strNewSerie = "" And nNewAnno = 0 Then
                Return True
            End If

            ' The check runs only when `bTestNumdoc` is set. If a document already uses the key,
            ' the method raises the message and returns False before any row of ds has been
            ' changed.
            If bTestNumdoc Then
                If oCldBoll.EsisteDoc(strDittaCorrente, strNewTipork, nNewAnno, strNewSerie, lNewProgr, dtbClone) Then
                    ThrowRemoteEvent(New NTSEventArgs("", oApp.Tr(Me, 128734886676141839, "Esiste già un documento di tipo |'" & DescrTipork(dtbClone.Rows(0)("tm_tipork").ToString) & "'| con le stesse caratteristiche di quello che si desidera creare.")))
                    Return False
                End If
            End If

            ' The header key goes into TESTA (`et_` columns) and TESTAC (`tm_` columns). Only the
            ' first row of each is written.
            If strNewTipork <> "" Then ds.Tables("TESTA").Rows(0)("et_tipork") = strNewTipork
            If lNewProgr <> 0 Then ds.Tables("TESTA").Rows(0)("et_numdoc") = lNewProgr
            If strNewSerie <> "" Then ds.Tables("TESTA").Rows(lIdx)("et_serie") = strNewSerie
            If nNewAnno <> 0 Then ds.Tables("TESTA").Rows(lIdx)("et_anno") = nNewAnno

            If strNewTipork <> "" Then ds.Tables("TESTAC").Rows(0)("tm_tipork") = strNewTipork
            If lNewProgr <> 0 Then ds.Tables("TESTAC").Rows(0)("tm_numdoc") = lNewProgr
            If strNewSerie <> "" Then ds.Tables("TESTAC").Rows(lIdx)("tm_serie") = strNewSerie
            If nNewAnno <> 0 Then ds.Tables("TESTAC").Rows(lIdx)("tm_anno") = nNewAnno

            ' Every body row gets the same new key, so the rows keep matching the header.
            For lIdx = 0 To ds.Tables("CORPO").Rows.Count - 1
                If strNewTipork <> "" Then ds.Tables("CORPO").Rows(lIdx)("ec_tipork") = strNewTipork
                If lNewProgr <> 0 Then ds.Tables("CORPO").Rows(lIdx)("ec_numdoc") = lNewProgr
                If strNewSerie <> "" Then ds.Tables("CORPO").Rows(lIdx)("ec_serie") = strNewSerie
                If nNewAnno <> 0 Then ds.Tables("CORPO").Rows(lIdx)("ec_anno") = nNewAnno
            Next

            For lIdx = 0 To ds.Tables("MOVMATR").Rows.Count - 1
                ' MOVMATR rows whose type is "U" keep that type, but their number, series and year
                ' are still replaced.
                If ds.Tables("MOVMATR").Rows(lIdx)("mma_tipork").ToString <> "U" Then
                    If strNewTipork <> "" Then ds.Tables("MOVMATR").Rows(lIdx)("mma_tipork") = strNewTipork
                End If
                If lNewProgr <> 0 Then ds.Tables("MOVMATR").Rows(lIdx)("mma_numdoc") = lNewProgr
                If strNewSerie <> "" Then ds.Tables("MOVMATR").Rows(lIdx)("mma_serie") = strNewSerie
                If nNewAnno <> 0 Then ds.Tables("MOVMATR").Rows(lIdx)("mma_anno") = nNewAnno
            Next

            ' MOVCLA stores the document key in its `mc_ou*` columns.
            For lIdx = 0 To ds.Tables("MOVCLA").Rows.Count - 1
                If strNewTipork <> "" Then ds.Tables("MOVCLA").Rows(lIdx)("mc_outipo") = strNewTipork
                If lNewProgr <> 0 Then ds.Tables("MOVCLA").Rows(lIdx)("mc_ounum") = lNewProgr
                If strNewSerie <> "" Then ds.Tables("MOVCLA").Rows(lIdx)("mc_ouserie") = strNewSerie
                If nNewAnno <> 0 Then ds.Tables("MOVCLA").Rows(lIdx)("mc_ouanno") = nNewAnno
            Next

            ' MOVCONA uses the same `mma_` column names as MOVMATR but has no "U" exception, so
            ' every row takes the new type.
            For lIdx = 0 To ds.Tables("MOVCONA").Rows.Count - 1
                If strNewTipork <> "" Then ds.Tables("MOVCONA").Rows(lIdx)("mma_tipork") = strNewTipork
                If lNewProgr <> 0 Then ds.Tables("MOVCONA").Rows(lIdx)("mma_numdoc") = lNewProgr
                If strNewSerie <> "" Then ds.Tables("MOVCONA").Rows(lIdx)("mma_serie") = strNewSerie
                If nNewAnno <> 0 Then ds.Tables("MOVCONA").Rows(lIdx)("mma_anno") = nNewAnno
            Next


            ' The type is read after the header update above. A document just switched to "T"
            ' therefore also updates CORPOIMP and LAVCENT; with an empty `strNewTipork`, the
            ' existing type decides.
            If ds.Tables("TESTA").Rows(0)("et_tipork").ToString = "T" Then

                ' In CORPOIMP the row's own `ec_tipork` is never rewritten. The `ec_pr*` reference
                ' columns change only where `ec_prnum` is non-zero, so a row with `ec_prnum` 0
                ' keeps its reference fields as they were.
                For lIdx = 0 To ds.Tables("CORPOIMP").Rows.Count - 1

                    If lNewProgr <> 0 Then
                        ds.Tables("CORPOIMP").Rows(lIdx)("ec_numdoc") = lNewProgr
                    End If
                    If strNewSerie <> "" Then ds.Tables("CORPOIMP").Rows(lIdx)("ec_serie") = strNewSerie
                    If nNewAnno <> 0 Then ds.Tables("CORPOIMP").Rows(lIdx)("ec_anno") = nNewAnno

                    If NTSCInt(ds.Tables("CORPOIMP").Rows(lIdx)("ec_prnum")) <> 0 Then
                        If strNewTipork <> "" Then
                            ds.Tables("CORPOIMP").Rows(lIdx)("ec_prtipo") = strNewTipork
                        End If
                        If lNewProgr <> 0 Then
                            ds.Tables("CORPOIMP").Rows(lIdx)("ec_prnum") = lNewProgr
                        End If
                        If strNewSerie <> "" Then ds.Tables("CORPOIMP").Rows(lIdx)("ec_prserie") = strNewSerie
                        If nNewAnno <> 0 Then ds.Tables("CORPOIMP").Rows(lIdx)("ec_pranno") = nNewAnno
                    End If

                Next

                For lIdx = 0 To ds.Tables("LAVCENT").Rows.Count - 1
                    If strNewTipork <> "" Then ds.Tables("LAVCENT").Rows(lIdx)("lce_tipork") = strNewTipork
                    If lNewProgr <> 0 Then ds.Tables("LAVCENT").Rows(lIdx)("lce_numdoc") = lNewProgr
                    If strNewSerie <> "" Then ds.Tables("LAVCENT").Rows(lIdx)("lce_serie") = strNewSerie
                    If nNewAnno <> 0 Then ds.Tables("LAVCENT").Rows(lIdx)("lce_anno") = nNewAnno
                Next

            End If


            ' CORPOTC and CORPOIMPTC are touched only when `bModTCO` is set. Like CORPOIMP,
            ' CORPOIMPTC keeps its type column.
            If bModTCO Then

                For lIdx = 0 To ds.Tables("CORPOTC").Rows.Count - 1
                    If strNewTipork <> "" Then ds.Tables("CORPOTC").Rows(lIdx)("ec_tipork") = strNewTipork
                    If lNewProgr <> 0 Then ds.Tables("CORPOTC").Rows(lIdx)("ec_numdoc") = lNewProgr
                    If strNewSerie <> "" Then ds.Tables("CORPOTC").Rows(lIdx)("ec_serie") = strNewSerie
                    If nNewAnno <> 0 Then ds.Tables("CORPOTC").Rows(lIdx)("ec_anno") = nNewAnno
                Next

                For lIdx = 0 To ds.Tables("CORPOIMPTC").Rows.Count - 1
                    If lNewProgr <> 0 Then ds.Tables("CORPOIMPTC").Rows(lIdx)("ec_numdoc") = lNewProgr
                    If strNewSerie <> "" Then ds.Tables("CORPOIMPTC").Rows(lIdx)("ec_serie") = strNewSerie
                    If nNewAnno <> 0 Then ds.Tables("CORPOIMPTC").Rows(lIdx)("ec_anno") = nNewAnno
                Next

            End If


            ' SCHETRASP rows take the new number, series and year under `et_` names, but not the
            ' type.
            For lIdx = 0 To ds.Tables("SCHETRASP").Rows.Count - 1
                If lNewProgr <> 0 Then ds.Tables("SCHETRASP").Rows(lIdx)("et_numdoc") = lNewProgr
                If strNewSerie <> "" Then ds.Tables("SCHETRASP").Rows(lIdx)("et_serie") = strNewSerie
                If nNewAnno <> 0 Then ds.Tables("SCHETRASP").Rows(lIdx)("et_anno") = nNewAnno
            Next

            ' All changes stay in the in-memory ds; nothing is written to storage here.
            Return True

        Catch ex As Exception

            ' When `GestErrorCallThrow` is false, the error becomes a remote event and the
            ' function ends without a Return, so the caller gets False, the Boolean default.
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' Returns False only for an existing (not `bNew`) type "F" document that `IsRFdaRiemettere`
    ''' reports as outstanding and whose re-issued total is over the limit or whose `et_salriemrf`
    ''' is not "N". Every other case, including other types, returns True.
    ''' </summary>
    Public Overridable Function IsRFsalvabile() As Boolean
        Dim doSalvab As Decimal = 0
        Dim doSaldo As Decimal = 0
        Dim doSaldoMag As Decimal = 0
        Try

            With dttET.Rows(0)
                If .Item("et_tipork").ToString = "F" And Not bNew And IsRFdaRiemettere() Then
                    If NTSCInt(.Item("et_valuta")) > 0 Then
                        ' Worked example in foreign currency: `totdocv` 1000, `totomagv` 0,
                        ' `pagatov` 400, `abbuonov` 0 gives `doSaldo` 600. With taxable amounts
                        ' summing to 800, `doSaldoMag` = 800 − round(600 × 800 / 1000) = 800 − 480
                        ' = 320. An `et_totriemrfv` above 320 then returns False.
                        doSaldo = NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_totomagv")) - NTSCDec(.Item("et_pagatov")) - NTSCDec(.Item("et_abbuonov"))
                        doSalvab = NTSCDec(.Item("et_imponibv_1")) + NTSCDec(.Item("et_imponibv_2")) + NTSCDec(.Item("et_imponibv_3")) + NTSCDec(.Item("et_imponibv_4")) + NTSCDec(.Item("et_imponibv_5")) + NTSCDec(.Item("et_imponibv_6")) + NTSCDec(.Item("et_imponibv_7")) + NTSCDec(.Item("et_imponibv_8"))
                        ' Rounding uses the number of decimals that `ocldBase.TrovaNdec` returns
                        ' for the document's currency.
                        doSaldoMag = doSalvab - ArrDbl(((doSaldo * doSalvab) / NTSCDec(.Item("et_totdocv"))), ocldBase.TrovaNdec(NTSCInt(.Item("et_valuta"))))
                        If NTSCDec(.Item("et_totriemrfv")) > ArrDbl(doSaldoMag, ocldBase.TrovaNdec(NTSCInt(.Item("et_valuta")))) Or .Item("et_salriemrf").ToString <> "N" Then Return False
                    Else
                        ' The local-currency branch also subtracts `et_pagato2` and rounds with
                        ' `TrovaNdec(0)`. Otherwise it mirrors the foreign-currency formula above.
                        doSaldo = NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_totomag")) - NTSCDec(.Item("et_pagato")) - NTSCDec(.Item("et_pagato2")) - NTSCDec(.Item("et_abbuono"))
                        doSalvab = NTSCDec(.Item("et_imponib_1")) + NTSCDec(.Item("et_imponib_2")) + NTSCDec(.Item("et_imponib_3")) + NTSCDec(.Item("et_imponib_4")) + NTSCDec(.Item("et_imponib_5")) + NTSCDec(.Item("et_imponib_6")) + NTSCDec(.Item("et_imponib_7")) + NTSCDec(.Item("et_imponib_8"))
                        doSaldoMag = doSalvab - ArrDbl(((doSaldo * doSalvab) / NTSCDec(.Item("et_totdoc"))), ocldBase.TrovaNdec(0))
                        If NTSCDec(.Item("et_totriemrf")) > ArrDbl(doSaldoMag, ocldBase.TrovaNdec(0)) Or .Item("et_salriemrf").ToString <> "N" Then Return False
                    End If

                End If

            End With

            Return True

        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' True only for type "F" when the net total (`totdoc` − `totomag`) is non-zero, exceeds the
    ''' paid amounts plus `abbuono`, and the TABTPBF row for `et_tipobf` has `tb_flresocl` = "N".
    ''' Every other case gives False.
    ''' </summary>
    Public Overridable Function IsRFdaRiemettere() As Boolean
        Dim dttTpbf As DataTable = New DataTable
        Try

            With dttET.Rows(0)

                If .Item("et_tipork").ToString = "F" Then
                    ' Loads the TABTPBF row for the header's `et_tipobf` into `dttTpbf`. Its first
                    ' row is read only after both amount checks pass.
                    oCldBoll.ValCodiceDb(.Item("et_tipobf").ToString, strDittaCorrente, "TABTPBF", "N", "", dttTpbf, "", "", "")
                    ' `et_valuta` > 0 selects the foreign-currency columns (suffix v); otherwise
                    ' local amounts are used, including `et_pagato2`. For example, `totdoc` 500,
                    ' `totomag` 100, `pagato` 300, `pagato2` 50, `abbuono` 0 gives 400 > 350, so
                    ' the document counts as outstanding.
                    If NTSCInt(.Item("et_valuta")) > 0 Then
                        If NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_totomagv")) <> 0 Then
                            If NTSCDec(.Item("et_totdocv")) - NTSCDec(.Item("et_totomagv")) > NTSCDec(.Item("et_pagatov")) + NTSCDec(.Item("et_abbuonov")) Then
                                If dttTpbf.Rows(0).Item("tb_flresocl").ToString = "N" Then
                                    Return True
                                End If
                            End If
                        End If
                    Else
                        If NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_totomag")) <> 0 Then
                            If NTSCDec(.Item("et_totdoc")) - NTSCDec(.Item("et_totomag")) > NTSCDec(.Item("et_pagato")) + NTSCDec(.Item("et_pagato2")) + NTSCDec(.Item("et_abbuono")) Then
                                If dttTpbf.Rows(0).Item("tb_flresocl").ToString = "N" Then
                                    Return True
                                End If
                            End If
                        End If
                    End If
                End If

            End With
            ' Reached for non-"F" types and whenever one of the checks above fails.
            Return False
        Catch ex As Exception

            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        Finally
            ' Runs on every exit, including the early Return True, so the lookup table is emptied
            ' each time.
            dttTpbf.Clear()

        End Try

    End Function

    ''' <summary>
    ''' Builds the print query from the header's company, type, year, series and number. If the
    ''' error is handled here instead of rethrown, it returns an empty string.
    ''' </summary>
    Public Overridable Function GetQueryStampaPdf() As String
        Try

            Return oCldBoll.GetQueryStampaPdf(strDittaCorrente, _
                                     dttET.Rows(0)("et_tipork").ToString, _
                                     NTSCInt(dttET.Rows(0)("et_anno")), _
                                     dttET.Rows(0)("et_serie").ToString, _
                                     NTSCInt(dttET.Rows(0)("et_numdoc").ToString))
        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return ""

        End Try
    End Function

    ''' <summary>
    ''' Passes the header key and row number `lRiga` to `oCldBoll.GetDettaglioEvasioneNota`, which
    ''' fills `dttOut`. A handled error returns False by default.
    ''' </summary>
    Public Overridable Function GetDettaglioEvasione(ByVal lRiga As Integer, ByRef dttOut As DataTable) As Boolean
        Try

            With dttET.Rows(0)

                Return oCldBoll.GetDettaglioEvasioneNota(strDittaCorrente, _
                                               NTSCStr(.Item("et_tipork")), _
                                               NTSCInt(.Item("et_anno")), _
                                               NTSCStr(.Item("et_serie")), _
                                               NTSCInt(.Item("et_numdoc")), _
                                               lRiga, dttOut)
            End With

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try
    End Function

#Region "Gestione Variabili Locali Demo"

    ''' <summary>
    ''' Prepares the DEMO table for editing: applies defaults, keeps the dataset in `dsDemoShared`,
    ''' attaches the before/after column handlers, then accepts changes and clears `bDemoHasChanges`
    ''' so the table starts out unmodified.
    ''' </summary>
    Public Overridable Function DemoApri(ByRef dsDemo As DataSet) As Boolean

        Dim bRet As Boolean = False

        Try

            ' Defaults are set before the handlers are attached, so `DemoBeforeColUpdate` and
            ' `DemoAfterColUpdate` do not fire for them. `AcceptChanges` below then marks those
            ' values as unchanged.
            DemoSetDefaultValue(dsDemo)

            ' Assegno un riferimento DEMO a DemoSharedDataset 
            dsDemoShared = dsDemo

            ' Registro gli eventi BeforeColUpdate (dataset!!)
            ' dei DataRowChangeEventHandler ma del Dataset!!
            AddHandler dsDemoShared.Tables("DEMO").ColumnChanging, AddressOf DemoBeforeColUpdate

            ' Registro gli eventi AfterColUpdate (dataset!!)
            '  dei DataRowChangeEventHandler ma del Dataset!!
            AddHandler dsDemoShared.Tables("DEMO").ColumnChanged, AddressOf DemoAfterColUpdate

            ' Accetto eventuali modifiche
            dsDemoShared.Tables("DEMO").AcceptChanges()

            ' Resets the flag so nothing done during opening counts as a user edit.
            bDemoHasChanges = False

            DemoApri = True

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))

        End Try

    End Function

    ''' <summary>
    ''' The Try block is empty, so here the method leaves ds unchanged. Only its error-handling
    ''' pattern matches the other methods.
    ''' </summary>
    Public Overridable Sub DemoSetDefaultValue(ByRef ds As DataSet)

        Try

        Catch ex As Exception
            If GestErrorCallThrow() Then
                Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            End If
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
        End Try

    End Sub

#End Region


End Class
