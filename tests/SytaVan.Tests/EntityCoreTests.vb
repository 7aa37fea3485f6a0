Imports SytaVan

''' <summary>
''' The base-entity rules that opening and creating a document rest on: the column dispatchers of
''' the rows, the lock of a document open in two entities, the data an opened row gets from its
''' causale.
''' </summary>
Public Class EntityCoreTests

    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Delivery note 7 of customer 1001 with one row of article A1 on causale 1 (an unload).</summary>
    Private Shared Sub InserisciBolla(ByVal db As TestDb)
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1) VALUES (@p0, 1001, 'C', 'Rossi Spa')", DITTA)
        db.Esegui("INSERT INTO tabcaum (tb_codcaum, tb_descaum, tb_tipcaum, tb_testci, tb_esist) VALUES (1, 'Vendita', 'S', 'D', -1)")
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc, tm_causale, tm_flcont) VALUES (@p0, 'B', @p1, ' ', 7, 1001, @p2, 1, 'N')",
                  DITTA, ANNO, New Date(ANNO, 3, 1))
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_causale, mm_quant) VALUES (@p0, 'B', @p1, ' ', 7, 1, 'A1', 1, 5)", DITTA, ANNO)
    End Sub

    <Fact>
    Public Sub ColonnaDelleRighe_PassaPerIlSuoGestore()
        Using db As New TestDb
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Dim ds As New DataSet
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, ds))
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", 1))
            oCleBoll.AggiungiRigaCorpo(False, "A1", 0, 1, 0, 0)

            ' BeforeColUpdate_CORPO_ec_clanno turns a year before 1900 into 0, with its message.
            oCleBoll.dttEC.Rows(0)("ec_clanno") = 1500

            Assert.Equal(0, CInt(oCleBoll.dttEC.Rows(0)("ec_clanno")))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Inserire un numero compreso tra 1900 e 2099"))
        End Using
    End Sub

    <Fact>
    Public Sub DocumentoApertoAltrove_AvvisatoFinoAQuandoLAltroNonLoLascia()
        Using db As New TestDb
            InserisciBolla(db)
            Dim oPrimo As CLEVEBOLL = db.Entita()
            Dim oSecondo As CLEVEBOLL = db.Entita()
            Assert.True(oPrimo.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))
            Assert.DoesNotContain(db.Messaggi, Function(m) m.Contains("già aperto"))

            Assert.True(oSecondo.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))
            Assert.Contains(db.Messaggi, Function(m) m.Contains("Il documento è già aperto dall'operatore test"))

            ' Moving to a new document lets the one open before go.
            db.Messaggi.Clear()
            Assert.True(oPrimo.NuovoDocumento(DITTA, "B", ANNO, " ", 8))
            oSecondo.RipristinaDocumento()
            Assert.True(db.Entita().ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))
            Assert.DoesNotContain(db.Messaggi, Function(m) m.Contains("già aperto"))
        End Using
    End Sub

    <Fact>
    Public Sub RigheAperte_PrendonoIDatiDellaLoroCausale()
        Using db As New TestDb
            InserisciBolla(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))

            Dim dtrRiga As DataRow = oCleBoll.dttEC.Rows(0)
            Assert.Equal("Vendita", CStr(dtrRiga("xxo_causale")))
            Assert.Equal("S", CStr(dtrRiga("xxo_tipcaum")))
            Assert.Equal(-1, CInt(dtrRiga("xxo_esist")))
            Assert.Equal("Vendita", CStr(oCleBoll.dttET.Rows(0)("xx_causale")))
        End Using
    End Sub

End Class
