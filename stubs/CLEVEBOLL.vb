' Stand-in for the sales-document module of the surrounding program (not part of this project):
' CLEMGDOCU, the warehouse-document entity base, and CLEVEBOLL, the sales-document module built
' on it. Only the members CLEREGSRE calls are declared. Init is real (it builds the data layer);
' the other methods are placeholders that throw NotImplementedException until they are written.

''' <summary>
''' Warehouse-document entity base: one document held as header (dttET), lines (dttEC) and their
''' side tables, with the flags the callers set before saving.
''' </summary>
Public Class CLEMGDOCU
    Inherits CLE__BASN

    Public dttET As DataTable = New DataTable
    Public dttEC As DataTable = New DataTable
    ''' <summary>Header extension (tm_ columns: workstation, store, promotions, contributions).</summary>
    Public dttETC As DataTable = New DataTable
    ''' <summary>Serial-number movements of the lines.</summary>
    Public dttMOVMATR As DataTable = New DataTable
    ''' <summary>Size and colour lines.</summary>
    Public dttECTC As DataTable = New DataTable
    ''' <summary>Transport sheet of the document.</summary>
    Public dttSCHETRASP As DataTable = New DataTable
    ''' <summary>Access rights of the current user on documents.</summary>
    Public dttAccconf As DataTable = New DataTable

    Public bModuloCRM As Boolean
    Public bIsCRMUser As Boolean
    ''' <summary>The document comes from the retail point of sale.</summary>
    Public bDocDaRetail As Boolean
    Public bNoCalcolaTotali As Boolean
    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaCheckMatricole As Boolean
    Public bDisabilitaCheckAnnoData As Boolean
    Public bDisabilitaDecodificaBarcode As Boolean
    ''' <summary>Expense items (PNFA) are handled on save.</summary>
    Public bCallPnfa As Boolean
    Public strCallPnfa As String = ""
    ''' <summary>"N" turns off the credit and unpaid-bills check on insert.</summary>
    Public strContrFidoInsolinInsDoc As String = ""
    Public bModifCastScad As Boolean
    Public bHasChangesET As Boolean
    Public bInCreaDocDaGnor As Boolean
    Public bInDuplicadoc As Boolean
    Public bInApriDocSilent As Boolean
    Public bSaltaAfterInsert As Boolean
    ''' <summary>The deposits are taken as already verified.</summary>
    Public bAccontiVerificati As Boolean
    Public bConsentiCreazDocumCliFornBloccoFisso As Boolean

    Public Overridable Function Init(ByRef App As CLE__APP, ByRef oScriptEngine As INT__SCRIPT, ByRef oCleLbmenu As Object, _
                                     Optional ByVal strTabella As String = "", Optional ByVal bRemoting As Boolean = False, _
                                     Optional ByVal strRemoteServer As String = "", Optional ByVal strRemotePort As String = "") As Boolean
        Try
            If Not InitBase(App, oScriptEngine) Then Return False
            Return True
        Catch ex As Exception
            If GestErrorCallThrow() Then Throw New NTSException(GestError(ex, Me, "", oApp.InfoError, "", False))
            ThrowRemoteEvent(New NTSEventArgs("", GestError(ex, Me, "", oApp.InfoError, "", False)))
            Return False
        End Try
    End Function

    ''' <summary>Initialisation that follows Init once the caller has set up the entity.</summary>
    Public Overridable Function InitExt() As Boolean
        Throw New NotImplementedException("InitExt")
    End Function

    ''' <summary>
    ''' Opens the document (or, with bNuovo, prepares an empty one) into dttET/dttEC and the side
    ''' tables, which dsDoc holds.
    ''' </summary>
    Public Overridable Function ApriDoc(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, _
                                        ByVal strSerie As String, ByVal lNumdoc As Integer, ByRef dsDoc As DataSet) As Boolean
        Throw New NotImplementedException("ApriDoc")
    End Function

    ''' <summary>Starts a new document with the given key; lNumdoc comes back as the number used.</summary>
    Public Overridable Function NuovoDocumento(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                               ByVal strSerie As String, ByRef lNumdoc As Integer) As Boolean
        Throw New NotImplementedException("NuovoDocumento")
    End Function

    ''' <summary>Saves the document: "N" new, "U" update, "D" deleted.</summary>
    Public Overridable Function SalvaDocumento(ByVal strStato As String) As Boolean
        Throw New NotImplementedException("SalvaDocumento")
    End Function

    ''' <summary>Makes the document loaded last editable again.</summary>
    Public Overridable Sub RipristinaDocumento()
        Throw New NotImplementedException("RipristinaDocumento")
    End Sub

    ''' <summary>Resets the selection and page variables.</summary>
    Public Overridable Sub ResetVar()
        Throw New NotImplementedException("ResetVar")
    End Sub

    Public Overridable Sub CalcolaTotali()
        Throw New NotImplementedException("CalcolaTotali")
    End Sub

    ''' <summary>Completes a line of dttEC with the values the document derives for it.</summary>
    Public Overridable Sub SettaValoriRiga(ByVal dtrRiga As DataRow)
        Throw New NotImplementedException("SettaValoriRiga")
    End Sub

End Class

''' <summary>
''' Sales-document module: the warehouse document of the sales cycle.
''' </summary>
Public Class CLEVEBOLL
    Inherits CLEMGDOCU

    ''' <summary>
    ''' Brings a saved receipt, whose header is handed with tm_ names, into the current document
    ''' (its lines into dttEC).
    ''' </summary>
    Public Overridable Sub ImportaCorrispettivoInFatFigurativa(ByVal dttTestaCorr As DataTable)
        Throw New NotImplementedException("ImportaCorrispettivoInFatFigurativa")
    End Sub

End Class
