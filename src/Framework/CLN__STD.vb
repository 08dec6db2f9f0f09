Imports System.Globalization
Imports System.Reflection

''' <summary>
''' The shared functions every class of the program calls: null-safe conversions, rounding,
''' literals for filters and SQL, error handling, creation of classes by name and the log.
''' </summary>
Public Module CLN__STD

    ''' <summary>Folder of the log files; the application object sets it.</summary>
    Public strLogDir As String = ""
    ''' <summary>When True, errors go back to the caller as exceptions instead of events.</summary>
    Public bGestErrorCallThrow As Boolean = False

    Private strLogFile As String = ""

    Public Function NTSCStr(ByVal oValue As Object) As String
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return ""
        Return oValue.ToString
    End Function

    ''' <summary>Decimal of any value; empty or not a number gives 0; "14,07" and "14.07" give 14.07.</summary>
    Public Function NTSCDec(ByVal oValue As Object) As Decimal
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return 0
        If TypeOf oValue Is Boolean Then Return If(CBool(oValue), -1D, 0D)
        If Not TypeOf oValue Is String Then
            Try
                Return Convert.ToDecimal(oValue, CultureInfo.InvariantCulture)
            Catch ex As Exception
                Return 0
            End Try
        End If
        Dim strValue As String = CStr(oValue).Trim
        If strValue.Contains(",") Then
            strValue = strValue.Replace(".", "").Replace(",", ".")
        End If
        Dim dRet As Decimal
        If Decimal.TryParse(strValue, NumberStyles.Float, CultureInfo.InvariantCulture, dRet) Then Return dRet
        Return 0
    End Function

    ''' <summary>Integer part of any value; empty or not a number gives 0.</summary>
    Public Function NTSCInt(ByVal oValue As Object) As Integer
        Return CInt(Decimal.Truncate(NTSCDec(oValue)))
    End Function

    ''' <summary>Date of any value; empty or not a date gives 1900-01-01.</summary>
    Public Function NTSCDate(ByVal oValue As Object) As Date
        If oValue Is Nothing OrElse IsDBNull(oValue) Then Return New Date(1900, 1, 1)
        If TypeOf oValue Is Date Then Return CDate(oValue)
        Dim strValue As String = oValue.ToString.Trim
        Dim dtRet As Date
        If Date.TryParse(strValue, CultureInfo.CurrentCulture, DateTimeStyles.None, dtRet) Then Return dtRet
        If Date.TryParse(strValue, New CultureInfo("it-IT"), DateTimeStyles.None, dtRet) Then Return dtRet
        If Date.TryParse(strValue, CultureInfo.InvariantCulture, DateTimeStyles.None, dtRet) Then Return dtRet
        Return New Date(1900, 1, 1)
    End Function

    ''' <summary>Date written as day/month/year.</summary>
    Public Function IntSetDate(ByVal strData As String) As Date
        Return Date.ParseExact(strData, "dd/MM/yyyy", CultureInfo.InvariantCulture)
    End Function

    ''' <summary>Rounds to nDec decimals, halves away from zero.</summary>
    Public Function ArrDbl(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
        Return Math.Round(dValue, nDec, MidpointRounding.AwayFromZero)
    End Function

    ''' <summary>Rounds up (away from zero) to nDec decimals.</summary>
    Public Function ArrDblEcc(ByVal dValue As Decimal, ByVal nDec As Integer) As Decimal
        Dim dScale As Decimal = CDec(Math.Pow(10, nDec))
        If dValue >= 0 Then Return Math.Ceiling(dValue * dScale) / dScale
        Return Math.Floor(dValue * dScale) / dScale
    End Function

    ''' <summary>A quoted text literal, valid in a DataTable filter and in SQL.</summary>
    Public Function CStrSQL(ByVal oValue As Object) As String
        Return "'" & NTSCStr(oValue).Replace("'", "''") & "'"
    End Function

    ''' <summary>A number literal with a point as decimal separator.</summary>
    Public Function CDblSQL(ByVal oValue As Object) As String
        Return NTSCDec(oValue).ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>A date literal in the form the database stores dates.</summary>
    Public Function CDataSQL(ByVal oValue As Object) As String
        Return "'" & NTSCDate(oValue).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
    End Function

    ''' <summary>The series as the database keeps it: a blank series is one space.</summary>
    Public Function TrascodificaSerie(ByVal strSerie As String) As String
        If strSerie.Trim = "" Then Return " "
        Return strSerie
    End Function

    Public Function strSuffisso00(ByVal nValue As Integer) As String
        Return nValue.ToString("00")
    End Function

    Public Sub AddDirSep(ByRef strPath As String)
        If Not strPath.EndsWith(Path.DirectorySeparatorChar) AndAlso Not strPath.EndsWith("\") Then
            strPath &= Path.DirectorySeparatorChar
        End If
    End Sub

    Public Function GetPcName(ByVal bNoImpersonifica As Boolean) As String
        Return Environment.MachineName
    End Function

    ''' <summary>True when two values shown as text are the same value (numbers and dates compared as such).</summary>
    Public Function ValoriUguali(ByVal strValore1 As String, ByVal strValore2 As String) As Boolean
        If strValore1 = strValore2 Then Return True
        Dim d1, d2 As Decimal
        If Decimal.TryParse(strValore1, d1) AndAlso Decimal.TryParse(strValore2, d2) Then Return d1 = d2
        Dim dt1, dt2 As Date
        If Date.TryParse(strValore1, dt1) AndAlso Date.TryParse(strValore2, dt2) Then Return dt1 = dt2
        Return False
    End Function

    ''' <summary>
    ''' The text of an error for the user; with a log file it is also written there.
    ''' </summary>
    Public Function GestError(ByVal ex As Exception, ByVal oCaller As Object, Optional ByVal strExtra As String = "", _
                              Optional ByVal strInfoError As String = "", Optional ByVal strFileLog As String = "", _
                              Optional ByVal bSoloLog As Boolean = False) As String
        Dim strMsg As String = ex.Message
        If strExtra <> "" Then strMsg &= vbCrLf & strExtra
        If Not TypeOf ex Is NTSException AndAlso oCaller IsNot Nothing Then
            strMsg = oCaller.GetType.Name & ": " & strMsg
        End If
        If strFileLog <> "" Then
            Try
                File.AppendAllText(strFileLog, Now.ToString("s") & " " & strMsg & vbCrLf & ex.StackTrace & vbCrLf)
            Catch
            End Try
        End If
        Return strMsg
    End Function

    Public Function GestErrorCallThrow() As Boolean
        Return bGestErrorCallThrow
    End Function

    ''' <summary>
    ''' Creates a class of this program by name: BExxxx names CLExxxx, BDxxxx names CLDxxxx and
    ''' Lib.Name names Name. The folders and the library name are kept for the callers' sake.
    ''' </summary>
    Public Function NTSIstanziaDll(ByVal strServerDir As String, ByVal strNetDir As String, ByVal strDll As String, _
                                   ByVal strClasse As String, ByRef oRet As Object, ByRef strErr As String, _
                                   Optional ByVal bRemoting As Boolean = False, Optional ByVal strRemoteServer As String = "", _
                                   Optional ByVal strRemotePort As String = "") As Boolean
        Try
            Dim strNome As String = strClasse.Substring(strClasse.LastIndexOf("."c) + 1)
            If strNome.StartsWith("BE") Then
                strNome = "CLE" & strNome.Substring(2)
            ElseIf strNome.StartsWith("BD") Then
                strNome = "CLD" & strNome.Substring(2)
            End If
            Dim tipo As Type = GetType(CLN__STD).Assembly.GetType("SytaVan." & strNome, False, True)
            If tipo Is Nothing Then
                strErr = "Classe '" & strClasse & "' non trovata"
                Return False
            End If
            oRet = Activator.CreateInstance(tipo)
            Return True
        Catch ex As Exception
            strErr = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Runs the custom version of a method when a custom class is set and has a public method of
    ''' that name taking the entity followed by the method's own arguments. ByRef arguments come
    ''' back in the list. False when there is no custom version.
    ''' </summary>
    Public Function CheckInvokeCustomFunction(ByVal oCustom As Object, ByVal oEntity As Object, ByVal oMetodo As MethodBase, _
                                              ByVal arArgs As ArrayList, ByRef oRet As Object) As Boolean
        If oCustom Is Nothing Then Return False
        Dim mi As MethodInfo = oCustom.GetType.GetMethod(oMetodo.Name)
        If mi Is Nothing OrElse mi.GetParameters.Length <> arArgs.Count + 1 Then Return False
        Dim arPar As New List(Of Object)
        arPar.Add(oEntity)
        arPar.AddRange(arArgs.ToArray)
        Dim arValori() As Object = arPar.ToArray
        oRet = mi.Invoke(oCustom, arValori)
        For i As Integer = 0 To arArgs.Count - 1
            arArgs(i) = arValori(i + 1)
        Next
        Return True
    End Function

    Public Sub LogStart(ByVal strNome As String, ByVal strTitolo As String, Optional ByVal bAccoda As Boolean = False)
        If Path.GetExtension(strNome) = "" Then strNome &= ".log"
        strLogFile = Path.Combine(strLogDir, strNome)
        Dim strRiga As String = Now.ToString("s") & " " & strTitolo & vbCrLf
        If bAccoda Then
            File.AppendAllText(strLogFile, strRiga)
        Else
            File.WriteAllText(strLogFile, strRiga)
        End If
    End Sub

    Public Sub LogWrite(ByVal strTesto As String, Optional ByVal bOra As Boolean = False)
        If strLogFile = "" Then Return
        File.AppendAllText(strLogFile, If(bOra, Now.ToString("HH:mm:ss") & " ", "") & strTesto & vbCrLf)
    End Sub

    Public Sub LogStop(Optional ByVal bChiudi As Boolean = False)
        strLogFile = ""
    End Sub

End Module
