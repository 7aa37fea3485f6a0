' Adds payment, document-check and price-alert operations to the document class. The two
' RitornaCodicePagamentoPerScaglioni overloads first offer the call to a custom override through
' CheckInvokeCustomFunction, passing the arguments packed in an ArrayList; if no override handles
' it, they hand the work to oCldBoll. The other methods call oCldBoll directly, and every method
' passes strDittaCorrente as the company. Errors go through GestError: they are rethrown as
' NTSException when GestErrorCallThrow is true, and otherwise raised with ThrowRemoteEvent, after
' which the method returns False. AlertConfrontoPrezzi reads the header row in dttET and sends a
' one-row message table to oCleComm.
Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Collections
Imports SytaVan.CLN__STD
Imports System.Drawing.Printing

Imports SytaVan.CLE__CLN_TBL

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

#Region "Richiesta Nota di Debito"

    ''' <summary>
    ''' This overload has no bDocArtDeterior flag; on the normal path it calls the 12-argument
    ''' overload with False, so both overloads share one data-layer call.
    ''' </summary>
    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strTipork As String, ByVal nCodtpbf As Int32, ByVal lConto As Int32, ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, ByVal nCodpagaIn As Int32, ByRef nCodpagaOut As Int32, ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean, ByRef lImportoOut2 As Decimal, ByRef bInferioreAImportoMassimo As Boolean) As Boolean

        Dim objOutSession As Object = Nothing
        ' The order in the list must match the parameter order, because the handled branch reads
        ' the outputs back by position (4, 6, 7, 8, 9, 10).
        Dim MyPars As New System.Collections.ArrayList(New Object() {strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo})
        Dim bRet As Boolean

        Try
            ' When a custom override handles the call, it writes its results into MyPars rather
            ' than into the ByRef variables, so each output is copied back from the list and the
            ' override's return value comes from objOutSession.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, MyPars, objOutSession) Then
                lImportoOut = NTSCDec(MyPars.Item(4))
                nCodpagaOut = CLN__STD.NTSCInt(MyPars.Item(6))
                strDespagaOut = CLN__STD.NTSCStr(MyPars.Item(7))
                bInferioreAImportoMinimo = MyPars.Item(8)
                lImportoOut2 = NTSCDec(MyPars.Item(9))
                bInferioreAImportoMassimo = CType(MyPars.Item(10), Boolean)
                ' With Option Strict Off, objOutSession is converted to Boolean implicitly; if the
                ' override leaves it Nothing, the result is False.
                bRet = objOutSession
                Exit Try
            End If
            bRet = RitornaCodicePagamentoPerScaglioni(strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo, False)
        Catch ex As Exception
            ' When the error is not rethrown, execution falls through to Return with bRet still
            ' False, and the ByRef outputs keep whatever values they held when the error occurred.
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
        Return bRet
    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strTipork As String, ByVal nCodtpbf As Int32, ByVal lConto As Int32, ByVal lImportoIn As Decimal, ByRef lImportoOut As Decimal, ByVal nCodpagaIn As Int32, ByRef nCodpagaOut As Int32, ByRef strDespagaOut As String, ByRef bInferioreAImportoMinimo As Boolean, ByRef lImportoOut2 As Decimal, ByRef bInferioreAImportoMassimo As Boolean, ByVal bDocArtDeterior As Boolean) As Boolean

        Dim objOutSession As Object = Nothing
        Dim MyPars As New System.Collections.ArrayList(New Object() {strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo, bDocArtDeterior})
        Dim bRet As Boolean

        Try
            ' Same override check as the shorter overload, except that the list also carries
            ' bDocArtDeterior at index 11, which is not read back.
            If CheckInvokeCustomFunction(CustomClass, Me, System.Reflection.MethodInfo.GetCurrentMethod, MyPars, objOutSession) Then
                lImportoOut = NTSCDec(MyPars.Item(4))
                nCodpagaOut = CLN__STD.NTSCInt(MyPars.Item(6))
                strDespagaOut = CLN__STD.NTSCStr(MyPars.Item(7))
                bInferioreAImportoMinimo = MyPars.Item(8)
                lImportoOut2 = NTSCDec(MyPars.Item(9))
                bInferioreAImportoMassimo = CType(MyPars.Item(10), Boolean)
                bRet = objOutSession
                Exit Try
            End If
            ' The ByRef outputs go straight through to the data layer, so its results land in the
            ' caller's variables without copying.
            bRet = oCldBoll.RitornaCodicePagamentoPerScaglioni(strDittaCorrente, strTipork, nCodtpbf, lConto, lImportoIn, lImportoOut, nCodpagaIn, nCodpagaOut, strDespagaOut, bInferioreAImportoMinimo, lImportoOut2, bInferioreAImportoMassimo, bDocArtDeterior)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
        Return bRet
    End Function

    ''' <summary>
    ''' Returns the data layer's answer for the account; if the error is reported but not rethrown,
    ''' the result is False.
    ''' </summary>
    Public Overridable Function IsSoggettoconDichiarazioni(ByVal lConto As Int32) As Boolean
        Try
            Return oCldBoll.IsSoggettoconDichiarazioni(strDittaCorrente, lConto)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' dsHldi is filled by the data layer through the ByRef argument, with the fixed arguments "T",
    ''' False, False and True and the date strDatval. If the error is not rethrown, the Catch has no
    ''' Return, so the function yields False.
    ''' </summary>
    Public Overridable Function GetDichint(ByRef dsHldi As DataSet, ByVal lConto As Int32, ByVal strDatval As String) As Boolean
        Dim dtt As Data.DataTable = New Data.DataTable()
        Try
            Return oCldBoll.GetDichint(strDittaCorrente, lConto, "T", False, False, True, strDatval, dsHldi)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Builds and sends a price-comparison alert for the current document. Every path that
    ''' completes inside Try sets the result to True, whether or not an alert is sent; False comes
    ''' back only when an error is reported and not rethrown. The checks run in order, and the first
    ''' failing one ends the method without an alert.
    ''' </summary>
    Public Overridable Function AlertConfrontoPrezzi(ByVal strState As String) As Boolean
        Dim dtpDocRic, dtgRigheDoc As DataTable
        Dim nRow As Integer
        Dim strApp As String, strTpOrig As String
        Dim strTipoDoc As String
        Dim objobj As Object, objdatdoc As Date
        Dim datRigaORD As DataRow

        Try
            ' State "D" skips the whole check.
            If strState = "D" Then
                AlertConfrontoPrezzi = True
                Exit Try
            End If
            strTpOrig = dttET.Rows(0).Item("et_tipork").ToString
            ' Document types U, W and Z never take part in the comparison.
            If strTpOrig = "U" OrElse strTpOrig = "W" OrElse strTpOrig = "Z" Then
                AlertConfrontoPrezzi = True
                Exit Try
            End If
            ' The company setting defaults to "0", which VB converts to False, so the comparison
            ' stays off until the setting holds a true value such as "1".
            If Not CType(Me.oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "Conf_Prz_DocRic_DocEv", "0", " ", "0"), Boolean) Then
                AlertConfrontoPrezzi = True
                Exit Try
            End If
            '-gestione anche di Buono di Consegna (Terzista)
            If InStr(CType(Me.oCldBoll.GetSettingBusDitt(strDittaCorrente, "BSVEBOLL", "OPZIONI", ".", "TipiDocumentiPerConfronto", "L,M,T", " ", "L,M,T"), String).ToUpper, dttET.Rows(0).Item("et_tipork").ToString) = 0 Then
                ' InStr is a substring test on the upper-cased list: with the default "L,M,T",
                ' type "M" is found at position 3 and the method goes on, while type "B" gives 0
                ' and ends here.
                AlertConfrontoPrezzi = True
                Exit Try
            End If
            ' Type T passes only when bTerzista is set.
            If dttET.Rows(0).Item("et_tipork").ToString = "T" And Not bTerzista Then
                AlertConfrontoPrezzi = True
                Exit Try
            End If

            dtgRigheDoc = New DataTable

            ' dtgRigheDoc must come back with the columns mm_riga, mm_codart, mm_descr, PrezzoDoc
            ' and PrezzoOrd used below; a False result means no alert is sent.
            If Not Me.oCldBoll.GetRigheMovmagMovord(strDittaCorrente, dttET.Rows(0), dtgRigheDoc) Then
                AlertConfrontoPrezzi = True
                Exit Try
            End If

            dtpDocRic = New DataTable
            ' The table from CreaDynasetAlert replaces the empty one just created and must provide
            ' the codditt and strMsg columns filled below.
            dtpDocRic = oCleComm.CreaDynasetAlert

            dtpDocRic.Rows.Add(dtpDocRic.NewRow())
            dtpDocRic.Rows(0).Item("codditt") = strDittaCorrente  '-NOME DELLA DITTA DI LAVORO
            strApp = ""
            strTipoDoc = dttET.Rows(0).Item("et_tipork").ToString
            ' Types without a Case here leave strApp empty, so the message then starts with the
            ' number text.
            Select Case strTipoDoc
                Case "A"
                    strApp = oApp.Tr(Me, 130586171790040181, "Fattura Immediata Emessa")
                Case "B"
                    strApp = oApp.Tr(Me, 130586171806763255, "D.D.T. Emesso")
                Case "C"
                    strApp = oApp.Tr(Me, 130586171822471627, "Corrispettivo Emesso")
                Case "E"
                    strApp = oApp.Tr(Me, 130586171837399459, "Nota di Addebito Emessa")
                Case "F"
                    strApp = oApp.Tr(Me, 130586171852171183, "Ricevuta Fiscale Emessa")
                Case "I"
                    strApp = oApp.Tr(Me, 130586171866942907, "Riemissione Ricevuta Fiscale")
                Case "J"
                    strApp = oApp.Tr(Me, 130586171881129235, "Nota di Accredito Ricevuta")
                Case "L"
                    strApp = oApp.Tr(Me, 130586171895900959, "Fattura Immediata Ricevuta")
                Case "M"
                    strApp = oApp.Tr(Me, 130586171910672683, "D.D.T. Ricevuto")
                Case "N"
                    strApp = oApp.Tr(Me, 130586171924819975, "Nota Accredito Emessa")
                Case "S"
                    strApp = oApp.Tr(Me, 130586171939513647, "Fattura/Ricevuta Fiscale Emessa")
                Case "T"
                    strApp = oApp.Tr(Me, 130586171956002559, "Carico da Produzuzione")
            End Select

            ' Document number, series and date are passed to Tr as pipe-separated pieces; for
            ' example, number 15 with series "A" gives "15/A", and a blank series gives just "15"
            ' with no slash.
            strApp = strApp & oApp.Tr(Me, 130586178180037684, " N°|" & dttET.Rows(0).Item("et_numdoc").ToString & IIf(dttET.Rows(0).Item("et_serie").ToString.Trim <> "", "/", "").ToString & dttET.Rows(0).Item("et_serie").ToString.Trim & "| del |" & NTSCDate(dttET.Rows(0).Item("et_datdoc")).ToShortDateString & "|" & vbCrLf & "con prezzi, al netto dei SOLI sconti di riga," & vbCrLf & "diversi da Ordine Fornitore." & vbCrLf & "Righe trovate:" & vbCrLf)

            For nRow = 0 To dtgRigheDoc.Rows.Count - 1
                datRigaORD = dtgRigheDoc.Rows(nRow)
                ' Each row is appended straight after the previous one, without a line break, and
                ' both prices are formatted with oApp.FormatPrzUn.
                strApp = strApp & oApp.Tr(Me, 130586178543478345, " . Riga: '|" & NTSCStr(datRigaORD.Item("mm_riga")) & "|', articolo: '|" & NTSCStr(datRigaORD.Item("mm_codart")) & "|'" & IIf(NTSCStr(datRigaORD.Item("mm_descr")).Trim <> "", " - ", "").ToString & NTSCStr(datRigaORD.Item("mm_descr")).Trim & "|, prezzo documento: |" & Format(NTSCDec(datRigaORD.Item("PrezzoDoc")), oApp.FormatPrzUn) & "| <--> prezzo ordine: |" & Format(NTSCDec(datRigaORD.Item("PrezzoOrd")), oApp.FormatPrzUn) & "|")
                datRigaORD = Nothing
            Next nRow
            dtgRigheDoc.Clear()
            dtgRigheDoc.Dispose()

            dtpDocRic.Rows(0).Item("strMsg") = strApp
            ' Commits the added row before the table is handed to the alert generator.
            dtpDocRic.AcceptChanges()

            ' The table is cleared and disposed right after this call, so Verifica_Genera_Alert
            ' must finish reading it before returning.
            oCleComm.Verifica_Genera_Alert(2, strDittaCorrente, "BSVEBOLL", 3, 0, dtpDocRic)
            dtpDocRic.Clear()
            dtpDocRic.Dispose()

            AlertConfrontoPrezzi = True
            Exit Try
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

    ''' <summary>
    ''' Returns the data layer's answer for this type, year and series; if the error is reported but
    ''' not rethrown, the function yields False.
    ''' </summary>
    Public Overridable Function IsFatturaFigurativa(ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String) As Boolean
        Try
            Return oCldBoll.IsFatturaFigurativa(strDittaCorrente, strTipork, nAnno, strSerie)
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, , oApp.InfoError))
            Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, , oApp.InfoError)))
        End Try
    End Function

End Class
