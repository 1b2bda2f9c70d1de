#Region "Imports"

Imports TALMEBEX.CSViewModule

#End Region

Partial Public Class RiskViewPresenter : Inherits ClinicServicePresenter(Of IRiskView)

End Class
