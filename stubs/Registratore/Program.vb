' Stand-in for the cash-register program (WPOS, which drives the fiscal printer): not part of
' this project. Usage: Registratore.exe <folder> <data file> <semaphore file> [seconds]
' It watches the folder. When the semaphore appears it reads the data file and deletes the
' semaphore. Display and drawer commands (DISP, OPEN) are shown and it goes on watching. A
' receipt is answered in the same folder, under the data file's name with SR_DATI replaced:
' SR_OUT ("TIME hh:mm", "DATE dd/mm/yyyy N. <receipt number>") for a fiscal receipt closed by a
' payment (CASH, CARD, CHEQ, TEND, CRED) or by CLFS, nothing more for a non-fiscal one closed by
' CLNF; SR_ERR with the error text when the closing command is missing; then FINESCO. Then it
' stops. Receipt numbers go on from the last one, kept in SR_NUMSCO.TXT in the folder. Without
' a receipt it stops after the given seconds (30 by default), with exit code 1.

''' <summary>
''' The cash-register program: answers one receipt file written for it in its folder.
''' </summary>
Module Program

    Private ReadOnly arChiusuraFiscale() As String = {"CASH", "CARD", "CHEQ", "TEND", "CRED", "CLFS"}

    Function Main(ByVal args() As String) As Integer
        If args.Length < 3 Then
            Console.WriteLine("Uso: Registratore.exe <cartella> <file dati> <file semaforo> [secondi]")
            Return 2
        End If
        Dim strDir As String = args(0)
        Dim strDati As String = Path.Combine(strDir, args(1))
        Dim strSemaforo As String = Path.Combine(strDir, args(2))
        Dim dtFine As Date = Now.AddSeconds(If(args.Length > 3, CInt(args(3)), 30))
        Directory.CreateDirectory(strDir)

        While Now < dtFine
            If Not File.Exists(strSemaforo) Then
                Threading.Thread.Sleep(20)
                Continue While
            End If
            Dim arComandi() As String = {}
            If File.Exists(strDati) Then
                arComandi = File.ReadAllLines(strDati).Where(Function(r) r.Trim <> "") _
                    .Select(Function(r) r.Split(","c, ";"c)(0).Trim.ToUpperInvariant).ToArray
            End If
            File.Delete(strSemaforo)
            If arComandi.Length > 0 AndAlso arComandi.All(Function(c) c = "DISP" OrElse c = "OPEN") Then
                Console.WriteLine("Registratore: " & String.Join(", ", arComandi.Distinct))
                Continue While
            End If
            Rispondi(strDir, Path.GetFileName(strDati).ToUpperInvariant, arComandi)
            Return 0
        End While
        Return 1
    End Function

    ''' <summary>Writes SR_OUT or SR_ERR for the receipt, then FINESCO.</summary>
    Private Sub Rispondi(ByVal strDir As String, ByVal strNomeDati As String, ByVal arComandi() As String)
        Dim strErrore As String = ""
        Dim bNonFiscale As Boolean = arComandi.Contains("OPNF")
        If arComandi.Length = 0 Then
            strErrore = "File dati vuoto o mancante"
        ElseIf bNonFiscale AndAlso Not arComandi.Contains("CLNF") Then
            strErrore = "Scontrino non fiscale senza comando di chiusura (CLNF)"
        ElseIf Not bNonFiscale AndAlso Not arComandi.Any(Function(c) arChiusuraFiscale.Contains(c)) Then
            strErrore = "Scontrino senza comando di chiusura (pagamento o CLFS)"
        End If

        If strErrore <> "" Then
            File.WriteAllText(Path.Combine(strDir, strNomeDati.Replace("SR_DATI", "SR_ERR")), strErrore)
            Console.WriteLine("Registratore: errore, " & strErrore)
        ElseIf Not bNonFiscale Then
            Dim strNumero As String = Path.Combine(strDir, "SR_NUMSCO.TXT")
            Dim lNumero As Integer = If(File.Exists(strNumero), CInt(File.ReadAllText(strNumero).Trim), 0) + 1
            File.WriteAllText(strNumero, lNumero.ToString)
            Dim dtOra As Date = Now
            File.WriteAllLines(Path.Combine(strDir, strNomeDati.Replace("SR_DATI", "SR_OUT")), _
                               {"TIME " & dtOra.ToString("HH:mm", Globalization.CultureInfo.InvariantCulture), _
                                "DATE " & dtOra.ToString("dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture) & " N. " & lNumero})
            Console.WriteLine("Registratore: scontrino n. " & lNumero & " stampato (" & arComandi.Length & " comandi)")
        Else
            Console.WriteLine("Registratore: scontrino non fiscale stampato (" & arComandi.Length & " comandi)")
        End If
        File.WriteAllText(Path.Combine(strDir, strNomeDati.Replace("SR_DATI", "FINESCO")), "")
    End Sub

End Module
