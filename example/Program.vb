Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite
Imports SytaVan
Imports SytaVan.CLN__STD

''' <summary>
''' The host's part: opens (or creates from Schema.sql) the database given on the command line,
''' sets up the entity, creates and saves a delivery note for the customer and articles given,
''' reopens it and prints its header and rows.
''' Usage: Example database.db [company customer article:quantity ...]
''' </summary>
Module Program

    Function Main(ByVal args() As String) As Integer
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.CurrentCulture
        If args.Length < 1 Then
            Console.WriteLine("Usage: Example database.db [company customer article:quantity ...]")
            Return 2
        End If
        If Not File.Exists(args(0)) Then
            Using dbConn As New SqliteConnection("Data Source=" & args(0))
                dbConn.Open()
                Using dbCmd As SqliteCommand = dbConn.CreateCommand()
                    dbCmd.CommandText = File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql"))
                    dbCmd.ExecuteNonQuery()
                End Using
            End Using
            Console.WriteLine("Created " & args(0) & " from Schema.sql")
        End If
        If args.Length < 4 Then Return 0

        Dim strDitta As String = args(1)
        Dim oApp As New CLE__APP(args(0), Environment.UserName)
        oApp.Ditta = strDitta
        Dim oMenu As New CLELBMENU(oApp)
        Dim oCleBoll As New CLEVEBOLL
        AddHandler oCleBoll.RemoteEvent, AddressOf Evento
        If Not oCleBoll.Init(oApp, Nothing, oMenu, "", False, "", "") Then Return 1

        Dim nAnno As Integer = Date.Today.Year
        Dim ds As New DataSet
        If Not oCleBoll.ApriDoc(strDitta, True, "B", nAnno, " ", 0, ds) Then Return 1
        Dim lNumdoc As Integer = oCleBoll.LegNuma("B", " ", nAnno)
        If Not oCleBoll.NuovoDocumento(strDitta, "B", nAnno, " ", lNumdoc) Then Return 1
        ' The header of the note: the customer given, warehouse 1, document kind 1, causale 1,
        ' sales offset account (contropartita) 1, which the rows take.
        With oCleBoll.dttET.Rows(0)
            .Item("et_conto") = CInt(args(2))
            .Item("et_magaz") = 1
            .Item("et_tipobf") = 1
            .Item("et_causale") = 1
            .Item("et_controp") = 1
        End With
        For i As Integer = 3 To args.Length - 1
            Dim aArt() As String = args(i).Split(":"c)
            oCleBoll.AggiungiRigaCorpo(True, aArt(0), 0, Decimal.Parse(aArt(1), CultureInfo.InvariantCulture), 0, 0)
            If Not oCleBoll.RecordSalva(oCleBoll.dttEC.Rows.Count - 1, False, Nothing) Then Return 1
        Next
        If Not oCleBoll.SalvaDocumento("N") Then Return 1

        ds = New DataSet
        If Not oCleBoll.ApriDoc(strDitta, False, "B", nAnno, " ", lNumdoc, ds) Then Return 1
        With oCleBoll.dttET.Rows(0)
            Console.WriteLine("Delivery note " & .Item("et_tipork").ToString & " " & .Item("et_anno").ToString & "/" & .Item("et_serie").ToString.Trim & "/" & .Item("et_numdoc").ToString & " of " & NTSCDate(.Item("et_datdoc")).ToShortDateString)
            Console.WriteLine("Customer " & .Item("et_conto").ToString & ": " & .Item("xx_conto").ToString.Replace(vbCrLf, " "))
            Console.WriteLine("Total " & NTSCDec(.Item("et_totdoc")).ToString(oApp.FormatImporti))
        End With
        For Each dtrRiga As DataRow In oCleBoll.dttEC.Rows
            Console.WriteLine("  " & dtrRiga("ec_riga").ToString & "  " & dtrRiga("ec_codart").ToString & "  " & dtrRiga("ec_descr").ToString & "  " & _
                              NTSCDec(dtrRiga("ec_quant")).ToString(oApp.FormatQta) & " x " & NTSCDec(dtrRiga("ec_prezzo")).ToString(oApp.FormatPrzUn) & " = " & NTSCDec(dtrRiga("ec_valore")).ToString(oApp.FormatImporti))
        Next
        oCleBoll.RipristinaDocumento()
        Return 0
    End Function

    ''' <summary>Prints every message of the entity and answers its questions with yes.</summary>
    Private Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
        Console.WriteLine("[" & e.TipoEvento & "] " & e.Message)
        If e.TipoEvento.StartsWith("MSG_") Then e.RetValue = "YES"
    End Sub

End Module
