Imports SytaVan

''' <summary>
''' The jobs of opening and creating a document, as a host runs them: a new delivery note, a
''' stored one opened, a new one refused on a number that is taken.
''' </summary>
Public Class DocumentoTests

    ''' <summary>
    ''' DITTA and ANNO key every row the helper inserts and every call in the tests, so ApriDoc,
    ''' LegNuma and NuovoDocumento all look in the same company and year as the seeded data.
    ''' </summary>
    Private Const DITTA As String = "D1"
    Private Const ANNO As Integer = 2024

    ''' <summary>Customer 1001 and delivery note 7 of 1 March with one row.</summary>
    Private Shared Sub InserisciBolla(ByVal db As TestDb)
        ' Customer 1001 carries payment code 3, which the next line describes in tabpaga; the
        ' new-document test expects et_codpaga 3 to be copied from here once et_conto is set.
        db.Esegui("INSERT INTO anagra (codditt, an_conto, an_tipo, an_descr1, an_indir, an_cap, an_citta, an_prov, an_stato, an_codpag) VALUES (@p0, 1001, 'C', 'Rossi Spa', 'Via Roma 1', '20100', 'Milano', 'MI', 'IT', 3)", DITTA)
        db.Esegui("INSERT INTO tabpaga (tb_codpaga, tb_despaga) VALUES (3, 'Rimessa diretta')")
        ' Note 7 of type 'B' with the blank series already exists, so number 7 is the one the
        ' refusal test collides with, and the opening test reads this header back.
        db.Esegui("INSERT INTO testmag (codditt, tm_tipork, tm_anno, tm_serie, tm_numdoc, tm_conto, tm_datdoc) VALUES (@p0, 'B', @p1, ' ', 7, 1001, @p2)", DITTA, ANNO, New Date(ANNO, 3, 1))
        db.Esegui("INSERT INTO movmag (codditt, mm_tipork, mm_anno, mm_serie, mm_numdoc, mm_riga, mm_codart, mm_quant, mm_prezzo) VALUES (@p0, 'B', @p1, ' ', 7, 1, 'A1', 5, 2.5)", DITTA, ANNO)
        ' The numbering counter for type B, blank series and ANNO stands at 7; LegNuma reads it,
        ' and the first test expects the new document to get 8, one past the counter.
        db.Esegui("INSERT INTO tabnuma (codditt, tb_numtipo, tb_numserie, tb_numcodl, tb_numprog) VALUES (@p0, 'B', ' ', @p1, 7)", DITTA, ANNO)
    End Sub

    <Fact>
    Public Sub NuovoDocumento_NumeroTipoDataEDatiDelCliente()
        Using db As New TestDb
            InserisciBolla(db)
            ' Entita gives an entity bound to the same database and message log that db exposes,
            ' so db.Messaggi collects what it reports.
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            ' Opening with True and number 0 prepares empty tables for a new document;
            ' NuovoDocumento is called only after this, on the same entity.
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            Dim lNumdoc As Integer = oCleBoll.LegNuma("B", " ", ANNO)

            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", lNumdoc))
            ' The new header starts without a customer; assigning et_conto is what fills
            ' et_codpaga and xx_conto, with no explicit call.
            oCleBoll.dttET.Rows(0)("et_conto") = 1001

            With oCleBoll.dttET.Rows(0)
                ' 8 is the counter value 7 read by LegNuma plus one.
                Assert.Equal(8, CInt(.Item("et_numdoc")))
                Assert.Equal("B", CStr(.Item("et_tipork")))
                Assert.Equal(Date.Today, CDate(.Item("et_datdoc")))
                Assert.Equal(3, CInt(.Item("et_codpaga")))
                Assert.StartsWith("Rossi Spa", CStr(.Item("xx_conto")))
            End With
        End Using
    End Sub

    <Fact>
    Public Sub ApriDoc_TestataRigheEDescrizioneDelCliente()
        Using db As New TestDb
            InserisciBolla(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()

            ' Opening with False and number 7 loads the stored document: the tm_ and mm_ values
            ' seeded above are read back under et_ and ec_ names in dttET and dttEC.
            Assert.True(oCleBoll.ApriDoc(DITTA, False, "B", ANNO, " ", 7, New DataSet))

            Assert.Equal(New Date(ANNO, 3, 1), CDate(oCleBoll.dttET.Rows(0)("et_datdoc")))
            Assert.Equal(1, oCleBoll.dttEC.Rows.Count)
            Assert.Equal(5D, CDec(oCleBoll.dttEC.Rows(0)("ec_quant")))
            ' xx_conto joins name, address, postcode with town and province, and country with
            ' vbCrLf; the spaces after the name and before the country are part of the expected
            ' layout, so any change to that padding breaks this comparison.
            Assert.Equal("Rossi Spa  " & vbCrLf & "Via Roma 1" & vbCrLf & "20100 Milano (MI)   (IT)", CStr(oCleBoll.dttET.Rows(0)("xx_conto")))
        End Using
    End Sub

    <Fact>
    Public Sub NuovoDocumento_TipoBollaFatturaDalleOpzioni()
        Using db As New TestDb
            InserisciBolla(db)
            ' The tabpeve row is updated, not inserted, so the test relies on TestDb already
            ' holding one; its tb_tipobf 4 is expected to reach et_tipobf of the new note.
            db.Esegui("UPDATE tabpeve SET tb_tipobf = 4")
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))

            ' Number 8 is passed directly instead of through LegNuma; it is free because only note
            ' 7 exists.
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", 8))

            Assert.Equal(4, CInt(oCleBoll.dttET.Rows(0)("et_tipobf")))
        End Using
    End Sub

    <Fact>
    Public Sub NuovoDocumento_ClientePrivatoEDataUltimoAggiornamentoDellaDitta()
        Using db As New TestDb
            InserisciBolla(db)
            ' tb_dtulap is the company's last update of stock progressives and tb_conclpriv names
            ' customer 1001; with the two registro options below, the test expects a new document
            ' to start with et_conto 1001.
            db.Esegui("INSERT INTO tabanaz (codditt, tb_dtulap, tb_conclpriv) VALUES (@p0, @p1, 1001)", DITTA, New Date(ANNO, 3, 31))
            For Each aOpz As String() In {New String() {"ContoNuoviDoc", "-1"}, New String() {"ContoNuoviDocQuale", "1"}}
                db.Esegui("INSERT INTO registro (codditt, rg_programma, rg_sezione, rg_sottosez, rg_nome, rg_valore) VALUES (@p0, 'Bsveboll', 'Opzioni', '.', @p1, @p2)", DITTA, aOpz(0), aOpz(1))
            Next
            ' The company on oApp is set to DITTA before Entita is called, matching the codditt of
            ' the registro rows just inserted.
            db.oApp.Ditta = DITTA
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))
            Assert.True(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", 8))
            Assert.Equal(1001, CInt(oCleBoll.dttET.Rows(0)("et_conto")))

            ' The date assigned equals tb_dtulap and is refused: the cell keeps today's date and
            ' the message below is logged, so a new document's date must be strictly later than
            ' the last update.
            oCleBoll.dttET.Rows(0)("et_datdoc") = New Date(ANNO, 3, 31)

            Assert.Equal(Date.Today, CDate(oCleBoll.dttET.Rows(0)("et_datdoc")))
            Assert.Contains("La data del nuovo documento deve essere successiva alla data ultimo aggiornamento progressivi di magazzino.", db.Messaggi)
        End Using
    End Sub

    <Fact>
    Public Sub NuovoDocumento_NumeroGiaUsato_RifiutatoConIlSuoMessaggio()
        Using db As New TestDb
            InserisciBolla(db)
            Dim oCleBoll As CLEVEBOLL = db.Entita()
            Assert.True(oCleBoll.ApriDoc(DITTA, True, "B", ANNO, " ", 0, New DataSet))

            ' Number 7 already exists as type B, so NuovoDocumento returns False and logs a
            ' message naming the type by its description, not its letter.
            Assert.False(oCleBoll.NuovoDocumento(DITTA, "B", ANNO, " ", 7))

            Assert.Contains("Esiste già un documento di tipo 'D.D.T. emesso' con le stesse caratteristiche di quello che si desidera creare.", db.Messaggi)
        End Using
    End Sub

End Class
