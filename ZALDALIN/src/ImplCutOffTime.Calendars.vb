Partial Public Class ImplCutOffTime

#Region "Variables membres"
    ' Calendriers deja charges par cette instance (par nom).
    Private m_MyCalendriers As CalendrierLoaded
#End Region

End Class
