' Stand-in for the maker's logging library (Valtatia.Logging): writes each line (time, level, tag,
' message, exception) to the console and to the log file the host sets.
Imports System.IO

Namespace Valtatia.Logging

    Public NotInheritable Class Log

        Private Shared ReadOnly s_oLock As New Object

        ''' <summary>The file each line is appended to; Nothing writes to the console only.</summary>
        Public Shared Property LogFile As String

        Public Shared Sub LogDebug(strMessage As String, Optional exException As Exception = Nothing)
            Write("DEBUG", Nothing, strMessage, exException)
        End Sub

        Public Shared Sub LogDebug(strTag As String, strMessage As String, Optional exException As Exception = Nothing)
            Write("DEBUG", strTag, strMessage, exException)
        End Sub

        Public Shared Sub LogInfo(strMessage As String, Optional exException As Exception = Nothing)
            Write("INFO", Nothing, strMessage, exException)
        End Sub

        Public Shared Sub LogInfo(strTag As String, strMessage As String, Optional exException As Exception = Nothing)
            Write("INFO", strTag, strMessage, exException)
        End Sub

        Public Shared Sub LogWarning(strMessage As String, Optional exException As Exception = Nothing)
            Write("WARN", Nothing, strMessage, exException)
        End Sub

        Public Shared Sub LogWarning(strTag As String, strMessage As String, Optional exException As Exception = Nothing)
            Write("WARN", strTag, strMessage, exException)
        End Sub

        Public Shared Sub LogError(strMessage As String, Optional exException As Exception = Nothing)
            Write("ERROR", Nothing, strMessage, exException)
        End Sub

        Public Shared Sub LogError(strTag As String, strMessage As String, Optional exException As Exception = Nothing)
            Write("ERROR", strTag, strMessage, exException)
        End Sub

        Public Shared Sub LogFatal(strMessage As String, Optional exException As Exception = Nothing)
            Write("FATAL", Nothing, strMessage, exException)
        End Sub

        Public Shared Sub LogFatal(strTag As String, strMessage As String, Optional exException As Exception = Nothing)
            Write("FATAL", strTag, strMessage, exException)
        End Sub

        ''' <summary>Logs the message and then the table's rows, one line each, columns tab-separated.</summary>
        Public Shared Sub LogDebugTable(strMessage As String, dtTable As DataTable)
            Dim lstLines As New List(Of String) From {strMessage}
            If dtTable IsNot Nothing Then
                lstLines.Add(String.Join(vbTab, dtTable.Columns.Cast(Of DataColumn).Select(Function(dc) dc.ColumnName)))
                For Each drRow As DataRow In dtTable.Rows
                    lstLines.Add(String.Join(vbTab, drRow.ItemArray.Select(Function(o) Convert.ToString(o))))
                Next
            End If
            Write("DEBUG", Nothing, String.Join(Environment.NewLine, lstLines), Nothing)
        End Sub

        Private Shared Sub Write(strLevel As String, strTag As String, strMessage As String, exException As Exception)
            Dim strLine As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} {1,-5} {2}{3}{4}", Date.Now, strLevel,
                                                  If(String.IsNullOrEmpty(strTag), "", "[" & strTag & "] "), strMessage,
                                                  If(exException Is Nothing, "", Environment.NewLine & exException.ToString()))
            SyncLock s_oLock
                Console.WriteLine(strLine)
                If Not String.IsNullOrEmpty(LogFile) Then File.AppendAllText(LogFile, strLine & Environment.NewLine)
            End SyncLock
        End Sub

    End Class

End Namespace
