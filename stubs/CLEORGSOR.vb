' Stand-in for the orders module of the surrounding program (not part of this project): only the
' members CLEREGSRE calls. Init is real (it builds the data layer); the other methods are
' placeholders that throw NotImplementedException until they are written.

''' <summary>
''' Orders module: one order held as header (dttET), lines (dttEC) and their side tables, with
''' the flags the callers set before saving.
''' </summary>
Public Class CLEORGSOR
    Inherits CLE__BASN

    Public dttET As DataTable = New DataTable
    Public dttEC As DataTable = New DataTable
    ''' <summary>Serial-number movements of the lines.</summary>
    Public dttMOVMATR As DataTable = New DataTable
    ''' <summary>Size and colour lines.</summary>
    Public dttECTC As DataTable = New DataTable
    ''' <summary>Transport sheet of the order.</summary>
    Public dttSCHETRASP As DataTable = New DataTable
    ''' <summary>Access rights of the current user on orders.</summary>
    Public dttAccconf As DataTable = New DataTable

    Public bModuloCRM As Boolean
    Public bIsCRMUser As Boolean
    ''' <summary>The order comes from the retail point of sale.</summary>
    Public bDocDaRetail As Boolean
    Public bNoCalcolaTotali As Boolean
    Public bDisabilitaCheckLotti As Boolean
    Public bDisabilitaCheckUbicaz As Boolean
    Public bDisabilitaCheckCommesse As Boolean
    Public bDisabilitaCheckFasi As Boolean
    Public bDisabilitaCheckMatricole As Boolean
    Public bDisabilitaCheckAnnoData As Boolean
    Public bDisabilitaDecodificaBarcode As Boolean
    ''' <summary>"N" turns off the credit and unpaid-bills check on insert.</summary>
    Public strContrFidoInsolinInsOrd As String = ""
    Public bHasChangesET As Boolean
    Public bInCreaDocDaGnor As Boolean
    Public bInDuplicadoc As Boolean
    Public bInApriDocSilent As Boolean
    Public bSaltaAfterInsert As Boolean
    Public bConsentiCreazOrdiniCliFornBloccoFisso As Boolean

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
    ''' Opens the order (or, with bNuovo, prepares an empty one) into dttET/dttEC and the side
    ''' tables, which dsOrd holds.
    ''' </summary>
    Public Overridable Function ApriOrdine(ByVal strDitta As String, ByVal bNuovo As Boolean, ByVal strTipork As String, ByVal nAnno As Integer, _
                                           ByVal strSerie As String, ByVal lNumord As Integer, ByRef dsOrd As DataSet) As Boolean
        Throw New NotImplementedException("ApriOrdine")
    End Function

    ''' <summary>Starts a new order with the given key; lNumord comes back as the number used.</summary>
    Public Overridable Function NuovoOrdine(ByVal strDitta As String, ByVal strTipork As String, ByVal nAnno As Integer, _
                                            ByVal strSerie As String, ByRef lNumord As Integer) As Boolean
        Throw New NotImplementedException("NuovoOrdine")
    End Function

    ''' <summary>Saves the order: "N" new, "U" update, "D" deleted.</summary>
    Public Overridable Function SalvaOrdine(ByVal strStato As String) As Boolean
        Throw New NotImplementedException("SalvaOrdine")
    End Function

    ''' <summary>Makes the order loaded last editable again.</summary>
    Public Overridable Sub RipristinaDocumento()
        Throw New NotImplementedException("RipristinaDocumento")
    End Sub

    ''' <summary>Resets the selection and page variables.</summary>
    Public Overridable Sub ResetVar()
        Throw New NotImplementedException("ResetVar")
    End Sub

End Class
