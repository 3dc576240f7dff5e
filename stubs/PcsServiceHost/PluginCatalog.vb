' Stand-in for the PCS service's plug-in loader: loads the plug-in assemblies from the configured
' folders and finds their scheduled tasks and database schema sources by the contracts' types.

''' <summary>One task as its attributes describe it.</summary>
Public Class PluginTask
    Public Property Name As String
    Public Property Description As String
    Public Property TaskType As Type
    Public Property Params As New List(Of ScheduledTask2ParamAttribute)
End Class

Public Class PluginCatalog
    Public ReadOnly Property Assemblies As New List(Of Assembly)
    Public ReadOnly Property Tasks As New List(Of PluginTask)
    Private ReadOnly m_lstFolders As List(Of String)

    Public Sub New(lstFolders As IEnumerable(Of String))
        m_lstFolders = lstFolders.Where(Function(f) Directory.Exists(f)).ToList()
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveFromFolders
        Dim strContracts As String = GetType(IScheduledTask).Assembly.GetName().Name
        For Each strFile In m_lstFolders.SelectMany(Function(f) Directory.GetFiles(f, "*.dll"))
            Try
                ' A plug-in references the contracts; an assembly of that name already loaded (a copy in
                ' another part's folder, or the host's own) is not loaded twice.
                Dim strName As String = AssemblyName.GetAssemblyName(strFile).Name
                Dim asmPlugin As Assembly = If(AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = strName), Assembly.LoadFrom(strFile))
                If Assemblies.Contains(asmPlugin) OrElse Not asmPlugin.GetReferencedAssemblies().Any(Function(r) r.Name = strContracts) Then Continue For
                Assemblies.Add(asmPlugin)
                Tasks.AddRange(LoadTypes(asmPlugin).Select(AddressOf DescribeTask).Where(Function(t) t IsNot Nothing))
            Catch ex As Exception
                Console.Error.WriteLine("Skipped {0}: {1}", strFile, ex.Message)
            End Try
        Next
    End Sub

    Public Function FindTask(strName As String) As PluginTask
        ' Where an older IScheduledTask and a newer IScheduledTask2 share a name, the newer form runs.
        Return Tasks.Where(Function(t) String.Equals(t.Name, strName, StringComparison.OrdinalIgnoreCase)).
            OrderByDescending(Function(t) GetType(IScheduledTask2).IsAssignableFrom(t.TaskType)).FirstOrDefault()
    End Function

    Private Shared Function LoadTypes(asmPlugin As Assembly) As IEnumerable(Of Type)
        Try
            Return asmPlugin.GetTypes()
        Catch ex As ReflectionTypeLoadException
            Return ex.Types.Where(Function(t) t IsNot Nothing)
        End Try
    End Function

    Private Shared Function DescribeTask(tType As Type) As PluginTask
        If tType.IsAbstract Then Return Nothing
        Dim st2 = tType.GetCustomAttribute(Of ScheduledTask2Attribute)()
        If st2 IsNot Nothing AndAlso GetType(IScheduledTask2).IsAssignableFrom(tType) Then
            Return New PluginTask With {.Name = st2.Name, .Description = st2.Description, .TaskType = tType,
                                        .Params = tType.GetCustomAttributes(Of ScheduledTask2ParamAttribute)().ToList()}
        End If
        Dim st = tType.GetCustomAttribute(Of ScheduledTaskAttribute)()
        If st IsNot Nothing AndAlso GetType(IScheduledTask).IsAssignableFrom(tType) Then Return New PluginTask With {.Name = st.Name, .TaskType = tType}
        Return Nothing
    End Function

    ''' <summary>The plug-in's schema sources, PCS and SMS schema XML each.</summary>
    Public Shared Function SchemaSources(asmPlugin As Assembly) As List(Of IDatabaseSchemaSource)
        Return LoadTypes(asmPlugin).Where(Function(t) Not t.IsAbstract AndAlso GetType(IDatabaseSchemaSource).IsAssignableFrom(t)).
            Select(Function(t) DirectCast(Activator.CreateInstance(t), IDatabaseSchemaSource)).ToList()
    End Function

    Private Function ResolveFromFolders(oSender As Object, e As ResolveEventArgs) As Assembly
        Dim strName As String = New AssemblyName(e.Name).Name
        Dim asmLoaded = AppDomain.CurrentDomain.GetAssemblies().FirstOrDefault(Function(a) a.GetName().Name = strName)
        If asmLoaded IsNot Nothing Then Return asmLoaded
        Dim strFile = m_lstFolders.Select(Function(f) Path.Combine(f, strName & ".dll")).FirstOrDefault(AddressOf File.Exists)
        Return If(strFile Is Nothing, Nothing, Assembly.LoadFrom(strFile))
    End Function
End Class
