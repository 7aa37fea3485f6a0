Imports SytaVan

''' <summary>
''' Advances, fiscal receipts and takings brought into a new invoice as the host does it: the host
''' runs the filter that the entity gives (GetWhereHltmAcconti, GetWhereHlri,
''' GetWhereHltmFatturaFigurativa) as the WHERE of its query on testmag, and hands the rows picked
''' to ImportaAcconti, ImportaRicevuteFiscali, ImportaCorrispettivoInFatFigurativa.
''' </summary>
Public Class AccontiTests

    ''' <summary>
    ''' Every row inserted and every document opened uses DITTA and ANNO, so the saved documents and
    ''' the new invoice share the same company and year.
    ''' </summary>
    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024
    ''' <summary>
    ''' CONTO is the customer of every saved document and of every invoice NuovaFattura opens, so
    ''' the host's searches run against documents of the same customer as the invoice.
    ''' </summary>
    Private Const CONTO As Integer = 1001

    ''' <summary>
    ''' Customer CONTO paying with code 5, article "D" of the reference rows, VAT code 22 (22%),
    ''' causale 1, invoices "A" numbered from 10 and the delivery types: 1 invoice that deducts
    ''' advances, 2 advance, 3 services.
    ''' </summary>
    Private Shared Sub InserisciTabelle(ByVal db As TestDb)
        ' The customer points at payment code 5, which the next insert defines.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, @p1, 'C', 'Cliente', 5)", DITTA, CONTO)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (5, 'Rimessa diretta', 3)")
        ' Article D carries VAT code 22, the same code as the saved rows and the tabciva entry;
        ' the advance test expects the deduction row to be written on article D.
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'D', 'Riferimento', 'PZ', 22)", DITTA)
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        ' tb_flacconto is 'E' on type 1 and 'S' on type 2; in the first test only the type-2
        ' document is listed as an advance, while the type-1 invoice is left out.
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf, tb_flacconto, tb_prestserv) VALUES (1, 'Fattura', 'E', 'N')")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf, tb_flacconto, tb_prestserv) VALUES (2, 'Acconto', 'S', 'N')")
        ' tb_prestserv 'S' marks type 3 as services; the receipt test shows a type-3 receipt left
        ' out of an invoice of type 1.
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf, tb_flacconto, tb_prestserv) VALUES (3, 'Servizi', 'N', 'S')")
        ' Causale 1 is the one NuovaFattura puts on every new invoice.
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (1, 'Vendita', 'S', -1)")
        ' Numbering of documents "A", blank series, year ANNO stands at 9; the figurative test
        ' reads invoice number 10 back from the taking, one past this progressive.
        db.Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, 'A', ' ', @p1, 9)", DITTA, ANNO)
    End Sub

    ''' <summary>A saved document of CONTO with one row of value dValore (counterpart 40, VAT 22).</summary>
    Private Shared Sub InserisciDocumento(ByVal db As TestDb, ByVal strTipork As String, ByVal lNumdoc As Integer, ByVal dtDatdoc As Date,
                                          ByVal nTipobf As Integer, ByVal dValore As Decimal)
        ' Each header defaults to CUP 'CUP1' and tm_flfatt 'N'; the receipt test changes one
        ' receipt's CUP afterwards instead of adding a parameter here.
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_conto, tm_tipobf, tm_scorpo, tm_valuta, tm_codiva_1, tm_cup, tm_flfatt)" &
                  " VALUES (@p0, @p1, @p2, ' ', @p3, @p4, @p5, @p6, 'N', 0, 22, 'CUP1', 'N')", DITTA, strTipork, ANNO, lNumdoc, dtDatdoc, CONTO, nTipobf)
        ' The single row uses article 'SERV', which InserisciTabelle does not define, with price
        ' and value both dValore and counterpart 40. The advance test expects -100 and counterpart
        ' 40 on the deduction row built from an advance of 100.
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_prezzo, mm_valore, mm_codiva, mm_controp, mm_flstat)" &
                  " VALUES (@p0, @p1, @p2, ' ', @p3, 1, 'SERV', 1, @p4, @p4, 22, 40, 'N')", DITTA, strTipork, ANNO, lNumdoc, dValore)
    End Sub

    ''' <summary>
    ''' A new invoice of type strTipork for CONTO dated 01/03/ANNO, delivery type nTipobf, causale 1,
    ''' warehouse 1, as the host opens it.
    ''' </summary>
    Private Shared Function NuovaFattura(ByVal db As TestDb, ByVal strTipork As String, ByVal nTipobf As Integer) As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Dim ds As New DataSet
        ' ApriDoc with True and number 0 opens the entity for a new document; NuovoDocumento then
        ' creates it with the number LegNuma reads for the type, blank series and year.
        Assert.True(oCleBoll.ApriDoc(DITTA, True, strTipork, ANNO, " ", 0, ds))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, strTipork, ANNO, " ", oCleBoll.LegNuma(strTipork, " ", ANNO)))
        ' Header fields are written on dttET.Rows(0) only after NuovoDocumento. The date 01/03
        ' falls after the January advances and before the April one, and the advance filter test
        ' relies on that gap.
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        oCleBoll.dttET.Rows(0)("et_conto") = CONTO
        oCleBoll.dttET.Rows(0)("et_tipobf") = nTipobf
        oCleBoll.dttET.Rows(0)("et_scorpo") = "N"
        oCleBoll.dttET.Rows(0)("et_causale") = 1
        oCleBoll.dttET.Rows(0)("et_magaz") = 1
        Return oCleBoll
    End Function

    ''' <summary>The advances that the host's search lists for the invoice, with the residual it shows.</summary>
    Private Shared Function Acconti(ByVal oCleBoll As CLEVEBOLL) As DataTable
        ' The WHERE text from GetWhereHltmAcconti is appended as is, so it must be a complete
        ' condition over testmag. xx_accresiduo is a constant 100 for every listed row rather than
        ' a computed residual. The advance imported in the first test is also worth 100, so the
        ' expected price of -100 agrees with either source.
        Return oCleBoll.oCldBoll.OpenRecordset("SELECT testmag.tm_tipork, testmag.tm_anno, testmag.tm_serie, testmag.tm_numdoc, testmag.tm_datdoc," &
                                               " testmag.tm_codiva_1, testmag.tm_valuta, 100.0 AS xx_accresiduo, 0.0 AS xx_accresiduov" &
                                               " FROM testmag WHERE " & oCleBoll.GetWhereHltmAcconti())
    End Function

    <Fact>
    Public Sub ImportaAcconti_LaFatturaDetraeLAccontoConIlRiferimento()
        Using db As New TestDb
            InserisciTabelle(db)
            ' Advance number 1, type 2, dated 10 January, worth 100, is the only document expected
            ' in the list.
            InserisciDocumento(db, "A", 1, New Date(ANNO, 1, 10), 2, 100)
            ' Neither an ordinary invoice nor an advance dated after the invoice is listed.
            InserisciDocumento(db, "A", 2, New Date(ANNO, 1, 20), 1, 300)
            ' Number 3 is also an advance, but it is dated 1 April, after the invoice's 1 March.
            InserisciDocumento(db, "A", 3, New Date(ANNO, 4, 1), 2, 100)
            ' The invoice is of type 1, the delivery type that deducts advances.
            Dim oCleBoll As CLEVEBOLL = NuovaFattura(db, "A", 1)

            Dim dttAcconti As DataTable = Acconti(oCleBoll)
            ' Number 2 is left out by its type and number 3 by its date, so only [1] remains.
            Assert.Equal({1}, dttAcconti.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tm_numdoc"))).ToArray())
            ' ImportaAcconti appends body rows to dttEC from the rows of the list it is given.
            Assert.True(oCleBoll.ImportaAcconti(dttAcconti))

            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(0)
            Assert.Equal("D", CStr(dtrRiga("ec_codart")))
            ' The description carries the advance's number and its date in dd/MM/yyyy form.
            Assert.Equal("Rif. Fattura acc. 1 del 10/01/2024", CStr(dtrRiga("ec_descr")))
            ' The price is negative, so the row takes the advance off the invoice total.
            Assert.Equal(-100D, CDec(dtrRiga("ec_prezzo")))
            Assert.Equal(40, CInt(dtrRiga("ec_controp")))
            ' ec_actipo, ec_acanno, ec_acserie and ec_acnum point back to the advance. The
            ' used-advance test shows that saved rows carrying these references are what remove an
            ' advance from later searches.
            Assert.Equal({"A", ANNO.ToString, " ", "1"}, {CStr(dtrRiga("ec_actipo")), CStr(dtrRiga("ec_acanno")), CStr(dtrRiga("ec_acserie")), CStr(dtrRiga("ec_acnum"))})
            ' Once the invoice is saved the advance is used up: the next invoice's search lists nothing.
            oCleBoll.bAccontiVerificati = True
            ' "N" saves the invoice as a new document. The messages collected are joined into the
            ' failure text, so a refusal shows its reason.
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" // ", db.Messaggi))
            ' The saved deduction of -100 on advance 1 uses up its whole value, so a fresh type-1
            ' invoice finds nothing.
            Assert.Equal(0, Acconti(NuovaFattura(db, "A", 1)).Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub FatturaDAcconto_DueContropartiteRifiutata_FatturaSalvataConIlCastelletto()
        Using db As New TestDb
            InserisciTabelle(db)
            ' The invoice is of type 2, an advance document.
            Dim oCleBoll As CLEVEBOLL = NuovaFattura(db, "A", 2)
            ' The three rows have counterparts 40, 41 and 40, worth 100, 30 and 20.
            For Each aRiga As Integer() In {New Integer() {40, 100}, New Integer() {41, 30}, New Integer() {40, 20}}
                ' Each row is appended at the end of dttEC. Its counterpart is then set on that
                ' last row and confirmed with RecordSalva before the next one, as the host's grid
                ' does.
                oCleBoll.AggiungiRigaCorpo(False, "D", 0, 1, 0, aRiga(1))
                oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = aRiga(0)
                Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
            Next

            ' Two distinct counterparts, 40 and 41, break the one-counterpart rule for advance
            ' documents, so the save is refused.
            Assert.False(oCleBoll.SalvaDocumento("N"))
            Assert.Contains("Per documenti di acconto è ammesso un solo codice contropartita.", db.Messaggi)

            ' Switching the delivery type to 1 lifts that rule. bAccontiVerificati is then set, as
            ' in the first test, before saving again.
            oCleBoll.dttET.Rows(0)("et_tipobf") = 1
            oCleBoll.bAccontiVerificati = True
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" // ", db.Messaggi))
            ' The summary in testmagc totals by counterpart: 40 gets 100 + 20 = 120 and 41 gets
            ' 30. Here 40 fills the first slot and the third slot stays 0.
            Assert.Equal("40 120 41 30 0", CStr(db.Valore("SELECT tm_ccontr_1 || ' ' || tm_impcont_1 || ' ' || tm_ccontr_2 || ' ' || tm_impcont_2 || ' ' || tm_ccontr_3 FROM testmagc")))
        End Using
    End Sub

    <Fact>
    Public Sub AccontoGiaUsato_NonCompareTraGliAcconti()
        Using db As New TestDb
            InserisciTabelle(db)
            ' Advances 1 and 4 are both worth 100.
            InserisciDocumento(db, "A", 1, New Date(ANNO, 1, 10), 2, 100)
            InserisciDocumento(db, "A", 4, New Date(ANNO, 1, 11), 2, 100)
            ' Invoice 2 deducted all of advance 1, invoice 3 half of advance 4.
            InserisciDocumento(db, "A", 2, New Date(ANNO, 2, 1), 1, 300)
            InserisciDocumento(db, "A", 3, New Date(ANNO, 2, 2), 1, 300)
            ' Row 2 of invoice 2 deducts -100 referring to advance 1, which leaves it nothing.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_valore, mm_actipo, mm_acanno, mm_acserie, mm_acnum)" &
                      " VALUES (@p0, 'A', @p1, ' ', 2, 2, 'D', -100, 'A', @p1, ' ', 1)", DITTA, ANNO)
            ' Row 2 of invoice 3 deducts only -50 from advance 4, which leaves a residual of 50.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_valore, mm_actipo, mm_acanno, mm_acserie, mm_acnum)" &
                      " VALUES (@p0, 'A', @p1, ' ', 3, 2, 'D', -50, 'A', @p1, ' ', 4)", DITTA, ANNO)
            Dim oCleBoll As CLEVEBOLL = NuovaFattura(db, "A", 1)

            ' Only advance 4, with 50 still to deduct, is listed.
            Assert.Equal({4}, Acconti(oCleBoll).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("tm_numdoc"))).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub ImportaRicevuteFiscali_LaRicevutaEntraNellaFatturaConIlRiferimento()
        Using db As New TestDb
            InserisciTabelle(db)
            ' Receipt 5 is for goods (type 1), worth 50, with the default CUP1.
            InserisciDocumento(db, "F", 5, New Date(ANNO, 1, 15), 1, 50)
            ' A receipt for services does not go into an invoice for goods.
            InserisciDocumento(db, "F", 6, New Date(ANNO, 1, 16), 3, 70)
            ' Behind the first, a receipt with another CUP is refused; the one after it still enters.
            InserisciDocumento(db, "F", 7, New Date(ANNO, 1, 17), 1, 60)
            ' The update matches on number only, which is unique in this test's data.
            db.Esegui("UPDATE testmag SET tm_cup = 'CUP2' WHERE tm_numdoc = 7")
            InserisciDocumento(db, "F", 8, New Date(ANNO, 1, 18), 1, 80)
            ' The invoice is of type "I", opened with delivery type 1 (goods).
            Dim oCleBoll As CLEVEBOLL = NuovaFattura(db, "I", 1)

            ' The host's search: a row per receipt row, with its amount, VAT and counterpart.
            Dim dttRi As DataTable = oCleBoll.oCldBoll.OpenRecordset("SELECT testmag.tm_tipork, testmag.tm_anno, testmag.tm_serie, testmag.tm_numdoc, testmag.tm_datdoc," &
                " testmag.tm_cup, testmag.tm_cig, testmag.tm_riferimpa, testmag.tm_ultagg, movmag.mm_riga AS xx_riga, movmag.mm_valore AS xx_impdainc," &
                " 0.0 AS xx_valdainc, movmag.mm_codiva AS xx_codiva, movmag.mm_controp AS xx_ccontr_1" &
                " FROM testmag INNER JOIN movmag ON movmag.codditt = testmag.codditt AND movmag.mm_tipork = testmag.tm_tipork" &
                " AND movmag.mm_anno = testmag.tm_anno AND movmag.mm_serie = testmag.tm_serie AND movmag.mm_numdoc = testmag.tm_numdoc" &
                " WHERE " & oCleBoll.GetWhereHlri() & " ORDER BY testmag.tm_numdoc")
            ' Receipts 5, 7 and 8 each give one row; receipt 6 is left out because its delivery
            ' type is services.
            Assert.Equal(3, dttRi.Rows.Count)
            ' The rows are ordered by receipt number, so receipt 5 is met first.
            Assert.True(oCleBoll.ImportaRicevuteFiscali(dttRi))
            ' ec_prnum holds the receipt number of each imported row.
            Assert.Equal({"5", "8"}, oCleBoll.dttEC.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ec_prnum"))).ToArray())
            ' The refusal message names the CUP that did not match.
            Assert.Contains(db.Messaggi, Function(m) m.Contains("CUP2"))

            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(0)
            ' The description carries the receipt's number and its date in dd/MM/yyyy form.
            Assert.Equal("Riem. Ric. fisc. 5 del 15/01/2024", CStr(dtrRiga("ec_descr")))
            ' The price is the receipt row's value, taken from xx_impdainc.
            Assert.Equal(50D, CDec(dtrRiga("ec_prezzo")))
            ' ec_prtipo, ec_prnum and ec_prriga point back to the receipt's type, number and row.
            Assert.Equal({"F", "5", "1"}, {CStr(dtrRiga("ec_prtipo")), CStr(dtrRiga("ec_prnum")), CStr(dtrRiga("ec_prriga"))})
            ' The header takes CUP1 from the first receipt imported, and the later receipt with
            ' CUP2 fails to match it.
            Assert.Equal("CUP1", CStr(oCleBoll.dttET.Rows(0)("et_cup")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportaCorrispettivo_UnaRigaPerAliquotaNellaFatturaFigurativa_SalvataLoSegnaFatturato()
        Using db As New TestDb
            InserisciTabelle(db)
            ' A second VAT code, 10 at 10%, lets the taking hold two rates.
            db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (10, 'Iva 10%', 10)")
            ' Invoices "A" are figurative, with causale 2 that moves no stock.
            db.Esegui("UPDATE tabnuma SET tb_fattfigur = 'S'")
            ' Causale 2 differs from causale 1 only in tb_esist, 0 against -1.
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (2, 'Figurativa', 'S', 0)")
            ' The taking 'C' number 3 has two VAT slots: 22 with 100 taxable and 22 tax, and 10
            ' with 10 taxable and 1 tax. Its total of 133 = 100 + 22 + 10 + 1 is paid in full.
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_conto, tm_scorpo, tm_flfatt, tm_magaz," &
                      " tm_codiva_1, tm_imponib_1, tm_imposta_1, tm_codiva_2, tm_imponib_2, tm_imposta_2, tm_totdoc, tm_pagato)" &
                      " VALUES (@p0, 'C', @p1, ' ', 3, @p2, @p3, 'N', 'N', 1, 22, 100, 22, 10, 10, 1, 133, 133)", DITTA, ANNO, New Date(ANNO, 2, 3), CONTO)
            ' testmagc holds the till receipt number 7 and its date, which reappear in the row
            ' descriptions.
            db.Esegui("INSERT INTO testmagc (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_numsco, tm_datsco) VALUES (@p0, 'C', @p1, ' ', 3, 7, @p2)",
                      DITTA, ANNO, New Date(ANNO, 2, 3))
            ' A taking already invoiced is not listed.
            db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_datdoc, tm_conto, tm_scorpo, tm_flfatt) VALUES (@p0, 'C', @p1, ' ', 4, @p2, @p3, 'N', 'S')",
                      DITTA, ANNO, New Date(ANNO, 2, 4), CONTO)
            Dim oCleBoll As CLEVEBOLL = NuovaFattura(db, "A", 1)
            ' The causale is switched after NuovaFattura, which always sets 1.
            oCleBoll.dttET.Rows(0)("et_causale") = 2

            Dim dttCorr As DataTable = oCleBoll.oCldBoll.OpenRecordset("SELECT * FROM testmag WHERE " & oCleBoll.GetWhereHltmFatturaFigurativa())
            ' Taking 4 is already marked invoiced, so only taking 3 is listed.
            Assert.Equal(1, dttCorr.Rows.Count)
            Assert.True(oCleBoll.ImportaCorrispettivoInFatFigurativa(dttCorr))

            Dim aRighe() As DataRow = oCleBoll.dttEC.Select("", "ec_riga")
            ' Both rows carry the same reference to receipt 7 and its date.
            Assert.Equal({"Rif. scontrino n.7 del 03/02/2024", "Rif. scontrino n.7 del 03/02/2024"}, aRighe.Select(Function(r) CStr(r("ec_descr"))).ToArray())
            ' There is one row per VAT slot of the taking, in slot order: 22, then 10.
            Assert.Equal({22, 10}, aRighe.Select(Function(r) CInt(r("ec_codiva"))).ToArray())
            ' Each row's price is its slot's taxable amount, without the tax.
            Assert.Equal({100D, 10D}, aRighe.Select(Function(r) CDec(r("ec_prezzo"))).ToArray())
            ' The taking was paid at the till: the invoice is paid for its whole total.
            Assert.Equal(133D, CDec(oCleBoll.dttET.Rows(0)("et_pagato")))

            ' Saved (on counterpart 40), the invoice marks the taking invoiced by it: no longer listed,
            ' and refused by a second invoice; deleting the invoice lists it again.
            For i As Integer = 0 To aRighe.Length - 1
                ' The counterpart is set on each row and each row is confirmed before saving; the
                ' invoice is saved on counterpart 40.
                aRighe(i)("ec_controp") = 40
                Assert.True(oCleBoll.RecordSalva(i, False))
            Next
            ' Saving writes the invoice reference into the taking's header.
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" // ", db.Messaggi))
            Dim oSeconda As CLEVEBOLL = NuovaFattura(db, "A", 1)
            ' A second invoice's filter no longer lists the taking.
            Assert.Equal(0, oSeconda.oCldBoll.OpenRecordset("SELECT * FROM testmag WHERE " & oSeconda.GetWhereHltmFatturaFigurativa()).Rows.Count)
            ' Fed the taking directly, the import still returns True but adds no row and warns
            ' instead.
            Assert.True(oSeconda.ImportaCorrispettivoInFatFigurativa(oSeconda.oCldBoll.OpenRecordset("SELECT * FROM testmag WHERE tm_tipork = 'C' AND tm_numdoc = 3")))
            Assert.Equal(0, oSeconda.dttEC.Rows.Count)
            Assert.Contains(db.Messaggi, Function(m) m.Contains("risulta già fatturato"))
            ' The taking's header holds invoice type A, year 2024, the blank series, number 10 and
            ' the invoice date, concatenated here with spaces.
            Assert.Equal("A2024 10 2024-03-01", db.Valore("SELECT tm_tiporkfat || tm_annfat || tm_alffat || tm_numfat || ' ' || date(tm_datfat) FROM testmag WHERE tm_tipork = 'C' AND tm_numdoc = 3").ToString)
            ' "D" deletes the saved invoice.
            Assert.True(oCleBoll.SalvaDocumento("D"), String.Join(" // ", db.Messaggi))
            ' After the deletion the taking is listed again, so deleting the invoice clears its
            ' mark on the taking.
            Assert.Equal(1, oSeconda.oCldBoll.OpenRecordset("SELECT * FROM testmag WHERE " & oSeconda.GetWhereHltmFatturaFigurativa()).Rows.Count)
        End Using
    End Sub

End Class
