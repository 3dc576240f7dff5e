' Stand-in for the PCS service's contracts (PlantControlSystem.Service.DataContracts): the task
' interfaces and attributes that the service looks for in a plug-in assembly.
Namespace PlantControlSystem.Service.DataContracts

    ''' <summary>The old task form: the service hands over both connection strings.</summary>
    Public Interface IScheduledTask
        Sub RunTask(strPcsConnectionString As String, strSmsConnectionString As String, dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String))
    End Interface

    ''' <summary>The new task form: the service hands over its services.</summary>
    Public Interface IScheduledTask2
        Function RunTaskAsync(dTriggerTimestamp As Date, dicParameters As Dictionary(Of String, String), pspServiceProvider As IPluginServiceProvider) As Task
    End Interface

    ''' <summary>A plug-in's own tables and columns, as schema XML, that the service makes sure exist.</summary>
    Public Interface IDatabaseSchemaSource
        Function GetPcsDatabaseSchemaXml() As String
        Function GetSmsDatabaseSchemaXml() As String
    End Interface

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public Class ScheduledTaskAttribute
        Inherits Attribute

        Public Sub New(strName As String)
            Name = strName
        End Sub

        Public ReadOnly Property Name As String
    End Class

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=False)>
    Public Class ScheduledTask2Attribute
        Inherits Attribute

        Public Sub New(strName As String, Optional strDescription As String = Nothing, Optional blnGroupVisibility As Boolean = False)
            Name = strName
            Description = strDescription
            GroupVisibility = blnGroupVisibility
        End Sub

        Public ReadOnly Property Name As String
        Public Property Description As String
        Public Property GroupVisibility As Boolean
    End Class

    <AttributeUsage(AttributeTargets.Class, AllowMultiple:=True)>
    Public Class ScheduledTask2ParamAttribute
        Inherits Attribute

        Public Sub New(strGroup As String, strName As String, tType As Type, Optional blnMandatory As Boolean = False, Optional strDescription As String = Nothing)
            Group = strGroup
            Name = strName
            ParamType = tType
            Mandatory = blnMandatory
            Description = strDescription
        End Sub

        Public ReadOnly Property Group As String
        Public ReadOnly Property Name As String
        Public ReadOnly Property ParamType As Type
        Public Property Mandatory As Boolean
        Public Property Description As String
    End Class

End Namespace
