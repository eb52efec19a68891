Partial Public Class ImplCONSTITUTE

#Region "Variables membres"
    ' Etat d'erreur de l'instance (0 = aucune erreur).
    Private m_iError As Integer = 0
#End Region

End Class
