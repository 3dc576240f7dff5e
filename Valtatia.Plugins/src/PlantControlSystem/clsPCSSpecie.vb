' Reads and writes the specie lookup table, where fldSpecieCode is the identity key, through a
' SqlConnection supplied by the caller. GetDataSet loads the whole table. GetID maps a description
' to its code among active rows only, and can create the row through the identity-returning Insert
' function. The Insert Sub overload writes a code chosen by the caller. Failures in GetDataSet and
' in both Insert methods are rethrown as ApplicationException, with the original exception kept as
' InnerException.
Option Explicit On
Option Strict On

Imports System.Data.SqlClient

Namespace PlantControlSystem
Public Class clsPCSSpecie

    ''' <summary>
    ''' Returns all rows, including inactive ones, in a new DataSet whose only table is named
    ''' SPECIE. The caller owns the DataSet.
    ''' </summary>
    Shared Friend Function GetDataSet(ByVal scConnection As SqlConnection) As DataSet

        Try

            Dim dsSPECIE As DataSet

            Using cmdSPECIE As SqlCommand = SqlCommandFactory.Create("SELECT [fldSpecieCode], [fldSpecieDescription], [fldSpeciesButtonsSet], " &
                                                "[fldSpecieActive], [fldAdditionCode] FROM [SPECIE]", scConnection, Nothing)

                Using daSPECIE As New SqlDataAdapter(cmdSPECIE)
                    dsSPECIE = New DataSet
                    daSPECIE.Fill(dsSPECIE, "SPECIE")
                End Using
            End Using

            Return dsSPECIE

        Catch ex As Exception
            Throw New ApplicationException("clsPCSSPECIE.GetDataSet: Error retrieving data from table ""SPECIE"": " & _
                ex.Message, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns the fldSpecieCode of an active row whose description equals strSpecie, or -1 when
    ''' none is found and blnForceInsert is False. If several rows match, the last row read wins. An
    ''' inactive row with that description is not found, so forcing an insert then adds a second,
    ''' active row with the same description.
    ''' </summary>
    Shared Friend Function GetID(scConnection As SqlConnection, strSpecie As String, Optional blnForceInsert As Boolean = False) As Integer

        Dim intID As Integer = -1

        Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT fldSpecieCode FROM Specie " &
                                                      "WHERE (fldSpecieDescription = @fldSpecieDescription) AND fldSpecieActive=1", scConnection, Nothing)
            
                sqlCmd.Parameters.AddWithValue("@fldSpecieDescription", strSpecie)

                ' The reader must be closed before Insert runs on the same connection, because
                ' only one open reader per connection is allowed without multiple active result
                ' sets.
                Using sqlDtReader As SqlDataReader = sqlCmd.ExecuteReader
                    Do While sqlDtReader.Read()
                        intID = CInt(sqlDtReader.Item(0))
                    Loop
                    sqlDtReader.Close()
                End Using

                ' Rows created here are always active, so a later GetID call with the same
                ' description finds them.
                If intID = -1 And blnForceInsert Then
                    intID = clsPCSSpecie.Insert(scConnection, strSpecie, True)
                End If

            End Using

        Return intID

    End Function

    ''' <summary>
    ''' Adds a row whose code is assigned by the server and returns that code, or throws
    ''' ApplicationException on failure.
    ''' </summary>
    Shared Friend Function Insert(ByVal scConnection As SqlConnection, ByVal strSpecieDescription As String,
                           ByVal blnSpecieActive As Boolean) As Integer

        Dim ID As Integer = -1

        Try

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("INSERT INTO [Specie] ([fldSpecieDescription], [fldSpecieActive]) " &
                                "VALUES (@fldSpecieDescription, @fldSpecieActive)", scConnection, Nothing)
                With sqlCmd.Parameters
                    .Add("@fldSpecieDescription", SqlDbType.NVarChar).Value = strSpecieDescription
                    .Add("@fldSpecieActive", SqlDbType.Bit).Value = blnSpecieActive
                End With
                sqlCmd.ExecuteNonQuery()

            End Using
            ' @@Identity returns the last identity value created on this connection's session, so
            ' it must run right after the insert on the same connection.
            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SELECT @@Identity", scConnection, Nothing)
                ID = CInt(sqlCmd.ExecuteScalar)
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsPCSSpecie.Insert: Error inserting record to table ""Specie"": " & _
                ex.Message, ex)
        End Try

        Return ID

    End Function

    ''' <summary>
    ''' Writes a row with an explicit fldSpecieCode. IDENTITY_INSERT is enabled only for the length
    ''' of this batch, and a code that already exists makes the insert fail.
    ''' </summary>
    Shared Friend Sub Insert(ByVal scConnection As SqlConnection, intSpecieID As Integer, 
                           ByVal strSpecieDescription As String, ByVal blnSpecieActive As Boolean)

        Try

            Using sqlCmd As SqlCommand = SqlCommandFactory.Create("SET IDENTITY_INSERT [Specie] ON;" &
                                " INSERT INTO [Specie] ([fldSpecieCode], [fldSpecieDescription], [fldSpecieActive]) " &
                                "VALUES (@fldSpecieID, @fldSpecieDescription, @fldSpecieActive)" &
                                " SET IDENTITY_INSERT [Specie] OFF;", scConnection, Nothing)
                With sqlCmd.Parameters
                    .Add("@fldSpecieID", SqlDbType.BigInt).Value = intSpecieID
                    .Add("@fldSpecieDescription", SqlDbType.NVarChar).Value = strSpecieDescription
                    .Add("@fldSpecieActive", SqlDbType.Bit).Value = blnSpecieActive
                End With
                sqlCmd.ExecuteNonQuery()
            End Using

        Catch ex As Exception
            Throw New ApplicationException("clsPCSSpecie.Insert: Error inserting record to table ""Specie"": " & _
                ex.Message, ex)
        End Try

    End Sub


End Class
End Namespace
