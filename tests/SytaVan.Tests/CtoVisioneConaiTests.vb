Imports SytaVan

''' <summary>
''' Goods on approval taken back into a delivery note, the split of a document holding perishable
''' goods (art. 62), and the CONAI packaging-contribution lines of a document.
''' </summary>
Public Class CtoVisioneConaiTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001 (payment 5), article A1, causale 11 loading and 12 unloading the goods on approval.</summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        ' Customer 1001 pays with code 5, defined by the next insert.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (5, 'Rimessa diretta', 3)")
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A1', 'Uno', 'PZ', 22)", DITTA)
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22)")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'DDT')")
        ' Causale 11 loads goods on approval and 12 unloads them; the approval tests pass 12 to
        ' the new document.
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_esist) VALUES (1, 'Vendita', 'S', -1), (11, 'Carico c/visione', 'C', 1), (12, 'Scarico c/visione', 'U', -1)")
    End Sub

    ''' <summary>A new delivery note (or document of type strTipork) of 1 March for customer 1001 from warehouse nMagaz with causale nCausale.</summary>
    Private Shared Function NuovaBolla(ByVal db As TestDb, ByVal nMagaz As Integer, ByVal nCausale As Integer, Optional ByVal strTipork As String = "B") As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Assert.True(oCleBoll.ApriDoc(DITTA, True, strTipork, ANNO, " ", 0, New DataSet))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, strTipork, ANNO, " ", oCleBoll.LegNuma(strTipork, " ", ANNO)))
        With oCleBoll.dttET.Rows(0)
            .Item("et_datdoc") = New Date(ANNO, 3, 1)
            .Item("et_conto") = 1001
            ' The delivery type is always 1; the causale passed in decides whether the approval
            ' logic applies.
            .Item("et_magaz") = nMagaz : .Item("et_tipobf") = 1 : .Item("et_causale") = nCausale
        End With
        Return oCleBoll
    End Function

    ''' <summary>
    ''' With the option at -1 the line keeps the load's price 12,50 and discount 10. With 0 it takes
    ''' price list 1's 9,00 and no discount.
    ''' </summary>
    <Theory>
    <InlineData("-1", 12.5, 10)>
    <InlineData("0", 9, 0)>
    Public Sub CtoVisione_SaldiDelClienteDiventanoRigheDellaFatturaConPrezzoDelCaricoODelListino(ByVal strUsaPrezzi As String, ByVal dPrezzo As Decimal, ByVal dSconto As Decimal)
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' The option row has a blank company, unlike the art. 62 option, which uses DITTA.
            db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES (' ', 'BSVEBOLL', 'OPZIONI', '.', 'UsaPrezziScontiCtoVisione', ' ', @p0)", strUsaPrezzi)
            ' Price list 1 sells A1 at 9,00; contropartita 40.
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_prezzo) VALUES (@p0, 'A1', 1, @p1, 9)", DITTA, New Date(ANNO, 1, 1))
            db.Esegui("INSERT INTO tabcove (tb_codcove, tb_concove) VALUES (40, 4001)")
            ' Note 5 sent 10 A1 on approval into warehouse 2 at 12,50 less 10%; note 6 already took back 3 of them.
            For Each lNumdoc As Integer In {5, 6}
                db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc) VALUES (@p0, 'B', @p1, ' ', @p2, 1001, @p3)", DITTA, ANNO, lNumdoc, New Date(ANNO, 2, 1))
            Next
            ' Note 5 loads 10 A1 into warehouse 2 with causale 11, at 12,50 less 10%.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_magaz, mm_causale, mm_quant, mm_prezzo, mm_scont1)" &
                      " VALUES (@p0, 'B', @p1, ' ', 5, 1, 'A1', 'Uno in visione', 2, 11, 10, 12.5, 10)", DITTA, ANNO)
            ' Note 6 unloads 3 with causale 12. Its mm_cv* fields point to note 5 row 1, which
            ' ties the take-back to that load.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_magaz, mm_causale, mm_quant, mm_cvtipo, mm_cvanno, mm_cvserie, mm_cvnum, mm_cvriga)" &
                      " VALUES (@p0, 'B', @p1, ' ', 6, 1, 'A1', 2, 12, 3, 'B', @p1, ' ', 5, 1)", DITTA, ANNO)
            ' The invoice of type "A" works on warehouse 2 with causale 12, the same warehouse and
            ' unloading causale as the load.
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 2, 12, "A")
            oCleBoll.dttET.Rows(0)("et_listino") = 1
            oCleBoll.dttET.Rows(0)("et_controp") = 40
            Dim dsSaldi As New DataSet

            ' CreaSaldiCtoVisione fills the table SALDI in the dataset passed in.
            Assert.True(oCleBoll.CreaSaldiCtoVisione(dsSaldi))
            Dim dttSaldi As DataTable = dsSaldi.Tables("SALDI")
            Assert.Equal(1, dttSaldi.Rows.Count)
            ' The balance is 10 loaded less 3 taken back, which gives 7.
            Assert.Equal(7D, CDec(dttSaldi.Rows(0)("mm_qtares")))
            ' The quantity typed selects the row.
            dttSaldi.Rows(0)("mm_quadaeva") = 4D
            Assert.Equal("S", CStr(dttSaldi.Rows(0)("xx_selez")))
            Assert.True(oCleBoll.InserisciDaCtoVisione(dttSaldi))

            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(0)
            ' The row takes 4 of the 7, and ec_cvnum/ec_cvriga link it to note 5 row 1.
            Assert.Equal("A1 4 5 1", $"{dtrRiga("ec_codart")} {CDec(dtrRiga("ec_quant")):0.##} {dtrRiga("ec_cvnum")} {dtrRiga("ec_cvriga")}")
            Assert.Equal({dPrezzo, dSconto}, {CDec(dtrRiga("ec_prezzo")), CDec(dtrRiga("ec_scont1"))})
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
            ' A line taking more than the 7 still on approval leaves no balance to list.
            oCleBoll.dttEC.Rows(0)("ec_quant") = 8D
            Dim dsAncora As New DataSet
            ' The call still succeeds, with an empty SALDI.
            Assert.True(oCleBoll.CreaSaldiCtoVisione(dsAncora))
            Assert.Empty(dsAncora.Tables("SALDI").Rows)
        End Using
    End Sub

    <Fact>
    Public Sub CtoVisione_CausaleCheNonScaricaIlCtoVisione_Rifiutata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Causale 1 is a sale and unloads nothing on approval, so the balance search is
            ' refused with a message.
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 2, 1)

            Assert.False(oCleBoll.CreaSaldiCtoVisione(New DataSet))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("nessuna delle causali di magazzino di testata scaricano il c/to visione"))
        End Using
    End Sub

    ''' <summary>With the art. 62 option on: customer 1001 pays perishable goods (P1) with code 6; a new note of A1 and P1.</summary>
    Private Shared Function BollaMerceMista(ByVal db As TestDb) As CLEVEBOLL
        InserisciAnagrafiche(db)
        ' The art. 62 option is stored under DITTA with value -1.
        db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_tipodoc, rg_valore) VALUES (@p0, 'BSVEBOLL', 'OPZIONI', '.', 'SpezzaDocArt62Deterior', ' ', '-1')", DITTA)
        ' an_codpagadet gives the customer payment code 6 for perishable goods.
        db.Esegui("UPDATE anagra SET an_codpagadet = 6")
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (6, 'Rimessa 30 gg', 3)")
        ' P1 is flagged perishable with ar_deterior 'S'.
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_deterior) VALUES (@p0, 'P1', 'Latte', 'PZ', 22, 'S')", DITTA)
        Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1, 1)
        For Each strCodart As String In {"A1", "P1"}
            ' Each article gets one row on counterpart 40, confirmed in turn.
            oCleBoll.AggiungiRigaCorpo(False, strCodart, 0, 2, 0, 5)
            oCleBoll.dttEC.Rows(oCleBoll.dttEC.Rows.Count - 1)("ec_controp") = 40
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
        Next
        Return oCleBoll
    End Function

    <Fact>
    Public Sub Art62_BollaConMerceDeperibile_SpezzataInUnSecondoDocumento()
        Using db As New TestDb
            Dim oCleBoll As CLEVEBOLL = BollaMerceMista(db)

            ' The test leaves db.Risposta unset here, unlike the next test, which sets it to "NO"
            ' before saving.
            Assert.True(oCleBoll.SalvaDocumento("N"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Spezzare il documento?"))
            ' lDeteriorNumDoc holds the number of the second document, 2.
            Assert.Equal(2, oCleBoll.lDeteriorNumDoc)
            ' Note 1 keeps A1 with payment 5; note 2 holds P1 with the perishable payment 6.
            Assert.Equal("1 A1 5|2 P1 6", CStr(db.Valore("SELECT group_concat(tm_numdoc || ' ' || mm_codart || ' ' || tm_codpaga, '|') FROM (SELECT tm_numdoc, mm_codart, tm_codpaga" &
                                                         " FROM testmag JOIN movmag ON mm_tipork = tm_tipork AND mm_numdoc = tm_numdoc ORDER BY tm_numdoc)")))
        End Using
    End Sub

    <Fact>
    Public Sub Art62_DocumentoApertoConMerceMista_NonConfermato_NonSalvato()
        Using db As New TestDb
            Dim oCleBoll As CLEVEBOLL = BollaMerceMista(db)
            ' Refused on a new note, the split leaves one note with both rows.
            db.Risposta = "NO"
            ' Even after the split is refused, the save itself succeeds.
            Assert.True(oCleBoll.SalvaDocumento("N"))
            Assert.Equal(2L, CLng(db.Valore("SELECT count(*) FROM movmag WHERE mm_numdoc = 1")))
            ' ResetVar clears the entity before ApriDoc reopens existing note 1 with False.
            oCleBoll.ResetVar()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", 1, New DataSet))
            oCleBoll.dttEC.Rows(0)("ec_quant") = 3D
            Assert.True(oCleBoll.RecordSalva(0, False))

            ' "U" saves changes to the existing note; with mixed goods it asks for confirmation,
            ' and the "NO" answer stops the save.
            Assert.False(oCleBoll.SalvaDocumento("U"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Procedere comunque?"))
            ' The stored quantity stays 2, so nothing was written.
            Assert.Equal(2D, CDec(db.Valore("SELECT mm_quant FROM movmag WHERE mm_riga = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub Conai_RigheDiContributoDaiComponentiDellArticolo()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' A1 is packed in 0,125 kg of paper (CONAI1, subgroup 3, contribution 2,00 in list 1); the customer pays half for that subgroup.
            db.Esegui("UPDATE anagra SET an_gescon = 'E'")
            db.Esegui("UPDATE artico SET ar_gescon = 'P'")
            db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_gescon, ar_sotgru) VALUES (@p0, 'CONAI1', 'Contributo carta', 'KG', 22, 'S', 3)", DITTA)
            ' A1 has CONAI1 as a component at 0,125 per unit.
            db.Esegui("INSERT INTO artkit (codditt, ak_codart, ak_riga, ak_codfigli, ak_quant) VALUES (@p0, 'A1', 1, 'CONAI1', 0.125)", DITTA)
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_prezzo) VALUES (@p0, 'CONAI1', 1, @p1, 2)", DITTA, New Date(ANNO, 1, 1))
            ' The anacona row gives customer 1001 a 50% exemption on subgroup 3.
            db.Esegui("INSERT INTO anacona (codditt, acn_conto, acn_sotgru, acn_perescon) VALUES (@p0, 1001, 3, 50)", DITTA)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1, 1)
            oCleBoll.dttET.Rows(0)("et_controp") = 40
            ' The row holds 7 A1, which gives 7 × 0,125 = 0,875 of CONAI1.
            oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 7, 0, 5)
            Assert.True(oCleBoll.RecordSalva(0, False))

            ' ScriviRigheConai fills dttMOVCONA from the given body row and does not add body rows
            ' yet.
            Assert.True(oCleBoll.ScriviRigheConai(oCleBoll.dttEC.Rows(0)))
            ' No message but the grid's notices of the cells written (GRIAGG "MOVCONA§column").
            Assert.All(db.Messaggi, Sub(m) Assert.StartsWith("MOVCONA§", m))
            Assert.Single(oCleBoll.dttEC.Select())
            Dim dtrCona As DataRow = oCleBoll.dttMOVCONA.Rows(0)
            ' The MOVCONA row refers to body row 1 and holds 0,875, price 2 from list 1, the 50%
            ' exemption, and the component's description and unit.
            Assert.Equal("CONAI1 1 1 0.875 2 50 Contributo carta KG", $"{dtrCona("mma_codart")} {dtrCona("mma_riga")} {dtrCona("mma_rigaa")} {CDec(dtrCona("mma_quant")).ToString(Globalization.CultureInfo.InvariantCulture)} {CDec(dtrCona("mma_prezzo")):0.##} {CDec(dtrCona("mma_perescon")):0.##} {dtrCona("xx_codart")} {dtrCona("xx_unmis")}")

            ' ScriviRigheDaConai(True) turns the MOVCONA rows into body rows.
            Assert.True(oCleBoll.ScriviRigheDaConai(True))
            Dim dtrRiga As DataRow = oCleBoll.dttEC.Select("ec_codart = 'CONAI1'")(0)
            ' 0,875 less the 50% exemption, on the header's contropartita.
            Assert.Equal(0.438D, CDec(dtrRiga("ec_quant")))
            Assert.Equal(2D, CDec(dtrRiga("ec_prezzo")))
            Assert.Equal(40, CInt(dtrRiga("ec_controp")))
        End Using
    End Sub

    <Fact>
    Public Sub Conai_DettaglioSenzaModuloCONAI_Rifiutato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1, 1)

            ' With no CONAI data set up, the call returns False and reports the module as
            ' unavailable.
            Assert.False(oCleBoll.ScriviRigheDaConai(False))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Modulo CONAI non disponibile"))
        End Using
    End Sub

End Class
