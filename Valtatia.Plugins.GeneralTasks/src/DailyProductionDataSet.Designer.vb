Option Strict Off
Option Explicit On

'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),  _
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),  _
 Global.System.ComponentModel.ToolboxItem(true),  _
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),  _
 Global.System.Xml.Serialization.XmlRootAttribute("DailyProductionDataSet"),  _
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>  _
Partial Public Class DailyProductionDataSet
    Inherits Global.System.Data.DataSet
    
    Private tableTransaction As TransactionDataTable
    
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Public Sub New()
        MyBase.New
        Me.BeginInit
        Me.InitClass
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, false)
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)),String)
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("Transaction")) Is Nothing) Then
                MyBase.Tables.Add(New TransactionDataTable(ds.Tables("Transaction")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.Browsable(false),  _
     Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property Transaction() As TransactionDataTable
        Get
            Return Me.tableTransaction
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.BrowsableAttribute(true),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"),  _
     Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As DailyProductionDataSet = CType(MyBase.Clone,DailyProductionDataSet)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("Transaction")) Is Nothing) Then
                MyBase.Tables.Add(New TransactionDataTable(ds.Tables("Transaction")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        Me.tableTransaction = CType(MyBase.Tables("Transaction"),TransactionDataTable)
        If (initTable = true) Then
            If (Not (Me.tableTransaction) Is Nothing) Then
                Me.tableTransaction.InitVars
            End If
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Private Sub InitClass()
        Me.DataSetName = "DailyProductionDataSet"
        Me.Prefix = ""
        Me.Namespace = "http://www.tempuri.org/DailyProduction"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableTransaction = New TransactionDataTable()
        MyBase.Tables.Add(Me.tableTransaction)
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Private Function ShouldSerializeTransaction() As Boolean
        Return false
    End Function
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        Dim ds As DailyProductionDataSet = New DailyProductionDataSet()
        Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
        Dim any As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
            Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
            Try 
                Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0
                        
                        Do While ((s1.Position <> s1.Length)  _
                                    AndAlso (s1.ReadByte = s2.ReadByte))
                            
                            
                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If
                    
                Loop
            Finally
                If (Not (s1) Is Nothing) Then
                    s1.Close
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close
                End If
            End Try
        End If
        xs.Add(dsSchema)
        Return type
    End Function
    
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Public Delegate Sub TransactionRowChangeEventHandler(ByVal sender As Object, ByVal e As TransactionRowChangeEvent)
    
    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),  _
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>  _
    Partial Public Class TransactionDataTable
        Inherits Global.System.Data.TypedTableBase(Of TransactionRow)
        
        Private columnfldTransactionID As Global.System.Data.DataColumn
        
        Private columnfldSpecieDescription As Global.System.Data.DataColumn
        
        Private columnfldProductCode As Global.System.Data.DataColumn
        
        Private columnfldProductDescription As Global.System.Data.DataColumn
        
        Private columnfldGradeCode As Global.System.Data.DataColumn
        
        Private columnfldTransactionFresh As Global.System.Data.DataColumn
        
        Private columnfldPackageCode As Global.System.Data.DataColumn
        
        Private columnfldTransactionDateTime As Global.System.Data.DataColumn
        
        Private columnfldTransactionExpiryOffset As Global.System.Data.DataColumn
        
        Private columnfldTransactionExpiryDate As Global.System.Data.DataColumn
        
        Private columnfldTransactionPieces As Global.System.Data.DataColumn
        
        Private columnfldTransactionNetWeight As Global.System.Data.DataColumn
        
        Private columnfldProductValue As Global.System.Data.DataColumn
        
        Private columnfldProductPrice As Global.System.Data.DataColumn
        
        Private columnfldProductTypeDescription As Global.System.Data.DataColumn
        
        Private columnfldProductWeightBase As Global.System.Data.DataColumn
        
        Private columnfldTransactionExport As Global.System.Data.DataColumn
        
        Private columnfldTransactionCarton As Global.System.Data.DataColumn
        
        Private columnfldBatchID As Global.System.Data.DataColumn
        
        Private columnfldBatchNo As Global.System.Data.DataColumn
        
        Private columnfldTransactionPC As Global.System.Data.DataColumn
        
        Private columnfldTransactionSupplier As Global.System.Data.DataColumn
        
        Private columnfldTransactionCustomer As Global.System.Data.DataColumn
        
        Private columnfldTransactionPrice As Global.System.Data.DataColumn
        
        Private columnfldTransactionSellValue As Global.System.Data.DataColumn
        
        Private columnfldTransactionCostValue As Global.System.Data.DataColumn
        
        Private columnfldOperatorName As Global.System.Data.DataColumn
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub New()
            MyBase.New
            Me.TableName = "Transaction"
            Me.BeginInit
            Me.InitClass
            Me.EndInit
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub New(ByVal table As Global.System.Data.DataTable)
            MyBase.New
            Me.TableName = table.TableName
            If (table.CaseSensitive <> table.DataSet.CaseSensitive) Then
                Me.CaseSensitive = table.CaseSensitive
            End If
            If (table.Locale.ToString <> table.DataSet.Locale.ToString) Then
                Me.Locale = table.Locale
            End If
            If (table.Namespace <> table.DataSet.Namespace) Then
                Me.Namespace = table.Namespace
            End If
            Me.Prefix = table.Prefix
            Me.MinimumCapacity = table.MinimumCapacity
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Sub New(ByVal info As Global.System.Runtime.Serialization.SerializationInfo, ByVal context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldSpecieDescriptionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldSpecieDescription
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductCodeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductCode
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductDescriptionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductDescription
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldGradeCodeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldGradeCode
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionFreshColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionFresh
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldPackageCodeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldPackageCode
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionDateTimeColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionDateTime
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionExpiryOffsetColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionExpiryOffset
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionExpiryDateColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionExpiryDate
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionPiecesColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionPieces
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionNetWeightColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionNetWeight
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductValueColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductValue
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductPriceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductPrice
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductTypeDescriptionColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductTypeDescription
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldProductWeightBaseColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldProductWeightBase
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionExportColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionExport
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionCartonColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionCarton
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldBatchIDColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldBatchID
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldBatchNoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldBatchNo
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionPCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionPC
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionSupplierColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionSupplier
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionCustomerColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionCustomer
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionPriceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionPrice
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionSellValueColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionSellValue
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldTransactionCostValueColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldTransactionCostValue
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property fldOperatorNameColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnfldOperatorName
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"),  _
         Global.System.ComponentModel.Browsable(false)>  _
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Default ReadOnly Property Item(ByVal index As Integer) As TransactionRow
            Get
                Return CType(Me.Rows(index),TransactionRow)
            End Get
        End Property
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event TransactionRowChanging As TransactionRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event TransactionRowChanged As TransactionRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event TransactionRowDeleting As TransactionRowChangeEventHandler
        
        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Event TransactionRowDeleted As TransactionRowChangeEventHandler
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overloads Sub AddTransactionRow(ByVal row As TransactionRow)
            Me.Rows.Add(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overloads Function AddTransactionRow( _
                    ByVal fldTransactionID As Long,  _
                    ByVal fldSpecieDescription As String,  _
                    ByVal fldProductCode As String,  _
                    ByVal fldProductDescription As String,  _
                    ByVal fldGradeCode As String,  _
                    ByVal fldTransactionFresh As Boolean,  _
                    ByVal fldPackageCode As String,  _
                    ByVal fldTransactionDateTime As Date,  _
                    ByVal fldTransactionExpiryOffset As Integer,  _
                    ByVal fldTransactionExpiryDate As Date,  _
                    ByVal fldTransactionPieces As Integer,  _
                    ByVal fldTransactionNetWeight As Decimal,  _
                    ByVal fldProductValue As Decimal,  _
                    ByVal fldProductPrice As Decimal,  _
                    ByVal fldProductTypeDescription As String,  _
                    ByVal fldProductWeightBase As Boolean,  _
                    ByVal fldTransactionExport As Boolean,  _
                    ByVal fldTransactionCarton As Boolean,  _
                    ByVal fldBatchID As Long,  _
                    ByVal fldBatchNo As Long,  _
                    ByVal fldTransactionPC As String,  _
                    ByVal fldTransactionSupplier As String,  _
                    ByVal fldTransactionCustomer As String,  _
                    ByVal fldTransactionPrice As Decimal,  _
                    ByVal fldTransactionSellValue As Integer,  _
                    ByVal fldTransactionCostValue As Integer,  _
                    ByVal fldOperatorName As String) As TransactionRow
            Dim rowTransactionRow As TransactionRow = CType(Me.NewRow,TransactionRow)
            Dim columnValuesArray() As Object = New Object() {fldTransactionID, fldSpecieDescription, fldProductCode, fldProductDescription, fldGradeCode, fldTransactionFresh, fldPackageCode, fldTransactionDateTime, fldTransactionExpiryOffset, fldTransactionExpiryDate, fldTransactionPieces, fldTransactionNetWeight, fldProductValue, fldProductPrice, fldProductTypeDescription, fldProductWeightBase, fldTransactionExport, fldTransactionCarton, fldBatchID, fldBatchNo, fldTransactionPC, fldTransactionSupplier, fldTransactionCustomer, fldTransactionPrice, fldTransactionSellValue, fldTransactionCostValue, fldOperatorName}
            rowTransactionRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowTransactionRow)
            Return rowTransactionRow
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As TransactionDataTable = CType(MyBase.Clone,TransactionDataTable)
            cln.InitVars
            Return cln
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New TransactionDataTable()
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub InitVars()
            Me.columnfldTransactionID = MyBase.Columns("fldTransactionID")
            Me.columnfldSpecieDescription = MyBase.Columns("fldSpecieDescription")
            Me.columnfldProductCode = MyBase.Columns("fldProductCode")
            Me.columnfldProductDescription = MyBase.Columns("fldProductDescription")
            Me.columnfldGradeCode = MyBase.Columns("fldGradeCode")
            Me.columnfldTransactionFresh = MyBase.Columns("fldTransactionFresh")
            Me.columnfldPackageCode = MyBase.Columns("fldPackageCode")
            Me.columnfldTransactionDateTime = MyBase.Columns("fldTransactionDateTime")
            Me.columnfldTransactionExpiryOffset = MyBase.Columns("fldTransactionExpiryOffset")
            Me.columnfldTransactionExpiryDate = MyBase.Columns("fldTransactionExpiryDate")
            Me.columnfldTransactionPieces = MyBase.Columns("fldTransactionPieces")
            Me.columnfldTransactionNetWeight = MyBase.Columns("fldTransactionNetWeight")
            Me.columnfldProductValue = MyBase.Columns("fldProductValue")
            Me.columnfldProductPrice = MyBase.Columns("fldProductPrice")
            Me.columnfldProductTypeDescription = MyBase.Columns("fldProductTypeDescription")
            Me.columnfldProductWeightBase = MyBase.Columns("fldProductWeightBase")
            Me.columnfldTransactionExport = MyBase.Columns("fldTransactionExport")
            Me.columnfldTransactionCarton = MyBase.Columns("fldTransactionCarton")
            Me.columnfldBatchID = MyBase.Columns("fldBatchID")
            Me.columnfldBatchNo = MyBase.Columns("fldBatchNo")
            Me.columnfldTransactionPC = MyBase.Columns("fldTransactionPC")
            Me.columnfldTransactionSupplier = MyBase.Columns("fldTransactionSupplier")
            Me.columnfldTransactionCustomer = MyBase.Columns("fldTransactionCustomer")
            Me.columnfldTransactionPrice = MyBase.Columns("fldTransactionPrice")
            Me.columnfldTransactionSellValue = MyBase.Columns("fldTransactionSellValue")
            Me.columnfldTransactionCostValue = MyBase.Columns("fldTransactionCostValue")
            Me.columnfldOperatorName = MyBase.Columns("fldOperatorName")
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Private Sub InitClass()
            Me.columnfldTransactionID = New Global.System.Data.DataColumn("fldTransactionID", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionID)
            Me.columnfldSpecieDescription = New Global.System.Data.DataColumn("fldSpecieDescription", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldSpecieDescription)
            Me.columnfldProductCode = New Global.System.Data.DataColumn("fldProductCode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductCode)
            Me.columnfldProductDescription = New Global.System.Data.DataColumn("fldProductDescription", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductDescription)
            Me.columnfldGradeCode = New Global.System.Data.DataColumn("fldGradeCode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldGradeCode)
            Me.columnfldTransactionFresh = New Global.System.Data.DataColumn("fldTransactionFresh", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionFresh)
            Me.columnfldPackageCode = New Global.System.Data.DataColumn("fldPackageCode", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldPackageCode)
            Me.columnfldTransactionDateTime = New Global.System.Data.DataColumn("fldTransactionDateTime", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionDateTime)
            Me.columnfldTransactionExpiryOffset = New Global.System.Data.DataColumn("fldTransactionExpiryOffset", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionExpiryOffset)
            Me.columnfldTransactionExpiryDate = New Global.System.Data.DataColumn("fldTransactionExpiryDate", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionExpiryDate)
            Me.columnfldTransactionPieces = New Global.System.Data.DataColumn("fldTransactionPieces", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionPieces)
            Me.columnfldTransactionNetWeight = New Global.System.Data.DataColumn("fldTransactionNetWeight", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionNetWeight)
            Me.columnfldProductValue = New Global.System.Data.DataColumn("fldProductValue", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductValue)
            Me.columnfldProductPrice = New Global.System.Data.DataColumn("fldProductPrice", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductPrice)
            Me.columnfldProductTypeDescription = New Global.System.Data.DataColumn("fldProductTypeDescription", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductTypeDescription)
            Me.columnfldProductWeightBase = New Global.System.Data.DataColumn("fldProductWeightBase", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldProductWeightBase)
            Me.columnfldTransactionExport = New Global.System.Data.DataColumn("fldTransactionExport", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionExport)
            Me.columnfldTransactionCarton = New Global.System.Data.DataColumn("fldTransactionCarton", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionCarton)
            Me.columnfldBatchID = New Global.System.Data.DataColumn("fldBatchID", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldBatchID)
            Me.columnfldBatchNo = New Global.System.Data.DataColumn("fldBatchNo", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldBatchNo)
            Me.columnfldTransactionPC = New Global.System.Data.DataColumn("fldTransactionPC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionPC)
            Me.columnfldTransactionSupplier = New Global.System.Data.DataColumn("fldTransactionSupplier", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionSupplier)
            Me.columnfldTransactionCustomer = New Global.System.Data.DataColumn("fldTransactionCustomer", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionCustomer)
            Me.columnfldTransactionPrice = New Global.System.Data.DataColumn("fldTransactionPrice", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionPrice)
            Me.columnfldTransactionSellValue = New Global.System.Data.DataColumn("fldTransactionSellValue", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionSellValue)
            Me.columnfldTransactionCostValue = New Global.System.Data.DataColumn("fldTransactionCostValue", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldTransactionCostValue)
            Me.columnfldOperatorName = New Global.System.Data.DataColumn("fldOperatorName", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnfldOperatorName)
            Me.columnfldTransactionID.AllowDBNull = false
            Me.columnfldTransactionID.DefaultValue = CType(0,Long)
            Me.columnfldSpecieDescription.AllowDBNull = false
            Me.columnfldSpecieDescription.DefaultValue = ""
            Me.columnfldProductCode.AllowDBNull = false
            Me.columnfldProductCode.DefaultValue = ""
            Me.columnfldProductDescription.AllowDBNull = false
            Me.columnfldProductDescription.DefaultValue = ""
            Me.columnfldGradeCode.AllowDBNull = false
            Me.columnfldGradeCode.DefaultValue = ""
            Me.columnfldTransactionFresh.AllowDBNull = false
            Me.columnfldPackageCode.AllowDBNull = false
            Me.columnfldPackageCode.DefaultValue = ""
            Me.columnfldTransactionDateTime.AllowDBNull = false
            Me.columnfldTransactionExpiryOffset.AllowDBNull = false
            Me.columnfldTransactionExpiryOffset.DefaultValue = CType(0,Integer)
            Me.columnfldTransactionExpiryDate.AllowDBNull = false
            Me.columnfldTransactionPieces.AllowDBNull = false
            Me.columnfldTransactionPieces.DefaultValue = CType(0,Integer)
            Me.columnfldTransactionNetWeight.AllowDBNull = false
            Me.columnfldTransactionNetWeight.DefaultValue = New Decimal(0)
            Me.columnfldProductValue.AllowDBNull = false
            Me.columnfldProductValue.DefaultValue = New Decimal(0)
            Me.columnfldProductPrice.AllowDBNull = false
            Me.columnfldProductPrice.DefaultValue = New Decimal(0)
            Me.columnfldProductTypeDescription.AllowDBNull = false
            Me.columnfldProductTypeDescription.DefaultValue = ""
            Me.columnfldProductWeightBase.AllowDBNull = false
            Me.columnfldTransactionExport.AllowDBNull = false
            Me.columnfldTransactionCarton.AllowDBNull = false
            Me.columnfldBatchID.AllowDBNull = false
            Me.columnfldBatchID.DefaultValue = CType(0,Long)
            Me.columnfldBatchNo.AllowDBNull = false
            Me.columnfldBatchNo.DefaultValue = CType(0,Long)
            Me.columnfldTransactionPC.AllowDBNull = false
            Me.columnfldTransactionPC.DefaultValue = ""
            Me.columnfldTransactionSupplier.AllowDBNull = false
            Me.columnfldTransactionSupplier.DefaultValue = ""
            Me.columnfldTransactionCustomer.AllowDBNull = false
            Me.columnfldTransactionCustomer.DefaultValue = ""
            Me.columnfldTransactionPrice.AllowDBNull = false
            Me.columnfldTransactionPrice.DefaultValue = New Decimal(0)
            Me.columnfldTransactionSellValue.AllowDBNull = false
            Me.columnfldTransactionSellValue.DefaultValue = CType(0,Integer)
            Me.columnfldTransactionCostValue.AllowDBNull = false
            Me.columnfldTransactionCostValue.DefaultValue = CType(0,Integer)
            Me.columnfldOperatorName.AllowDBNull = false
            Me.columnfldOperatorName.DefaultValue = ""
            Me.Namespace = ""
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Function NewTransactionRow() As TransactionRow
            Return CType(Me.NewRow,TransactionRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function NewRowFromBuilder(ByVal builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New TransactionRow(builder)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(TransactionRow)
        End Function
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowChanged(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            RaiseEvent TransactionRowChanged(Me, New TransactionRowChangeEvent(CType(e.Row,TransactionRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowChanging(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            RaiseEvent TransactionRowChanging(Me, New TransactionRowChangeEvent(CType(e.Row,TransactionRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowDeleted(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            RaiseEvent TransactionRowDeleted(Me, New TransactionRowChangeEvent(CType(e.Row,TransactionRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Protected Overrides Sub OnRowDeleting(ByVal e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            RaiseEvent TransactionRowDeleting(Me, New TransactionRowChangeEvent(CType(e.Row,TransactionRow), e.Action))
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub RemoveTransactionRow(ByVal row As TransactionRow)
            Me.Rows.Remove(row)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Shared Function GetTypedTableSchema(ByVal xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As DailyProductionDataSet = New DailyProductionDataSet()
            Dim any1 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any1.Namespace = "http://www.w3.org/2001/XMLSchema"
            any1.MinOccurs = New Decimal(0)
            any1.MaxOccurs = Decimal.MaxValue
            any1.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any1)
            Dim any2 As Global.System.Xml.Schema.XmlSchemaAny = New Global.System.Xml.Schema.XmlSchemaAny()
            any2.Namespace = "urn:schemas-microsoft-com:xml-diffgram-v1"
            any2.MinOccurs = New Decimal(1)
            any2.ProcessContents = Global.System.Xml.Schema.XmlSchemaContentProcessing.Lax
            sequence.Items.Add(any2)
            Dim attribute1 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute1.Name = "namespace"
            attribute1.FixedValue = ds.Namespace
            type.Attributes.Add(attribute1)
            Dim attribute2 As Global.System.Xml.Schema.XmlSchemaAttribute = New Global.System.Xml.Schema.XmlSchemaAttribute()
            attribute2.Name = "tableTypeName"
            attribute2.FixedValue = "TransactionDataTable"
            type.Attributes.Add(attribute2)
            type.Particle = sequence
            Dim dsSchema As Global.System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
            If xs.Contains(dsSchema.TargetNamespace) Then
                Dim s1 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Dim s2 As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
                Try 
                    Dim schema As Global.System.Xml.Schema.XmlSchema = Nothing
                    dsSchema.Write(s1)
                    Dim schemas As Global.System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                    Do While schemas.MoveNext
                        schema = CType(schemas.Current,Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0
                            
                            Do While ((s1.Position <> s1.Length)  _
                                        AndAlso (s1.ReadByte = s2.ReadByte))
                                
                                
                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If
                        
                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class
    
    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Partial Public Class TransactionRow
        Inherits Global.System.Data.DataRow
        
        Private tableTransaction As TransactionDataTable
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Friend Sub New(ByVal rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableTransaction = CType(Me.Table,TransactionDataTable)
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionID() As Long
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionIDColumn),Long)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldSpecieDescription() As String
            Get
                Return CType(Me(Me.tableTransaction.fldSpecieDescriptionColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldSpecieDescriptionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductCode() As String
            Get
                Return CType(Me(Me.tableTransaction.fldProductCodeColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldProductCodeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductDescription() As String
            Get
                Return CType(Me(Me.tableTransaction.fldProductDescriptionColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldProductDescriptionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldGradeCode() As String
            Get
                Return CType(Me(Me.tableTransaction.fldGradeCodeColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldGradeCodeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionFresh() As Boolean
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionFreshColumn),Boolean)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionFreshColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldPackageCode() As String
            Get
                Return CType(Me(Me.tableTransaction.fldPackageCodeColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldPackageCodeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionDateTime() As Date
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionDateTimeColumn),Date)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionDateTimeColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionExpiryOffset() As Integer
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionExpiryOffsetColumn),Integer)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionExpiryOffsetColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionExpiryDate() As Date
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionExpiryDateColumn),Date)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionExpiryDateColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionPieces() As Integer
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionPiecesColumn),Integer)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionPiecesColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionNetWeight() As Decimal
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionNetWeightColumn),Decimal)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionNetWeightColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductValue() As Decimal
            Get
                Return CType(Me(Me.tableTransaction.fldProductValueColumn),Decimal)
            End Get
            Set
                Me(Me.tableTransaction.fldProductValueColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductPrice() As Decimal
            Get
                Return CType(Me(Me.tableTransaction.fldProductPriceColumn),Decimal)
            End Get
            Set
                Me(Me.tableTransaction.fldProductPriceColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductTypeDescription() As String
            Get
                Return CType(Me(Me.tableTransaction.fldProductTypeDescriptionColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldProductTypeDescriptionColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldProductWeightBase() As Boolean
            Get
                Return CType(Me(Me.tableTransaction.fldProductWeightBaseColumn),Boolean)
            End Get
            Set
                Me(Me.tableTransaction.fldProductWeightBaseColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionExport() As Boolean
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionExportColumn),Boolean)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionExportColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionCarton() As Boolean
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionCartonColumn),Boolean)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionCartonColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldBatchID() As Long
            Get
                Return CType(Me(Me.tableTransaction.fldBatchIDColumn),Long)
            End Get
            Set
                Me(Me.tableTransaction.fldBatchIDColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldBatchNo() As Long
            Get
                Return CType(Me(Me.tableTransaction.fldBatchNoColumn),Long)
            End Get
            Set
                Me(Me.tableTransaction.fldBatchNoColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionPC() As String
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionPCColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionPCColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionSupplier() As String
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionSupplierColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionSupplierColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionCustomer() As String
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionCustomerColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionCustomerColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionPrice() As Decimal
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionPriceColumn),Decimal)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionPriceColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionSellValue() As Integer
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionSellValueColumn),Integer)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionSellValueColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldTransactionCostValue() As Integer
            Get
                Return CType(Me(Me.tableTransaction.fldTransactionCostValueColumn),Integer)
            End Get
            Set
                Me(Me.tableTransaction.fldTransactionCostValueColumn) = value
            End Set
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Property fldOperatorName() As String
            Get
                Return CType(Me(Me.tableTransaction.fldOperatorNameColumn),String)
            End Get
            Set
                Me(Me.tableTransaction.fldOperatorNameColumn) = value
            End Set
        End Property
    End Class
    
    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
    Public Class TransactionRowChangeEvent
        Inherits Global.System.EventArgs
        
        Private eventRow As TransactionRow
        
        Private eventAction As Global.System.Data.DataRowAction
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public Sub New(ByVal row As TransactionRow, ByVal action As Global.System.Data.DataRowAction)
            MyBase.New
            Me.eventRow = row
            Me.eventAction = action
        End Sub
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property Row() As TransactionRow
            Get
                Return Me.eventRow
            End Get
        End Property
        
        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),  _
         Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>  _
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
    
End Class
