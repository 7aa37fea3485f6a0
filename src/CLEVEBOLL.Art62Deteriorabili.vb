' Splits a delivery document whose rows mix deteriorable and non-deteriorable articles, for
' customers that have a separate payment code for deteriorable goods. SpezzaDocArt62 classifies
' the rows, asks the user, and moves the deteriorable rows with their linked CORPOTC and MOVMATR
' rows into the shared dataset dsNewDocArt62. It then recomputes the remaining document and splits
' the discount between the two documents. GeneraDocumentoArticoliDeteriorabili must run
' afterwards. It creates the new document from the saved header and the moved rows, applies the
' deteriorable payment code and saves. DecodificaTipoDocumento separately turns a document-type
' letter into its description.
Option Strict Off
Option Explicit On

Imports System.ComponentModel.ToolboxItemAttribute
Imports Microsoft.VisualBasic.Compatibility
Imports System.Data.SqlClient

Imports SytaVan.CLN__STD
Imports SytaVan.CLN__STR
Imports SytaVan.CLE__APP
Imports SytaVan.CLE__CNT

Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' The result means different things by case. For a new document it is True only after the
    ''' deteriorable rows have been moved into dsNewDocArt62. For an opened document it is True
    ''' unless the user answers NO.
    ''' </summary>
    Public Overridable Function SpezzaDocArt62() As Boolean
        '----------------------
        'Verifica se il documento contiene articoli deteriorabili insieme ad articoli non deteriorabili,
        'e chiede se spezzare il documento.
        '----------------------
        Dim dttArticoli As New DataTable
        ' These accumulate ec_valore by the article's ar_deterior flag. dTotDoc receives rows
        ' whose flag is neither "S" nor "N".
        Dim dValoreDeterior As Decimal = 0
        Dim dValoreNonDeterior As Decimal = 0
        Dim dTotDoc As Decimal

        Try

            ' The check goes on only for a document that is issued (bDocEmesso) and not an order
            ' (BORDINI false). Every early exit returns Not bNew: True for an opened document,
            ' False for a new one.
            If Not (Not BORDINI AndAlso Me.bDocEmesso) Then
                Return Not bNew
            End If

            ' If either payment code on the header is a cash code, no split is considered.
            If VerificaCodicePagamentoContanti(CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_codpaga"))) Then
                Return Not bNew
            End If

            If VerificaCodicePagamentoContanti(CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_codpaga2"))) Then
                Return Not bNew
            End If

            Dim dttAN As New DataTable

            ' This loads the customer record into dttAN. Row 0 is read below, so the lookup is
            ' expected to find the customer.
            Me.oCldBoll.ValCodiceDb(CLN__STD.NTSCStr(Me.dttET.Rows(0)("et_conto")), Me.strDittaCorrente, _
                                    "ANAGRA", "N", , dttAN)

            ' A split only makes sense when the customer has a nonzero deteriorable payment code
            ' that differs from the normal one.
            If Not (CLN__STD.NTSCInt(dttAN.Rows(0)("an_codpag")) <> CLN__STD.NTSCInt(dttAN.Rows(0)("an_codpagadet")) AndAlso _
                        CLN__STD.NTSCInt(dttAN.Rows(0)("an_codpagadet")) <> 0) Then
                Return Not bNew
            End If

            Dim strDeteriorabile As String


            For Each drEC As DataRow In dttEC.Rows

                ' A failed article lookup returns False whether the document is new or opened.
                If Not Me.oCldBoll.ValCodiceDb(CLN__STD.NTSCStr(drEC("ec_codart")), strDittaCorrente, "ARTICO", "S", , dttArticoli) Then
                    Return False
                End If

                strDeteriorabile = CLN__STD.NTSCStr(dttArticoli.Rows(0)("ar_deterior"))

                'se deteriorabile
                Select Case strDeteriorabile

                    Case "S"

                        dValoreDeterior += CLN__STD.NTSCDec(drEC("ec_valore"))

                    Case "N"
                        dValoreNonDeterior += CLN__STD.NTSCDec(drEC("ec_valore"))

                    Case Else

                        dTotDoc += CLN__STD.NTSCDec(drEC("ec_valore"))

                End Select

            Next

            ' Both groups must have a nonzero total. With deteriorable 120 and non-deteriorable 0
            ' there is nothing to split, and rows whose values sum to zero count as absent.
            If dValoreDeterior = 0 OrElse dValoreNonDeterior = 0 Then
                Return Not bNew
            End If

            If bNew Then

                Dim evntNuovo As New NTSEventArgs("MSG_YESNO", _
                                                 Me.oApp.Tr(Me, 130952584022259478, _
                                                            "Attenzione!" & vbCrLf & _
                                                            "Questo nuovo documento contiene " & _
                                                            "prodotti alimentario deteriorabili (valore merce " & dValoreDeterior.ToString(oApp.FormatImporti) & ")" & vbCrLf & _
                                                            "insieme a prodotti alimentari non deteriorabili (valore merce " & dValoreNonDeterior.ToString(oApp.FormatImporti) & ")." & vbCrLf & _
                                                            "Spezzare il documento?"))
                Me.ThrowRemoteEvent(evntNuovo)

                ' When the user answers NO, the new document stays whole and is not split.
                If evntNuovo.RetValue = "NO" Then
                    Return False
                End If

            Else

                ' An opened document only gets a warning and returns here, so the row-moving code
                ' below runs only for new documents.
                Dim evntAperto As New NTSEventArgs("MSG_YESNO", _
                                                 Me.oApp.Tr(Me, 130952584022259479, _
                                                            "Attenzione! " & _
                                                            "Questo documento aperto contiene " & _
                                                            "prodotti alimentario deteriorabili (valore merce " & dValoreDeterior.ToString(oApp.FormatImporti) & ")" & _
                                                            "insieme a prodotti alimentari non deteriorabili (valore merce " & dValoreNonDeterior.ToString(oApp.FormatImporti) & ")." & vbCrLf & _
                                                            "Procedere comunque?"))
                Me.ThrowRemoteEvent(evntAperto)

                Return Not (evntAperto.RetValue = "NO")

            End If

            Dim drCorpo As DataRow
            Dim drCorpoTC As DataRow
            Dim drMovMatr As DataRow

            ' dsNewDocArt62 is the state handed to GeneraDocumentoArticoliDeteriorabili. Clone
            ' copies the schema only, and the tables are later addressed by the names CORPO,
            ' CORPOTC and MOVMATR.
            dsNewDocArt62 = New DataSet


            dsNewDocArt62.Tables.Add(Me.dttEC.Clone)

            If Not Me.dttECTC Is Nothing Then
                dsNewDocArt62.Tables.Add(Me.dttECTC.Clone)
            End If

            If Not Me.dttMOVMATR Is Nothing Then
                dsNewDocArt62.Tables.Add(Me.dttMOVMATR.Clone)
            End If


            ' The loop walks backwards so that deleting the current row cannot shift the index of
            ' rows still to be visited.
            For nR As Integer = Me.dttEC.Rows.Count - 1 To 0 Step -1

                drCorpo = dttEC.Rows(nR)

                If Not Me.oCldBoll.ValCodiceDb(CLN__STD.NTSCStr(drCorpo("ec_codart")), strDittaCorrente, _
                                            "ARTICO", "S", , dttArticoli) Then
                    Return False
                End If

                ' Only rows flagged "S" move. Non-deteriorable rows and rows with any other flag
                ' stay in the current document.
                If CLN__STD.NTSCStr(dttArticoli.Rows(0)("ar_deterior")) = "S" Then

                    'copio la riga nel nuovo documento...

                    Me.dsNewDocArt62.Tables("CORPO").Rows.Add(drCorpo.ItemArray)

                    'idem per i corpi tc

                    If Not Me.dttECTC Is Nothing Then

                        ' Child rows are matched on the body row number. Their values are copied
                        ' through ItemArray before the source row is deleted.
                        For Each drCorpoTC In Me.dttECTC.Select("ec_riga = " & CLN__STD.NTSCInt(drCorpo("ec_riga")))
                            Me.dsNewDocArt62.Tables("CORPOTC").Rows.Add(drCorpoTC.ItemArray)
                            drCorpoTC.Delete()
                        Next

                    End If

                    'e per i movmatr

                    If Not Me.dttMOVMATR Is Nothing Then

                        ' Serial-number movements follow their body row by mma_riga in the same
                        ' way.
                        For Each drMovMatr In Me.dttMOVMATR.Select("mma_riga = " & CLN__STD.NTSCInt(drCorpo("ec_riga")))
                            Me.dsNewDocArt62.Tables("MOVMATR").Rows.Add(drMovMatr.ItemArray)
                            drMovMatr.Delete()
                        Next

                    End If

                    'cancello la riga dal vecchio
                    drCorpo.Delete()

                End If

                drCorpo = Nothing

            Next

            ' AcceptChanges drops the rows marked deleted and clears the row states of each table.
            Me.dttEC.AcceptChanges()
            If Not Me.dttECTC Is Nothing Then
                Me.dttECTC.AcceptChanges()
            End If

            If Not Me.dttMOVMATR Is Nothing Then
                Me.dttMOVMATR.AcceptChanges()
            End If

            ' Totals and payment terms are recomputed for the rows that remain, with the
            ' recalculation flag reset first.
            Me.CalcolaTotali()
            bCodicePagamentoRicalcolato = False
            Me.CambiaFormaDiPagamento(False)

            ' This computes the discount left over for the new document. Example: et_abbuono 50,
            ' et_totdoc 1000, et_totomag 980 gives 50 - 20 = 30 for the new document, and the old
            ' document's abbuono becomes 20. With abbuono 10 the result is -10, so it is set to 0
            ' and the old abbuono is left as it was.
            Me.dDeteriorResiduoAbbuono = CLN__STD.NTSCDec(Me.dttET.Rows(0)("et_abbuono")) - (CLN__STD.NTSCDec(Me.dttET.Rows(0)("et_totdoc")) - CLN__STD.NTSCDec(Me.dttET.Rows(0)("et_totomag")))
            If Me.dDeteriorResiduoAbbuono < 0 Then
                Me.dDeteriorResiduoAbbuono = 0
            Else
                'questo abbuono va detratto dal vecchio documento, ad un attimo dall'esecuzione della salvadoc del nuovo...
                Me.dttET.Rows(0)("et_abbuono") = CLN__STD.NTSCDec(Me.dttET.Rows(0)("et_totdoc")) - CLN__STD.NTSCDec(Me.dttET.Rows(0)("et_totomag"))
            End If

            Return True

        Catch myex As Exception

            ' The error is either rethrown wrapped or sent as a remote event. In the second case
            ' the function ends without a Return and yields False.
            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(myex, Me, , Me.oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(myex, Me, , Me.oApp.InfoError)))
            End If

        End Try

    End Function

    ''' <summary>
    ''' This uses the rows that SpezzaDocArt62 left in dsNewDocArt62 and the abbuono residue it
    ''' stored. It then saves them as a new document of the same type, series and year.
    ''' </summary>
    Public Overridable Function GeneraDocumentoArticoliDeteriorabili() As Boolean

        ' These locals shadow the fields of the same name. They are copies of the header taken
        ' before NuovoDocumento resets the fields, so the old header can be restored afterwards.
        Dim dttET As DataTable = Me.dttET.Copy
        Dim dttETC As DataTable = Me.dttETC.Copy
        Dim nNumDoc As Integer
        Dim dttAN As DataTable
        Dim drHDR As DataRow
        Dim drDetail As DataRow
        Dim drDetailTC As DataRow

        Try

            ' With no split requested, or no moved rows, there is nothing to generate and the
            ' result is True.
            If Not Me.bSpezzaDocArt62Deterior OrElse Me.dsNewDocArt62 Is Nothing OrElse Me.dsNewDocArt62.Tables("CORPO").Rows.Count = 0 Then
                Return True
            End If

            drHDR = dttET.Rows(0)

            ' LegNuma supplies a number from the type, series and year, and that number is passed
            ' to NuovoDocumento.
            Dim lNumDoc As Integer = Me.LegNuma(CLN__STD.NTSCStr(drHDR("et_tipork")), CLN__STD.NTSCStr(drHDR("et_serie")), CLN__STD.NTSCInt(drHDR("et_anno")))
            NuovoDocumento(CLN__STD.NTSCStr(drHDR("codditt")), CLN__STD.NTSCStr(drHDR("et_tipork")), CLN__STD.NTSCInt(drHDR("et_anno")), CLN__STD.NTSCStr(drHDR("et_serie")), lNumDoc)
            drHDR = Nothing

            ' The number is read back from the fields once NuovoDocumento has filled them.
            nNumDoc = CLN__STD.NTSCInt(Me.dttET.Rows(0)("et_numdoc"))

            'ripristino la situazione di partenza
            RemoveHandler Me.dttET.ColumnChanging, AddressOf Me.BeforeColUpdate_TESTA
            ' The column-change handlers are detached so that copying the header back does not
            ' fire their logic. They are reattached right after the copy.
            RemoveHandler Me.dttET.ColumnChanged, AddressOf Me.AfterColUpdate_TESTA

            RemoveHandler Me.dttETC.ColumnChanging, AddressOf Me.BeforeColUpdate_TESTAC
            RemoveHandler Me.dttETC.ColumnChanged, AddressOf Me.AfterColUpdate_TESTAC

            ' Every header column is restored from the copy except the document number, so the new
            ' document gets the old header with its own number.
            For Each drTest As DataColumn In Me.dttET.Columns
                If drTest.ColumnName = "et_numdoc" Then
                    Continue For
                End If

                Me.dttET.Rows(0)(drTest.ColumnName) = dttET.Rows(0)(drTest.ColumnName)

            Next

            For Each drTestC As DataColumn In Me.dttETC.Columns
                ' The companion header table likewise keeps its own tm_numdoc.
                If drTestC.ColumnName = "tm_numdoc" Then
                    Continue For
                End If

                Me.dttETC.Rows(0)(drTestC.ColumnName) = dttETC.Rows(0)(drTestC.ColumnName)
            Next

            AddHandler Me.dttET.ColumnChanging, AddressOf Me.BeforeColUpdate_TESTA
            AddHandler Me.dttET.ColumnChanged, AddressOf Me.AfterColUpdate_TESTA

            AddHandler Me.dttETC.ColumnChanging, AddressOf Me.BeforeColUpdate_TESTAC
            AddHandler Me.dttETC.ColumnChanged, AddressOf Me.AfterColUpdate_TESTAC

            ' The discount residue computed in SpezzaDocArt62 goes onto the new header.
            Me.dttET.Rows(0)("et_abbuono") = Me.dDeteriorResiduoAbbuono

            Me.dttET.AcceptChanges()
            Me.dttETC.AcceptChanges()

            ' Each moved row is appended and re-stamped with the new document number.
            For Each drDetail In Me.dsNewDocArt62.Tables("CORPO").Rows
                Me.dttEC.Rows.Add(drDetail.ItemArray)
                Me.dttEC.Rows(Me.dttEC.Rows.Count - 1)("ec_numdoc") = nNumDoc
            Next

            Me.dttEC.AcceptChanges()

            If Not Me.dttECTC Is Nothing Then
                For Each drDetailTC In Me.dsNewDocArt62.Tables("CORPOTC").Rows
                    Me.dttECTC.Rows.Add(drDetailTC.ItemArray)
                    ' CORPOTC rows are stamped through their ec_numdoc column.
                    Me.dttECTC.Rows(Me.dttECTC.Rows.Count - 1)("ec_numdoc") = nNumDoc
                Next
                Me.dttECTC.AcceptChanges()
            End If

            Dim drMovMatr As DataRow
            If Not dttMOVMATR Is Nothing Then
                For Each drMovMatr In Me.dsNewDocArt62.Tables("MOVMATR").Rows
                    Me.dttMOVMATR.Rows.Add(drMovMatr.ItemArray)
                    Me.dttMOVMATR.Rows(Me.dttMOVMATR.Rows.Count - 1)("mma_numdoc") = nNumDoc
                Next
                Me.dttMOVMATR.AcceptChanges()
            End If

            'pulisco...
            Me.dsNewDocArt62 = Nothing

            Me.CalcolaTotali()

            'calcolo della rata...
            'controllo per prodotti deteriorabili

            dttAN = New DataTable

            ' The customer is read again so that the deteriorable payment code can replace
            ' et_codpaga when it is nonzero.
            Me.oCldBoll.ValCodiceDb(CLN__STD.NTSCStr(Me.dttET.Rows(0)("et_conto")), Me.strDittaCorrente, _
                                    "ANAGRA", "N", , dttAN)

            If CLN__STD.NTSCInt(dttAN.Rows(0)("an_codpagadet")) <> 0 Then
                Me.dttET.Rows(0)("et_codpaga") = CLN__STD.NTSCInt(dttAN.Rows(0)("an_codpagadet"))
            End If


            Me.bCodicePagamentoRicalcolato = False
            ' The payment recalculation runs here with True, whereas SpezzaDocArt62 calls it with
            ' False.
            Me.CambiaFormaDiPagamento(True)


            ' The new number is kept in lDeteriorNumDoc after the save path starts.
            Me.lDeteriorNumDoc = nNumDoc

            ' The outcome of SalvaDocumento("N") is the method's result.
            Return Me.SalvaDocumento("N")

        Catch myex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(myex, Me, , Me.oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(myex, Me, , Me.oApp.InfoError)))
            End If

        Finally
            Me.dsNewDocArt62 = Nothing

        End Try

    End Function

    ''' <summary>
    ''' This maps a one-letter document type to its Italian description. Any letter not listed,
    ''' including an empty string, yields an empty string.
    ''' </summary>
    Public Overridable Function DecodificaTipoDocumento(ByVal strTipork As String) As String

        Try

            Select Case strTipork

                Case "A" : Return "Fattura Immediata Emessa"
                Case "B" : Return "D.D.T. Emesso"
                Case "C" : Return "Corrispettivo Emesso"
                Case "E" : Return "Nota di Addebito Emessa"
                Case "F" : Return "Ricevuta Fiscale Emessa"
                Case "I" : Return "Riemissione Ricevuta Fiscale"
                Case "J" : Return "Nota di Accredito Ricevuta"
                Case "L" : Return "Fattura Immediata Ricevuta"
                Case "M" : Return "D.D.T. Ricevuto"
                Case "N" : Return "Nota di Accredito Emessa"
                Case "S" : Return "Fattura/Ricevuta Fiscale Emessa"
                Case "T" : Return "Carico da Produzione"
                Case "W" : Return "Nota di Prelievo"
                Case "Z" : Return "Bolla di Movimentazione Interna"
                Case Else : Return ""

            End Select

        Catch myex As Exception

            If CLN__STD.GestErrorCallThrow() Then
                Throw New NTSException(CLN__STD.GestError(myex, Me, , Me.oApp.InfoError))
            Else
                Me.ThrowRemoteEvent(New NTSEventArgs("", GestError(myex, Me, , Me.oApp.InfoError)))
                ' When the error is reported as an event rather than thrown, callers receive an
                ' empty description.
                Return ""
            End If

        End Try

    End Function

End Class
