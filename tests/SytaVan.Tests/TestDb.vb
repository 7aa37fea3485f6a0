Imports System.Globalization
Imports System.IO
Imports Microsoft.Data.Sqlite

''' <summary>
''' A fresh database made from Schema.sql in a temporary file, and the entity set up on it as the
''' host does (CLE__APP, CLELBMENU, CLEVEBOLL.Init), with it-IT as the current culture. The
''' entity's messages are collected in Messaggi; its questions get Risposta.
''' </summary>
Public Class TestDb
    Implements IDisposable

    Public ReadOnly strFile As String = Path.Combine(Path.GetTempPath(), "sytavan-" & Guid.NewGuid().ToString("N") & ".db")
    Public ReadOnly Messaggi As New List(Of String)
    Public Risposta As String = "YES"
    Public oApp As CLE__APP
    Public oMenu As CLELBMENU

    Public Sub New()
        CultureInfo.CurrentCulture = New CultureInfo("it-IT")
        CultureInfo.DefaultThreadCurrentCulture = CultureInfo.CurrentCulture
        Esegui(File.ReadAllText(Path.Combine(AppContext.BaseDirectory, "Schema.sql")))
        oApp = New CLE__APP(strFile, "test")
        oMenu = New CLELBMENU(oApp)
    End Sub

    ''' <summary>Runs SQL on the database, values as @p0, @p1, ...</summary>
    Public Sub Esegui(ByVal strSQL As String, ParamArray aValori() As Object)
        Using dbConn As New SqliteConnection("Data Source=" & strFile)
            dbConn.Open()
            Using dbCmd As SqliteCommand = dbConn.CreateCommand()
                dbCmd.CommandText = strSQL
                For i As Integer = 0 To aValori.Length - 1
                    dbCmd.Parameters.AddWithValue("@p" & i, aValori(i))
                Next
                dbCmd.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>The first column of the first row of a query.</summary>
    Public Function Valore(ByVal strSQL As String, ParamArray aValori() As Object) As Object
        Using dbConn As New SqliteConnection("Data Source=" & strFile)
            dbConn.Open()
            Using dbCmd As SqliteCommand = dbConn.CreateCommand()
                dbCmd.CommandText = strSQL
                For i As Integer = 0 To aValori.Length - 1
                    dbCmd.Parameters.AddWithValue("@p" & i, aValori(i))
                Next
                Return dbCmd.ExecuteScalar()
            End Using
        End Using
    End Function

    ''' <summary>A CLEVEBOLL set up as the host does it.</summary>
    Public Function Entita() As CLEVEBOLL
        Dim oCleBoll As New CLEVEBOLL
        AddHandler oCleBoll.RemoteEvent, AddressOf Evento
        oCleBoll.Init(oApp, Nothing, oMenu, "", False, "", "")
        Return oCleBoll
    End Function

    Private Sub Evento(ByVal sender As Object, ByRef e As NTSEventArgs)
        Messaggi.Add(e.Message)
        If e.TipoEvento.StartsWith("MSG_") Then e.RetValue = Risposta
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        SqliteConnection.ClearAllPools()
        File.Delete(strFile)
    End Sub
End Class
