' Temporary declarations so that the whole class compiles while the framework is written.
' Each block goes away when its real class is written.
Partial Public Class NTSCondCommerciali
End Class
Partial Public Class NTSPromozioni
End Class
Partial Public Class CLEGROUPBY
End Class
Partial Public Class CLELBMENU
    Inherits CLE__BASN
    Partial Public Class OutTestata
    End Class
    Partial Public Class OutCorpo
    End Class
    Partial Public Class Parametri
    End Class
    Partial Public Class ParamCalcScad
    End Class
End Class
