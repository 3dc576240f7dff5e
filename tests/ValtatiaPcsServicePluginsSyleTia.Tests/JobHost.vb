Imports System.Data.SqlClient
Imports System.IO
Imports Valtatia.Logging

''' <summary>Runs part 005's tasks as the PCS service stand-in does, on the SQL Server stand-in (started by .ci/run).</summary>
Public Module JobHost
    ''' <summary>
    ''' Both catalogs live on one local server and seeded rows stay after a run, so callers keep
    ''' runs apart with keys from NewFolder and NewNumber.
    ''' </summary>
    Public Const PCS As String = "Data Source=127.0.0.1,14330;Initial Catalog=PCS;User ID=sa;Password=standin"
    Public Const SMS As String = "Data Source=127.0.0.1,14330;Initial Catalog=SMS;User ID=sa;Password=standin"
    ''' <summary>
    ''' One shared Random for the module, so successive NewNumber and NewEan calls within a run draw
    ''' from a single sequence.
    ''' </summary>
    Private ReadOnly s_rnd As New Random()

    Public Function Exec(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                ' Nothing becomes DBNull.Value, so optional arguments such as an absent EAN or
                ' processor ID are written as SQL NULL.
                scCommand.Parameters.AddWithValue("@p" & i, If(arrValues(i), DBNull.Value))
            Next
            scConnection.Open()
            Return scCommand.ExecuteScalar()
        End Using
    End Function

    ''' <summary>The first row's values, or Nothing when there is none.</summary>
    Public Function Row(strConnection As String, strSql As String, ParamArray arrValues As Object()) As Object()
        Using scConnection As New SqlConnection(strConnection), scCommand As New SqlCommand(strSql, scConnection)
            For i = 0 To arrValues.Length - 1
                ' Unlike Exec, values are added as given, with no mapping of Nothing to NULL.
                scCommand.Parameters.AddWithValue("@p" & i, arrValues(i))
            Next
            scConnection.Open()
            Using drReader = scCommand.ExecuteReader()
                If Not drReader.Read() Then Return Nothing
                Dim arrRow(drReader.FieldCount - 1) As Object
                ' GetValues fills the array in column order, with DBNull.Value for SQL NULLs.
                drReader.GetValues(arrRow)
                Return arrRow
            End Using
        End Using
    End Function

    ''' <summary>A key unique to this run, and a folder of that name holding In, Done and Failed.</summary>
    Public Function NewFolder(ByRef strKey As String) As String
        ' The key goes back through the ByRef argument as eight uppercase hex characters, and it
        ' is also part of the folder name.
        strKey = Guid.NewGuid().ToString("N").Substring(0, 8).ToUpper()
        Dim strFolder = Path.Combine(Path.GetTempPath(), "SyleTia" & strKey)
        For Each strSub In {"In", "Done", "Failed"}
            Directory.CreateDirectory(Path.Combine(strFolder, strSub))
        Next
        Return strFolder
    End Function

    ''' <summary>Applies every plug-in schema, runs the task by its attribute name with Key=Value parameters, and
    ''' returns what it logged.</summary>
    Public Function Run(strTask As String, ParamArray arrParams As String()) As String
        Dim strLog = Path.GetTempFileName()
        ' The task logs to a temp file for this run only; Finally resets LogFile even when the
        ' task fails, in which case the AggregateException from Wait propagates and no log text is
        ' returned.
        Log.LogFile = strLog
        Try
            Dim pcCatalog As New PcsServiceHost.PluginCatalog({AppDomain.CurrentDomain.BaseDirectory})
            ' Each entry is split at its first "=", so a value may itself contain "="; an entry
            ' without one makes Substring throw, and a repeated key makes ToDictionary throw.
            Dim dicParams = arrParams.ToDictionary(Function(s) s.Substring(0, s.IndexOf("="c)), Function(s) s.Substring(s.IndexOf("="c) + 1))
            PcsServiceHost.TaskRunner.RunAsync(pcCatalog, pcCatalog.FindTask(strTask), dicParams, New PcsServiceHost.HostSettings With {.PcsConnectionString = PCS, .SmsConnectionString = SMS}).Wait()
        Finally
            Log.LogFile = Nothing
        End Try
        Return File.ReadAllText(strLog)
    End Function

    Public Sub AddProduct(strCode As String, Optional lngEan As Long? = Nothing)
        ' An lngEan left as Nothing stores a NULL barcode through Exec's mapping.
        Exec(PCS, "INSERT INTO Product (fldProductCode, fldProductFrozen, fldProductEANBarcode) VALUES (@p0, @p1, @p2)", strCode, False, lngEan)
    End Sub

    ' A processor of its own keeps one run's stock apart from the others'.
    Public Function AddProcessor(strCode As String) As Long
        Dim lngID As Long = NewNumber()
        ' Every text column is an empty string and the processor is active; the ID comes from
        ' NewNumber, not from an identity.
        Exec(PCS, "INSERT INTO Processor (fldProcessorID, fldProcessorCode, fldProcessorName, fldProcessorAddress, fldProcessorCity, fldProcessorState, fldProcessorPostcode, fldProcessorTel," &
            " fldProcessorFax, fldProcessorEmail, fldProcessorWeb, fldProcessorABN, fldProcessorESTNo, fldProcessorESTNo2, fldProcessorContact1, fldProcessorContact2, fldProcessorActive)" &
            " VALUES (@p0, @p1, '', '', '', '', '', '', '', '', '', '', '', '', '', '', @p2)", lngID, strCode, True)
        Return lngID
    End Function

    Public Function AddCarton(strProduct As String, strSerial As String, decNet As Decimal, Optional lngProcessorID As Long? = Nothing) As Long
        ' Parameters are reused: @p1 (True) sets both fresh and carton, @p2 both the transaction
        ' and expiry date, and @p4 (False) both export and sold; the new identity comes back as
        ' bigint for CLng.
        Return CLng(Exec(PCS, "INSERT INTO [Transaction] (fldProductCode, fldGradeCode, fldTransactionFresh, fldPackageCode, fldTransactionDateTime, fldTransactionExpiryOffset, fldTransactionExpiryDate," &
            " fldTransactionNetWeight, fldTransactionExport, fldOperatorCode, fldTransactionCarton, fldExternalSerial, fldTransactionSold, ProcessorID) VALUES (@p0, 'G', @p1, 'VAC', @p2, 0, @p2, @p3, @p4, 1, @p1, @p5, @p4, @p6);" &
            " SELECT CAST(SCOPE_IDENTITY() AS bigint)", strProduct, True, New Date(2024, 5, 1), decNet, False, strSerial, lngProcessorID))
    End Function

    Public Function FolderParams(strFolder As String, strPattern As String, ParamArray arrParams As String()) As String()
        ' The pick-up, completed and failed paths point at the In, Done and Failed folders
        ' NewFolder made; extra parameters follow, and repeating one of these keys would make
        ' Run's ToDictionary throw.
        Return {"PickUpPath=" & Path.Combine(strFolder, "In"), "PickUpPattern=" & strPattern, "CompletedPath=" & Path.Combine(strFolder, "Done"), "FailedPath=" & Path.Combine(strFolder, "Failed")}.Concat(arrParams).ToArray()
    End Function

    Public Function Scalar(strSql As String, ParamArray arrValues As Object()) As Object
        Return Exec(PCS, strSql, arrValues)
    End Function

    ' A carton with its TransactionAdditional row at a pallet location, as the imports find cartons.
    Public Function AddCartonAt(strProduct As String, strSerial As String, decNet As Decimal, lngLocationID As Long) As Long
        Dim lngID = AddCarton(strProduct, strSerial, decNet)
        ' The TransactionAdditional row links the carton to the pallet location under a fresh GUID
        ' key.
        Exec(PCS, "INSERT INTO TransactionAdditional (TransactionAdditionalID, fldTransactionID, fldPalletLocationID) VALUES (@p0, @p1, @p2)", Guid.NewGuid(), lngID, lngLocationID)
        Return lngID
    End Function

    Public Function AddPalletLocation(strDescription As String) As Long
        Return CLng(Scalar("INSERT INTO PalletLocation (fldPalletLocationDescription, fldPalletLocationActive) VALUES (@p0, @p1); SELECT CAST(SCOPE_IDENTITY() AS bigint)", strDescription, True))
    End Function

    ' An SMS employee (also the sales rep), company and weight-based product for the sale imports; returns the employee code.
    Public Function AddSmsCustomer(strKey As String, strProduct As String) As Integer
        ' The employee code is returned; the company code and name are both C followed by the key,
        ' and the product is weight-based and active.
        Dim intCode As Integer = NewNumber()
        Exec(SMS, "INSERT INTO Employee (EmployeeCode) VALUES (@p0)", intCode)
        Exec(SMS, "INSERT INTO Company (CompanyCode, CompanyName) VALUES (@p0, @p0)", "C" & strKey)
        Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductInactive, ProductWeightBased, ProductTypeOrder) VALUES (@p0, @p1, @p2, 'K')", strProduct, False, True)
        Return intCode
    End Function

    ' The template that TeltaBex product sync copies new products from, in PCS and SMS.
    Public Sub AddProductTemplate(strCode As String)
        ' The template gets a PCS product row, a freight cost of 1.5, a 21-day best-before for
        ' fresh VAC packs, and a matching active weight-based SMS product.
        AddProduct(strCode)
        Scalar("INSERT INTO ProductAdditional (ProductAdditionalID, ProductCode, FreightCost) VALUES (@p0, @p1, 1.5)", Guid.NewGuid(), strCode)
        Scalar("INSERT INTO ProductExpiry (fldProductCode, fldProductFresh, fldPackageCode, fldProductBestBeforeOffset) VALUES (@p0, @p1, 'VAC', 21)", strCode, True)
        Exec(SMS, "INSERT INTO Product (ProductPLUCode, ProductInactive, ProductWeightBased, ProductTypeOrder) VALUES (@p0, @p1, @p2, 'K')", strCode, False, True)
    End Sub

    ' A number for the keys one run seeds.
    Public Function NewNumber() As Integer
        ' Random.Next excludes its upper bound, so values run from 100000 to Integer.MaxValue
        ' minus one.
        Return s_rnd.Next(100000, Integer.MaxValue)
    End Function

    Public Function NewEan() As Long
        ' Worked: 9, then eight random digits, then 123 gives a 12-digit number such as
        ' 912345678123.
        Return CLng("9" & s_rnd.Next(10000000, 99999999) & "123")
    End Function
End Module
