''' <summary>
''' Base data layer: the services every document data layer shares (code-table look-ups, options,
''' currency decimals and conversions). The entity reaches it through ocldBase / oCldDocu, and
''' CLDVEBOLL inherits it.
''' </summary>
Public Class CLD__BASE

#Region " Init "
    ''' <summary>Hands the data layer the application object (oCldBoll.Init(oApp)).</summary>
    Public Overridable Sub Init(ByRef oApp As CLE__APP)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region " Code tables "
    ''' <summary>
    ''' Looks strCodice up in the code table named strTabella ("ANAGRA", "TABCAUM", "ARTICO",
    ''' "TABPEVE", ...) of company strDitta. strTipoCodice: "N" numeric code, "S" text code.
    ''' Returns True when the code exists; its row(s) come back in dttOut (a new table each call:
    ''' callers reuse one variable for different tables, or pass Nothing to test existence only)
    ''' and the description in strDescr. strOpz1..3: every caller passes "" or omits them.
    ''' </summary>
    Public Overridable Function ValCodiceDb(ByVal strCodice As String, ByVal strDitta As String, ByVal strTabella As String, ByVal strTipoCodice As String,
                                            Optional ByRef strDescr As String = "", Optional ByRef dttOut As DataTable = Nothing,
                                            Optional ByVal strOpz1 As String = "", Optional ByVal strOpz2 As String = "", Optional ByVal strOpz3 As String = "") As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Tells whether the barcode and the customer/supplier article-code tables are empty.</summary>
    Public Overridable Sub CheckBarcodeCodarfo(ByVal strDitta As String, ByRef bTableBarcodeEmpty As Boolean, ByRef bTableCodarfoEmpty As Boolean)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' Accounting year (escomp) that covers dtData: lEscomp gets 0 when none does; dttSerie
    ''' (callers pass Nothing or an empty variable) gets its rows.
    ''' </summary>
    Public Overridable Sub EscompFromDate(ByVal strDitta As String, ByVal dtData As Date, ByRef lEscomp As Integer, ByRef dttSerie As DataTable)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region " Options "
    ''' <summary>
    ''' Reads option strProgramma/strSezione/strSottoSezione/strNome and returns its text, or
    ''' strDefault when it is not set. strTipoDoc " " = no document-type qualifier;
    ''' strDefaultGlobale is, at every call site, the same value as strDefault.
    ''' </summary>
    Public Overridable Function GetSettingBus(ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottoSezione As String, ByVal strNome As String,
                                              ByVal strDefault As String, Optional ByVal strTipoDoc As String = " ", Optional ByVal strDefaultGlobale As String = "") As String
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Currencies "
    ''' <summary>Decimals of amounts in currency nValuta (0 = account currency).</summary>
    Public Overridable Function TrovaNdec(ByVal nValuta As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>Decimals of unit prices in currency nValuta (0 = account currency).</summary>
    Public Overridable Function TrovaNdecSuPrzUn(ByVal nValuta As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Converts dImporto from the account currency into currency nValuta at dCambio on dtData
    ''' (mma_prezzo -> mma_prezval). bArrotonda: every caller passes True. bOpz: every caller
    ''' passes False or omits it.
    ''' </summary>
    Public Overridable Function ConvImpEur(ByVal bArrotonda As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer, ByVal dtData As Date,
                                           ByVal dCambio As Decimal, Optional ByVal bOpz As Boolean = False) As Decimal
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Converts dImporto from currency nValuta into the account currency at dCambio on dtData
    ''' (mm_prezvalc -> price). bArrotonda: every caller passes True; bOpz: every caller passes False.
    ''' </summary>
    Public Overridable Function ConvImpValuta(ByVal strDitta As String, ByVal bArrotonda As Boolean, ByVal dImporto As Decimal, ByVal nValuta As Integer,
                                              ByVal dtData As Date, ByVal dCambio As Decimal, ByVal bOpz As Boolean) As Decimal
        Throw New NotImplementedException()
    End Function
#End Region

End Class
