Imports SytaVan

''' <summary>
''' Order lines imported into a new delivery note as the host does it (ImportaOrdini with the
''' selected order headers, EvadiRigaOrdineDkkons for one row and a quantity), what saving and
''' deleting the note leave on the order rows, and the orders that are refused.
''' </summary>
Public Class ImportOrdiniTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer lConto and order R/ANNO/lNumord for it: row 1 article A1 10 x 2,50, row 2 article A2 4 x 7,00.</summary>
    Private Shared Sub InserisciOrdine(ByVal db As TestDb, ByVal lNumord As Integer, ByVal lConto As Integer, Optional ByVal dtOrdine As Date = #2/1/2024#)
        db.Esegui("INSERT OR IGNORE INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES (@p0, @p1, 'C', 'Cliente')", DITTA, lConto)
        db.Esegui("INSERT OR IGNORE INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A1', 'Articolo uno', 'PZ', 22)", DITTA)
        db.Esegui("INSERT OR IGNORE INTO artico (codditt, ar_codart, ar_descr, ar_unmis, ar_codiva) VALUES (@p0, 'A2', 'Articolo due', 'PZ', 22)", DITTA)
        db.Esegui("INSERT OR IGNORE INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_testci) VALUES (1, 'Vendita', 'S', 'D')")
        db.Esegui("INSERT OR IGNORE INTO tabtpbf (tb_codtpbf, tb_destpbf) VALUES (1, 'Bolla')")
        db.Esegui("INSERT OR IGNORE INTO tabpaga (tb_codpaga, tb_despaga, tb_tippaga) VALUES (5, 'Rimessa diretta', 3)")
        db.Esegui("INSERT OR IGNORE INTO tabciva (tb_codciva, tb_desciva, tb_aliq) VALUES (22, 'Iva 22%', 22)")
        db.Esegui("INSERT INTO testord (codditt, td_tipork, td_anno, td_serie, td_numord, td_conto, td_tipobf, td_codpaga, td_scorpo, td_datord) VALUES (@p0, 'R', @p1, ' ', @p2, @p3, 1, 5, 'N', @p4)",
                  DITTA, ANNO, lNumord, lConto, dtOrdine)
        db.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_descr, mo_unmis, mo_ump, mo_codiva, mo_controp, mo_quant, mo_prezzo)" &
                  " VALUES (@p0, 'R', @p1, ' ', @p2, 1, 'A1', 'Articolo uno', 'PZ', 'PZ', 22, 1, 10, 2.5)", DITTA, ANNO, lNumord)
        db.Esegui("INSERT INTO movord (codditt, mo_tipork, mo_anno, mo_serie, mo_numord, mo_riga, mo_codart, mo_descr, mo_unmis, mo_ump, mo_codiva, mo_controp, mo_quant, mo_prezzo)" &
                  " VALUES (@p0, 'R', @p1, ' ', @p2, 2, 'A2', 'Articolo due', 'PZ', 'PZ', 22, 1, 4, 7)", DITTA, ANNO, lNumord)
    End Sub

    ''' <summary>A new delivery note (or document of type strTipo) of ANNO, as the host opens it, for customer lConto (0 = none yet).</summary>
    Private Shared Function NuovaBolla(ByVal db As TestDb, ByVal lConto As Integer, Optional ByVal strTipo As String = "B") As CLEVEBOLL
        Dim oCleBoll As CLEVEBOLL = db.Entita()
        Dim ds As New DataSet
        Assert.True(oCleBoll.ApriDoc(DITTA, True, strTipo, ANNO, " ", 0, ds))
        Assert.True(oCleBoll.NuovoDocumento(DITTA, strTipo, ANNO, " ", oCleBoll.LegNuma(strTipo, " ", ANNO)))
        oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 1)
        oCleBoll.dttET.Rows(0)("et_magaz") = 1
        oCleBoll.dttET.Rows(0)("et_causale") = 1
        oCleBoll.dttET.Rows(0)("et_tipobf") = 1
        If lConto <> 0 Then oCleBoll.dttET.Rows(0)("et_conto") = lConto
        oCleBoll.dttET.Rows(0)("et_codpaga") = 5
        Return oCleBoll
    End Function

    ''' <summary>The selection of whole orders the host hands to ImportaOrdini("T", ...).</summary>
    Private Shared Function Testate(ByVal ParamArray aOrdini()() As Integer) As DataTable
        Dim dttOrd As New DataTable
        dttOrd.Columns.Add("td_tipork", GetType(String))
        dttOrd.Columns.Add("td_anno", GetType(Integer))
        dttOrd.Columns.Add("td_serie", GetType(String))
        dttOrd.Columns.Add("td_numord", GetType(Integer))
        dttOrd.Columns.Add("td_conto", GetType(Integer))
        dttOrd.Columns.Add("td_tipobf", GetType(Integer))
        For Each aOrd() As Integer In aOrdini
            dttOrd.Rows.Add("R", ANNO, " ", aOrd(0), aOrd(1), 1)
        Next
        Return dttOrd
    End Function

    Private Shared Function QuaEva(ByVal db As TestDb, ByVal lNumord As Integer, ByVal nRiga As Integer) As Decimal
        Return CDec(db.Valore("SELECT mo_quaeva FROM movord WHERE codditt = @p0 AND mo_numord = @p1 AND mo_riga = @p2", DITTA, lNumord, nRiga))
    End Function

    <Fact>
    Public Sub ImportaOrdini_DueRigheNellaBollaConArticoloQuantitaPrezzoERiferimento()
        Using db As New TestDb
            InserisciOrdine(db, 5, 1001)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 0)

            Assert.True(oCleBoll.ImportaOrdini("T", Testate({5, 1001})))

            Assert.Empty(db.Messaggi)
            ' The first order gives the note its customer.
            Assert.Equal(1001, CInt(oCleBoll.dttET.Rows(0)("et_conto")))
            Dim aRighe() As DataRow = oCleBoll.dttEC.Select("", "ec_riga")
            Assert.Equal(2, aRighe.Length)
            Assert.Equal({"A1", "A2"}, aRighe.Select(Function(r) CStr(r("ec_codart"))).ToArray())
            Assert.Equal({10D, 4D}, aRighe.Select(Function(r) CDec(r("ec_quant"))).ToArray())
            Assert.Equal({2.5D, 7D}, aRighe.Select(Function(r) CDec(r("ec_prezzo"))).ToArray())
            For nI As Integer = 0 To 1
                Assert.Equal("R", CStr(aRighe(nI)("ec_ortipo")))
                Assert.Equal(5, CInt(aRighe(nI)("ec_ornum")))
                Assert.Equal(nI + 1, CInt(aRighe(nI)("ec_orriga")))
                ' A whole order is evaded to the full.
                Assert.Equal("S", CStr(aRighe(nI)("ec_salcon")))
            Next
            ' Saved, the note closes both order rows.
            Assert.True(oCleBoll.SalvaDocumento("N"))
            Assert.Equal({10D, 4D}, {QuaEva(db, 5, 1), QuaEva(db, 5, 2)})
            Assert.Equal(2L, CLng(db.Valore("SELECT COUNT(*) FROM movord WHERE mo_numord = 5 AND mo_flevas = 'S'")))
        End Using
    End Sub

    <Fact>
    Public Sub EvasioneParziale_IlSalvataggioLasciaIlResiduoELaCancellazioneLoRestituisce()
        Using db As New TestDb
            InserisciOrdine(db, 5, 1001)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)

            Assert.True(oCleBoll.EvadiRigaOrdineDkkons("R", ANNO, " ", 5, 1, 3))
            Assert.Empty(db.Messaggi)
            Assert.Equal(1, oCleBoll.dttEC.Rows.Count)
            Assert.Equal(3D, CDec(oCleBoll.dttEC.Rows(0)("ec_quant")))
            Assert.Equal("C", CStr(oCleBoll.dttEC.Rows(0)("ec_salcon")))
            Assert.True(oCleBoll.SalvaDocumento("N"))

            ' 3 of 10 evaded: the row stays open with 7 to evade; the other row is untouched.
            Assert.Equal(3D, QuaEva(db, 5, 1))
            Assert.Equal("C", CStr(db.Valore("SELECT mo_flevas FROM movord WHERE mo_numord = 5 AND mo_riga = 1")))
            Assert.Equal(0D, QuaEva(db, 5, 2))
            Dim oAltra As CLEVEBOLL = NuovaBolla(db, 1001)
            Assert.True(oAltra.EvadiRigaOrdineDkkons("R", ANNO, " ", 5, 1, 7))
            Assert.Equal("S", CStr(oAltra.dttEC.Rows(0)("ec_salcon")))

            ' Opened again and saved unchanged, the note evades the same 3; deleted, it gives them back.
            Dim lNumdoc As Integer = CInt(oCleBoll.dttET.Rows(0)("et_numdoc"))
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", lNumdoc, New DataSet))
            Assert.True(oCleBoll.SalvaDocumento("U"))
            Assert.Equal(3D, QuaEva(db, 5, 1))
            Assert.True(oCleBoll.SalvaDocumento("D"))
            Assert.Equal(0D, QuaEva(db, 5, 1))
            Assert.Equal("C", CStr(db.Valore("SELECT mo_flevas FROM movord WHERE mo_numord = 5 AND mo_riga = 1")))
        End Using
    End Sub

    <Fact>
    Public Sub OrdiniNonImportabili_DiClientiDiversiRifiutatiConIlMessaggio_GiaEvasiSenzaRighe()
        Using db As New TestDb
            InserisciOrdine(db, 5, 1001)
            InserisciOrdine(db, 6, 1002)
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 0)

            ' Orders of two customers into a note that has none yet.
            Assert.False(oCleBoll.ImportaOrdini("T", Testate({5, 1001}, {6, 1002})))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("non sono intestati tutti allo stesso cliente"))
            Assert.Equal(0, oCleBoll.dttEC.Rows.Count)

            ' An order evaded to the full brings no row, whether a row of it or the whole order is asked for.
            db.Esegui("UPDATE movord SET mo_quaeva = mo_quant, mo_flevas = 'S' WHERE mo_numord = 5")
            Assert.True(oCleBoll.EvadiRigaOrdineDkkons("R", ANNO, " ", 5, 1, 3))
            Assert.True(oCleBoll.ImportaOrdini("T", Testate({5, 1001})))
            Assert.Equal(0, oCleBoll.dttEC.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub GetOrdiniPerAutoevasione_RigheAperteDelClienteDallaPiuVecchia_ImportateNellaBolla()
        Using db As New TestDb
            InserisciOrdine(db, 5, 1001, New Date(ANNO, 2, 10))
            InserisciOrdine(db, 6, 1001, New Date(ANNO, 2, 1))
            InserisciOrdine(db, 7, 1001)
            InserisciOrdine(db, 8, 1002)
            db.Esegui("UPDATE movord SET mo_quaeva = 4 WHERE mo_numord = 6")
            db.Esegui("UPDATE movord SET mo_flevas = 'S' WHERE mo_numord = 7")
            Dim oCleBoll As CLEVEBOLL = NuovaBolla(db, 1001)
            Dim dttRighe As New DataTable

            Assert.True(oCleBoll.GetOrdiniPerAutoevasione("A1", 0, 1001, 0, "N", dttRighe))

            ' Article A1 of the open orders of 1001, the oldest order first, with what is left to evade.
            Assert.Equal({6, 5}, dttRighe.Rows.Cast(Of DataRow).Select(Function(r) CInt(r("mo_numord"))).ToArray())
            Assert.Equal({6D, 10D}, dttRighe.Rows.Cast(Of DataRow).Select(Function(r) CDec(r("xx_quadaeva"))).ToArray())
            dttRighe.Rows.RemoveAt(1)
            Assert.True(oCleBoll.ImportaOrdini("R", dttRighe))
            Assert.Equal(6D, CDec(oCleBoll.dttEC.Rows(0)("ec_quant")))
            Assert.Equal(6, CInt(oCleBoll.dttEC.Rows(0)("ec_ornum")))
            Assert.Equal("S", CStr(oCleBoll.dttEC.Rows(0)("ec_salcon")))
        End Using
    End Sub

    <Fact>
    Public Sub NotaDiPrelievo_PrenotaLaRigaDOrdine_LaBollaCheEvadeLaNotaEvadeLOrdine()
        Using db As New TestDb
            InserisciOrdine(db, 5, 1001)
            Dim oNota As CLEVEBOLL = NuovaBolla(db, 1001, "W")

            Assert.True(oNota.EvadiRigaOrdineDkkons("R", ANNO, " ", 5, 1, 3))
            Assert.True(oNota.SalvaDocumento("N"))

            ' A picking note books the 3, it does not evade them.
            Assert.Equal(3D, CDec(db.Valore("SELECT mo_quapre FROM movord WHERE mo_numord = 5 AND mo_riga = 1")))
            Assert.Equal(0D, QuaEva(db, 5, 1))
            ' The delivery note made from the picking note evades them and frees the booking.
            Dim oCld As New CLD__BASE
            oCld.Init(db.oApp)
            Dim oBolla As CLEVEBOLL = NuovaBolla(db, 1001)
            Assert.True(oBolla.ImportaNote(oCld.OpenRecordset("SELECT * FROM testmag WHERE codditt = @p0 AND tm_tipork = 'W'", DITTA)))
            Assert.Equal(5, CInt(oBolla.dttEC.Rows(0)("ec_ornum")))
            Assert.True(oBolla.SalvaDocumento("N"))
            Assert.Equal(0D, CDec(db.Valore("SELECT mo_quapre FROM movord WHERE mo_numord = 5 AND mo_riga = 1")))
            Assert.Equal(3D, QuaEva(db, 5, 1))
        End Using
    End Sub

End Class
