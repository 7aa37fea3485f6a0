Imports SytaVan

''' <summary>
''' A delivery note saved, changed, deleted as the host does it (SalvaDocumento "N", "U", "D"), read
''' back from the database, and a save refused by a check that leaves the database as it was.
''' </summary>
Public Class SaveTests

    ''' <summary>
    ''' Every row the tests insert and every query that reads it back carries this company code, so
    ''' the entity, opened on the same code, finds the fixtures.
    ''' </summary>
    Private Const DITTA As String = "D1"
    ''' <summary>
    ''' Notes are opened and numbered in this year; NuovaNota dates them 1 March of it.
    ''' </summary>
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001 (payment 5), articles A1 and A2 at VAT 22%, causale 1, warehouse 1, delivery type 1, counterpart 1.</summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        ' The customer's payment code 5 matches the tabpaga row inserted next, so the header's
        ' payment resolves.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga) VALUES (5, 'Rimessa diretta')")
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        ' Causale 1 has tb_esist -1, the same sign as the 'Scarico' causale of the lot test, while
        ' 'Carico' there has 1.
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_esist) VALUES (1, 'Vendita', -1)")
        db.Esegui("INSERT INTO tabmaga (tb_codmaga, tb_desmaga) VALUES (1, 'Sede')")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        ' Counterpart 1, mapped here to account 4001, is the value SalvaNuovaNota and the other
        ' tests put in ec_controp of every row.
        db.Esegui("INSERT INTO tabcove (tb_codcove, tb_concove) VALUES (1, 4001)")
        ' Both articles carry VAT code 22, so a note made of them has a single VAT line, which is
        ' the one Nota reads through the _1 columns.
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A1', 'Articolo uno', 'PZ', 22)", DITTA)
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A2', 'Articolo due', 'PZ', 22)", DITTA)
    End Sub

    ''' <summary>A new note (strTipork) of 1 March for lConto, causale 1, warehouse 1, still without rows; its number.</summary>
    Private Shared Function NuovaNota(ByVal oCleBoll As CLEVEBOLL, Optional ByVal strTipork As String = "B", Optional ByVal lConto As Integer = 1001) As Integer
        ' ApriDoc with True and number 0 opens an empty document; it must precede NuovoDocumento,
        ' which builds the header row that the assignments below fill.
        Assert.True(oCleBoll.ApriDoc(DITTA, True, strTipork, ANNO, " ", 0, New DataSet))
        ' LegNuma only proposes the next number: two sessions asking before either saves get the
        ' same one, as DueSessioniConLoStessoNumero shows.
        Dim lNumdoc As Integer = oCleBoll.LegNuma(strTipork, " ", ANNO)
        Assert.True(oCleBoll.NuovoDocumento(DITTA, strTipork, ANNO, " ", lNumdoc))
        ' Header fields are written after NuovoDocumento because dttET row 0 exists only once it
        ' has run.
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        oCleBoll.dttET.Rows(0)("et_conto") = lConto
        oCleBoll.dttET.Rows(0)("et_causale") = 1
        oCleBoll.dttET.Rows(0)("et_magaz") = 1
        oCleBoll.dttET.Rows(0)("et_tipobf") = 1
        ' This is the proposed number; the save may store the note under another one if this is
        ' taken meanwhile.
        Return lNumdoc
    End Function

    ''' <summary>A new note (strTipork) of 1 March for lConto with 2 x A1 at 10,00 and 3 x A2 at 5,00, saved; its number.</summary>
    Private Shared Function SalvaNuovaNota(ByVal db As TestDb, ByVal oCleBoll As CLEVEBOLL, Optional ByVal strTipork As String = "B", Optional ByVal lConto As Integer = 1001) As Integer
        Dim lNumdoc As Integer = NuovaNota(oCleBoll, strTipork, lConto)
        ' Arguments as the summary reads them: article A1, quantity 2, price 10; the row is
        ' appended last, hence the Rows.Count - 1 index below.
        oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 2, 0, 10)
        oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = 1
        ' Each row is confirmed with RecordSalva at its index before the next one is added, then
        ' the whole note is saved.
        Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
        oCleBoll.AggiungiRigaCorpo(False, "A2", 0, 3, 0, 5)
        oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = 1
        Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
        ' The messages the host would show become the failure text, so a refused save reports its
        ' reason.
        Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
        Return lNumdoc
    End Function

    ''' <summary>The stored note: total, first VAT code, taxable and tax of its breakdown, number of rows.</summary>
    Private Shared Function Nota(ByVal db As TestDb, ByVal lNumdoc As Integer) As Object()
        ' Assert.Equal compares these boxed values with expected arrays like {42.7D, 22, 35D,
        ' 7.7D, 2}, so each value is converted to Decimal or Integer to match the expected
        ' element's type; only tm_tipork 'B' notes are read.
        Return {CDec(db.Valore("SELECT tm_totdoc FROM testmag WHERE codditt = @p0 AND tm_tipork = 'B' AND tm_numdoc = @p1", DITTA, lNumdoc)),
                CInt(db.Valore("SELECT tm_codiva_1 FROM testmag WHERE codditt = @p0 AND tm_tipork = 'B' AND tm_numdoc = @p1", DITTA, lNumdoc)),
                CDec(db.Valore("SELECT tm_imponib_1 FROM testmag WHERE codditt = @p0 AND tm_tipork = 'B' AND tm_numdoc = @p1", DITTA, lNumdoc)),
                CDec(db.Valore("SELECT tm_imposta_1 FROM testmag WHERE codditt = @p0 AND tm_tipork = 'B' AND tm_numdoc = @p1", DITTA, lNumdoc)),
                CInt(db.Valore("SELECT COUNT(*) FROM movmag WHERE codditt = @p0 AND mm_tipork = 'B' AND mm_numdoc = @p1", DITTA, lNumdoc))}
    End Function

    <Fact>
    Public Sub NuovaNota_DueRighe_SalvataConTotaliIvaENumerazione()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()

            ' One call does the whole chain: open, number, two rows confirmed, save "N".
            Dim lNumdoc As Integer = SalvaNuovaNota(db, oCleBoll)

            ' 2 x 10,00 + 3 x 5,00 = 35,00 taxable at 22%: 7,70 of VAT, 42,70 in all.
            Assert.Equal(New Object() {42.7D, 22, 35D, 7.7D, 2}, Nota(db, lNumdoc))
            ' Rows are numbered 1 and 2 in the order they were added, A1 first.
            Assert.Equal({2D, 3D}, {CDec(db.Valore("SELECT mm_quant FROM movmag WHERE mm_numdoc = @p0 AND mm_riga = 1", lNumdoc)),
                                    CDec(db.Valore("SELECT mm_quant FROM movmag WHERE mm_numdoc = @p0 AND mm_riga = 2", lNumdoc))})
            ' The numbering moved on: the next note takes the following number.
            Assert.Equal(lNumdoc + 1, oCleBoll.LegNuma("B", " ", ANNO))
        End Using
    End Sub

    <Fact>
    Public Sub NotaConDatiContabiliDellaDitta_Salvata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' A bare company accounting row must not change the save: the totals below are the
            ' same as without it.
            db.Esegui("INSERT INTO anaditac (codditt) VALUES (@p0)", DITTA)

            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita())

            Assert.Equal(New Object() {42.7D, 22, 35D, 7.7D, 2}, Nota(db, lNumdoc))
        End Using
    End Sub

    <Fact>
    Public Sub BollaRicevuta_Salvata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 2001, 'F', 'Bianchi Srl', 5)", DITTA)

            ' A received note ('M') for supplier 2001; Nota filters on 'B', so its rows are
            ' counted directly.
            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita(), "M", 2001)

            Assert.Equal(2, CInt(db.Valore("SELECT COUNT(*) FROM movmag WHERE mm_tipork = 'M' AND mm_numdoc = @p0", lNumdoc)))
        End Using
    End Sub

    <Fact>
    Public Sub NotaSalvata_RiapertaModificataERisalvata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita())
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            ' ApriDoc with False and the stored number loads the saved header and rows into dttET
            ' and dttEC.
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))

            ' A1 goes from 2 to 4 pieces: 4 x 10,00 + 3 x 5,00 = 55,00 + 12,10 of VAT.
            oCleBoll.dttEC.Select("ec_riga = 1")(0)("ec_quant") = 4D
            ' RecordSalva takes a position in dttEC, so the row chosen by ec_riga is turned into
            ' its index with IndexOf.
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.IndexOf(oCleBoll.dttEC.Select("ec_riga = 1")(0)), False))
            Assert.True(oCleBoll.SalvaDocumento("U"), String.Join(" | ", db.Messaggi))

            ' 4 x 10,00 + 3 x 5,00 = 55,00; 22% of it is 12,10; 55,00 + 12,10 = 67,10, still on
            ' two rows.
            Assert.Equal(New Object() {67.1D, 22, 55D, 12.1D, 2}, Nota(db, lNumdoc))
            ' "U" rewrote the stored note rather than adding a second header.
            Assert.Equal(1, CInt(db.Valore("SELECT COUNT(*) FROM testmag")))
        End Using
    End Sub

    <Fact>
    Public Sub NotaCancellata_NonRestaNulla()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita())
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))

            ' "D" on the opened note removes it; the checks below cover the header, testmagc and
            ' movmag.
            Assert.True(oCleBoll.SalvaDocumento("D"), String.Join(" | ", db.Messaggi))

            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM testmag")))
            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM testmagc")))
            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM movmag")))
        End Using
    End Sub

    <Fact>
    Public Sub NotaCambiataDaUnAltraSessione_SalvataggioRifiutato_DatabaseInvariato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita())
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            ' The note is read here, before the other session's update below moves tm_ultagg on.
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))
            ' Another session saves the note after this one has read it.
            db.Esegui("UPDATE testmag SET tm_ultagg = @p0", New Date(ANNO, 3, 2, 9, 30, 0))

            oCleBoll.dttEC.Select("ec_riga = 1")(0)("ec_quant") = 4D
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.IndexOf(oCleBoll.dttEC.Select("ec_riga = 1")(0)), False))
            ' Both the update and the delete are refused for the note that changed after it was
            ' read, with the message checked below.
            Assert.False(oCleBoll.SalvaDocumento("U"))
            Assert.False(oCleBoll.SalvaDocumento("D"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("è stato modificato da un altro utente o sessione"))
            ' Nothing from the refused saves reached the database: totals and row 1's quantity 2
            ' are those of the first save.
            Assert.Equal(New Object() {42.7D, 22, 35D, 7.7D, 2}, Nota(db, lNumdoc))
            Assert.Equal(2D, CDec(db.Valore("SELECT mm_quant FROM movmag WHERE mm_riga = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub DueSessioniConLoStessoNumero_LaSecondaPrendeIlNumeroSuccessivo()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Two entities on one database stand for two sessions.
            Dim oPrima As CLEVEBOLL = db.Entita()
            Dim oSeconda As CLEVEBOLL = db.Entita()
            Assert.True(oSeconda.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            ' Nothing is saved yet, so the first session will get this same number.
            Dim lNumdoc As Integer = oSeconda.LegNuma("B", " ", ANNO)
            Assert.True(oSeconda.NuovoDocumento(DITTA, "B", ANNO, " ", lNumdoc))
            oSeconda.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
            oSeconda.dttET.Rows(0)("et_conto") = 1001
            oSeconda.dttET.Rows(0)("et_causale") = 1
            oSeconda.dttET.Rows(0)("et_magaz") = 1
            oSeconda.dttET.Rows(0)("et_tipobf") = 1
            oSeconda.AggiungiRigaCorpo(False, "A2", 0, 1, 0, 5)
            oSeconda.dttEC.Rows(0)("ec_controp") = 1
            Assert.True(oSeconda.RecordSalva(0, False))

            ' The first session takes the same number and saves first.
            Assert.Equal(lNumdoc, SalvaNuovaNota(db, oPrima))
            ' The number is taken by then; the save still succeeds, under the next number, and
            ' says so.
            Assert.True(oSeconda.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))

            ' Header and row alike are renumbered, so the note stays consistent with its rows.
            Assert.Equal(lNumdoc + 1, CInt(oSeconda.dttET.Rows(0)("et_numdoc")))
            Assert.Equal(lNumdoc + 1, CInt(oSeconda.dttEC.Rows(0)("ec_numdoc")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("è stato salvato con il numero " & (lNumdoc + 1).ToString))
            Assert.Equal(New Object() {42.7D, 22, 35D, 7.7D, 2}, Nota(db, lNumdoc))
            ' 1 x 5,00 = 5,00 at 22%: 1,10 of VAT, 6,10 in all, on one row.
            Assert.Equal(New Object() {6.1D, 22, 5D, 1.1D, 1}, Nota(db, lNumdoc + 1))
            ' Numbering has moved past both notes, so the next proposal is lNumdoc + 2.
            Assert.Equal(lNumdoc + 2, oPrima.LegNuma("B", " ", ANNO))
        End Using
    End Sub

    <Fact>
    Public Sub NuovaNotaEsenteIvaInclusaInValutaSenzaCambio_SalvataggioRifiutato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            NuovaNota(oCleBoll)
            oCleBoll.dttET.Rows(0)("et_codese") = 8
            oCleBoll.dttET.Rows(0)("et_scorpo") = "S"
            oCleBoll.dttET.Rows(0)("et_valuta") = 2
            ' A foreign currency (2) with exchange rate 0, on an exempt, VAT-included note, is
            ' what the check below rejects before anything is written.
            oCleBoll.dttET.Rows(0)("et_cambio") = 0D

            Assert.False(oCleBoll.SalvaDocumento("N"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Il cambio deve essere diverso da 0 quando è indicata la valuta"))
            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM testmag")))
        End Using
    End Sub

    <Fact>
    Public Sub LottoScaricatoDaDueRigheSulloStessoMagazzino_OltreLaGiacenza_SalvataggioRifiutato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' The registro option CheckLottiInScarico of Bsveboll, set to -1, is the setting under
            ' which this save is refused.
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_valore) VALUES (@p0, 'Bsveboll', 'Opzioni', '.', 'CheckLottiInScarico', '-1')", DITTA)
            ' Transfer causale 10 has tb_causec 11, the 'Scarico' causale, as its counterpart
            ' causale.
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_esist, tb_causec) VALUES (2, 'Carico', 1, 0), (11, 'Scarico', -1, 0), (10, 'Trasferimento', 1, 11)")
            db.Esegui("INSERT INTO tabmaga (tb_codmaga, tb_desmaga) VALUES (2, 'Filiale')")
            ' Lot 7 of A1: 5 pieces in warehouse 1.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_lotto, mm_quant)" &
                      " VALUES (@p0, 'T', @p1, ' ', 1, 1, 'A1', 1, 2, 7, 5)", DITTA, ANNO)
            ' Only the 5 pieces loaded by the 'T' movement exist in lot 7, warehouse 1.
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            NuovaNota(oCleBoll)
            ' 3 sold from warehouse 1, 3 moved from warehouse 1 (the second one) to 2: 6 in all.
            For Each nCausale As Integer In {1, 10}
                oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 3, 0, 10)
                Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)
                dtrRiga("ec_controp") = 1
                dtrRiga("ec_causale") = nCausale
                ' In a single-line If the colon keeps both assignments under the condition: only
                ' the transfer row gets warehouse 2 and second warehouse 1.
                If nCausale = 10 Then dtrRiga("ec_magaz") = 2 : dtrRiga("ec_magaz2") = 1
                dtrRiga("ec_lotto") = 7
                ' Marks the row as lot-managed so its lot 7 enters the check.
                dtrRiga("xxo_geslotti") = "S"
                Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
            Next

            ' Neither row alone exceeds the 5 in stock, the two together take 3 + 3 = 6, and the
            ' save is refused.
            Assert.False(oCleBoll.SalvaDocumento("N"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("è inferiore alla quantità che sta per essere scaricata"))
            Assert.Equal(0, CInt(db.Valore("SELECT COUNT(*) FROM testmag")))
        End Using
    End Sub

    <Fact>
    Public Sub ScritturaFallitaNelDatabase_LaNotaSalvataRestaComEra()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim lNumdoc As Integer = SalvaNuovaNota(db, db.Entita())
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))

            ' Two rows with the same number cannot both be stored: the whole save is undone.
            oCleBoll.dttEC.Select("ec_riga = 1")(0)("ec_quant") = 4D
            ' Row 2 now has number 1 too; the in-memory table accepts it, the database's unique
            ' key on movmag does not.
            oCleBoll.dttEC.Select("ec_riga = 2")(0)("ec_riga") = 1
            oCleBoll.dttEC.AcceptChanges()
            ' The failing write rolls back the whole save, as the unchanged totals and row 1's
            ' quantity 2 below show.
            Assert.False(oCleBoll.SalvaDocumento("U"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("UNIQUE constraint failed: movmag"))
            Assert.Equal(New Object() {42.7D, 22, 35D, 7.7D, 2}, Nota(db, lNumdoc))
            Assert.Equal(2D, CDec(db.Valore("SELECT mm_quant FROM movmag WHERE mm_riga = 1")))
        End Using
    End Sub

    <Theory>
    <InlineData(10.72, 0.08, 13.1, 0.02)>
    <InlineData(10.02, 0.22, 12.2, -0.02)>
    Public Sub NotaConArrotondamentoA5Centesimi_TotaleSalvatoAi5CentesimiPiuVicini(ByVal dPrezzo As Decimal, ByVal dPartedecimale As Decimal, ByVal dTotale As Decimal, ByVal dRiga As Decimal)
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' The registro option Arrotonda5Cent of Bsveboll, set to -1, is the setting under
            ' which this test expects totals rounded to 5 cents.
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_valore) VALUES (@p0, 'Bsveboll', 'Opzioni', '.', 'Arrotonda5Cent', '-1')", DITTA)
            db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (999, 'Arrotondamento', 0)")
            ' Article D is put at 0% VAT code 999, so a row on it adds value without adding VAT.
            db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'D', 'Diversi', 'PZ', 999)", DITTA)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Dim lNumdoc As Integer = NuovaNota(oCleBoll)
            ' 1 x 10,72 + 2,36 of VAT = 13,08 rounds up by 0,02; 1 x 10,02 + 2,20 = 12,22 rounds down.
            oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 1, 0, dPrezzo)
            oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = 1
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
            ' CalcolaTotali runs first so that the total is there for CalcolaArrotondamento to
            ' round.
            Assert.True(oCleBoll.CalcolaTotali())
            Dim dPrezzoarr, dArrotondamento As Decimal
            ' First case: 10,72 x 1,22 = 13,0784, total 13,08, decimals 0,08, rounded to 13,10,
            ' rounding +0,02; second: 10,02 x 1,22 = 12,2244, total 12,22, decimals 0,22, rounded
            ' to 12,20, rounding -0,02.
            Assert.True(oCleBoll.CalcolaArrotondamento(dPartedecimale, dPrezzoarr, dArrotondamento))
            Assert.Equal({dTotale, dRiga}, {dPrezzoarr, dArrotondamento})

            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))

            Assert.Equal(dTotale, CDec(db.Valore("SELECT tm_totdoc FROM testmag WHERE tm_numdoc = @p0", lNumdoc)))
            ' After the save the rounding is stored as the note's second row, its value being the
            ' rounding amount.
            Assert.Equal(dRiga, CDec(db.Valore("SELECT mm_valore FROM movmag WHERE mm_numdoc = @p0 AND mm_riga = 2", lNumdoc)))
        End Using
    End Sub

End Class
