' Stand-in for the PCS service's schema update: makes sure a database holds the tables and columns of a
' plug-in's schema XML (<Database><Table Name=".."><Column Name=".." Type=".." Identity=".." PrimaryKey=".."
' Nullable=".." /></Table></Database>), creating what is missing.
Imports System.Data.SqlClient

Public Module SchemaUpdater

    ''' <summary>Returns the tables and columns it created, as "table.column" (a new table as "table").</summary>
    Public Function Apply(strConnectionString As String, strSchemaXml As String) As List(Of String)
        Dim lstCreated As New List(Of String)
        If String.IsNullOrWhiteSpace(strSchemaXml) Then Return lstCreated
        Using scConnection As New SqlConnection(strConnectionString)
            scConnection.Open()
            For Each xTable In XElement.Parse(strSchemaXml).Elements("Table")
                Dim strTable As String = xTable.@Name
                Dim lstExisting As New List(Of String)
                Using scCommand As New SqlCommand("SELECT COLUMN_NAME FROM INFORMATION_SCHEMA.COLUMNS WHERE LOWER(TABLE_NAME) = LOWER(@TableName)", scConnection)
                    scCommand.Parameters.AddWithValue("@TableName", strTable)
                    Using drReader = scCommand.ExecuteReader()
                        While drReader.Read()
                            lstExisting.Add(drReader.GetString(0))
                        End While
                    End Using
                End Using
                Dim lstMissing = xTable.Elements("Column").Where(Function(c) Not lstExisting.Contains(c.@Name, StringComparer.OrdinalIgnoreCase)).ToList()
                If lstMissing.Count = 0 Then Continue For
                Dim strSql As String
                If lstExisting.Count = 0 Then
                    strSql = String.Format("CREATE TABLE [{0}] ({1})", strTable, String.Join(", ", lstMissing.Select(AddressOf ColumnSql)))
                    lstCreated.Add(strTable)
                Else
                    ' A column added to a table that has rows can only be a plain nullable one.
                    strSql = String.Join(vbCrLf, lstMissing.Select(Function(c) String.Format("ALTER TABLE [{0}] ADD [{1}] {2} NULL", strTable, c.@Name, c.@Type)))
                    lstCreated.AddRange(lstMissing.Select(Function(c) strTable & "." & c.@Name))
                End If
                Using scCommand As New SqlCommand(strSql, scConnection)
                    scCommand.ExecuteNonQuery()
                End Using
            Next
        End Using
        Return lstCreated
    End Function

    Private Function ColumnSql(xColumn As XElement) As String
        Return String.Format("[{0}] {1}{2}{3}{4}", xColumn.@Name, xColumn.@Type,
                             If(IsTrue(xColumn.@Identity), " IDENTITY(1,1)", ""),
                             If(IsTrue(xColumn.@Nullable) AndAlso Not IsTrue(xColumn.@PrimaryKey), " NULL", " NOT NULL"),
                             If(IsTrue(xColumn.@PrimaryKey), " PRIMARY KEY", ""))
    End Function

    Private Function IsTrue(strValue As String) As Boolean
        Return String.Equals(strValue, "true", StringComparison.OrdinalIgnoreCase)
    End Function
End Module
