Imports System.IO
Imports SytaVan

''' <summary>
''' Operations on a whole document as the host calls them: the total adjusted to a given figure
''' (RettificaTotdoc), the number changed (CambiaNumdoc), a document reversed and brought in again
''' by the import/export (DocStornaImportExport, NuovoDocDaImportExport), VAT taken out of a row's
''' price (ScorporaPrezzo).
''' </summary>
Public Class OperazioniTests

    Private Const DITTA As String = "D1"
    ' The reversal works in the accounting year that covers today.
    Private Shared ReadOnly ANNO As Integer = Date.Today.Year

    ''' <summary>
    ''' Customer 1001 (payment 5), article A1 (VAT 22), VAT codes 22 (22%) and 80 (exempt), causale
    ''' 1, delivery type 1, the accounting year ANNO.
    ''' </summary>
    Private Shared Sub InserisciAnagrafiche(ByVal db As TestDb)
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 5)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga) VALUES (5, 'Rimessa diretta')")
        db.Esegui("INSERT INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A1', 'Articolo uno', 'PZ', 22)", DITTA)
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        db.Esegui("INSERT INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (80, 'Esente', 0)")
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_testci, tb_esist) VALUES (1, 'Vendita', 'S', 'D', -1)")
        db.Esegui("INSERT INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        db.Esegui("INSERT INTO tabesco (codditt, tb_codesco, tb_dtineser, tb_dtfieser) VALUES (@p0, @p1, @p2, @p3)",
                  DITTA, ANNO, New Date(ANNO, 1, 1), New Date(ANNO, 12, 31))
    End Sub

    ''' <summary>
    ''' Delivery note lNumdoc of customer 1001 dated dtDatdoc as stored (the import/export writes it
    ''' so too): one row per price of article A1, quantity 1, VAT nCodiva, counterpart 40.
    ''' </summary>
    Private Shared Sub InserisciBolla(ByVal db As TestDb, ByVal lNumdoc As Integer, ByVal dtDatdoc As Date, ByVal nCodiva As Integer, ByVal ParamArray aPrezzi() As Decimal)
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_codpaga, tm_tipobf, tm_scorpo, tm_causale, tm_magaz, tm_flcont)" &
                  " VALUES (@p0, 'B', @p1, ' ', @p2, 1001, @p3, 5, 1, 'N', 1, 1, 'N')", DITTA, dtDatdoc.Year, lNumdoc, dtDatdoc)
        For nRiga As Integer = 1 To aPrezzi.Length
            db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_descr, mm_quant, mm_perqta, mm_prezzo, mm_valore, mm_codiva, mm_controp, mm_stasino, mm_causale, mm_magaz)" &
                      " VALUES (@p0, 'B', @p1, ' ', @p2, @p3, 'A1', 'Articolo uno', 1, 1, @p4, @p4, @p5, 40, 'S', 1, 1)", DITTA, dtDatdoc.Year, lNumdoc, nRiga, aPrezzi(nRiga - 1), nCodiva)
        Next
    End Sub

    ''' <summary>The entity with stored note lNumdoc of ANNO open.</summary>
    Private Shared Function ApriBolla(ByVal db As TestDb, ByVal lNumdoc As Integer) As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))
        Return oCleBoll
    End Function

    ''' <summary>The entity as the host has it before a reversal: on the company it works on (oApp.Ditta).</summary>
    Private Shared Function EntitaSullaDitta(ByVal db As TestDb) As CLEVEBOLL
        db.oApp.Ditta = DITTA
        Return db.Entita()
    End Function

    <Fact>
    Public Sub RettificaTotdoc_IlTotaleDiventaLaCifraTonda()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' 33,33 + 66,67 = 100 + VAT 22 = 122,00, brought down to 120,00.
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 22, 33.33D, 66.67D)
            Dim oCleBoll As CLEVEBOLL = ApriBolla(db, 1)
            Assert.True(oCleBoll.CalcolaTotali())
            Assert.Equal(122D, CDec(oCleBoll.dttET.Rows(0)("et_totdoc")))

            Assert.True(oCleBoll.RettificaTotdoc(120D))

            Assert.Equal(120D, CDec(oCleBoll.dttET.Rows(0)("et_totdoc")))
            Assert.True(oCleBoll.SalvaDocumento("U"))
            Assert.Equal(120D, CDec(db.Valore("SELECT tm_totdoc FROM testmag WHERE tm_numdoc = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub CambiaNumdoc_SuNumeroLibero_NonSuNumeroOccupato()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            ' Note 1 is stored, the numbering still proposes 1 for the new note.
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 22, 20D)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", 2))
            oCleBoll.dttET.Rows(0)("et_conto") = 1001
            oCleBoll.dttET.Rows(0)("et_causale") = 1
            oCleBoll.dttET.Rows(0)("et_magaz") = 1
            oCleBoll.dttET.Rows(0)("et_tipobf") = 1
            oCleBoll.AggiungiRigaCorpo(True, "A1", 0, 1, 0, 0)
            oCleBoll.dttEC.Rows(0)("ec_prezzo") = 10D
            oCleBoll.dttEC.Rows(0)("ec_controp") = 40
            Assert.True(oCleBoll.RecordSalva(0, False))

            Assert.False(oCleBoll.CambiaNumdoc(oCleBoll.dsShared, "B", 1, " ", ANNO, True))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Esiste già un documento di tipo 'D.D.T. emesso'"))
            Assert.Equal(2, CInt(oCleBoll.dttET.Rows(0)("et_numdoc")))

            Assert.True(oCleBoll.CambiaNumdoc(oCleBoll.dsShared, "B", 9, " ", ANNO, True))
            Assert.Equal(9, CInt(oCleBoll.dttEC.Rows(0)("ec_numdoc")))
            Assert.True(oCleBoll.SalvaDocumento("N"))
            Assert.Equal(10D, CDec(db.Valore("SELECT mm_prezzo FROM movmag WHERE mm_numdoc = 9")))
            Assert.Equal(20D, CDec(db.Valore("SELECT mm_prezzo FROM movmag WHERE mm_numdoc = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub DocStornaImportExport_LaBollaStornataVieneRicreataDallImport()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 22, 10D)
            Dim oCleBoll As CLEVEBOLL = EntitaSullaDitta(db)

            Assert.True(oCleBoll.DocStornaImportExport(DITTA, "B", ANNO, " ", 1, True))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("effettuato regolarmente"))
            Assert.Equal(0L, CLng(db.Valore("SELECT COUNT(*) FROM testmag")))
            Assert.Equal(0L, CLng(db.Valore("SELECT COUNT(*) FROM movmag")))

            ' The import/export writes it again and has it made as a new document: same number,
            ' totals worked out, the numbering brought up to it.
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 22, 10D)
            oCleBoll = db.Entita()
            Assert.True(oCleBoll.NuovoDocDaImportExport(DITTA, "B", ANNO, " ", 1, True))
            Assert.True(oCleBoll.SalvaDocumento("N"))
            Assert.Equal(1L, CLng(db.Valore("SELECT COUNT(*) FROM testmag")))
            Assert.Equal(12.2D, CDec(db.Valore("SELECT tm_totdoc FROM testmag WHERE tm_numdoc = 1")))
            Assert.Equal(2, oCleBoll.LegNuma("B", " ", ANNO))
        End Using
    End Sub

    <Fact>
    Public Sub DocStornaImportExport_BollaDiUnEsercizioChiuso_Rifiutata()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciBolla(db, 1, New Date(ANNO - 1, 12, 31), 22, 10D)
            Dim oCleBoll As CLEVEBOLL = EntitaSullaDitta(db)

            Assert.False(oCleBoll.DocStornaImportExport(DITTA, "B", ANNO - 1, " ", 1, True))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("anteriore all'inizio dell'esercizio in corso"))
            Assert.Equal(1L, CLng(db.Valore("SELECT COUNT(*) FROM movmag")))
        End Using
    End Sub

    <Fact>
    Public Sub DocStornaImportExport_BollaInesistente_NelLogEChiedeDiVederlo()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            Dim oCleBoll As CLEVEBOLL = EntitaSullaDitta(db)
            Dim strLog As String = Path.Combine(db.oApp.ServerDir, "CLEVEBOLL_test.log")
            db.Risposta = "NO"

            Assert.False(oCleBoll.DocStornaImportExport(DITTA, "B", ANNO, " ", 5, True))

            Assert.Contains(db.Messaggi, Function(m) m.Contains("Visualizzare il file?"))
            Dim strTesto As String = File.ReadAllText(strLog)
            File.Delete(strLog)
            Assert.StartsWith("DocStorna", strTesto)
            Assert.Contains("numero: 5 inesistente.", strTesto)
        End Using
    End Sub

    <Fact>
    Public Sub ScorporaPrezzo_IlPrezzoIvatoDiventaNetto()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 22, 10D)
            Dim oCleBoll As CLEVEBOLL = ApriBolla(db, 1)

            Assert.True(oCleBoll.ScorporaPrezzo(oCleBoll.dttEC.Rows(0)))

            ' 10 / 1,22 to the 5 decimals of unit prices.
            Assert.Equal(8.19672D, CDec(oCleBoll.dttEC.Rows(0)("ec_prezzo")))
        End Using
    End Sub

    <Fact>
    Public Sub ScorporaPrezzo_BollaEsenteConListinoIvato_UsaLIvaDellArticolo()
        Using db As New TestDb
            InserisciAnagrafiche(db)
            db.Esegui("INSERT INTO tablist (tb_codlist, tb_ivato) VALUES (3, 'S')")
            ' An exempt note (code 80) on VAT-inclusive list 3: the price still carries the article's 22%.
            InserisciBolla(db, 1, New Date(ANNO, 3, 1), 80, 12.2D)
            db.Esegui("UPDATE testmag SET tm_codese = 80, tm_listino = 3")
            Dim oCleBoll As CLEVEBOLL = ApriBolla(db, 1)

            Assert.True(oCleBoll.ScorporaPrezzo(oCleBoll.dttEC.Rows(0)))

            Assert.Equal(10D, CDec(oCleBoll.dttEC.Rows(0)("ec_prezzo")))
        End Using
    End Sub

End Class
