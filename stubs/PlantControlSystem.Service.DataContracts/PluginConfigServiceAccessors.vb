' Stand-in for the PCS service's contracts (PlantControlSystem.Service.DataContracts): part 009 calls
' the PcsConfigValue accessors by their method names, which Visual Basic reaches only through these.
Imports System.Runtime.CompilerServices

Namespace PlantControlSystem.Service.DataContracts

    Public Module PluginConfigServiceAccessors
        <Extension>
        Public Function get_PcsConfigValue(pcsConfig As IPluginConfigService, strKey As String) As String
            Return pcsConfig.PcsConfigValue(strKey)
        End Function

        <Extension>
        Public Sub set_PcsConfigValue(pcsConfig As IPluginConfigService, strKey As String, strValue As String)
            pcsConfig.PcsConfigValue(strKey) = strValue
        End Sub
    End Module

End Namespace
