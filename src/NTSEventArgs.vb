''' <summary>
''' Message or question that an entity sends to its host through RemoteEvent. TipoEvento is ""
''' for a plain message or the kind of question ("MSG_YESNO", "MSG_NOYES", "MSG_INFO",
''' "MSG_CANCOK", ...); the host answers a question by setting RetValue ("YES", "NO", "CANCEL", ...).
''' </summary>
Public Class NTSEventArgs
    Inherits System.EventArgs

    Public Overridable Property TipoEvento As String = ""
    Public Overridable Property Message As String = ""
    Public Overridable Property RetValue As String = ""

    Public Sub New(Optional ByVal strTipoEvento As String = "", Optional ByVal strMessage As String = "")
        TipoEvento = strTipoEvento
        Message = strMessage
    End Sub
End Class
