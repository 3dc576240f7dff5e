' Holds a single typed table named "PalletLocation" and keeps the field dtPalletLocation pointing
' at that table in Tables. Construction, both deserialization paths, ReadXmlSerializable and Clone
' first build or restore the table and then call InitVars, which looks the table up by name again.
' SchemaChanged calls InitVars whenever a table or relation is removed, so the field follows the
' collection. GetTypedDataSetSchema adds this schema to an XmlSchemaSet unless a byte-identical
' schema for the same target namespace is already in the set.
Option Strict Off
Option Explicit On

Imports System
Imports System.Data
Imports System.Runtime.Serialization
Imports System.Xml

Namespace PlantControlSystem
'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
Friend Class clsDsPalletLocation
    Inherits System.Data.DataSet
    
    ''' <summary>
    ''' Set by InitClass and reassigned by every InitVars call; it becomes Nothing when Tables has
    ''' no table named "PalletLocation", so callers of PalletLocation must allow for Nothing.
    ''' </summary>
    Private dtPalletLocation As clsPCSPalletLocation.clsDtPalletLocation
    
    ''' <summary>
    ''' Backing store for the overridden SchemaSerializationMode; InitClass sets it to IncludeSchema
    ''' again, and Clone copies it to the copy.
    ''' </summary>
    Private _schemaSerializationMode As System.Data.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Public Sub New()
        MyBase.New
        ' InitClass runs between BeginInit and EndInit; the handlers are attached afterwards so
        ' that any later removal rebinds the field.
        Me.BeginInit
        Me.InitClass
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler Me.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' Passing false means the base constructor does not rebuild the schema; the code below
        ' does it for each serialization format.
        MyBase.New(info, context, false)
        ' In the binary format the base has already restored the tables, so only the field is
        ' rebound; InitVars(false) skips the table's own InitVars.
        If (Me.IsBinarySerialized(info, context) = true) Then
            Me.InitVars(false)
            Dim schemaChangedHandler1 As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        ' The "XmlSchema" entry holds the schema text that both branches below read.
        Dim strSchema As String = ((CType(info.GetValue("XmlSchema", GetType(System.String)),String)))
        ' With IncludeSchema the schema is read into a scratch DataSet, its PalletLocation table
        ' is wrapped in the typed class, the dataset settings are copied, and Merge with
        ' MissingSchemaAction.Add brings in any other tables and columns.
        If (Me.DetermineSchemaSerializationMode(info, context) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As System.Data.DataSet = New System.Data.DataSet()
            ds.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("PalletLocation")) Is Nothing) Then
                MyBase.Tables.Add(New clsPCSPalletLocation.clsDtPalletLocation(ds.Tables("PalletLocation")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXmlSchema(New System.Xml.XmlTextReader(New System.IO.StringReader(strSchema)))
        End If
        ' Row data is loaded only after the schema is in place, so the rows go into the typed
        ' table.
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub
    
    <System.ComponentModel.Browsable(false),  _
     System.ComponentModel.DesignerSerializationVisibility(System.ComponentModel.DesignerSerializationVisibility.Content)>  _
    Public ReadOnly Property PalletLocation() As clsPCSPalletLocation.clsDtPalletLocation
        Get
            Return Me.dtPalletLocation
        End Get
    End Property
    
    <System.ComponentModel.BrowsableAttribute(true),  _
     System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Visible)>  _
    Public Overrides Property SchemaSerializationMode() As System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set
            Me._schemaSerializationMode = value
        End Set
    End Property
    
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Tables() As System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property
    
    <System.ComponentModel.DesignerSerializationVisibilityAttribute(System.ComponentModel.DesignerSerializationVisibility.Hidden)>  _
    Public Shadows ReadOnly Property Relations() As System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit
        Me.InitClass
        Me.EndInit
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Public Overrides Function Clone() As System.Data.DataSet
        ' The base Clone copies the schema, and InitVars then points the copy's field at the
        ' copy's own table rather than at this one.
        Dim cln As clsDsPalletLocation = CType(MyBase.Clone,clsDsPalletLocation)
        cln.InitVars
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function
    
    ''' <summary>
    ''' Returning False here and in ShouldSerializeRelations keeps designer serialization from
    ''' writing these collections.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return false
    End Function
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return false
    End Function
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As XmlReader)
        ' Mirrors the deserialization constructor: Reset clears the current tables first, so the
        ' incoming table does not clash with the existing one of the same name.
        If (Me.DetermineSchemaSerializationMode(reader) = System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset
            Dim ds As System.Data.DataSet = New System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("PalletLocation")) Is Nothing) Then
                MyBase.Tables.Add(New clsPCSPalletLocation.clsDtPalletLocation(ds.Tables("PalletLocation")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, false, System.Data.MissingSchemaAction.Add)
            Me.InitVars
        Else
            Me.ReadXml(reader)
            Me.InitVars
        End If
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Protected Overrides Function GetSchemaSerializable() As System.Xml.Schema.XmlSchema
        Dim stream As System.IO.MemoryStream = New System.IO.MemoryStream()
        Me.WriteXmlSchema(New System.Xml.XmlTextWriter(stream, Nothing))
        ' The stream must be rewound after writing, or XmlSchema.Read would start at the end and
        ' find nothing to read.
        stream.Position = 0
        Return System.Xml.Schema.XmlSchema.Read(New System.Xml.XmlTextReader(stream), Nothing)
    End Function
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Friend Overloads Sub InitVars()
        Me.InitVars(true)
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
        ' CType throws if a table named "PalletLocation" exists but is not of the typed class; if
        ' no such table exists, the field is set to Nothing.
        Me.dtPalletLocation = CType(MyBase.Tables("PalletLocation"),clsPCSPalletLocation.clsDtPalletLocation)
        If (initTable = true) Then
            If (Not (Me.dtPalletLocation) Is Nothing) Then
                Me.dtPalletLocation.InitVars
            End If
        End If
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Private Sub InitClass()
        Me.DataSetName = "PalletLocation"
        Me.Prefix = ""
        ' The namespace set here becomes the target namespace that GetTypedDataSetSchema uses to
        ' look for a matching schema.
        Me.Namespace = "http://tempuri.org/PalletLocation.xsd"
        Me.EnforceConstraints = true
        Me.SchemaSerializationMode = System.Data.SchemaSerializationMode.IncludeSchema
        Me.dtPalletLocation = New clsPCSPalletLocation.clsDtPalletLocation()
        MyBase.Tables.Add(Me.dtPalletLocation)
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Private Function ShouldSerializePalletLocation() As Boolean
        Return false
    End Function
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As System.ComponentModel.CollectionChangeEventArgs)
        ' Adds are ignored; after a removal the table is looked up again, so removing
        ' PalletLocation leaves the field as Nothing.
        If (e.Action = System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars
        End If
    End Sub
    
    <System.Diagnostics.DebuggerStepThrough()>  _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As System.Xml.Schema.XmlSchemaSet) As System.Xml.Schema.XmlSchemaComplexType
        ' A new instance supplies the namespace and schema; no data is needed.
        Dim ds As clsDsPalletLocation = New clsDsPalletLocation()
        Dim type As System.Xml.Schema.XmlSchemaComplexType = New System.Xml.Schema.XmlSchemaComplexType()
        Dim sequence As System.Xml.Schema.XmlSchemaSequence = New System.Xml.Schema.XmlSchemaSequence()
        ' The returned complex type is a sequence that holds one wildcard element in this
        ' dataset's namespace.
        Dim any As System.Xml.Schema.XmlSchemaAny = New System.Xml.Schema.XmlSchemaAny()
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As System.Xml.Schema.XmlSchema = ds.GetSchemaSerializable
        ' Only schemas with the same target namespace are compared; if the set has none, the
        ' schema is simply added.
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Dim s2 As System.IO.MemoryStream = New System.IO.MemoryStream()
            Try 
                Dim schema As System.Xml.Schema.XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As System.Collections.IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator
                Do While schemas.MoveNext
                    schema = CType(schemas.Current,System.Xml.Schema.XmlSchema)
                    ' s2 is cleared before each candidate is written, so bytes from the previous
                    ' schema do not remain.
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Equal length is a cheap first test; the byte loop then runs until the first
                    ' mismatch or the end of s1. For example, with two 500-byte streams that
                    ' differ at byte 40, the loop stops with s1 at position 40, so the next schema
                    ' is tried.
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0
                        
                        Do While ((s1.Position <> s1.Length)  _
                                    AndAlso (s1.ReadByte = s2.ReadByte))
                            
                            
                        Loop
                        ' s1 reaches its end only when every byte matched, so an identical schema
                        ' is already in the set and nothing is added.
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
        ' Reached when no identical schema was found, including when the namespace was absent from
        ' the set.
        xs.Add(dsSchema)
        Return type
    End Function
    
    ''' <summary>
    ''' Handler signature for row-change events that carry the typed row-change arguments.
    ''' </summary>
    Public Delegate Sub PalletLocationRowChangeEventHandler(ByVal sender As Object, ByVal e As clsPCSPalletLocation.clsDtPalletLocationRowChangeEventArgs)
    
End Class
End Namespace
