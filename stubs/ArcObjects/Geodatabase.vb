' Stand-in for ArcObjects' Geodatabase library on a PostgreSQL database, reached through Npgsql:
' a workspace on one connection, feature classes on its tables (each with an objectid column),
' their fields, rows and cursors, query definitions and query filters.
Imports ESRI.ArcGIS.esriSystem
Imports Npgsql

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriWorkspaceType
        esriRemoteDatabaseWorkspace = 2
    End Enum

    Public Enum esriConnectionDBMS
        esriDBMS_Oracle = 1
        esriDBMS_PostgreSQL = 5
    End Enum

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
    End Enum

    Public Interface IWorkspace
        ReadOnly Property Type As esriWorkspaceType
    End Interface

    Public Interface IFeatureWorkspace
        Function CreateQueryDef() As IQueryDef
    End Interface

    Public Interface IDatabaseConnectionInfo2
        ReadOnly Property ConnectionDBMS As esriConnectionDBMS
    End Interface

    Public Interface IWorkspaceEdit
        Sub StartEditing(ByVal withUndoRedo As Boolean)
        Sub StopEditing(ByVal saveEdits As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
        ReadOnly Property Workspace As IWorkspace
    End Interface

    Public Interface IEnumDataset
        Sub Reset()
        Function [Next]() As IDataset
    End Interface

    Public Interface IQueryDef
        Property SubFields As String
        Property Tables As String
        Property WhereClause As String
        Function Evaluate() As ICursor
    End Interface

    Public Interface IQueryFilter
        Property WhereClause As String
    End Interface

    Public Interface IRow
        Property Value(ByVal index As Integer) As Object
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeature
        Property Value(ByVal index As Integer) As Object
        Sub Store()
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property AliasName As String
        ReadOnly Property Type As esriFieldType
    End Interface

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal index As Integer) As IField
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property Fields As IFields
        Function FindField(ByVal name As String) As Integer
        Function FeatureCount(ByVal filter As IQueryFilter) As Integer
        Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor
    End Interface

    Public Class QueryFilter
        Implements IQueryFilter

        Public Property WhereClause As String Implements IQueryFilter.WhereClause
    End Class

    ''' <summary>
    ''' A remote database workspace on one PostgreSQL connection. An edit session is a
    ''' transaction: StopEditing(True) commits it, StopEditing(False) rolls it back.
    ''' </summary>
    Public Class PostgreSqlWorkspace
        Implements IWorkspace, IFeatureWorkspace, IDatabaseConnectionInfo2, IWorkspaceEdit

        Private ReadOnly Connection As NpgsqlConnection
        Private Transaction As NpgsqlTransaction

        Public Sub New(ByVal connectionString As String)
            Connection = New NpgsqlConnection(connectionString)
            Connection.Open()
        End Sub

        Public ReadOnly Property Type As esriWorkspaceType = esriWorkspaceType.esriRemoteDatabaseWorkspace Implements IWorkspace.Type

        Public ReadOnly Property ConnectionDBMS As esriConnectionDBMS = esriConnectionDBMS.esriDBMS_PostgreSQL Implements IDatabaseConnectionInfo2.ConnectionDBMS

        Public Function CreateQueryDef() As IQueryDef Implements IFeatureWorkspace.CreateQueryDef
            Return New QueryDef(Me)
        End Function

        ''' <summary>
        ''' withUndoRedo is ignored and the session is one transaction on the connection, whereas in
        ''' ArcObjects the flag turns undo and redo of edit operations on or off.
        ''' </summary>
        Public Sub StartEditing(ByVal withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            Transaction = Connection.BeginTransaction()
        End Sub

        Public Sub StopEditing(ByVal saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            If saveEdits Then Transaction.Commit() Else Transaction.Rollback()
            Transaction = Nothing
        End Sub

        ' Edit operations mark undo steps, and this stand-in keeps no undo history.
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
        End Sub

        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
        End Sub

        ''' <summary>Runs SQL with its values bound as @p0, @p1, ... and reads all the rows it returns.</summary>
        Friend Function Query(ByVal sql As String, ByVal ParamArray values() As Object) As List(Of Object())
            Dim rows As New List(Of Object())
            Using command As New NpgsqlCommand(sql, Connection)
                For i As Integer = 0 To values.Length - 1
                    command.Parameters.AddWithValue("p" & i, If(values(i), DBNull.Value))
                Next
                Using reader As NpgsqlDataReader = command.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function

        ''' <summary>SELECT subFields FROM tables, with the where clause as given when there is one.</summary>
        Friend Function SelectRows(ByVal subFields As String, ByVal tables As String, ByVal whereClause As String) As List(Of Object())
            Return Query("SELECT " + subFields + " FROM " + tables + If(String.IsNullOrEmpty(whereClause), "", " WHERE " + whereClause))
        End Function
    End Class

    Public Class QueryDef
        Implements IQueryDef

        Private ReadOnly Workspace As PostgreSqlWorkspace

        Public Sub New(ByVal workspace As PostgreSqlWorkspace)
            Me.Workspace = workspace
        End Sub

        Public Property SubFields As String Implements IQueryDef.SubFields
        Public Property Tables As String Implements IQueryDef.Tables
        Public Property WhereClause As String Implements IQueryDef.WhereClause

        Public Function Evaluate() As ICursor Implements IQueryDef.Evaluate
            Return New ItemList(Workspace.SelectRows(SubFields, Tables, WhereClause).ConvertAll(Function(values) New Row(Nothing, values)))
        End Function
    End Class

    Public Class Field
        Implements IField

        Public Sub New(ByVal name As String, ByVal aliasName As String, ByVal type As esriFieldType)
            Me.Name = name
            Me.AliasName = aliasName
            Me.Type = type
        End Sub

        Public ReadOnly Property Name As String Implements IField.Name
        Public ReadOnly Property AliasName As String Implements IField.AliasName
        Public ReadOnly Property Type As esriFieldType Implements IField.Type
    End Class

    Public Class FieldList
        Inherits List(Of IField)
        Implements IFields

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal index As Integer) As IField Implements IFields.Field
            Get
                Return Item(index)
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A feature class on a table of the workspace, named as the table. Its fields are the
    ''' table's columns, their aliases the columns' comments; its features are the rows,
    ''' identified by the objectid column.
    ''' </summary>
    Public Class PostgreSqlFeatureClass
        Implements IFeatureClass, IDataset

        Private ReadOnly Owner As PostgreSqlWorkspace
        Private TableFields As FieldList

        Public Sub New(ByVal workspace As PostgreSqlWorkspace, ByVal table As String)
            Owner = workspace
            Name = table
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name

        Public ReadOnly Property Workspace As IWorkspace Implements IDataset.Workspace
            Get
                Return Owner
            End Get
        End Property

        Public ReadOnly Property Exists As Boolean
            Get
                Return Owner.Query("SELECT to_regclass(@p0) IS NOT NULL", Name)(0)(0)
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IFeatureClass.Fields
            Get
                Return Columns()
            End Get
        End Property

        Private Function Columns() As FieldList
            If TableFields Is Nothing Then
                TableFields = New FieldList
                For Each column As Object() In Owner.Query("SELECT attname::text, format_type(atttypid, NULL), " &
                        "coalesce(col_description(attrelid, attnum), attname::text) FROM pg_attribute " &
                        "WHERE attrelid = CAST(@p0 AS regclass) AND attnum > 0 AND NOT attisdropped ORDER BY attnum", Name)
                    ' Every column type other than these three falls back to string here, while
                    ' ArcGIS gives types such as dates and single-precision reals field types of
                    ' their own.
                    Dim type As esriFieldType = esriFieldType.esriFieldTypeString
                    Select Case column(1)
                        Case "integer" : type = esriFieldType.esriFieldTypeInteger
                        Case "smallint" : type = esriFieldType.esriFieldTypeSmallInteger
                        Case "double precision" : type = esriFieldType.esriFieldTypeDouble
                    End Select
                    TableFields.Add(New Field(column(0), column(2), type))
                Next
            End If
            Return TableFields
        End Function

        Public Function FindField(ByVal name As String) As Integer Implements IFeatureClass.FindField
            Return Columns().FindIndex(Function(f) String.Equals(f.Name, name, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function FeatureCount(ByVal filter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return Owner.SelectRows("count(*)", Name, filter?.WhereClause)(0)(0)
        End Function

        Public Function Search(ByVal filter As IQueryFilter, ByVal recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            ' recycling is ignored and all matching rows are read at once, each into its own Row;
            ' in ArcObjects a recycling cursor reuses one feature object on each NextFeature and
            ' fetches rows as it advances.
            Return New ItemList(Owner.SelectRows("*", Name, filter?.WhereClause).ConvertAll(Function(values) New Row(Me, values)))
        End Function

        ''' <summary>Writes the changed values of a row back to the row with its objectid.</summary>
        Friend Sub Store(ByVal values() As Object, ByVal changed As IEnumerable(Of Integer))
            Dim assignments As New List(Of String)
            Dim bound As New List(Of Object) From {values(FindField("objectid"))}
            For Each index As Integer In changed
                bound.Add(values(index))
                assignments.Add(String.Format("""{0}"" = @p{1}", Columns()(index).Name, bound.Count - 1))
            Next
            Owner.Query("UPDATE " + Name + " SET " + String.Join(", ", assignments) + " WHERE objectid = @p0", bound.ToArray())
        End Sub
    End Class

    ''' <summary>A row of a query, or a feature of a feature class that Store writes back.</summary>
    Public Class Row
        Implements IRow, IFeature

        Private ReadOnly Table As PostgreSqlFeatureClass
        Private ReadOnly Values() As Object
        Private ReadOnly Changed As New HashSet(Of Integer)

        Public Sub New(ByVal table As PostgreSqlFeatureClass, ByVal values() As Object)
            Me.Table = table
            Me.Values = values
        End Sub

        Public Property Value(ByVal index As Integer) As Object Implements IRow.Value, IFeature.Value
            Get
                Return Values(index)
            End Get
            Set(ByVal newValue As Object)
                Values(index) = newValue
                Changed.Add(index)
            End Set
        End Property

        Public Sub Store() Implements IFeature.Store
            Table.Store(Values, Changed)
            Changed.Clear()
        End Sub
    End Class

End Namespace
