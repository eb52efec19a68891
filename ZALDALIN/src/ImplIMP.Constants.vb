' Holds the credit payment-transaction type code that the category check passes to m_TestCatSerie.
Partial Public Class ImplIMP
    Inherits ZALDALIN.BASE

        Private Const CST_PAYTRN_TYPE_CREDIT As Integer = 2
End Class
