''' <summary>
''' Application object (oApp) that the host creates and hands to each entity: the database, the
''' user, the texts, the display formats and the licence of the installation.
''' </summary>
Public Class CLE__APP

#Region " Fields "
    ''' <summary>The SQLite database file that the data layers open.</summary>
    Public strDbFile As String = ""
    ''' <summary>The company the host works on (the entity's strDittaCorrente until a document names another).</summary>
    Public Ditta As String = ""
    Public User As New CLEUSER
    Public oGvar As New CLEGVAR
    Public InfoError As String = ""
    Public ErrorLogFile As String = ""
    Public ServerDir As String = ""
    Public NetDir As String = ""
    Public ValutaCorrente As String = "EUR"
    Public NDecQta As Integer = 3
    Public FormatQta As String = "#,##0.000"
    Public FormatImporti As String = "#,##0.00"
    Public FormatImpVal As String = "#,##0.00"
    Public FormatPrzUn As String = "#,##0.00000"
    Public FormatSconti As String = "#,##0.00"
#End Region

    Public Class CLEUSER
        Public Nome As String = ""
    End Class

    Public Class CLEGVAR
        Public bSpesePiedeIvateDocScorporo As Boolean = False
        Public bIvaSpeseIncassoDaImponibMaggiore As Boolean = False
    End Class

    Public Sub New(ByVal strDatabase As String, ByVal strUtente As String)
        strDbFile = strDatabase
        User.Nome = strUtente
        ServerDir = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(strDatabase))
        NetDir = ServerDir
        ErrorLogFile = System.IO.Path.Combine(ServerDir, "error.log")
    End Sub

    ''' <summary>
    ''' Returns the text of a message with its "|" markers (which set off the variable parts)
    ''' removed. Translations are not installed, so the text is the given one.
    ''' </summary>
    Public Overridable Function Tr(ByVal oObj As Object, ByVal lIdMsg As Long, ByVal strMsg As String) As String
        Return strMsg.Replace("|", "")
    End Function

#Region " Licence "
    ' No licence is installed: every module mask of every company reads 0, so the licensed modules
    ' stay off.
    Public Overridable Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Overridable Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Overridable Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function
#End Region

End Class
