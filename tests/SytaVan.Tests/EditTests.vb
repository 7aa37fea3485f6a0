Imports SytaVan

''' <summary>
''' Changes to the header and the rows of an open delivery note as the host makes them: a cell of
''' TESTA set, a row added and confirmed with RecordSalva, a row deleted with RecordSalva(n, True).
''' </summary>
Public Class EditTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001 (payment 5, price list 2, header discount 3%, discount class 7) and article A1 (discount class 4).</summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        ' Customer 1001 carries payment 5, price list 2, header discount 3 and discount class 7;
        ' the customer-change test reads these back as et_codpaga, et_listino, et_scont1 and
        ' nClscan, and the price test relies on list 2 and the 3%.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_indir, an_cap, an_citta, an_prov, an_stato, an_codpag, an_listino, an_sconto1, an_clascon)" &
                  " VALUES (@p0, 1001, 'C', 'Rossi Spa', 'Via Roma 1', '20100', 'Milano', 'MI', 'I', 5, 2, 3, 7)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga) VALUES (5, 'Rimessa diretta')")
        ' Article A1 gives description, unit PZ and VAT code 22 to rows typed in the grid, and its
        ' class 4 is the one the customer-specific sconti row in the price test matches.
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva, ar_clascon) VALUES (@p0, 'A1', 'Articolo uno', 'PZ', 22, 4)", DITTA)
    End Sub

    ''' <summary>A new delivery note of ANNO dated 1 March, as the host opens it, for customer lConto (0 = none yet).</summary>
    Private Shared Function NuovaBolla(ByVal db As TestDb, ByVal lConto As Integer) As CLEVEBOLL
        ' The order is the one every edit test needs: open empty, make the new document with the
        ' number LegNuma gives, then set date and customer.
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Dim ds As New DataSet
        Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, ds))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", oCleBoll.LegNuma("B", " ", ANNO)))
        ' A fixed date makes the price-list rows chosen by their lc_datini predictable instead of
        ' depending on today.
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        ' With 0 the cell is left as NuovoDocumento set it, so in CambioConto the assignment to
        ' 1001 is the first customer change.
        If lConto <> 0 Then oCleBoll.dttET.Rows(0)("et_conto") = lConto
        Return oCleBoll
    End Function

    <Fact>
    Public Sub CambioConto_PortaInTestataIDatiDelCliente()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 0)

            ' A plain cell assignment is enough: the entity reacts to the column change and copies
            ' the customer's payment, list, discount and description.
            oCleBoll.dttET.Rows(0)("et_conto") = 1001

            Dim dtrET As DataRow = oCleBoll.dttET.Rows(0)
            Assert.Equal(1001, CInt(dtrET("et_conto")))
            Assert.Equal(5, CInt(dtrET("et_codpaga")))
            Assert.Equal(2, CInt(dtrET("et_listino")))
            Assert.Equal(3D, CDec(dtrET("et_scont1")))
            Assert.StartsWith("Rossi Spa", CStr(dtrET("xx_conto")))
            Assert.Contains("20100 Milano (MI)", CStr(dtrET("xx_conto")))
            ' nClscan keeps the customer's discount class (an_clascon 7) on the entity after the
            ' change.
            Assert.Equal(7, oCleBoll.nClscan)
        End Using
    End Sub

    <Fact>
    Public Sub CambioConto_Inesistente_RifiutatoConIlSuoMessaggio()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)

            ' An account with no anagra row is refused: the cell goes back to 1001 and the message
            ' names the rejected number.
            oCleBoll.dttET.Rows(0)("et_conto") = 1999

            Assert.Equal(1001, CInt(oCleBoll.dttET.Rows(0)("et_conto")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("conto 1999 inesistente"))
        End Using
    End Sub

    <Fact>
    Public Sub CausaleInesistente_RifiutataConIlSuoMessaggio()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum) VALUES (1, 'Vendita')")
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)
            ' A valid causale is set first so that the refused 99 has a previous value to fall
            ' back to.
            oCleBoll.dttET.Rows(0)("et_causale") = 1

            oCleBoll.dttET.Rows(0)("et_causale") = 99

            Assert.Equal(1, CInt(oCleBoll.dttET.Rows(0)("et_causale")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Codice CAUSALE DI MAGAZZINO 99 non corretto"))
        End Using
    End Sub

    <Fact>
    Public Sub CodiciIntrastat_EsistenteAccettato_ErratoRifiutatoConIlSuoMessaggio()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Each suffix builds both the table name and its column names, so tabntra gets
            ' tb_codntra and tb_desntra, each holding code '1'.
            For Each strTab As String In {"ntra", "mpor", "rsta", "erog", "modi", "taric"}
                db.Esegui("INSERT INTO tab" & strTab & " (tb_cod" & strTab & ", tb_des" & strTab & ") VALUES ('1', 'Codice " & strTab & "')")
            Next
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)
            ' A body row is added so the row-level code ec_codnomc can be checked after the header
            ' codes.
            oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 1, 0, 10)

            For Each aCampo As String() In {New String() {"et_codntra", "NATURA TRANSAZIONE 9 non"}, New String() {"et_codport", "TRASPORTO INTRASTAT '9' non"},
                                            New String() {"et_codrsta", "REGIME STATISTICO 9 non"}, New String() {"et_coderog", "MODALITA' DI EROGAZIONE '9' non"},
                                            New String() {"et_codmodi", "MODALITA' DI INCASSO '9' non"}}
                ' Code 1 exists and is accepted; its description lands in the xx column of the
                ' same name, e.g. et_codntra gives xx_codntra, which must start with "Codice".
                oCleBoll.dttET.Rows(0)(aCampo(0)) = 1
                Assert.Equal(1, CInt(oCleBoll.dttET.Rows(0)(aCampo(0))))
                Assert.StartsWith("Codice", CStr(oCleBoll.dttET.Rows(0)("xx" & aCampo(0).Substring(2))))
                ' 9 has no table row, so the cell stays 1 and the field's own message is logged;
                ' each field is checked in turn against its expected message fragment.
                oCleBoll.dttET.Rows(0)(aCampo(0)) = 9
                Assert.Equal(1, CInt(oCleBoll.dttET.Rows(0)(aCampo(0))))
                Assert.Contains(db.Messaggi, Function(m) m.Contains(aCampo(1)))
            Next
            ' ec_codnomc is assigned as text, and "9" is refused with its own message, as the
            ' header codes are.
            oCleBoll.dttEC.Rows(0)("ec_codnomc") = "1"
            Assert.Equal("1", CStr(oCleBoll.dttEC.Rows(0)("ec_codnomc")))
            oCleBoll.dttEC.Rows(0)("ec_codnomc") = "9"
            Assert.Contains("Codice nomenclatura combinata 9 non corretto", db.Messaggi)
        End Using
    End Sub

    <Fact>
    Public Sub NuovaRiga_ArticoloEQuantita_DannoPrezzoEImporto()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' List 2: 12,50 from February, 11,00 from 10 pieces; list 1 and a price from April do not apply on 1 March.
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo) VALUES (@p0, 'A1', 2, @p1, 0, 10)", DITTA, New Date(ANNO, 1, 1))
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo) VALUES (@p0, 'A1', 2, @p1, 0, 12.5)", DITTA, New Date(ANNO, 2, 1))
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo) VALUES (@p0, 'A1', 2, @p1, 10, 11)", DITTA, New Date(ANNO, 2, 1))
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo) VALUES (@p0, 'A1', 2, @p1, 0, 99)", DITTA, New Date(ANNO, 4, 1))
            db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_daquant, lc_prezzo) VALUES (@p0, 'A1', 1, @p1, 0, 50)", DITTA, New Date(ANNO, 1, 1))
            ' Discounts: 5% for the customer's class on any article, 10% for the customer on the article's class.
            db.Esegui("INSERT INTO sconti (codditt, so_clscan, so_scont1) VALUES (@p0, 7, 5)", DITTA)
            db.Esegui("INSERT INTO sconti (codditt, so_conto, so_clascon, so_scont1, so_scont2) VALUES (@p0, 1001, 4, 10, 2)", DITTA)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)

            ' Each added row is confirmed with RecordSalva on the last index before the next is
            ' added, so the second row gets ec_riga 2 and rows are numbered in insertion order.
            oCleBoll.AggiungiRigaCorpo(True, "A1", 0, 4, 0, 0)
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))
            oCleBoll.AggiungiRigaCorpo(True, "A1", 0, 10, 0, 0)
            Assert.True(oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False))

            Dim aRighe() As DataRow = oCleBoll.dttEC.Select("", "ec_riga")
            Assert.Equal({1, 2}, aRighe.Select(Function(r) CInt(r("ec_riga"))).ToArray())
            Assert.Equal("Articolo uno", CStr(aRighe(0)("ec_descr")))
            ' 4 pieces stay below the 10-piece threshold and get 12,50, the newest list-2 price
            ' already started; 10 pieces reach the threshold and get 11,00; the later price and
            ' list 1 are never picked.
            Assert.Equal({12.5D, 11D}, aRighe.Select(Function(r) CDec(r("ec_prezzo"))).ToArray())
            ' 10 and 2 come from the sconti row of the customer and the article's class, not from
            ' the 5% row of the customer's class.
            Assert.Equal(10D, CDec(aRighe(0)("ec_scont1")))
            Assert.Equal(2D, CDec(aRighe(0)("ec_scont2")))
            ' 4 x 12,50 less 10% and 2% = 44,10; less the header's 3% = 42,78.
            Assert.Equal(42.78D, CDec(aRighe(0)("ec_valore")))
            ' 10 x 11,00 less 10% and 2% = 97,02; less 3% = 94,11.
            Assert.Equal(94.11D, CDec(aRighe(1)("ec_valore")))
        End Using
    End Sub

    ''' <summary>A note of customer 1001 on counterpart 1 (warehouse 1, causale 1, VAT 22%) with a row typed in the grid: article strCodart, quantity 4.</summary>
    Private Shared Function NotaConRigaDaGriglia(ByVal db As TestDb, ByVal strCodart As String) As CLEVEBOLL
        ' These tables give the header a warehouse, a causale, a note type and counterpart 1,
        ' which tabcove ties to account 4001; the save tests need them for SalvaDocumento to pass.
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_aliq) VALUES (22, 22)")
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_esist) VALUES (1, 'Vendita', -1)")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        db.Esegui("INSERT INTO tabcove (tb_codcove, tb_concove) VALUES (1, 4001)")
        db.Esegui("INSERT INTO listini (codditt, lc_codart, lc_listino, lc_datini, lc_prezzo) VALUES (@p0, @p1, 2, @p2, 12.5)", DITTA, strCodart, New Date(ANNO, 1, 1))
        Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)
        With oCleBoll.dttET.Rows(0)
            .Item("et_magaz") = 1 : .Item("et_causale") = 1 : .Item("et_tipobf") = 1 : .Item("et_controp") = 1
        End With
        ' The row is added to dttEC before its cells are filled, as the grid does, so each
        ' assignment goes through the row's column handlers; RecordSalva with the DataRow then
        ' confirms it.
        Dim dtrRiga As DataRow = oCleBoll.dttEC.NewRow
        oCleBoll.dttEC.Rows.Add(dtrRiga)
        dtrRiga("codditt") = DITTA
        dtrRiga("ec_codart") = strCodart
        dtrRiga("ec_quant") = 4D
        Assert.True(oCleBoll.RecordSalva(dtrRiga, False))
        Return oCleBoll
    End Function

    <Fact>
    Public Sub RigaDaGriglia_PrendeDatiArticoloPrezzoDiListinoEContropartitaDiTestata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = NotaConRigaDaGriglia(db, "A1")

            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(0)
            ' Description, unit and VAT code come from artico, price 12,5 from list 2 and
            ' ec_controp 1 from the header's et_controp.
            Assert.Equal("Articolo uno PZ 22 12,5 1", $"{dtrRiga("ec_descr")} {dtrRiga("ec_unmis")} {dtrRiga("ec_codiva")} {CDec(dtrRiga("ec_prezzo")):0.##} {dtrRiga("ec_controp")}")
            ' The logged messages become the failure text, so a refused save shows its reason.
            Assert.True(oCleBoll.SalvaDocumento("N"), String.Join(" | ", db.Messaggi))
            ' 4 x 12,50 less the header's 3%.
            Assert.Equal(48.5D, CDec(db.Valore("SELECT mm_valore FROM movmag WHERE mm_codart = 'A1'")))
        End Using
    End Sub

    <Fact>
    Public Sub RigaDaGriglia_ArticoloACommessaSenzaCommessa_RifiutataAlPrimoSalvataggio()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' ar_gescomm 'S' makes A1 need a job order; the row still passes RecordSalva in the
            ' helper and is refused only by SalvaDocumento.
            db.Esegui("UPDATE artico SET ar_gescomm = 'S'")
            Dim oCleBoll As CLEVEBOLL = NotaConRigaDaGriglia(db, "A1")

            Assert.False(oCleBoll.SalvaDocumento("N"))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("gestito a commessa e non è indicato nessun numero di commessa"))
        End Using
    End Sub

    <Fact>
    Public Sub CancellaRiga_UsataDaUnAltroDocumento_RifiutataSeNonConfermata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Note 7 with row 1, whose goods note 8 row 1 takes (mm_cl*).
            For Each lNumdoc As Integer In {7, 8}
                db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_codpaga) VALUES (@p0, 'B', @p1, ' ', @p2, 1001, @p3, 5)",
                          DITTA, ANNO, lNumdoc, New Date(ANNO, 3, 1))
            Next
            ' Note 8 row 1 points back to note 7 row 1 through the mm_cl columns; that link is
            ' what makes row 1 of note 7 count as already used.
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_perqta) VALUES (@p0, 'B', @p1, ' ', 7, 1, 'A1', 5, 1)", DITTA, ANNO)
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_perqta, mm_cltipo, mm_clanno, mm_clserie, mm_clnum, mm_clriga)" &
                      " VALUES (@p0, 'B', @p1, ' ', 8, 1, 'A1', 2, 1, 'B', @p1, ' ', 7, 1)", DITTA, ANNO)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Dim ds As New DataSet
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", 7, ds))

            ' db.Risposta answers the confirmation the delete asks for: NO keeps the row and
            ' RecordSalva returns False, YES below removes it.
            db.Risposta = "NO"
            Assert.False(oCleBoll.RecordSalva(0, True))
            ' Select() with no filter leaves out deleted rows, so a length of 1 shows the row is
            ' still live, where Rows.Count would also count a deleted one.
            Assert.Equal(1, oCleBoll.dttEC.Select().Length)
            Assert.Contains(db.Messaggi, Function(m) m.Contains("già utilizzato in altri documenti di scarico") And m.Contains("numero 8, riga 1"))

            db.Risposta = "YES"
            Dim dtrCancellata As DataRow = Nothing
            ' The third argument returns the removed row, and its ec_riga 1 identifies which row
            ' went.
            Assert.True(oCleBoll.RecordSalva(0, True, dtrCancellata))
            Assert.Empty(oCleBoll.dttEC.Select())
            Assert.Equal(1, CInt(dtrCancellata("ec_riga")))
        End Using
    End Sub

End Class
