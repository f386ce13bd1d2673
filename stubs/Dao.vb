' Stand-in for DAO (Microsoft.Office.Interop.Access.Dao), the Access database engine: a Windows COM
' server that cannot run here. It keeps each database file in SQLite through Mono.Data.Sqlite and
' holds only the members that BelreRen calls. A column's declared type names its DAO type: BIT
' (Yes/No, read as Boolean), SHORT (Integer, read as Short), LONG (Long, read as Integer), DATETIME
' (Date); any other is Text. blank.sql beside this file makes a blank LD script file.

Namespace Microsoft.Office.Interop.Access.Dao
    Public Enum DataTypeEnum
        dbInteger = 3
        dbLong = 4
    End Enum

    Public Class DBEngine
        Public ReadOnly Property Workspaces(ByVal index As Integer) As Workspace
            Get
                Return New Workspace
            End Get
        End Property
    End Class

    Public Class DBEngineClass
        Inherits DBEngine
    End Class

    Public Class Workspace
        Public Function OpenDatabase(ByVal name As String) As Database
            Return New Database(name)
        End Function
    End Class

    ''' <summary>
    ''' Opens a connection for each piece of work, so that nothing holds the file between calls.
    ''' </summary>
    Public Class Database
        Private ReadOnly m_path As String

        Friend Sub New(ByVal name As String)
            ' The library separates folders with a backslash, which SQLite does not know.
            m_path = name.Replace("\"c, IO.Path.DirectorySeparatorChar)
            If Not IO.File.Exists(m_path) Then Err.Raise(3024, "DAO.Workspace", "Could not find file '" & name & "'.")
        End Sub

        Public Function OpenRecordset(ByVal name As String) As Recordset
            Return New Recordset(Me, name)
        End Function

        Public ReadOnly Property TableDefs(ByVal name As String) As TableDef
            Get
                Return New TableDef(Me, name)
            End Get
        End Property

        Public Sub Execute(ByVal query As String)
            ' Access SQL names the rows to delete with "DELETE *"; SQLite takes "DELETE FROM".
            Run(Text.RegularExpressions.Regex.Replace(query, "^\s*DELETE\s+\*\s+FROM", "DELETE FROM",
                Text.RegularExpressions.RegexOptions.IgnoreCase))
        End Sub

        Public Sub Close()
        End Sub

        Private Function Connect() As SqliteConnection
            Dim settings As New SqliteConnectionStringBuilder With {.DataSource = m_path, .FailIfMissing = True}
            Dim connection As New SqliteConnection(settings.ToString())
            connection.Open()
            Return connection
        End Function

        ''' <summary>
        ''' Runs a query with its values as @p0, @p1 and on, and returns the rows it gives.
        ''' </summary>
        Friend Function Run(ByVal query As String, ByVal ParamArray values() As Object) As List(Of Object())
            Dim rows As New List(Of Object())
            Using connection = Connect(), command = connection.CreateCommand()
                command.CommandText = query
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                Using reader = command.ExecuteReader()
                    While reader.Read()
                        Dim row(reader.FieldCount - 1) As Object
                        reader.GetValues(row)
                        rows.Add(row)
                    End While
                End Using
            End Using
            Return rows
        End Function
    End Class

    Public Class TableDef
        Private ReadOnly m_fields As Fields

        Friend Sub New(ByVal db As Database, ByVal name As String)
            m_fields = New Fields(db, name, Nothing)
        End Sub

        Public ReadOnly Property Fields() As Fields
            Get
                Return m_fields
            End Get
        End Property

        Public Function CreateField(ByVal name As String, ByVal type As DataTypeEnum) As Field
            Return New Field(name, If(type = DataTypeEnum.dbInteger, "SHORT", "LONG"), Nothing, -1)
        End Function
    End Class

    ''' <summary>
    ''' The columns of a table in their order, for a recordset or a table definition.
    ''' </summary>
    Public Class Fields
        ' SQLite keeps at least one column in a table: this one stands in a table whose columns are
        ' all deleted, until one is appended.
        Private Const NoColumns As String = "DAO stand-in: no columns"
        Private ReadOnly m_db As Database
        Private ReadOnly m_table As String
        Private ReadOnly m_recordset As Recordset
        Friend ReadOnly Names As New List(Of String)
        Friend ReadOnly Types As New List(Of String)

        Friend Sub New(ByVal db As Database, ByVal table As String, ByVal recordset As Recordset)
            m_db = db
            m_table = table
            m_recordset = recordset
            Load()
        End Sub

        Private Sub Load()
            ' Each row: cid, name, type and more.
            Dim columns = m_db.Run("PRAGMA table_info([" & m_table & "])")
            Names.Clear()
            Types.Clear()
            For Each column In columns.Where(Function(c) CStr(c(1)) <> NoColumns)
                Names.Add(CStr(column(1)))
                Types.Add(CStr(column(2)).ToUpperInvariant())
            Next
            If columns.Count = 0 Then Err.Raise(3078, "DAO.Database", "Cannot find the input table or query '" & m_table & "'.")
        End Sub

        Default Public ReadOnly Property Item(ByVal name As String) As Field
            Get
                Dim index = Names.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If index < 0 Then Err.Raise(3265, "DAO.Fields", "Item not found in this collection.")
                Return New Field(Names(index), Types(index), m_recordset, index)
            End Get
        End Property

        Public ReadOnly Property Count() As Integer
            Get
                Return Names.Count
            End Get
        End Property

        Public Sub Append(ByVal field As Field)
            m_db.Run("ALTER TABLE [" & m_table & "] ADD COLUMN [" & field.Name & "] " & field.Type)
            If Names.Count = 0 Then m_db.Run("ALTER TABLE [" & m_table & "] DROP COLUMN [" & NoColumns & "]")
            Load()
        End Sub

        ''' <summary>
        ''' The column goes with its values.
        ''' </summary>
        Public Sub Delete(ByVal name As String)
            If Names.Count = 1 Then m_db.Run("ALTER TABLE [" & m_table & "] ADD COLUMN [" & NoColumns & "]")
            m_db.Run("ALTER TABLE [" & m_table & "] DROP COLUMN [" & name & "]")
            Load()
        End Sub
    End Class

    Public Class Field
        Friend ReadOnly Name As String
        Friend ReadOnly Type As String
        Private ReadOnly m_recordset As Recordset
        Private ReadOnly m_index As Integer

        Friend Sub New(ByVal name As String, ByVal type As String, ByVal recordset As Recordset, ByVal index As Integer)
            Me.Name = name
            Me.Type = type
            m_recordset = recordset
            m_index = index
        End Sub

        Public Property Value() As Object
            Get
                Return m_recordset.GetValue(m_index)
            End Get
            Set(ByVal newValue As Object)
                m_recordset.SetValue(m_index, AsDaoType(newValue, Type))
            End Set
        End Property

        ''' <summary>
        ''' A value as DAO gives a field of this declared type; Null stays Null.
        ''' </summary>
        Friend Shared Function AsDaoType(ByVal value As Object, ByVal type As String) As Object
            If value Is Nothing OrElse IsDBNull(value) Then Return DBNull.Value
            Select Case type
                Case "BIT" : Return CBool(value)
                Case "SHORT" : Return CShort(value)
                Case "LONG" : Return CInt(value)
                Case "DATETIME" : Return CDate(value)
                Case Else : Return CStr(value)
            End Select
        End Function
    End Class

    ''' <summary>
    ''' A table's rows in table order, read whole when it opens. Edit or AddNew fills a buffer that
    ''' Update writes to the file.
    ''' </summary>
    Public Class Recordset
        Private Const NoCurrentRecord As String = "No current record."
        Private ReadOnly m_db As Database
        Private ReadOnly m_table As String
        Private ReadOnly m_fields As Fields
        Private ReadOnly m_rowIds As New List(Of Long)
        Private ReadOnly m_rows As New List(Of Object())
        Private m_position As Integer
        Private m_buffer() As Object
        Private m_editing As Boolean

        Friend Sub New(ByVal db As Database, ByVal table As String)
            m_db = db
            m_table = table
            m_fields = New Fields(db, table, Me)
            For Each row In db.Run("SELECT rowid, * FROM [" & table & "] ORDER BY rowid")
                m_rowIds.Add(CLng(row(0)))
                m_rows.Add(Enumerable.Range(0, m_fields.Count).Select(Function(i) Field.AsDaoType(row(i + 1), m_fields.Types(i))).ToArray())
            Next
        End Sub

        Public ReadOnly Property Fields() As Fields
            Get
                Return m_fields
            End Get
        End Property

        Public ReadOnly Property EOF() As Boolean
            Get
                Return m_position >= m_rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            If m_rows.Count = 0 Then Err.Raise(3021, "DAO.Recordset", NoCurrentRecord)
            m_position = 0
        End Sub

        Public Sub MoveNext()
            If EOF Then Err.Raise(3021, "DAO.Recordset", NoCurrentRecord)
            m_position += 1
        End Sub

        Public Sub Edit()
            If EOF Then Err.Raise(3021, "DAO.Recordset", NoCurrentRecord)
            m_buffer = CType(m_rows(m_position).Clone(), Object())
            m_editing = True
        End Sub

        Public Sub AddNew()
            m_buffer = Enumerable.Repeat(Of Object)(DBNull.Value, m_fields.Count).ToArray()
            m_editing = False
        End Sub

        ''' <summary>
        ''' Writes the row that Edit or AddNew began; an added row does not become the current one.
        ''' </summary>
        Public Sub Update(Optional ByVal UpdateType As Integer = 1, Optional ByVal Force As Boolean = False)
            Dim columns = m_fields.Names.Select(Function(n) "[" & n & "]")
            Dim places = Enumerable.Range(0, m_buffer.Length).Select(Function(i) "@p" & i)
            If m_editing Then
                m_db.Run("UPDATE [" & m_table & "] SET " & String.Join(", ", columns.Zip(places, Function(c, p) c & " = " & p)) &
                    " WHERE rowid = @p" & m_buffer.Length, m_buffer.Concat({m_rowIds(m_position)}).ToArray())
                m_rows(m_position) = m_buffer
            Else
                m_db.Run("INSERT INTO [" & m_table & "] (" & String.Join(", ", columns) & ") VALUES (" &
                    String.Join(", ", places) & ")", m_buffer)
            End If
            m_buffer = Nothing
        End Sub

        Public Sub Close()
        End Sub

        Friend Function GetValue(ByVal index As Integer) As Object
            If m_buffer IsNot Nothing Then Return m_buffer(index)
            If EOF Then Err.Raise(3021, "DAO.Recordset", NoCurrentRecord)
            Return m_rows(m_position)(index)
        End Function

        Friend Sub SetValue(ByVal index As Integer, ByVal value As Object)
            m_buffer(index) = value
        End Sub
    End Class
End Namespace
