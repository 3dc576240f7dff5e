' Stand-in for the PCS service's task runner: brings the plug-in's database schema up to date, creates
' the task with the services its constructor asks for, and runs it once under the site's culture, waiting
' until the work the task started (its Async Subs) has ended, as the running service lets that work finish.
Imports System.Globalization
Imports System.Threading
Imports Valtatia.Logging

Public Module TaskRunner

    ''' <summary>Every loaded plug-in's schema is applied, as the service does at start-up, since one plug-in's
    ''' task may use another's tables (the e-mail queue).</summary>
    Public Async Function RunAsync(pcCatalog As PluginCatalog, ptTask As PluginTask, dicParameters As Dictionary(Of String, String), hsSettings As HostSettings) As Task
        For Each dssSource In pcCatalog.Assemblies.SelectMany(AddressOf PluginCatalog.SchemaSources)
            Try
                For Each strCreated In SchemaUpdater.Apply(hsSettings.PcsConnectionString, dssSource.GetPcsDatabaseSchemaXml()).Concat(
                                       SchemaUpdater.Apply(hsSettings.SmsConnectionString, dssSource.GetSmsDatabaseSchemaXml()))
                    Log.LogInfo("PcsServiceHost", "Created " & strCreated)
                Next
            Catch ex As Exception
                ' As in the service, a schema that can't be brought up to date is logged and the task still runs.
                Log.LogError("PcsServiceHost", "Schema of " & dssSource.GetType().Assembly.GetName().Name & " not updated: " & ex.Message)
            End Try
        Next
        Dim pspProvider As New PluginServiceProvider(hsSettings, ptTask.Name)
        Dim oTask As Object = CreateTask(ptTask.TaskType, pspProvider)
        Await New TaskSynchronizationContext(New CultureInfo(hsSettings.Culture)).Run(
            Function()
                If TypeOf oTask Is IScheduledTask2 Then Return DirectCast(oTask, IScheduledTask2).RunTaskAsync(Date.Now, dicParameters, pspProvider)
                DirectCast(oTask, IScheduledTask).RunTask(hsSettings.PcsConnectionString, hsSettings.SmsConnectionString, Date.Now, dicParameters)
                Return Task.CompletedTask
            End Function)
    End Function

    ''' <summary>Uses the constructor with the most parameters that the services can all fill.</summary>
    Private Function CreateTask(tTask As Type, pspProvider As PluginServiceProvider) As Object
        For Each ciConstructor In tTask.GetConstructors().OrderByDescending(Function(c) c.GetParameters().Length)
            Dim arrArgs = ciConstructor.GetParameters().Select(Function(p) pspProvider.GetService(p.ParameterType)).ToArray()
            If arrArgs.All(Function(a) a IsNot Nothing) Then Return ciConstructor.Invoke(arrArgs)
        Next
        Throw New MissingMethodException(tTask.FullName & " has no constructor the service can call.")
    End Function
End Module

''' <summary>The thread a task runs on: posted work runs on the thread pool under the site's culture, and the
''' operations that Async Subs report (OperationStarted/OperationCompleted) are counted, so that the run ends when
''' the task and all the work it started have ended.</summary>
Public Class TaskSynchronizationContext
    Inherits SynchronizationContext
    Private ReadOnly m_ciCulture As CultureInfo
    Private ReadOnly m_tcsDone As New TaskCompletionSource(Of Object)
    Private m_intOperations As Integer
    Private m_exFirst As Exception

    Public Sub New(ciCulture As CultureInfo)
        m_ciCulture = ciCulture
    End Sub

    ''' <summary>Starts the task on this context; the result ends when the count of operations is back at zero, with
    ''' the first exception that the task or an Async Sub threw.</summary>
    Public Function Run(fnStart As Func(Of Task)) As Task
        Post(Sub(o)
                 OperationStarted()
                 Dim tTask As Task
                 Try
                     tTask = fnStart()
                 Catch ex As Exception
                     tTask = Task.FromException(ex)
                 End Try
                 tTask.ContinueWith(Sub(t)
                                        If t.IsFaulted Then Fail(t.Exception.InnerException)
                                        OperationCompleted()
                                    End Sub, TaskScheduler.Default)
             End Sub, Nothing)
        Return m_tcsDone.Task
    End Function

    Public Overrides Sub OperationStarted()
        Interlocked.Increment(m_intOperations)
    End Sub

    Public Overrides Sub OperationCompleted()
        If Interlocked.Decrement(m_intOperations) > 0 Then Return
        If m_exFirst Is Nothing Then m_tcsDone.TrySetResult(Nothing) Else m_tcsDone.TrySetException(m_exFirst)
    End Sub

    ''' <summary>Counted while queued, so that an Async Sub's exception, posted as it completes, is seen.</summary>
    Public Overrides Sub Post(d As SendOrPostCallback, state As Object)
        OperationStarted()
        ThreadPool.QueueUserWorkItem(Sub(o)
                                         Try
                                             Send(d, state)
                                         Catch ex As Exception
                                             Fail(ex)
                                         Finally
                                             OperationCompleted()
                                         End Try
                                     End Sub)
    End Sub

    Public Overrides Sub Send(d As SendOrPostCallback, state As Object)
        Dim scPrevious = Current
        Dim ciPrevious = Thread.CurrentThread.CurrentCulture
        SetSynchronizationContext(Me)
        Thread.CurrentThread.CurrentCulture = m_ciCulture
        Try
            d(state)
        Finally
            Thread.CurrentThread.CurrentCulture = ciPrevious
            SetSynchronizationContext(scPrevious)
        End Try
    End Sub

    Public Overrides Function CreateCopy() As SynchronizationContext
        Return Me
    End Function

    Private Sub Fail(ex As Exception)
        Interlocked.CompareExchange(m_exFirst, ex, Nothing)
    End Sub
End Class
