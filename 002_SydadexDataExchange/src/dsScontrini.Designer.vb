Option Strict Off
Option Explicit On

'''<summary>
'''Represents a strongly typed in-memory cache of data.
'''</summary>
<Global.System.Serializable(),
 Global.System.ComponentModel.DesignerCategoryAttribute("code"),
 Global.System.ComponentModel.ToolboxItem(True),
 Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"),
 Global.System.Xml.Serialization.XmlRootAttribute("dsScontrini"),
 Global.System.ComponentModel.Design.HelpKeywordAttribute("vs.data.DataSet")>
Public Class dsScontrini
    Inherits Global.System.Data.DataSet

    Private tableScontrino As ScontrinoDataTable

    Private tableScontrinoDettaglio As ScontrinoDettaglioDataTable

    Private tableEOD As EODDataTable

    Private tableEODRiepilogoIVA As EODRiepilogoIVADataTable

    Private relationFK_Scontrino_ScontrinoDettaglio As Global.System.Data.DataRelation

    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Sub New()
        MyBase.New()
        Me.BeginInit()
        Me.InitClass()
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
        MyBase.New(info, context, False)
        If (Me.IsBinarySerialized(info, context) = True) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
            Return
        End If
        Dim strSchema As String = CType(info.GetValue("XmlSchema", GetType(String)), String)
        If (Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
            If (Not (ds.Tables("Scontrino")) Is Nothing) Then
                MyBase.Tables.Add(New ScontrinoDataTable(ds.Tables("Scontrino")))
            End If
            If (Not (ds.Tables("ScontrinoDettaglio")) Is Nothing) Then
                MyBase.Tables.Add(New ScontrinoDettaglioDataTable(ds.Tables("ScontrinoDettaglio")))
            End If
            If (Not (ds.Tables("EOD")) Is Nothing) Then
                MyBase.Tables.Add(New EODDataTable(ds.Tables("EOD")))
            End If
            If (Not (ds.Tables("EODRiepilogoIVA")) Is Nothing) Then
                MyBase.Tables.Add(New EODRiepilogoIVADataTable(ds.Tables("EODRiepilogoIVA")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            Me.ReadXmlSchema(New Global.System.Xml.XmlTextReader(New Global.System.IO.StringReader(strSchema)))
        End If
        Me.GetSerializationData(info, context)
        Dim schemaChangedHandler As Global.System.ComponentModel.CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False), Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>
    Public ReadOnly Property Scontrino() As ScontrinoDataTable
        Get
            Return Me.tableScontrino
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False), Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>
    Public ReadOnly Property ScontrinoDettaglio() As ScontrinoDettaglioDataTable
        Get
            Return Me.tableScontrinoDettaglio
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False), Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>
    Public ReadOnly Property EOD() As EODDataTable
        Get
            Return Me.tableEOD
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False), Global.System.ComponentModel.DesignerSerializationVisibility(Global.System.ComponentModel.DesignerSerializationVisibility.Content)>
    Public ReadOnly Property EODRiepilogoIVA() As EODRiepilogoIVADataTable
        Get
            Return Me.tableEODRiepilogoIVA
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.BrowsableAttribute(True), Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Visible)>
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(value As Global.System.Data.SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Shadows ReadOnly Property Tables() As Global.System.Data.DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.DesignerSerializationVisibilityAttribute(Global.System.ComponentModel.DesignerSerializationVisibility.Hidden)>
    Public Shadows ReadOnly Property Relations() As Global.System.Data.DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Overrides Function Clone() As Global.System.Data.DataSet
        Dim cln As dsScontrini = CType(MyBase.Clone, dsScontrini)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Overrides Function ShouldSerializeTables() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Overrides Sub ReadXmlSerializable(reader As Global.System.Xml.XmlReader)
        If (Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema) Then
            Me.Reset()
            Dim ds As Global.System.Data.DataSet = New Global.System.Data.DataSet()
            ds.ReadXml(reader)
            If (Not (ds.Tables("Scontrino")) Is Nothing) Then
                MyBase.Tables.Add(New ScontrinoDataTable(ds.Tables("Scontrino")))
            End If
            If (Not (ds.Tables("ScontrinoDettaglio")) Is Nothing) Then
                MyBase.Tables.Add(New ScontrinoDettaglioDataTable(ds.Tables("ScontrinoDettaglio")))
            End If
            If (Not (ds.Tables("EOD")) Is Nothing) Then
                MyBase.Tables.Add(New EODDataTable(ds.Tables("EOD")))
            End If
            If (Not (ds.Tables("EODRiepilogoIVA")) Is Nothing) Then
                MyBase.Tables.Add(New EODRiepilogoIVADataTable(ds.Tables("EODRiepilogoIVA")))
            End If
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, Global.System.Data.MissingSchemaAction.Add)
            Me.InitVars()
        Else
            Me.ReadXml(reader)
            Me.InitVars()
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Protected Overrides Function GetSchemaSerializable() As Global.System.Xml.Schema.XmlSchema
        Dim stream As Global.System.IO.MemoryStream = New Global.System.IO.MemoryStream()
        Me.WriteXmlSchema(New Global.System.Xml.XmlTextWriter(stream, Nothing))
        stream.Position = 0
        Return Global.System.Xml.Schema.XmlSchema.Read(New Global.System.Xml.XmlTextReader(stream), Nothing)
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Friend Overloads Sub InitVars()
        Me.InitVars(True)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Friend Overloads Sub InitVars(initTable As Boolean)
        Me.tableScontrino = CType(MyBase.Tables("Scontrino"), ScontrinoDataTable)
        If (initTable = True) Then
            If (Not (Me.tableScontrino) Is Nothing) Then
                Me.tableScontrino.InitVars()
            End If
        End If
        Me.tableScontrinoDettaglio = CType(MyBase.Tables("ScontrinoDettaglio"), ScontrinoDettaglioDataTable)
        If (initTable = True) Then
            If (Not (Me.tableScontrinoDettaglio) Is Nothing) Then
                Me.tableScontrinoDettaglio.InitVars()
            End If
        End If
        Me.tableEOD = CType(MyBase.Tables("EOD"), EODDataTable)
        If (initTable = True) Then
            If (Not (Me.tableEOD) Is Nothing) Then
                Me.tableEOD.InitVars()
            End If
        End If
        Me.tableEODRiepilogoIVA = CType(MyBase.Tables("EODRiepilogoIVA"), EODRiepilogoIVADataTable)
        If (initTable = True) Then
            If (Not (Me.tableEODRiepilogoIVA) Is Nothing) Then
                Me.tableEODRiepilogoIVA.InitVars()
            End If
        End If
        Me.relationFK_Scontrino_ScontrinoDettaglio = Me.Relations("FK_Scontrino_ScontrinoDettaglio")
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Sub InitClass()
        Me.DataSetName = "dsScontrini"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/dsScontrini.xsd"
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
        Me.tableScontrino = New ScontrinoDataTable()
        MyBase.Tables.Add(Me.tableScontrino)
        Me.tableScontrinoDettaglio = New ScontrinoDettaglioDataTable()
        MyBase.Tables.Add(Me.tableScontrinoDettaglio)
        Me.tableEOD = New EODDataTable()
        MyBase.Tables.Add(Me.tableEOD)
        Me.tableEODRiepilogoIVA = New EODRiepilogoIVADataTable()
        MyBase.Tables.Add(Me.tableEODRiepilogoIVA)
        Dim fkc As Global.System.Data.ForeignKeyConstraint
        fkc = New Global.System.Data.ForeignKeyConstraint("FK_Scontrino_ScontrinoDettaglio", New Global.System.Data.DataColumn() {Me.tableScontrino.IDScontrinoColumn}, New Global.System.Data.DataColumn() {Me.tableScontrinoDettaglio.IDScontrinoColumn})
        Me.tableScontrinoDettaglio.Constraints.Add(fkc)
        fkc.AcceptRejectRule = Global.System.Data.AcceptRejectRule.None
        fkc.DeleteRule = Global.System.Data.Rule.Cascade
        fkc.UpdateRule = Global.System.Data.Rule.None
        Me.relationFK_Scontrino_ScontrinoDettaglio = New Global.System.Data.DataRelation("FK_Scontrino_ScontrinoDettaglio", New Global.System.Data.DataColumn() {Me.tableScontrino.IDScontrinoColumn}, New Global.System.Data.DataColumn() {Me.tableScontrinoDettaglio.IDScontrinoColumn}, False)
        Me.Relations.Add(Me.relationFK_Scontrino_ScontrinoDettaglio)
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Function ShouldSerializeScontrino() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Function ShouldSerializeScontrinoDettaglio() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Function ShouldSerializeEOD() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Function ShouldSerializeEODRiepilogoIVA() As Boolean
        Return False
    End Function

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Private Sub SchemaChanged(sender As Object, e As Global.System.ComponentModel.CollectionChangeEventArgs)
        If (e.Action = Global.System.ComponentModel.CollectionChangeAction.Remove) Then
            Me.InitVars()
        End If
    End Sub

    <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Shared Function GetTypedDataSetSchema(xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
        Dim ds As dsScontrini = New dsScontrini()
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
                    schema = CType(schemas.Current, Global.System.Xml.Schema.XmlSchema)
                    s2.SetLength(0)
                    schema.Write(s2)
                    If (s1.Length = s2.Length) Then
                        s1.Position = 0
                        s2.Position = 0

                        Do While ((s1.Position <> s1.Length) _
                                    AndAlso (s1.ReadByte = s2.ReadByte))


                        Loop
                        If (s1.Position = s1.Length) Then
                            Return type
                        End If
                    End If

                Loop
            Finally
                If (Not (s1) Is Nothing) Then
                    s1.Close()
                End If
                If (Not (s2) Is Nothing) Then
                    s2.Close()
                End If
            End Try
        End If
        xs.Add(dsSchema)
        Return type
    End Function

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Delegate Sub ScontrinoRowChangeEventHandler(sender As Object, e As ScontrinoRowChangeEvent)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Delegate Sub ScontrinoDettaglioRowChangeEventHandler(sender As Object, e As ScontrinoDettaglioRowChangeEvent)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Delegate Sub EODRowChangeEventHandler(sender As Object, e As EODRowChangeEvent)

    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Delegate Sub EODRiepilogoIVARowChangeEventHandler(sender As Object, e As EODRiepilogoIVARowChangeEvent)

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>
    Public Class ScontrinoDataTable
        Inherits Global.System.Data.TypedTableBase(Of ScontrinoRow)

        Private columnIDScontrino As Global.System.Data.DataColumn

        Private columnCodRegCassa As Global.System.Data.DataColumn

        Private columnNumTransazione As Global.System.Data.DataColumn

        Private columnInizio As Global.System.Data.DataColumn

        Private columnFine As Global.System.Data.DataColumn

        Private columnCodTipo As Global.System.Data.DataColumn

        Private columnCodStato As Global.System.Data.DataColumn

        Private columnCodOperatoreRegCassa As Global.System.Data.DataColumn

        Private columnCodTessera As Global.System.Data.DataColumn

        Private columnNumFiscale As Global.System.Data.DataColumn

        Private columnTotale As Global.System.Data.DataColumn

        Private columnImposta As Global.System.Data.DataColumn

        Private columnResto As Global.System.Data.DataColumn

        Private columnNumPezzi As Global.System.Data.DataColumn

        Private columnIDScontrinoRef As Global.System.Data.DataColumn

        Private columnMatricola As Global.System.Data.DataColumn

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New()
            MyBase.New()
            Me.TableName = "Scontrino"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(table As Global.System.Data.DataTable)
            MyBase.New()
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

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IDScontrinoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIDScontrino
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodRegCassaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodRegCassa
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumTransazioneColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumTransazione
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property InizioColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnInizio
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property FineColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnFine
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTipoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTipo
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodStatoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodStato
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodOperatoreRegCassaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodOperatoreRegCassa
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTesseraColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTessera
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumFiscaleColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumFiscale
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property TotaleColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotale
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ImpostaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImposta
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property RestoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnResto
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumPezziColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumPezzi
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IDScontrinoRefColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIDScontrinoRef
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property MatricolaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMatricola
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Default ReadOnly Property Item(index As Integer) As ScontrinoRow
            Get
                Return CType(Me.Rows(index), ScontrinoRow)
            End Get
        End Property

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoRowChanging As ScontrinoRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoRowChanged As ScontrinoRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoRowDeleting As ScontrinoRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoRowDeleted As ScontrinoRowChangeEventHandler

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Sub AddScontrinoRow(row As ScontrinoRow)
            Me.Rows.Add(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Function AddScontrinoRow(CodRegCassa As String, NumTransazione As Integer, Inizio As Date, Fine As Date, CodTipo As Short, CodStato As Short, CodOperatoreRegCassa As String, CodTessera As String, NumFiscale As Integer, Totale As Decimal, Imposta As Decimal, Resto As Decimal, NumPezzi As Integer, IDScontrinoRef As Long, Matricola As String) As ScontrinoRow
            Dim rowScontrinoRow As ScontrinoRow = CType(Me.NewRow, ScontrinoRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, CodRegCassa, NumTransazione, Inizio, Fine, CodTipo, CodStato, CodOperatoreRegCassa, CodTessera, NumFiscale, Totale, Imposta, Resto, NumPezzi, IDScontrinoRef, Matricola}
            rowScontrinoRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowScontrinoRow)
            Return rowScontrinoRow
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function FindByCodRegCassaInizioNumTransazione(CodRegCassa As String, Inizio As Date, NumTransazione As Integer) As ScontrinoRow
            Return CType(Me.Rows.Find(New Object() {CodRegCassa, Inizio, NumTransazione}), ScontrinoRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ScontrinoDataTable = CType(MyBase.Clone, ScontrinoDataTable)
            cln.InitVars()
            Return cln
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ScontrinoDataTable()
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub InitVars()
            Me.columnIDScontrino = MyBase.Columns("IDScontrino")
            Me.columnCodRegCassa = MyBase.Columns("CodRegCassa")
            Me.columnNumTransazione = MyBase.Columns("NumTransazione")
            Me.columnInizio = MyBase.Columns("Inizio")
            Me.columnFine = MyBase.Columns("Fine")
            Me.columnCodTipo = MyBase.Columns("CodTipo")
            Me.columnCodStato = MyBase.Columns("CodStato")
            Me.columnCodOperatoreRegCassa = MyBase.Columns("CodOperatoreRegCassa")
            Me.columnCodTessera = MyBase.Columns("CodTessera")
            Me.columnNumFiscale = MyBase.Columns("NumFiscale")
            Me.columnTotale = MyBase.Columns("Totale")
            Me.columnImposta = MyBase.Columns("Imposta")
            Me.columnResto = MyBase.Columns("Resto")
            Me.columnNumPezzi = MyBase.Columns("NumPezzi")
            Me.columnIDScontrinoRef = MyBase.Columns("IDScontrinoRef")
            Me.columnMatricola = MyBase.Columns("Matricola")
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Private Sub InitClass()
            Me.columnIDScontrino = New Global.System.Data.DataColumn("IDScontrino", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDScontrino)
            Me.columnCodRegCassa = New Global.System.Data.DataColumn("CodRegCassa", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodRegCassa)
            Me.columnNumTransazione = New Global.System.Data.DataColumn("NumTransazione", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumTransazione)
            Me.columnInizio = New Global.System.Data.DataColumn("Inizio", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnInizio)
            Me.columnFine = New Global.System.Data.DataColumn("Fine", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnFine)
            Me.columnCodTipo = New Global.System.Data.DataColumn("CodTipo", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTipo)
            Me.columnCodStato = New Global.System.Data.DataColumn("CodStato", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodStato)
            Me.columnCodOperatoreRegCassa = New Global.System.Data.DataColumn("CodOperatoreRegCassa", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodOperatoreRegCassa)
            Me.columnCodTessera = New Global.System.Data.DataColumn("CodTessera", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTessera)
            Me.columnNumFiscale = New Global.System.Data.DataColumn("NumFiscale", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumFiscale)
            Me.columnTotale = New Global.System.Data.DataColumn("Totale", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTotale)
            Me.columnImposta = New Global.System.Data.DataColumn("Imposta", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImposta)
            Me.columnResto = New Global.System.Data.DataColumn("Resto", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnResto)
            Me.columnNumPezzi = New Global.System.Data.DataColumn("NumPezzi", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumPezzi)
            Me.columnIDScontrinoRef = New Global.System.Data.DataColumn("IDScontrinoRef", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDScontrinoRef)
            Me.columnMatricola = New Global.System.Data.DataColumn("Matricola", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMatricola)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("ScontrinoKey1", New Global.System.Data.DataColumn() {Me.columnIDScontrino}, False))
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnCodRegCassa, Me.columnInizio, Me.columnNumTransazione}, True))
            Me.columnIDScontrino.AutoIncrement = True
            Me.columnIDScontrino.AutoIncrementSeed = -1
            Me.columnIDScontrino.AutoIncrementStep = -1
            Me.columnIDScontrino.AllowDBNull = False
            Me.columnIDScontrino.ReadOnly = True
            Me.columnIDScontrino.Unique = True
            Me.columnCodRegCassa.AllowDBNull = False
            Me.columnNumTransazione.AllowDBNull = False
            Me.columnInizio.AllowDBNull = False
            Me.columnFine.AllowDBNull = False
            Me.columnCodTipo.AllowDBNull = False
            Me.columnCodStato.AllowDBNull = False
            Me.columnCodOperatoreRegCassa.AllowDBNull = False
            Me.columnCodTessera.AllowDBNull = False
            Me.columnCodTessera.MaxLength = 30
            Me.columnNumFiscale.AllowDBNull = False
            Me.columnTotale.AllowDBNull = False
            Me.columnImposta.AllowDBNull = False
            Me.columnResto.AllowDBNull = False
            Me.columnNumPezzi.AllowDBNull = False
            Me.columnIDScontrinoRef.AllowDBNull = False
            Me.columnMatricola.DefaultValue = ""
            Me.columnMatricola.MaxLength = 30
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function NewScontrinoRow() As ScontrinoRow
            Return CType(Me.NewRow, ScontrinoRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function NewRowFromBuilder(builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ScontrinoRow(builder)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ScontrinoRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanged(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.ScontrinoRowChangedEvent) Is Nothing) Then
                RaiseEvent ScontrinoRowChanged(Me, New ScontrinoRowChangeEvent(CType(e.Row, ScontrinoRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanging(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.ScontrinoRowChangingEvent) Is Nothing) Then
                RaiseEvent ScontrinoRowChanging(Me, New ScontrinoRowChangeEvent(CType(e.Row, ScontrinoRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleted(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.ScontrinoRowDeletedEvent) Is Nothing) Then
                RaiseEvent ScontrinoRowDeleted(Me, New ScontrinoRowChangeEvent(CType(e.Row, ScontrinoRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleting(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.ScontrinoRowDeletingEvent) Is Nothing) Then
                RaiseEvent ScontrinoRowDeleting(Me, New ScontrinoRowChangeEvent(CType(e.Row, ScontrinoRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub RemoveScontrinoRow(row As ScontrinoRow)
            Me.Rows.Remove(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Shared Function GetTypedTableSchema(xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsScontrini = New dsScontrini()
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
            attribute2.FixedValue = "ScontrinoDataTable"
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
                        schema = CType(schemas.Current, Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>
    Public Class ScontrinoDettaglioDataTable
        Inherits Global.System.Data.TypedTableBase(Of ScontrinoDettaglioRow)

        Private columnIDScontrinoDettaglio As Global.System.Data.DataColumn

        Private columnIDScontrino As Global.System.Data.DataColumn

        Private columnNumRiga As Global.System.Data.DataColumn

        Private columnCodTipo As Global.System.Data.DataColumn

        Private columnCodStato As Global.System.Data.DataColumn

        Private columnCodice As Global.System.Data.DataColumn

        Private columnDescrizione As Global.System.Data.DataColumn

        Private columnImporto As Global.System.Data.DataColumn

        Private columnAliquotaIVA As Global.System.Data.DataColumn

        Private columnQuantita As Global.System.Data.DataColumn

        Private columnPeso As Global.System.Data.DataColumn

        Private columnCodRepartoCassa As Global.System.Data.DataColumn

        Private columnCodTipoInput As Global.System.Data.DataColumn

        Private columnCodTipoPrezzo As Global.System.Data.DataColumn

        Private columnCodTipoOfferta As Global.System.Data.DataColumn

        Private columnIsOffertaFid As Global.System.Data.DataColumn

        Private columnPunti As Global.System.Data.DataColumn

        Private columnCodRaccoltaFid As Global.System.Data.DataColumn

        Private columnInfoDC As Global.System.Data.DataColumn

        Private columnCodiceMIX As Global.System.Data.DataColumn

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New()
            MyBase.New()
            Me.TableName = "ScontrinoDettaglio"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(table As Global.System.Data.DataTable)
            MyBase.New()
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

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IDScontrinoDettaglioColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIDScontrinoDettaglio
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IDScontrinoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIDScontrino
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumRigaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumRiga
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTipoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTipo
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodStatoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodStato
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodiceColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodice
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property DescrizioneColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnDescrizione
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ImportoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImporto
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property AliquotaIVAColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAliquotaIVA
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property QuantitaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnQuantita
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property PesoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPeso
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodRepartoCassaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodRepartoCassa
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTipoInputColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTipoInput
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTipoPrezzoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTipoPrezzo
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodTipoOffertaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodTipoOfferta
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IsOffertaFidColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIsOffertaFid
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property PuntiColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnPunti
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodRaccoltaFidColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodRaccoltaFid
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property InfoDCColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnInfoDC
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodiceMIXColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodiceMIX
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Default ReadOnly Property Item(index As Integer) As ScontrinoDettaglioRow
            Get
                Return CType(Me.Rows(index), ScontrinoDettaglioRow)
            End Get
        End Property

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoDettaglioRowChanging As ScontrinoDettaglioRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoDettaglioRowChanged As ScontrinoDettaglioRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoDettaglioRowDeleting As ScontrinoDettaglioRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event ScontrinoDettaglioRowDeleted As ScontrinoDettaglioRowChangeEventHandler

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Sub AddScontrinoDettaglioRow(row As ScontrinoDettaglioRow)
            Me.Rows.Add(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Function AddScontrinoDettaglioRow(parentScontrinoRowByFK_Scontrino_ScontrinoDettaglio As ScontrinoRow, NumRiga As Integer, CodTipo As Short, CodStato As Short, Codice As String, Descrizione As String, Importo As Decimal, AliquotaIVA As Decimal, Quantita As Integer, Peso As Decimal, CodRepartoCassa As String, CodTipoInput As Short, CodTipoPrezzo As Short, CodTipoOfferta As Short, IsOffertaFid As Boolean, Punti As Integer, CodRaccoltaFid As String, InfoDC As String, CodiceMIX As String) As ScontrinoDettaglioRow
            Dim rowScontrinoDettaglioRow As ScontrinoDettaglioRow = CType(Me.NewRow, ScontrinoDettaglioRow)
            Dim columnValuesArray() As Object = New Object() {Nothing, Nothing, NumRiga, CodTipo, CodStato, Codice, Descrizione, Importo, AliquotaIVA, Quantita, Peso, CodRepartoCassa, CodTipoInput, CodTipoPrezzo, CodTipoOfferta, IsOffertaFid, Punti, CodRaccoltaFid, InfoDC, CodiceMIX}
            If (Not (parentScontrinoRowByFK_Scontrino_ScontrinoDettaglio) Is Nothing) Then
                columnValuesArray(1) = parentScontrinoRowByFK_Scontrino_ScontrinoDettaglio(0)
            End If
            rowScontrinoDettaglioRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowScontrinoDettaglioRow)
            Return rowScontrinoDettaglioRow
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function FindByIDScontrinoNumRiga(IDScontrino As Long, NumRiga As Integer) As ScontrinoDettaglioRow
            Return CType(Me.Rows.Find(New Object() {IDScontrino, NumRiga}), ScontrinoDettaglioRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As ScontrinoDettaglioDataTable = CType(MyBase.Clone, ScontrinoDettaglioDataTable)
            cln.InitVars()
            Return cln
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New ScontrinoDettaglioDataTable()
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub InitVars()
            Me.columnIDScontrinoDettaglio = MyBase.Columns("IDScontrinoDettaglio")
            Me.columnIDScontrino = MyBase.Columns("IDScontrino")
            Me.columnNumRiga = MyBase.Columns("NumRiga")
            Me.columnCodTipo = MyBase.Columns("CodTipo")
            Me.columnCodStato = MyBase.Columns("CodStato")
            Me.columnCodice = MyBase.Columns("Codice")
            Me.columnDescrizione = MyBase.Columns("Descrizione")
            Me.columnImporto = MyBase.Columns("Importo")
            Me.columnAliquotaIVA = MyBase.Columns("AliquotaIVA")
            Me.columnQuantita = MyBase.Columns("Quantita")
            Me.columnPeso = MyBase.Columns("Peso")
            Me.columnCodRepartoCassa = MyBase.Columns("CodRepartoCassa")
            Me.columnCodTipoInput = MyBase.Columns("CodTipoInput")
            Me.columnCodTipoPrezzo = MyBase.Columns("CodTipoPrezzo")
            Me.columnCodTipoOfferta = MyBase.Columns("CodTipoOfferta")
            Me.columnIsOffertaFid = MyBase.Columns("IsOffertaFid")
            Me.columnPunti = MyBase.Columns("Punti")
            Me.columnCodRaccoltaFid = MyBase.Columns("CodRaccoltaFid")
            Me.columnInfoDC = MyBase.Columns("InfoDC")
            Me.columnCodiceMIX = MyBase.Columns("CodiceMIX")
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Private Sub InitClass()
            Me.columnIDScontrinoDettaglio = New Global.System.Data.DataColumn("IDScontrinoDettaglio", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDScontrinoDettaglio)
            Me.columnIDScontrino = New Global.System.Data.DataColumn("IDScontrino", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDScontrino)
            Me.columnNumRiga = New Global.System.Data.DataColumn("NumRiga", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumRiga)
            Me.columnCodTipo = New Global.System.Data.DataColumn("CodTipo", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTipo)
            Me.columnCodStato = New Global.System.Data.DataColumn("CodStato", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodStato)
            Me.columnCodice = New Global.System.Data.DataColumn("Codice", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodice)
            Me.columnDescrizione = New Global.System.Data.DataColumn("Descrizione", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnDescrizione)
            Me.columnImporto = New Global.System.Data.DataColumn("Importo", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImporto)
            Me.columnAliquotaIVA = New Global.System.Data.DataColumn("AliquotaIVA", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAliquotaIVA)
            Me.columnQuantita = New Global.System.Data.DataColumn("Quantita", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnQuantita)
            Me.columnPeso = New Global.System.Data.DataColumn("Peso", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPeso)
            Me.columnCodRepartoCassa = New Global.System.Data.DataColumn("CodRepartoCassa", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodRepartoCassa)
            Me.columnCodTipoInput = New Global.System.Data.DataColumn("CodTipoInput", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTipoInput)
            Me.columnCodTipoPrezzo = New Global.System.Data.DataColumn("CodTipoPrezzo", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTipoPrezzo)
            Me.columnCodTipoOfferta = New Global.System.Data.DataColumn("CodTipoOfferta", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodTipoOfferta)
            Me.columnIsOffertaFid = New Global.System.Data.DataColumn("IsOffertaFid", GetType(Boolean), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIsOffertaFid)
            Me.columnPunti = New Global.System.Data.DataColumn("Punti", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnPunti)
            Me.columnCodRaccoltaFid = New Global.System.Data.DataColumn("CodRaccoltaFid", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodRaccoltaFid)
            Me.columnInfoDC = New Global.System.Data.DataColumn("InfoDC", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnInfoDC)
            Me.columnCodiceMIX = New Global.System.Data.DataColumn("CodiceMIX", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodiceMIX)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnIDScontrino, Me.columnNumRiga}, True))
            Me.columnIDScontrinoDettaglio.AutoIncrement = True
            Me.columnIDScontrinoDettaglio.AutoIncrementSeed = -1
            Me.columnIDScontrinoDettaglio.AutoIncrementStep = -1
            Me.columnIDScontrinoDettaglio.AllowDBNull = False
            Me.columnIDScontrinoDettaglio.ReadOnly = True
            Me.columnIDScontrino.AllowDBNull = False
            Me.columnNumRiga.AllowDBNull = False
            Me.columnCodTipo.AllowDBNull = False
            Me.columnCodStato.AllowDBNull = False
            Me.columnCodice.AllowDBNull = False
            Me.columnCodice.MaxLength = 30
            Me.columnDescrizione.AllowDBNull = False
            Me.columnDescrizione.MaxLength = 50
            Me.columnImporto.AllowDBNull = False
            Me.columnAliquotaIVA.AllowDBNull = False
            Me.columnAliquotaIVA.DefaultValue = CType(0, Decimal)
            Me.columnQuantita.AllowDBNull = False
            Me.columnPeso.AllowDBNull = False
            Me.columnCodRepartoCassa.AllowDBNull = False
            Me.columnCodTipoInput.AllowDBNull = False
            Me.columnCodTipoPrezzo.AllowDBNull = False
            Me.columnCodTipoOfferta.AllowDBNull = False
            Me.columnIsOffertaFid.AllowDBNull = False
            Me.columnIsOffertaFid.DefaultValue = CType(False, Boolean)
            Me.columnPunti.AllowDBNull = False
            Me.columnCodRaccoltaFid.AllowDBNull = False
            Me.columnInfoDC.AllowDBNull = False
            Me.columnInfoDC.DefaultValue = ""
            Me.columnCodiceMIX.AllowDBNull = False
            Me.columnCodiceMIX.DefaultValue = ""
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function NewScontrinoDettaglioRow() As ScontrinoDettaglioRow
            Return CType(Me.NewRow, ScontrinoDettaglioRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function NewRowFromBuilder(builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New ScontrinoDettaglioRow(builder)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(ScontrinoDettaglioRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanged(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.ScontrinoDettaglioRowChangedEvent) Is Nothing) Then
                RaiseEvent ScontrinoDettaglioRowChanged(Me, New ScontrinoDettaglioRowChangeEvent(CType(e.Row, ScontrinoDettaglioRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanging(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.ScontrinoDettaglioRowChangingEvent) Is Nothing) Then
                RaiseEvent ScontrinoDettaglioRowChanging(Me, New ScontrinoDettaglioRowChangeEvent(CType(e.Row, ScontrinoDettaglioRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleted(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.ScontrinoDettaglioRowDeletedEvent) Is Nothing) Then
                RaiseEvent ScontrinoDettaglioRowDeleted(Me, New ScontrinoDettaglioRowChangeEvent(CType(e.Row, ScontrinoDettaglioRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleting(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.ScontrinoDettaglioRowDeletingEvent) Is Nothing) Then
                RaiseEvent ScontrinoDettaglioRowDeleting(Me, New ScontrinoDettaglioRowChangeEvent(CType(e.Row, ScontrinoDettaglioRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub RemoveScontrinoDettaglioRow(row As ScontrinoDettaglioRow)
            Me.Rows.Remove(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Shared Function GetTypedTableSchema(xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsScontrini = New dsScontrini()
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
            attribute2.FixedValue = "ScontrinoDettaglioDataTable"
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
                        schema = CType(schemas.Current, Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>
    Public Class EODDataTable
        Inherits Global.System.Data.TypedTableBase(Of EODRow)

        Private columnCodRegCassa As Global.System.Data.DataColumn

        Private columnNumChiusura As Global.System.Data.DataColumn

        Private columnData As Global.System.Data.DataColumn

        Private columnCorrispettivo As Global.System.Data.DataColumn

        Private columnProgressivo As Global.System.Data.DataColumn

        Private columnValAnnulli As Global.System.Data.DataColumn

        Private columnValResi As Global.System.Data.DataColumn

        Private columnValSconti As Global.System.Data.DataColumn

        Private columnNumTransAbortite As Global.System.Data.DataColumn

        Private columnValTransAbortite As Global.System.Data.DataColumn

        Private columnCodStatoTrasm As Global.System.Data.DataColumn

        Private columnMatricola As Global.System.Data.DataColumn

        Private columnIDTrasm As Global.System.Data.DataColumn

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New()
            MyBase.New()
            Me.TableName = "EOD"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(table As Global.System.Data.DataTable)
            MyBase.New()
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

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodRegCassaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodRegCassa
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumChiusuraColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumChiusura
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property DataColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnData
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CorrispettivoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCorrispettivo
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ProgressivoColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnProgressivo
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ValAnnulliColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnValAnnulli
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ValResiColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnValResi
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ValScontiColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnValSconti
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumTransAbortiteColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumTransAbortite
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ValTransAbortiteColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnValTransAbortite
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodStatoTrasmColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodStatoTrasm
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property MatricolaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMatricola
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property IDTrasmColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnIDTrasm
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Default ReadOnly Property Item(index As Integer) As EODRow
            Get
                Return CType(Me.Rows(index), EODRow)
            End Get
        End Property

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRowChanging As EODRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRowChanged As EODRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRowDeleting As EODRowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRowDeleted As EODRowChangeEventHandler

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Sub AddEODRow(row As EODRow)
            Me.Rows.Add(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Function AddEODRow(CodRegCassa As String, NumChiusura As Integer, Data As Date, Corrispettivo As Decimal, Progressivo As Decimal, ValAnnulli As Decimal, ValResi As Decimal, ValSconti As Decimal, NumTransAbortite As Short, ValTransAbortite As Decimal, CodStatoTrasm As Short, Matricola As String, IDTrasm As Long) As EODRow
            Dim rowEODRow As EODRow = CType(Me.NewRow, EODRow)
            Dim columnValuesArray() As Object = New Object() {CodRegCassa, NumChiusura, Data, Corrispettivo, Progressivo, ValAnnulli, ValResi, ValSconti, NumTransAbortite, ValTransAbortite, CodStatoTrasm, Matricola, IDTrasm}
            rowEODRow.ItemArray = columnValuesArray
            Me.Rows.Add(rowEODRow)
            Return rowEODRow
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function FindByCodRegCassaNumChiusuraData(CodRegCassa As String, NumChiusura As Integer, Data As Date) As EODRow
            Return CType(Me.Rows.Find(New Object() {CodRegCassa, NumChiusura, Data}), EODRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As EODDataTable = CType(MyBase.Clone, EODDataTable)
            cln.InitVars()
            Return cln
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New EODDataTable()
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub InitVars()
            Me.columnCodRegCassa = MyBase.Columns("CodRegCassa")
            Me.columnNumChiusura = MyBase.Columns("NumChiusura")
            Me.columnData = MyBase.Columns("Data")
            Me.columnCorrispettivo = MyBase.Columns("Corrispettivo")
            Me.columnProgressivo = MyBase.Columns("Progressivo")
            Me.columnValAnnulli = MyBase.Columns("ValAnnulli")
            Me.columnValResi = MyBase.Columns("ValResi")
            Me.columnValSconti = MyBase.Columns("ValSconti")
            Me.columnNumTransAbortite = MyBase.Columns("NumTransAbortite")
            Me.columnValTransAbortite = MyBase.Columns("ValTransAbortite")
            Me.columnCodStatoTrasm = MyBase.Columns("CodStatoTrasm")
            Me.columnMatricola = MyBase.Columns("Matricola")
            Me.columnIDTrasm = MyBase.Columns("IDTrasm")
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Private Sub InitClass()
            Me.columnCodRegCassa = New Global.System.Data.DataColumn("CodRegCassa", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodRegCassa)
            Me.columnNumChiusura = New Global.System.Data.DataColumn("NumChiusura", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumChiusura)
            Me.columnData = New Global.System.Data.DataColumn("Data", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnData)
            Me.columnCorrispettivo = New Global.System.Data.DataColumn("Corrispettivo", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCorrispettivo)
            Me.columnProgressivo = New Global.System.Data.DataColumn("Progressivo", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnProgressivo)
            Me.columnValAnnulli = New Global.System.Data.DataColumn("ValAnnulli", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnValAnnulli)
            Me.columnValResi = New Global.System.Data.DataColumn("ValResi", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnValResi)
            Me.columnValSconti = New Global.System.Data.DataColumn("ValSconti", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnValSconti)
            Me.columnNumTransAbortite = New Global.System.Data.DataColumn("NumTransAbortite", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumTransAbortite)
            Me.columnValTransAbortite = New Global.System.Data.DataColumn("ValTransAbortite", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnValTransAbortite)
            Me.columnCodStatoTrasm = New Global.System.Data.DataColumn("CodStatoTrasm", GetType(Short), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodStatoTrasm)
            Me.columnMatricola = New Global.System.Data.DataColumn("Matricola", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMatricola)
            Me.columnIDTrasm = New Global.System.Data.DataColumn("IDTrasm", GetType(Long), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnIDTrasm)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnCodRegCassa, Me.columnNumChiusura, Me.columnData}, True))
            Me.columnCodRegCassa.AllowDBNull = False
            Me.columnNumChiusura.AllowDBNull = False
            Me.columnData.AllowDBNull = False
            Me.columnCorrispettivo.AllowDBNull = False
            Me.columnProgressivo.AllowDBNull = False
            Me.columnValAnnulli.AllowDBNull = False
            Me.columnValResi.AllowDBNull = False
            Me.columnValSconti.AllowDBNull = False
            Me.columnNumTransAbortite.AllowDBNull = False
            Me.columnValTransAbortite.AllowDBNull = False
            Me.columnMatricola.AllowDBNull = False
            Me.columnMatricola.DefaultValue = ""
            Me.columnIDTrasm.AllowDBNull = False
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function NewEODRow() As EODRow
            Return CType(Me.NewRow, EODRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function NewRowFromBuilder(builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New EODRow(builder)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(EODRow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanged(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.EODRowChangedEvent) Is Nothing) Then
                RaiseEvent EODRowChanged(Me, New EODRowChangeEvent(CType(e.Row, EODRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanging(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.EODRowChangingEvent) Is Nothing) Then
                RaiseEvent EODRowChanging(Me, New EODRowChangeEvent(CType(e.Row, EODRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleted(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.EODRowDeletedEvent) Is Nothing) Then
                RaiseEvent EODRowDeleted(Me, New EODRowChangeEvent(CType(e.Row, EODRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleting(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.EODRowDeletingEvent) Is Nothing) Then
                RaiseEvent EODRowDeleting(Me, New EODRowChangeEvent(CType(e.Row, EODRow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub RemoveEODRow(row As EODRow)
            Me.Rows.Remove(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Shared Function GetTypedTableSchema(xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsScontrini = New dsScontrini()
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
            attribute2.FixedValue = "EODDataTable"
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
                        schema = CType(schemas.Current, Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
                    End If
                End Try
            End If
            xs.Add(dsSchema)
            Return type
        End Function
    End Class

    '''<summary>
    '''Represents the strongly named DataTable class.
    '''</summary>
    <Global.System.Serializable(),
     Global.System.Xml.Serialization.XmlSchemaProviderAttribute("GetTypedTableSchema")>
    Public Class EODRiepilogoIVADataTable
        Inherits Global.System.Data.TypedTableBase(Of EODRiepilogoIVARow)

        Private columnCodRegCassa As Global.System.Data.DataColumn

        Private columnNumChiusura As Global.System.Data.DataColumn

        Private columnData As Global.System.Data.DataColumn

        Private columnAliquota As Global.System.Data.DataColumn

        Private columnMatricola As Global.System.Data.DataColumn

        Private columnImponibile As Global.System.Data.DataColumn

        Private columnImposta As Global.System.Data.DataColumn

        Private columnTotale As Global.System.Data.DataColumn

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New()
            MyBase.New()
            Me.TableName = "EODRiepilogoIVA"
            Me.BeginInit()
            Me.InitClass()
            Me.EndInit()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(table As Global.System.Data.DataTable)
            MyBase.New()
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

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Sub New(info As Global.System.Runtime.Serialization.SerializationInfo, context As Global.System.Runtime.Serialization.StreamingContext)
            MyBase.New(info, context)
            Me.InitVars()
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property CodRegCassaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnCodRegCassa
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property NumChiusuraColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnNumChiusura
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property DataColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnData
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property AliquotaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnAliquota
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property MatricolaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnMatricola
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ImponibileColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImponibile
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property ImpostaColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnImposta
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property TotaleColumn() As Global.System.Data.DataColumn
            Get
                Return Me.columnTotale
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0"), Global.System.ComponentModel.Browsable(False)>
        Public ReadOnly Property Count() As Integer
            Get
                Return Me.Rows.Count
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Default ReadOnly Property Item(index As Integer) As EODRiepilogoIVARow
            Get
                Return CType(Me.Rows(index), EODRiepilogoIVARow)
            End Get
        End Property

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRiepilogoIVARowChanging As EODRiepilogoIVARowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRiepilogoIVARowChanged As EODRiepilogoIVARowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRiepilogoIVARowDeleting As EODRiepilogoIVARowChangeEventHandler

        <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Event EODRiepilogoIVARowDeleted As EODRiepilogoIVARowChangeEventHandler

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Sub AddEODRiepilogoIVARow(row As EODRiepilogoIVARow)
            Me.Rows.Add(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overloads Function AddEODRiepilogoIVARow(CodRegCassa As String, NumChiusura As Integer, Data As Date, Aliquota As Decimal, Matricola As String, Imponibile As Decimal, Imposta As Decimal, Totale As Decimal) As EODRiepilogoIVARow
            Dim rowEODRiepilogoIVARow As EODRiepilogoIVARow = CType(Me.NewRow, EODRiepilogoIVARow)
            Dim columnValuesArray() As Object = New Object() {CodRegCassa, NumChiusura, Data, Aliquota, Matricola, Imponibile, Imposta, Totale}
            rowEODRiepilogoIVARow.ItemArray = columnValuesArray
            Me.Rows.Add(rowEODRiepilogoIVARow)
            Return rowEODRiepilogoIVARow
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function FindByCodRegCassaNumChiusuraDataAliquota(CodRegCassa As String, NumChiusura As Integer, Data As Date, Aliquota As Decimal) As EODRiepilogoIVARow
            Return CType(Me.Rows.Find(New Object() {CodRegCassa, NumChiusura, Data, Aliquota}), EODRiepilogoIVARow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Overrides Function Clone() As Global.System.Data.DataTable
            Dim cln As EODRiepilogoIVADataTable = CType(MyBase.Clone, EODRiepilogoIVADataTable)
            cln.InitVars()
            Return cln
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function CreateInstance() As Global.System.Data.DataTable
            Return New EODRiepilogoIVADataTable()
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub InitVars()
            Me.columnCodRegCassa = MyBase.Columns("CodRegCassa")
            Me.columnNumChiusura = MyBase.Columns("NumChiusura")
            Me.columnData = MyBase.Columns("Data")
            Me.columnAliquota = MyBase.Columns("Aliquota")
            Me.columnMatricola = MyBase.Columns("Matricola")
            Me.columnImponibile = MyBase.Columns("Imponibile")
            Me.columnImposta = MyBase.Columns("Imposta")
            Me.columnTotale = MyBase.Columns("Totale")
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Private Sub InitClass()
            Me.columnCodRegCassa = New Global.System.Data.DataColumn("CodRegCassa", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnCodRegCassa)
            Me.columnNumChiusura = New Global.System.Data.DataColumn("NumChiusura", GetType(Integer), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnNumChiusura)
            Me.columnData = New Global.System.Data.DataColumn("Data", GetType(Date), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnData)
            Me.columnAliquota = New Global.System.Data.DataColumn("Aliquota", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnAliquota)
            Me.columnMatricola = New Global.System.Data.DataColumn("Matricola", GetType(String), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnMatricola)
            Me.columnImponibile = New Global.System.Data.DataColumn("Imponibile", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImponibile)
            Me.columnImposta = New Global.System.Data.DataColumn("Imposta", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnImposta)
            Me.columnTotale = New Global.System.Data.DataColumn("Totale", GetType(Decimal), Nothing, Global.System.Data.MappingType.Element)
            MyBase.Columns.Add(Me.columnTotale)
            Me.Constraints.Add(New Global.System.Data.UniqueConstraint("Constraint1", New Global.System.Data.DataColumn() {Me.columnCodRegCassa, Me.columnNumChiusura, Me.columnData, Me.columnAliquota}, True))
            Me.columnCodRegCassa.AllowDBNull = False
            Me.columnNumChiusura.AllowDBNull = False
            Me.columnData.AllowDBNull = False
            Me.columnAliquota.AllowDBNull = False
            Me.columnMatricola.AllowDBNull = False
            Me.columnMatricola.DefaultValue = ""
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function NewEODRiepilogoIVARow() As EODRiepilogoIVARow
            Return CType(Me.NewRow, EODRiepilogoIVARow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function NewRowFromBuilder(builder As Global.System.Data.DataRowBuilder) As Global.System.Data.DataRow
            Return New EODRiepilogoIVARow(builder)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Function GetRowType() As Global.System.Type
            Return GetType(EODRiepilogoIVARow)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanged(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanged(e)
            If (Not (Me.EODRiepilogoIVARowChangedEvent) Is Nothing) Then
                RaiseEvent EODRiepilogoIVARowChanged(Me, New EODRiepilogoIVARowChangeEvent(CType(e.Row, EODRiepilogoIVARow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowChanging(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowChanging(e)
            If (Not (Me.EODRiepilogoIVARowChangingEvent) Is Nothing) Then
                RaiseEvent EODRiepilogoIVARowChanging(Me, New EODRiepilogoIVARowChangeEvent(CType(e.Row, EODRiepilogoIVARow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleted(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleted(e)
            If (Not (Me.EODRiepilogoIVARowDeletedEvent) Is Nothing) Then
                RaiseEvent EODRiepilogoIVARowDeleted(Me, New EODRiepilogoIVARowChangeEvent(CType(e.Row, EODRiepilogoIVARow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Protected Overrides Sub OnRowDeleting(e As Global.System.Data.DataRowChangeEventArgs)
            MyBase.OnRowDeleting(e)
            If (Not (Me.EODRiepilogoIVARowDeletingEvent) Is Nothing) Then
                RaiseEvent EODRiepilogoIVARowDeleting(Me, New EODRiepilogoIVARowChangeEvent(CType(e.Row, EODRiepilogoIVARow), e.Action))
            End If
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub RemoveEODRiepilogoIVARow(row As EODRiepilogoIVARow)
            Me.Rows.Remove(row)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Shared Function GetTypedTableSchema(xs As Global.System.Xml.Schema.XmlSchemaSet) As Global.System.Xml.Schema.XmlSchemaComplexType
            Dim type As Global.System.Xml.Schema.XmlSchemaComplexType = New Global.System.Xml.Schema.XmlSchemaComplexType()
            Dim sequence As Global.System.Xml.Schema.XmlSchemaSequence = New Global.System.Xml.Schema.XmlSchemaSequence()
            Dim ds As dsScontrini = New dsScontrini()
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
            attribute2.FixedValue = "EODRiepilogoIVADataTable"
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
                        schema = CType(schemas.Current, Global.System.Xml.Schema.XmlSchema)
                        s2.SetLength(0)
                        schema.Write(s2)
                        If (s1.Length = s2.Length) Then
                            s1.Position = 0
                            s2.Position = 0

                            Do While ((s1.Position <> s1.Length) _
                                        AndAlso (s1.ReadByte = s2.ReadByte))


                            Loop
                            If (s1.Position = s1.Length) Then
                                Return type
                            End If
                        End If

                    Loop
                Finally
                    If (Not (s1) Is Nothing) Then
                        s1.Close()
                    End If
                    If (Not (s2) Is Nothing) Then
                        s2.Close()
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
    Public Class ScontrinoRow
        Inherits Global.System.Data.DataRow

        Private tableScontrino As ScontrinoDataTable

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableScontrino = CType(Me.Table, ScontrinoDataTable)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IDScontrino() As Long
            Get
                Return CType(Me(Me.tableScontrino.IDScontrinoColumn), Long)
            End Get
            Set(value As Long)
                Me(Me.tableScontrino.IDScontrinoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodRegCassa() As String
            Get
                Return CType(Me(Me.tableScontrino.CodRegCassaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrino.CodRegCassaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumTransazione() As Integer
            Get
                Return CType(Me(Me.tableScontrino.NumTransazioneColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrino.NumTransazioneColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Inizio() As Date
            Get
                Return CType(Me(Me.tableScontrino.InizioColumn), Date)
            End Get
            Set(value As Date)
                Me(Me.tableScontrino.InizioColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Fine() As Date
            Get
                Return CType(Me(Me.tableScontrino.FineColumn), Date)
            End Get
            Set(value As Date)
                Me(Me.tableScontrino.FineColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTipo() As Short
            Get
                Return CType(Me(Me.tableScontrino.CodTipoColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrino.CodTipoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodStato() As Short
            Get
                Return CType(Me(Me.tableScontrino.CodStatoColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrino.CodStatoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodOperatoreRegCassa() As String
            Get
                Return CType(Me(Me.tableScontrino.CodOperatoreRegCassaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrino.CodOperatoreRegCassaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTessera() As String
            Get
                Return CType(Me(Me.tableScontrino.CodTesseraColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrino.CodTesseraColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumFiscale() As Integer
            Get
                Return CType(Me(Me.tableScontrino.NumFiscaleColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrino.NumFiscaleColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Totale() As Decimal
            Get
                Return CType(Me(Me.tableScontrino.TotaleColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrino.TotaleColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Imposta() As Decimal
            Get
                Return CType(Me(Me.tableScontrino.ImpostaColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrino.ImpostaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Resto() As Decimal
            Get
                Return CType(Me(Me.tableScontrino.RestoColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrino.RestoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumPezzi() As Integer
            Get
                Return CType(Me(Me.tableScontrino.NumPezziColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrino.NumPezziColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IDScontrinoRef() As Long
            Get
                Return CType(Me(Me.tableScontrino.IDScontrinoRefColumn), Long)
            End Get
            Set(value As Long)
                Me(Me.tableScontrino.IDScontrinoRefColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Matricola() As String
            Get
                If Me.IsMatricolaNull Then
                    Return String.Empty
                Else
                    Return CType(Me(Me.tableScontrino.MatricolaColumn), String)
                End If
            End Get
            Set(value As String)
                Me(Me.tableScontrino.MatricolaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function IsMatricolaNull() As Boolean
            Return Me.IsNull(Me.tableScontrino.MatricolaColumn)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub SetMatricolaNull()
            Me(Me.tableScontrino.MatricolaColumn) = Global.System.Convert.DBNull
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function GetScontrinoDettaglioRows() As ScontrinoDettaglioRow()
            If (Me.Table.ChildRelations("FK_Scontrino_ScontrinoDettaglio") Is Nothing) Then
                Return New ScontrinoDettaglioRow((-1)) {}
            Else
                Return CType(MyBase.GetChildRows(Me.Table.ChildRelations("FK_Scontrino_ScontrinoDettaglio")), ScontrinoDettaglioRow())
            End If
        End Function
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class ScontrinoDettaglioRow
        Inherits Global.System.Data.DataRow

        Private tableScontrinoDettaglio As ScontrinoDettaglioDataTable

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableScontrinoDettaglio = CType(Me.Table, ScontrinoDettaglioDataTable)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IDScontrinoDettaglio() As Long
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.IDScontrinoDettaglioColumn), Long)
            End Get
            Set(value As Long)
                Me(Me.tableScontrinoDettaglio.IDScontrinoDettaglioColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IDScontrino() As Long
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.IDScontrinoColumn), Long)
            End Get
            Set(value As Long)
                Me(Me.tableScontrinoDettaglio.IDScontrinoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumRiga() As Integer
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.NumRigaColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrinoDettaglio.NumRigaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTipo() As Short
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodTipoColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrinoDettaglio.CodTipoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodStato() As Short
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodStatoColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrinoDettaglio.CodStatoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Codice() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodiceColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.CodiceColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Descrizione() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.DescrizioneColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.DescrizioneColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Importo() As Decimal
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.ImportoColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrinoDettaglio.ImportoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property AliquotaIVA() As Decimal
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.AliquotaIVAColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrinoDettaglio.AliquotaIVAColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Quantita() As Integer
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.QuantitaColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrinoDettaglio.QuantitaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Peso() As Decimal
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.PesoColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableScontrinoDettaglio.PesoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodRepartoCassa() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodRepartoCassaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.CodRepartoCassaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTipoInput() As Short
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodTipoInputColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrinoDettaglio.CodTipoInputColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTipoPrezzo() As Short
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodTipoPrezzoColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrinoDettaglio.CodTipoPrezzoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodTipoOfferta() As Short
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodTipoOffertaColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableScontrinoDettaglio.CodTipoOffertaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IsOffertaFid() As Boolean
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.IsOffertaFidColumn), Boolean)
            End Get
            Set(value As Boolean)
                Me(Me.tableScontrinoDettaglio.IsOffertaFidColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Punti() As Integer
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.PuntiColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableScontrinoDettaglio.PuntiColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodRaccoltaFid() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodRaccoltaFidColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.CodRaccoltaFidColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property InfoDC() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.InfoDCColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.InfoDCColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodiceMIX() As String
            Get
                Return CType(Me(Me.tableScontrinoDettaglio.CodiceMIXColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableScontrinoDettaglio.CodiceMIXColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property ScontrinoRow() As ScontrinoRow
            Get
                Return CType(Me.GetParentRow(Me.Table.ParentRelations("FK_Scontrino_ScontrinoDettaglio")), ScontrinoRow)
            End Get
            Set(value As ScontrinoRow)
                Me.SetParentRow(value, Me.Table.ParentRelations("FK_Scontrino_ScontrinoDettaglio"))
            End Set
        End Property
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class EODRow
        Inherits Global.System.Data.DataRow

        Private tableEOD As EODDataTable

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableEOD = CType(Me.Table, EODDataTable)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodRegCassa() As String
            Get
                Return CType(Me(Me.tableEOD.CodRegCassaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableEOD.CodRegCassaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumChiusura() As Integer
            Get
                Return CType(Me(Me.tableEOD.NumChiusuraColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableEOD.NumChiusuraColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Data() As Date
            Get
                Return CType(Me(Me.tableEOD.DataColumn), Date)
            End Get
            Set(value As Date)
                Me(Me.tableEOD.DataColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Corrispettivo() As Decimal
            Get
                Return CType(Me(Me.tableEOD.CorrispettivoColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.CorrispettivoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Progressivo() As Decimal
            Get
                Return CType(Me(Me.tableEOD.ProgressivoColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.ProgressivoColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property ValAnnulli() As Decimal
            Get
                Return CType(Me(Me.tableEOD.ValAnnulliColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.ValAnnulliColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property ValResi() As Decimal
            Get
                Return CType(Me(Me.tableEOD.ValResiColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.ValResiColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property ValSconti() As Decimal
            Get
                Return CType(Me(Me.tableEOD.ValScontiColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.ValScontiColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumTransAbortite() As Short
            Get
                Return CType(Me(Me.tableEOD.NumTransAbortiteColumn), Short)
            End Get
            Set(value As Short)
                Me(Me.tableEOD.NumTransAbortiteColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property ValTransAbortite() As Decimal
            Get
                Return CType(Me(Me.tableEOD.ValTransAbortiteColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEOD.ValTransAbortiteColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodStatoTrasm() As Short
            Get
                Try
                    Return CType(Me(Me.tableEOD.CodStatoTrasmColumn), Short)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'CodStatoTrasm' nella tabella 'EOD' è DBNull.", e)
                End Try
            End Get
            Set(value As Short)
                Me(Me.tableEOD.CodStatoTrasmColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Matricola() As String
            Get
                Return CType(Me(Me.tableEOD.MatricolaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableEOD.MatricolaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property IDTrasm() As Long
            Get
                Return CType(Me(Me.tableEOD.IDTrasmColumn), Long)
            End Get
            Set(value As Long)
                Me(Me.tableEOD.IDTrasmColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function IsCodStatoTrasmNull() As Boolean
            Return Me.IsNull(Me.tableEOD.CodStatoTrasmColumn)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub SetCodStatoTrasmNull()
            Me(Me.tableEOD.CodStatoTrasmColumn) = Global.System.Convert.DBNull
        End Sub
    End Class

    '''<summary>
    '''Represents strongly named DataRow class.
    '''</summary>
    Public Class EODRiepilogoIVARow
        Inherits Global.System.Data.DataRow

        Private tableEODRiepilogoIVA As EODRiepilogoIVADataTable

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Friend Sub New(rb As Global.System.Data.DataRowBuilder)
            MyBase.New(rb)
            Me.tableEODRiepilogoIVA = CType(Me.Table, EODRiepilogoIVADataTable)
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property CodRegCassa() As String
            Get
                Return CType(Me(Me.tableEODRiepilogoIVA.CodRegCassaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableEODRiepilogoIVA.CodRegCassaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property NumChiusura() As Integer
            Get
                Return CType(Me(Me.tableEODRiepilogoIVA.NumChiusuraColumn), Integer)
            End Get
            Set(value As Integer)
                Me(Me.tableEODRiepilogoIVA.NumChiusuraColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Data() As Date
            Get
                Return CType(Me(Me.tableEODRiepilogoIVA.DataColumn), Date)
            End Get
            Set(value As Date)
                Me(Me.tableEODRiepilogoIVA.DataColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Aliquota() As Decimal
            Get
                Return CType(Me(Me.tableEODRiepilogoIVA.AliquotaColumn), Decimal)
            End Get
            Set(value As Decimal)
                Me(Me.tableEODRiepilogoIVA.AliquotaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Matricola() As String
            Get
                Return CType(Me(Me.tableEODRiepilogoIVA.MatricolaColumn), String)
            End Get
            Set(value As String)
                Me(Me.tableEODRiepilogoIVA.MatricolaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Imponibile() As Decimal
            Get
                Try
                    Return CType(Me(Me.tableEODRiepilogoIVA.ImponibileColumn), Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'Imponibile' nella tabella 'EODRiepilogoIVA' è DBNull.", e)
                End Try
            End Get
            Set(value As Decimal)
                Me(Me.tableEODRiepilogoIVA.ImponibileColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Imposta() As Decimal
            Get
                Try
                    Return CType(Me(Me.tableEODRiepilogoIVA.ImpostaColumn), Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'Imposta' nella tabella 'EODRiepilogoIVA' è DBNull.", e)
                End Try
            End Get
            Set(value As Decimal)
                Me(Me.tableEODRiepilogoIVA.ImpostaColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Property Totale() As Decimal
            Get
                Try
                    Return CType(Me(Me.tableEODRiepilogoIVA.TotaleColumn), Decimal)
                Catch e As Global.System.InvalidCastException
                    Throw New Global.System.Data.StrongTypingException("Il valore della colonna 'Totale' nella tabella 'EODRiepilogoIVA' è DBNull.", e)
                End Try
            End Get
            Set(value As Decimal)
                Me(Me.tableEODRiepilogoIVA.TotaleColumn) = value
            End Set
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function IsImponibileNull() As Boolean
            Return Me.IsNull(Me.tableEODRiepilogoIVA.ImponibileColumn)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub SetImponibileNull()
            Me(Me.tableEODRiepilogoIVA.ImponibileColumn) = Global.System.Convert.DBNull
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function IsImpostaNull() As Boolean
            Return Me.IsNull(Me.tableEODRiepilogoIVA.ImpostaColumn)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub SetImpostaNull()
            Me(Me.tableEODRiepilogoIVA.ImpostaColumn) = Global.System.Convert.DBNull
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Function IsTotaleNull() As Boolean
            Return Me.IsNull(Me.tableEODRiepilogoIVA.TotaleColumn)
        End Function

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub SetTotaleNull()
            Me(Me.tableEODRiepilogoIVA.TotaleColumn) = Global.System.Convert.DBNull
        End Sub
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Class ScontrinoRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As ScontrinoRow

        Private eventAction As Global.System.Data.DataRowAction

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New(row As ScontrinoRow, action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Row() As ScontrinoRow
            Get
                Return Me.eventRow
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Class ScontrinoDettaglioRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As ScontrinoDettaglioRow

        Private eventAction As Global.System.Data.DataRowAction

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New(row As ScontrinoDettaglioRow, action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Row() As ScontrinoDettaglioRow
            Get
                Return Me.eventRow
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Class EODRowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As EODRow

        Private eventAction As Global.System.Data.DataRowAction

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New(row As EODRow, action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Row() As EODRow
            Get
                Return Me.eventRow
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class

    '''<summary>
    '''Row event argument class
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
    Public Class EODRiepilogoIVARowChangeEvent
        Inherits Global.System.EventArgs

        Private eventRow As EODRiepilogoIVARow

        Private eventAction As Global.System.Data.DataRowAction

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public Sub New(row As EODRiepilogoIVARow, action As Global.System.Data.DataRowAction)
            MyBase.New()
            Me.eventRow = row
            Me.eventAction = action
        End Sub

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Row() As EODRiepilogoIVARow
            Get
                Return Me.eventRow
            End Get
        End Property

        <Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "17.0.0.0")>
        Public ReadOnly Property Action() As Global.System.Data.DataRowAction
            Get
                Return Me.eventAction
            End Get
        End Property
    End Class
End Class
