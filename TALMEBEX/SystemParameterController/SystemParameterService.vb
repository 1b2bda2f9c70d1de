Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services

Namespace SystemParameterController

    ''' <summary>The system parameters, read once from Data/SystemParameters.json.</summary>
    Public Class SystemParameterService
        Implements ISystemParameterService

        Private ReadOnly _parameters As List(Of cSystemParameter) = ReferenceData.Load(Of List(Of cSystemParameter))("SystemParameters.json")

        ''' <summary>The parameter of that exact name, Nothing when there is none.</summary>
        Public Function GetSystemParameter(name As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Return _parameters.FirstOrDefault(Function(parameter) parameter.Name = name)
        End Function
    End Class

End Namespace
