' Stand-in for the licence of the surrounding program (not part of this project): the module
' bitmasks of a company. The licence grants no optional module, so every mask is 0, always;
' nothing may switch them on.

''' <summary>
''' Licence: the bitmasks of the optional modules a company may use (none).
''' </summary>
Public Module Licenza

    Public Function ModuliDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliExtDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

    Public Function ModuliSupDittaDitt(ByVal strDitta As String) As Integer
        Return 0
    End Function

End Module
