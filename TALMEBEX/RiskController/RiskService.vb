Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface.BusinessEntities
Imports TALMEBEX.RiskController.Interface.Services

Namespace RiskController

    ''' <summary>The risk-code catalogue, read once from Data/RiskCodes.json.</summary>
    Public Class RiskService
        Implements IRiskService

        Private ReadOnly _risks As List(Of cParticipantRiskCode) = ReferenceData.Load(Of List(Of cParticipantRiskCode))("RiskCodes.json")

        ''' <summary>A new list each call; activeOnly keeps the codes whose status is "A".</summary>
        Public Function GetRisks(activeOnly As Boolean) As ClientList(Of cParticipantRiskCode) Implements IRiskService.GetRisks
            Return New ClientList(Of cParticipantRiskCode)(_risks.Where(Function(risk) Not activeOnly OrElse risk.Status.Trim().ToUpper() = "A"))
        End Function
    End Class

End Namespace
