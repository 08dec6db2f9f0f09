' Temporary declarations so that the whole class compiles while the framework is written.
' Each block goes away when its real class is written.
Partial Public Class INT__SCRIPT
End Class
Partial Public Class CLE__GPOS
    Inherits CLE__BASN
    Public Enum TipoPagamentoPOS
        PagamentoACredito
        ACredito_Revolving
    End Enum
End Class
Partial Public Class CLEMGDOCU
    Inherits CLE__BASN
End Class
Partial Public Class CLEVEBOLL
    Inherits CLEMGDOCU
End Class
Partial Public Class CLEREMOCA
    Inherits CLE__BASN
End Class
Partial Public Class CLEORGSOR
    Inherits CLE__BASN
End Class
Partial Public Class CLECGDCST
    Inherits CLE__BASN
End Class
Partial Public Class CLE__DCST
End Class
Partial Public Class CLEIEIMEX
    Inherits CLE__BASN
End Class
