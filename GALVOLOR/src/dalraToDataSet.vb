' A typed DataSet with no tables or relations of its own, fixed to a set name, prefix and
' namespace, with constraints enforced and its schema carried inline when serialized. Each
' construction path ends by subscribing SchemaChanged to the table and relation collections, so
' that removals rerun InitVars. Deserialization, from a SerializationInfo or from XML, reads the
' stored schema into a temporary DataSet, copies its name, prefix, namespace, locale, case
' sensitivity and constraint setting, and then merges its structure in. GetTypedDataSetSchema
' gives XML serializers a wrapper type and adds this dataset's schema to the caller's set unless
' an identical copy is already there.
Imports GALVOLOR.clsDBControl
Imports System
Imports System.IO
Imports System.Xml
Imports System.Xml.Schema
Imports System.ComponentModel
Imports System.Runtime.Serialization

<Serializable(), _
 Xml.Serialization.XmlRootAttribute("dalraToDataSet"), _
 CodeDom.Compiler.GeneratedCodeAttribute("System.Data.Design.TypedDataSetGenerator", "2.0.0.0"), _
 Design.HelpKeywordAttribute("vs.data.DataSet"), _
 Xml.Serialization.XmlSchemaProviderAttribute("GetTypedDataSetSchema"), _
 ToolboxItemAttribute(True), _
 DesignerCategoryAttribute("code")> _
Partial Public Class dalraToDataSet
    Inherits System.Data.DataSet

    ''' <summary>
    ''' Starts as IncludeSchema; InitClass sets the same value again, and Clone copies it onto the
    ''' clone.
    ''' </summary>
    Private _schemaSerializationMode As Global.System.Data.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema

    <DebuggerNonUserCodeAttribute()> _
    Public Sub New()
        MyBase.New()
        ' InitClass runs between BeginInit and EndInit, so its property changes are applied as one
        ' initialization.
        Me.BeginInit()
        Me.InitClass()
        ' One handler serves both collections; it acts only when a table or relation is removed.
        Dim schemaChangedHandler As CollectionChangeEventHandler = AddressOf Me.SchemaChanged
        AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
        AddHandler MyBase.Relations.CollectionChanged, schemaChangedHandler
        Me.EndInit()
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        ' The False argument stops the base from building the schema itself, because the branches
        ' below do it.
        MyBase.New(info, context, False)
        ' For binary payloads the base has already restored the tables, so only the cached
        ' variables are refreshed.
        If Me.IsBinarySerialized(info, context) Then
            Me.InitVars(False)
            Dim schemaChangedHandler1 As CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler Me.Tables.CollectionChanged, schemaChangedHandler1
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler1
        Else
            ' The schema travels as a single string under the "XmlSchema" entry.
            Dim strSchema As String = CStr(info.GetValue("XmlSchema", GetType(String)))
            If Me.DetermineSchemaSerializationMode(info, context) = Global.System.Data.SchemaSerializationMode.IncludeSchema Then
                Dim ds As New DataSet()
                ds.ReadXmlSchema(New XmlTextReader(New StringReader(strSchema)))
                Me.DataSetName = ds.DataSetName
                Me.Prefix = ds.Prefix
                Me.Namespace = ds.Namespace
                Me.Locale = ds.Locale
                Me.CaseSensitive = ds.CaseSensitive
                Me.EnforceConstraints = ds.EnforceConstraints
                ' MissingSchemaAction.Add brings in the tables and columns this instance lacks,
                ' since it defines none itself.
                Me.Merge(ds, False, MissingSchemaAction.Add)
                Me.InitVars()
            Else
                Me.ReadXmlSchema(New XmlTextReader(New StringReader(strSchema)))
            End If
            ' Row data is loaded only after the schema is in place, because rows need their tables
            ' to exist.
            Me.GetSerializationData(info, context)
            Dim schemaChangedHandler As CollectionChangeEventHandler = AddressOf Me.SchemaChanged
            AddHandler MyBase.Tables.CollectionChanged, schemaChangedHandler
            AddHandler Me.Relations.CollectionChanged, schemaChangedHandler
        End If
    End Sub

    <BrowsableAttribute(True), _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Visible), _
     DebuggerNonUserCodeAttribute()> _
    Public Overrides Property SchemaSerializationMode() As Global.System.Data.SchemaSerializationMode
        Get
            Return Me._schemaSerializationMode
        End Get
        Set(ByVal value As Global.System.Data.SchemaSerializationMode)
            Me._schemaSerializationMode = value
        End Set
    End Property

    <DebuggerNonUserCodeAttribute(), _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Tables() As DataTableCollection
        Get
            Return MyBase.Tables
        End Get
    End Property

    <DebuggerNonUserCodeAttribute(), _
     DesignerSerializationVisibilityAttribute(DesignerSerializationVisibility.Hidden)> _
    Public Shadows ReadOnly Property Relations() As DataRelationCollection
        Get
            Return MyBase.Relations
        End Get
    End Property

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub InitializeDerivedDataSet()
        Me.BeginInit()
        Me.InitClass()
        Me.EndInit()
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Public Overrides Function Clone() As DataSet
        ' The base clone copies structure without data; the cast expects that clone to be of this
        ' type.
        Dim cln As dalraToDataSet = CType(MyBase.Clone(), dalraToDataSet)
        cln.InitVars()
        cln.SchemaSerializationMode = Me.SchemaSerializationMode
        Return cln
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeTables() As Boolean
        ' Returning False keeps tables and relations out of designer code serialization; the next
        ' override does the same for relations.
        Return False
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function ShouldSerializeRelations() As Boolean
        Return False
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Sub ReadXmlSerializable(ByVal reader As XmlReader)
        If Me.DetermineSchemaSerializationMode(reader) = Global.System.Data.SchemaSerializationMode.IncludeSchema Then
            ' Reset clears the current schema and data so that the incoming schema is not merged
            ' onto stale tables.
            Me.Reset()
            Dim ds As New DataSet()
            ds.ReadXml(reader)
            Me.DataSetName = ds.DataSetName
            Me.Prefix = ds.Prefix
            Me.Namespace = ds.Namespace
            Me.Locale = ds.Locale
            Me.CaseSensitive = ds.CaseSensitive
            Me.EnforceConstraints = ds.EnforceConstraints
            Me.Merge(ds, False, MissingSchemaAction.Add)
            Me.InitVars()
        Else
            ' Without an inline schema the XML is read straight into this instance.
            Me.ReadXml(reader)
            Me.InitVars()
        End If
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Protected Overrides Function GetSchemaSerializable() As XmlSchema
        Dim stream As New MemoryStream()
        Me.WriteXmlSchema(New XmlTextWriter(stream, Nothing))
        ' The stream is rewound after writing; otherwise XmlSchema.Read would start at the end and
        ' find nothing.
        stream.Position = 0
        Return XmlSchema.Read(New XmlTextReader(stream), Nothing)
    End Function

    <DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars()
        ' The parameterless form always passes True.
        Me.InitVars(True)
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Friend Overloads Sub InitVars(ByVal initTable As Boolean)
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Private Sub InitClass()
        Me.DataSetName = "dalraToDataSet"
        Me.Prefix = ""
        Me.Namespace = "http://tempuri.org/dalraToDataSet.xsd"
        Me.EnforceConstraints = True
        Me.SchemaSerializationMode = Global.System.Data.SchemaSerializationMode.IncludeSchema
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Private Sub SchemaChanged(ByVal sender As Object, ByVal e As CollectionChangeEventArgs)
        ' Additions are ignored; only a removal refreshes the cached variables.
        If e.Action = CollectionChangeAction.Remove Then
            Me.InitVars()
        End If
    End Sub

    <DebuggerNonUserCodeAttribute()> _
    Public Shared Function GetTypedDataSetSchema(ByVal xs As XmlSchemaSet) As XmlSchemaComplexType
        Dim ds As New dalraToDataSet()
        Dim type As New XmlSchemaComplexType()
        Dim sequence As New XmlSchemaSequence()
        Dim any As New XmlSchemaAny()
        ' The wrapper type is a sequence of one xs:any limited to this dataset's namespace.
        any.Namespace = ds.Namespace
        sequence.Items.Add(any)
        type.Particle = sequence
        Dim dsSchema As XmlSchema = ds.GetSchemaSerializable()
        If xs.Contains(dsSchema.TargetNamespace) Then
            Dim s1 As New MemoryStream()
            Dim s2 As New MemoryStream()
            Try
                Dim schema As XmlSchema = Nothing
                dsSchema.Write(s1)
                Dim schemas As IEnumerator = xs.Schemas(dsSchema.TargetNamespace).GetEnumerator()
                Do While schemas.MoveNext()
                    schema = CType(schemas.Current, XmlSchema)
                    ' Truncating s2 before each write leaves only the current candidate's bytes in
                    ' it.
                    s2.SetLength(0)
                    schema.Write(s2)
                    ' Candidates of a different length are skipped. For equal lengths the loop
                    ' advances while bytes agree: with 500-byte schemas that differ at the 120th
                    ' byte, s1.Position stops at 120, not 500, so the next candidate is tried.
                    If s1.Length = s2.Length Then
                        s1.Position = 0
                        s2.Position = 0
                        Do While (s1.Position <> s1.Length) AndAlso (s1.ReadByte() = s2.ReadByte())
                        Loop
                        ' Reaching the end of s1 counts as a match, and the caller's set is
                        ' returned to unchanged.
                        If s1.Position = s1.Length Then
                            Return type
                        End If
                    End If
                Loop
            Finally
                ' The Finally block closes both streams on every exit, including the early Return
                ' inside the loop.
                If s1 IsNot Nothing Then
                    s1.Close()
                End If
                If s2 IsNot Nothing Then
                    s2.Close()
                End If
            End Try
        End If
        ' Reached when the namespace is absent from the set or no stored schema matched, so the
        ' dataset's schema is added.
        xs.Add(dsSchema)
        Return type
    End Function

End Class
