' Stand-in for the script engine of the surrounding program (not part of this project): the
' entities only receive it in Init and pass it on, so the class is empty.

''' <summary>
''' Script engine, only passed around.
''' </summary>
Public Class INT__SCRIPT
End Class
