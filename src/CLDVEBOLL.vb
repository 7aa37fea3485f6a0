Imports System.Data.Common

''' <summary>
''' Data layer of the sales document entity (CLEVEBOLL): reads and writes the document, its rows and
''' what they evade, on the SQLite database of CLE__APP.
''' </summary>
Public Class CLDVEBOLL
    Inherits CLD__BASE

#Region "Conto lavoro: aggiornamento MOVCLA"
    Public Overridable Function AggMovcla1(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttMovclaFase As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal strCodart As String, ByRef dttMmclz As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla3(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByVal bNew As Boolean, ByRef dttMmclFasez As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla4(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dttMovclaFase As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla5(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByVal bNew As Boolean, ByRef dttMmclz As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla6(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lCommeca As Integer, ByRef dttMmclz As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function AggMovcla7(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strCodart As String, ByVal lCommeca As Integer, ByVal strDatdoc As String, ByVal bPerCommessa As Boolean, ByVal bNew As Boolean, ByRef dttMmclFasez As DataTable, ByVal bFiltroCliente As Boolean, ByVal lConto As Integer) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Conto lavoro: controlli e letture"
    Public Overridable Function CheckCancelDocRiga_Ctolavoro(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttMovclaCS As DataTable, ByRef dttEt As DataTable, ByRef dttEtImp As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckCancelDocRiga_movcla(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckCancelDocRiga_movcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckCancelDocRiga_movcla3(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttWrk As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckScaricoMovcla(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckScaricoMovcla1(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckScaricoMovcla2(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByRef dttTmp As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckInAvlavp(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal nRigaa As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function ClavGetDatiRiga(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByRef dttTmp As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub ClavGetTmDatdoc(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByVal nClriga As Integer, ByRef dttTmp As DataTable)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Sub ClavGetTmDatdoc(ByVal strDitta As String, ByVal strCltipo As String, ByVal nClanno As Integer, ByVal strClserie As String, ByVal lClnum As Integer, ByRef dttTmp As DataTable)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "Apertura documento"
    Public Overridable Function ApriDocumento(ByVal strDitta As String, ByVal bNew As Boolean, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef ds As DataSet, ByVal bModTCO As Boolean, ByVal bModPM As Boolean, ByVal nOrdrig As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function ApriDocumentoGetOrdSalcon(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDocOrd As DataTable, ByRef dttDocSuc As DataTable, ByRef dttDocSucLavcent As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckEsist(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef bDocEsistente As Boolean, ByRef strTipodocOrig As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckSoloSerieInTRKTPBF(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal strSerie As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckDatiIntra(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CollegaMGDI(ByVal strDitta As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "IVA, sconti, acconti"
    Public Overridable Function AliquotaIva(ByVal nCodiva As Integer) As Decimal
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CalcolaIva(ByVal dImporto As Decimal, ByVal nCodiva As Integer, ByVal nDecimali As Integer) As Decimal
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CalcolaScontiTestataTrovaSconti(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDatdoc As String, ByVal dQuant As Decimal, ByRef dSconto1 As Decimal, ByRef dSconto2 As Decimal, ByVal nClascon As Integer, ByRef bIva As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckAcconti(ByVal strDitta As String, ByVal bDocEmesso As Boolean, ByVal lConto As Integer, ByVal bScorporo As Boolean, ByVal nValuta As Integer, ByVal lCommeca As Integer, ByVal strDatdoc As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CheckAltriDocNelMese_SpeseIncSoloSuPrimaFatt(ByVal strDitta As String, ByVal lConto As Integer, ByVal strDaData As String, ByVal strAData As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Esercizio e contabilita' analitica"
    Public Overridable Function CheckEsercizioInCa2(ByVal strDitta As String, ByVal strDatdoc As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function DataInizioEsercizio(ByVal strDitta As String, ByRef dttEser As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Picking e ricevimento"
    Public Overridable Function CancellaEtichetteUdC(ByVal dttET As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub CancellaTabellePickingRicevimento(ByVal strDitta As String, ByVal lIdPick As Integer)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function CheckNotaPrelVistatoDB(ByVal strDitta As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDati As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Project management"
    Public Overridable Function AggProesebDaMovmagDao(ByVal strDitta As String, ByVal nModo As Integer, ByVal strTabMovmag As String, ByVal lIIMovmag As Integer, ByVal strTabProeseb As String, ByVal lIIProeseb As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nRiga As Integer, ByVal strDatdoc As String, ByVal oTrans As DbTransaction, ByVal dttEC As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function Caricattproesebappo(ByVal strDitta As String, ByVal lIIttproesebappo As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal oTrans As DbTransaction) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function ControllaSalconFratelliDao(ByVal strDitta As String, ByVal strTabProeseb As String, ByVal lIIProeseb As Integer, ByVal strTabTasks As String, ByVal lIITasks As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer, ByVal bSoloChiusi As Boolean, ByRef strMsg As String, ByVal oTrans As DbTransaction) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub CheckPM(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttPM As DataTable)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region "Collaudi e conto visione"
    Public Overridable Function CheckRkinTabtcon(ByVal strDitta As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CercaContrda(ByVal strDitta As String, ByVal strProgramma As String, ByVal strTipork As String, ByVal nMagaz As Integer, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal nCausale As Integer, ByVal nFase As Integer, ByVal strDatdoc As String, ByVal bSuDocEmessi As Boolean, ByRef nQuaOr As Integer, ByRef nQuaPre As Integer, ByRef nQuaEva As Integer, ByRef nQuaOrev As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function CreaSaldiCtoVisione(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal nMagaz As Integer, ByVal lConto As Integer, ByVal lCoddest As Integer, ByVal strCodart As String, ByVal nFase As Integer, ByRef dsSaldi As DataSet) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Opzioni di registro"
    Public Overridable Function GetSettingBusDitt(ByVal strDitta As String, ByVal strProgramma As String, ByVal strSezione As String, ByVal strSottosezione As String, ByVal strChiave As String, ByVal strValoreStd As String, Optional ByVal strTipodoc As String = " ", Optional ByVal strDefault As String = "") As String
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Esistenza documenti e righe"
    Public Overridable Function EsisteDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttDoc As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function EsisteMovmagRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function EsisteCollaudo(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetDatdocLastDoc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByRef strTiporkPrec As String, ByVal lNumdoc As Integer, ByRef strDatdocSucc As String, ByRef strTiporkSucc As String) As Date
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQueryStampaPdf(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer) As String
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Allegati e import/export"
    Public Overridable Function DuplicaDocAllole(ByVal strDitta As String, ByVal strTiporkOrig As String, ByVal nAnnoOrig As Integer, ByVal strSerieOrig As String, ByVal lNumdocOrig As Integer, ByVal strTiporkNew As String, ByVal nAnnoNew As Integer, ByVal strSerieNew As String, ByVal lNumdocNew As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub DeleteDocAllole(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bOrdini As Boolean, ByVal oTrans As DbTransaction)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function DocStornaImportExport(ByVal strDitta As String, ByVal bGestImpExp As Boolean, ByVal strDtIniMenoUno As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef strMsg As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Letture MOVMAG"
    Public Overridable Function GetMovmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMovmag As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovmagRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttMovmag As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovmagPerAutoCarprod(ByVal strDitta As String, ByVal strTipoDoc As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal bTestEsist As Boolean, ByRef dttMMOut As DataTable, ByRef dttMatrOut As DataTable, ByRef dttTCOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovmatrRigaNotaPrel(ByVal strDitta As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttMovmatr As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovprb(ByVal strDitta As String, ByVal bDaOrdine As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttMovprb As DataTable, ByRef dttMovprb2 As DataTable, Optional ByVal bModTCO As Boolean = False) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetRigheMovmagMovord(ByVal strDitta As String, ByVal dtrTestata As DataRow, ByRef dttRighe As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetContropAccontiPrimaRiga(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dttTestmag As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetPrezzoNetto(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer) As Decimal
        Throw New NotImplementedException()
    End Function

    Public Overridable Function EstremiCorrispettivo(ByVal oDoc As NTSDoc) As DataTable
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Letture ordini"
    Public Overridable Function GetMovord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttMovord As DataTable, ByRef dttMovordTC As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovordY(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttImpegni As DataTable, ByRef dttLavorazioni As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetMovordY_TC(ByRef dttImpegni As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub GetMovordValoremmQuant(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dQuaRes As Decimal, ByRef dColRes As Decimal, ByRef strFlevas As String, ByRef dValRes As Decimal)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function GetRigaOrdineDaEvadereLikeHLMO(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttRiga As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetOrdiniPerAutoevasione(ByVal strDitta As String, ByVal strCodart As String, ByVal nFase As Integer, ByVal lConto As Integer, ByVal nValuta As Integer, ByVal strScorpo As String, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetLavcentFromOrd(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByVal nFase As Integer, ByRef dttLavcent As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetStatusEXEOrdineNetpro(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Sub GetNoteDiPrelievoDaOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumord As Integer, ByVal lRiga As Integer, ByRef dttNotePrel As DataTable)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function GetDettaglioEvasioneNota(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal lRiga As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Quantita' evase"
    Public Overridable Function GetQuaevaORD(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dColEvas As Decimal, ByRef dValEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQuaevaNOTA(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strNpTipork As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dColEvas As Decimal, ByRef dValEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQuaevaORDtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByRef dQuaEva() As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQuaevaNOTAtc(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strNpTipork As String, ByVal nNpAnno As Integer, ByVal strNpSerie As String, ByVal lNpNum As Integer, ByVal lNpRiga As Integer, ByRef dQuaEva() As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQuaevaAttivit(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strOrTipork As String, ByVal nOrAnno As Integer, ByVal strOrSerie As String, ByVal lOrNum As Integer, ByVal lOrRiga As Integer, ByVal nOrFase As Integer, ByRef dQuaRes As Decimal, ByRef dQuaEvas As Decimal, ByRef dttQuaEvas As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetQuaevaLavcentG(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String, ByVal lNumdoc As Integer, ByVal strGTipork As String, ByVal nGAnno As Integer, ByVal strGSerie As String, ByVal lGNumdoc As Integer, ByVal lGRiga As Integer, ByVal lGRigaa As Integer, ByRef dttQuaEvas As DataTable, ByRef dQtaevaPrec As Decimal, ByRef dQtascartPrec As Decimal, ByRef dTattEvadiPrec As Decimal, ByRef dTeseEvadiPrec As Decimal) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region "Anagrafiche, articoli e tabelle"
    Public Overridable Sub GetAnaCona(ByVal strDitta As String, ByVal lConto As Integer, ByVal nSotgru As Integer, ByRef dttAnacona As DataTable)
        Throw New NotImplementedException()
    End Sub

    Public Overridable Function GetArticoFigliconai(ByVal strDitta As String, ByVal strCodart As String, ByRef dttFigli As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetDichint(ByVal strDitta As String, ByVal lConto As Integer, ByVal strTipodich As String, ByVal bAncheAnnullate As Boolean, ByVal bAncheScadute As Boolean, ByVal bSoloValideAData As Boolean, ByVal strDatval As String, ByRef dsHldi As DataSet) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetNregivaPerNumprot(ByVal strDitta As String, ByVal strSerie As String, ByVal nAnno As Integer, ByRef strAlfpro As String) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetScadEffetti(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnnpar As Integer, ByVal strAlfpar As String, ByVal lNumpar As Integer, ByVal nNumrata As Integer, ByRef dttScad As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetTabduri(ByVal strDitta As String, ByVal strDatregef As String, ByVal lNumregef As Integer, ByRef dttTabduri As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Salvataggio documento "
    ''' <summary>
    ''' Saves the document held in ds (TESTA, TESTAC, CORPO, ...) in one transaction. strRet gets
    ''' the message to show (a leading "*N*" means the document number changed).
    ''' bModCollaudi = company module bit 134217728, bModPlafondDich = additional module bit 2097152.
    ''' </summary>
    Public Overridable Function SalvaDocumento(ByRef ds As DataSet, ByVal strState As String, ByVal bModPM As Boolean, ByVal bModTCO As Boolean,
                                               ByVal bProgrCambiato As Boolean, ByVal bNuovoDaImportExport As Boolean, ByVal dtInizEser As Date,
                                               ByVal bCarProdInAvlavp As Boolean, ByVal bSalvaRegistro As Boolean, ByRef strRet As String,
                                               ByVal bCheckeScad As Boolean, ByVal bModCollaudi As Boolean, ByVal bTerzista As Boolean,
                                               ByVal strNetProDB As String, ByVal bFlagRielabFattDiffSuVariazioneDDT As Boolean,
                                               ByVal bModPlafondDich As Boolean, ByVal bCollega_MG_DI As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>bModCA = company module bit 128. Checks the competence dates for contropartita nControp; bRifBoi comes back True when they apply.</summary>
    Public Overridable Function SalvaDocumentoTestDataComp(ByVal strDitta As String, ByVal nControp As Integer, ByVal bModCA As Boolean,
                                                           ByRef bRifBoi As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Gives the columns of table strTabella in ds the defaults of the database table strTabella.</summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByRef ds As DataSet)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>As above, for the table named strTabellaDs in ds (e.g. MOVMAG defaults into MOVMAGIMP).</summary>
    Public Overridable Sub SetTableDefaultValueFromDB(ByVal strTabella As String, ByVal strTabellaDs As String, ByRef ds As DataSet)
        Throw New NotImplementedException()
    End Sub
#End Region

#Region " Testata documento "
    Public Overridable Function GetTimeStampTestmag(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                    ByVal lNumdoc As Integer) As Date
        Throw New NotImplementedException()
    End Function

    ''' <summary>Rows of dttCorpo whose source order changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagOrdin(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Rows of dttCorpo whose source picking note changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagNotePrel(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Rows of dttCorpo whose source fiscal receipt changed since they were read come back in dttOut.</summary>
    Public Overridable Function GetTimeStampTestmagRicFisc(ByVal strDitta As String, ByVal dttCorpo As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function IsDocRetail(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                            ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function IsFatturaFigurativa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function VerificaInEvasioneFattFigurativa(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                                 ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function VerificaMovimentoGiftCard(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                          ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function VerificaMovimentoPunti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer,
                                                       ByVal strSerie As String, ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function TestCa2InCG(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                            ByVal lNumdoc As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Next number of numbering strTipo/strSerie/nAnno; bAggiorna stores it.</summary>
    Public Overridable Function LegNuma(ByVal strDitta As String, ByVal strTipo As String, ByVal strSerie As String, ByVal nAnno As Integer,
                                        ByVal bAggiorna As Boolean) As Integer
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Ordini e acconti "
    Public Overridable Function GetTestord(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                           ByVal lNumord As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Advance document strActipo/nAcanno/strAcserie/lAcnum as used by document
    ''' strTipork/nAnno/strSerie/lNumdoc: its rows in dttOut, the amount already taken by this
    ''' document in dValEva (account currency) and dValEvav (document currency).
    ''' </summary>
    Public Overridable Function GetValevaAcconti(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, ByVal strSerie As String,
                                                 ByVal lNumdoc As Integer, ByVal strActipo As String, ByVal nAcanno As Integer, ByVal strAcserie As String,
                                                 ByVal lAcnum As Integer, ByRef dttOut As DataTable, ByRef dValEva As Decimal, ByRef dValEvav As Decimal) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Where clause of the advance-documents search.</summary>
    Public Overridable Function GetWhereHltmAcconti(ByVal strDitta As String, ByVal bDocEmesso As Boolean, ByVal nValuta As Integer, ByVal lConto As Integer,
                                                    ByVal strScorpo As String, ByVal lCommeca As Integer, ByVal strDatdoc As String) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>Where clause of the figurative-invoice search.</summary>
    Public Overridable Function GetWhereHltmFatturaFigurativa(ByVal strDitta As String, ByVal lConto As Integer, ByVal nAnno As Integer,
                                                              ByVal strScorpo As String) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>Where clause of the fiscal-receipt search.</summary>
    Public Overridable Function GetWhereHlri(ByVal strDitta As String, ByVal nValuta As Integer, ByVal lConto As Integer, ByVal strScorpo As String,
                                             ByVal strDatdoc As String, ByVal strPrestserv As String) As String
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Tabelle e anagrafiche "
    ''' <summary>True when causale nCausale moves no stock progressives (no company argument at the call site).</summary>
    Public Overridable Function IsCausaleNulla(ByVal nCausale As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function IsClientePrivato(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function IsSoggettoconDichiarazioni(ByVal strDitta As String, ByVal lConto As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>True when declaration of intent nDianno/lDinumero exists for an account of type strTipoConto ("C"/"F").</summary>
    Public Overridable Function TestDichint(ByVal strDitta As String, ByVal strTipoConto As String, ByVal nDianno As Integer, ByVal lDinumero As Integer) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Plafond data of declaration nDianno/lDinumero: dsOut gets tables DICHINT and PRINOT;
    ''' bDichInt comes back False when the usage must be computed.
    ''' </summary>
    Public Overridable Function LeggiDatiPlafondDich(ByVal strDitta As String, ByVal strTipoConto As String, ByVal nDianno As Integer, ByVal lDinumero As Integer,
                                                     ByVal bCollega_MG_DI As Boolean, ByRef bDichInt As Boolean, ByRef dsOut As DataSet) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>True when the open item of header dtrTesta already exists; its row(s) come back in dttOut.</summary>
    Public Overridable Function PartitaGiàEsistente(ByVal strDitta As String, ByVal dtrTesta As DataRow, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Cost-centre type of centre nCodcena.</summary>
    Public Overridable Function GetTipcenaCa2(ByVal strDitta As String, ByVal nCodcena As Integer) As String
        Throw New NotImplementedException()
    End Function

    Public Overridable Function GetTipoBfProdInterna(ByVal strDitta As String) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overridable Function TrovaContoDaContrEConto(ByVal strDitta As String, ByVal nContreff As Integer, ByVal lConeff As Integer) As Integer
        Throw New NotImplementedException()
    End Function

    Public Overridable Function RitornaCodicePagamentoPerScaglioni(ByVal strDitta As String, ByVal strTipork As String, ByVal nCodtpbf As Integer,
                                                                   ByVal lConto As Integer, ByVal dImportoIn As Decimal, ByRef dImportoOut As Decimal,
                                                                   ByVal nCodpagaIn As Integer, ByRef nCodpagaOut As Integer, ByRef strDespagaOut As String,
                                                                   ByRef bInferioreAImportoMinimo As Boolean, ByRef dImportoOut2 As Decimal,
                                                                   ByRef bInferioreAImportoMassimo As Boolean, ByVal bDocArtDeterior As Boolean) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Stock of warehouse nMagaz into dttOut.</summary>
    Public Overridable Function ScaricaMagazGetEsist(ByVal strDitta As String, ByVal nMagaz As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Picking e ricevimento "
    Public Overridable Function PickingConPiuNote(ByVal strDitta As String, ByVal lIdPick As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function StatoPickingRicevimento(ByVal strDitta As String, ByVal lIdPick As Integer, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    Public Overridable Function RicevimentoEtichetteGenerate(ByVal strDitta As String, ByVal dttTesta As DataTable, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>Orders linked to row dtrRow (no company argument at the call site), into dttOut.</summary>
    Public Overridable Function TCOOrdiniCollegati(ByVal dtrRow As DataRow, ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " Commesse (project management) "
    ''' <summary>Cost-management code of the parent task of lTaskid in project lCommessa (the caller tests "2").</summary>
    Public Overridable Function LegGestCostPadreDao(ByVal strDitta As String, ByVal lCommessa As Integer, ByVal lTaskid As Integer) As String
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Reads task strTaskid of project strCommeca from table strTabella. lIITabella and bOpz:
    ''' every caller passes 0 and False; dttOut: every caller passes Nothing.
    ''' </summary>
    Public Overridable Function LegTaskGr(ByVal strDitta As String, ByVal strCommeca As String, ByVal strTaskid As String, ByVal strTabella As String,
                                          ByVal lIITabella As Integer, ByVal bOpz As Boolean, ByRef strOut As String, ByRef strDarave As String,
                                          ByRef strSalcon As String, ByRef strGestcost As String, ByRef strPrevgrup As String, ByRef strGrup As String,
                                          ByRef dttOut As DataTable) As Boolean
        Throw New NotImplementedException()
    End Function

    ''' <summary>
    ''' Reads task lTaskid of project lCommeca with its residual quantity and costs, using the
    ''' work tables strTabProeseb (instance lIIttproesebappo) and lIItttasks. bOpz: every caller
    ''' passes False.
    ''' </summary>
    Public Overridable Function LegTasksCompleteDao(ByVal strDitta As String, ByVal strTabProeseb As String, ByVal lIIttproesebappo As Integer,
                                                    ByVal lIItttasks As Integer, ByVal lCommeca As Integer, ByVal lTaskid As Integer,
                                                    ByVal lEseddaes As Integer, ByVal dtDataFine As Date, ByVal bControllaBaseCostMG As Boolean,
                                                    ByRef strTaskid As String, ByRef strDarave As String, ByRef strSalcon As String,
                                                    ByRef strGestcost As String, ByRef dQtares As Decimal, ByRef dCostres As Decimal,
                                                    ByRef dCosstres As Decimal, ByRef dCostpro As Decimal, ByRef dCosstpro As Decimal,
                                                    ByRef dCostprores As Decimal, ByRef dCosstprores As Decimal, ByRef strPrevgrup As String,
                                                    ByVal bOpz As Boolean, ByRef strRilasciato As String) As Boolean
        Throw New NotImplementedException()
    End Function
#End Region

#Region " IVA "
    ''' <summary>Splits dImporto (VAT included) by VAT code nCodiva into dImponibile and dIva, rounded to nDecimali (-1 = default).</summary>
    Public Overridable Sub Scorporo(ByVal dImporto As Decimal, ByVal nCodiva As Integer, ByRef dImponibile As Decimal, ByRef dIva As Decimal,
                                    ByVal nDecimali As Integer)
        Throw New NotImplementedException()
    End Sub
#End Region

End Class
