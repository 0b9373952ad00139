' Stand-in for DAO (Data Access Objects, the COM library of the Access/Jet database engine).
' Same names and only the members this program calls; the work is done by SQLite through
' Mono.Data.Sqlite. Jet SQL is turned into SQLite SQL, dates live in DATETIME columns as text
' yyyy-MM-dd HH:mm:ss, and a recordset reads its rows into memory when it is opened.
Option Strict Off
Option Explicit On

Imports System.Collections
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Linq
Imports System.Text.RegularExpressions
Imports Mono.Data.Sqlite

Namespace DAO

    Public Enum RecordsetTypeEnum
        dbOpenDynaset = 2
        dbOpenSnapshot = 4
    End Enum

    Public Class DBEngine
        Friend ReadOnly OpenDatabases As New List(Of Database)

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(CStrFunction))
        End Sub

        Public Function OpenDatabase(Name As String) As Database
            Dim db As New Database(Me, Name.Replace("\", "/"))
            OpenDatabases.Add(db)
            Return db
        End Function

        Public ReadOnly Property Workspaces(Index As Integer) As Workspace
            Get
                ' The index is ignored and each call makes a new Workspace over the engine,
                ' whereas DAO raises an error for an index past the end of its Workspaces
                ' collection.
                Return New Workspace(Me)
            End Get
        End Property
    End Class

    Public Class DBEngineClass
        Inherits DBEngine
    End Class

    ' A transaction covers every database open in the engine, as in the default workspace.
    Public Class Workspace
        Private ReadOnly _Engine As DBEngine

        Friend Sub New(engine As DBEngine)
            _Engine = engine
        End Sub

        Public Sub BeginTrans()
            Run("BEGIN")
        End Sub

        Public Sub CommitTrans()
            Run("COMMIT")
        End Sub

        Public Sub Rollback()
            Run("ROLLBACK")
        End Sub

        ' Closing the default workspace does nothing in DAO either.
        Public Sub Close()
        End Sub

        Private Sub Run(sql As String)
            For Each db In _Engine.OpenDatabases
                db.Run(sql)
            Next
        End Sub
    End Class

    Public Class Database
        Private ReadOnly _Engine As DBEngine
        Private ReadOnly _Conn As SqliteConnection
        ' A quoted string (after Like or not), a #date# literal, or DELETE * FROM.
        Private Shared ReadOnly JetToken As New Regex("(\bLike\s*)?('(?:[^']|'')*')|#([^#']*)#|\bDELETE\s+\*\s*FROM\b", RegexOptions.IgnoreCase)

        Friend Sub New(engine As DBEngine, path As String)
            _Engine = engine
            _Conn = New SqliteConnection("Data Source=" & path & ";FailIfMissing=True")
            _Conn.Open()
        End Sub

        ''' <summary>
        ''' The type and options are ignored. Every recordset is read in full when it is opened, and
        ''' one over a single-table SELECT * can be updated even when it is opened as
        ''' dbOpenSnapshot, which DAO keeps read-only.
        ''' </summary>
        Public Function OpenRecordset(Name As String, Optional RecordsetType As Object = Nothing, Optional Options As Object = Nothing, Optional LockEdit As Object = Nothing) As Recordset
            Return New Recordset(Me, Name)
        End Function

        Public Sub Execute(Query As String, Optional Options As Object = Nothing)
            Run(ToSqlite(Query))
        End Sub

        Public ReadOnly Property TableDefs As TableDefs
            Get
                Return New TableDefs(Me)
            End Get
        End Property

        Public Function CreateTableDef(Name As String) As TableDef
            Return New TableDef(Name)
        End Function

        Public Sub Close()
            _Conn.Close()
            _Engine.OpenDatabases.Remove(Me)
        End Sub

        Friend Shared Function ToSqlite(sql As String) As String
            Return JetToken.Replace(sql,
                Function(m As Match) As String
                    If m.Groups(1).Success Then Return m.Groups(1).Value & m.Groups(2).Value.Replace("*", "%").Replace("?", "_")
                    If m.Groups(2).Success Then Return m.Value
                    ' The literal is parsed in the current culture, whereas Jet reads a #...# date
                    ' in US month/day/year order whatever the locale.
                    If m.Groups(3).Success Then Return "'" & DbText(Date.Parse(m.Groups(3).Value, CultureInfo.CurrentCulture)) & "'"
                    Return "DELETE FROM"
                End Function)
        End Function

        Friend Shared Function DbText(d As Date) As String
            Return d.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)
        End Function

        Friend Function Command(sql As String, ParamArray values() As Object) As SqliteCommand
            Dim cmd As New SqliteCommand(sql, _Conn)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("@p" & i, If(TypeOf values(i) Is Date, DbText(values(i)), values(i)))
            Next
            Return cmd
        End Function

        Friend Function Run(sql As String, ParamArray values() As Object) As Integer
            Using cmd = Command(sql, values)
                Return cmd.ExecuteNonQuery()
            End Using
        End Function
    End Class

    Public Class Recordset
        Private ReadOnly _Db As Database
        Private ReadOnly _Fields As New Fields
        Private ReadOnly _Types As New List(Of String)
        Private ReadOnly _Rows As New List(Of Object())
        ' Rows of a one-table SELECT * are written back by this hidden rowid.
        Private ReadOnly _Table As String
        Private ReadOnly _RowIds As New List(Of Long)
        Private _Pos As Integer
        Private _Buffer As Object()
        Private _Adding As Boolean
        Private ReadOnly _Changed As New List(Of Integer)
        Private Shared ReadOnly OneTable As New Regex("^(\s*SELECT\s+)\*\s+FROM\s+\[?(\w+)\]?(\s+(WHERE|ORDER)\b.*)?\s*$", RegexOptions.IgnoreCase Or RegexOptions.Singleline)

        Friend Sub New(db As Database, name As String)
            _Db = db
            Dim sql = If(Regex.IsMatch(name, "^\w+$"), "SELECT * FROM [" & name & "]", Database.ToSqlite(name))
            Dim m = OneTable.Match(sql)
            Dim first = 0
            If m.Success Then
                _Table = m.Groups(2).Value
                sql = m.Groups(1).Value & "_rowid_, " & sql.Substring(m.Groups(1).Length)
                first = 1
            End If
            Using cmd = db.Command(sql), r = cmd.ExecuteReader()
                For i = first To r.FieldCount - 1
                    _Fields.List.Add(New Field(r.GetName(i), Me, i - first))
                    _Types.Add(r.GetDataTypeName(i).ToUpperInvariant())
                Next
                While r.Read()
                    Dim row(r.FieldCount - first - 1) As Object
                    For i = first To r.FieldCount - 1
                        row(i - first) = r.GetValue(i)
                    Next
                    If first = 1 Then _RowIds.Add(r.GetInt64(0))
                    _Rows.Add(row)
                End While
            End Using
        End Sub

        ' rs!name reads the field and rs!name = x sets its value.
        Default Public Property Item(Name As String) As Object
            Get
                Return _Fields(Name)
            End Get
            Set(value As Object)
                _Fields(Name).Value = value
            End Set
        End Property

        Public ReadOnly Property Fields As Fields
            Get
                Return _Fields
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return _Pos >= _Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                ' All rows are counted as soon as the recordset opens, whereas a DAO dynaset or
                ' snapshot counts only the rows visited so far until MoveLast is called.
                Return _Rows.Count
            End Get
        End Property

        Public Sub MoveFirst()
            _Pos = 0
            NoCurrentCheck()
        End Sub

        Public Sub MoveLast()
            MoveFirst()
            _Pos = _Rows.Count - 1
        End Sub

        Public Sub MoveNext()
            NoCurrentCheck()
            _Pos += 1
        End Sub

        Public Sub AddNew()
            _Buffer = Enumerable.Repeat(Of Object)(DBNull.Value, _Fields.Count).ToArray()
            _Adding = True
            _Changed.Clear()
        End Sub

        Public Sub Edit()
            NoCurrentCheck()
            _Buffer = _Rows(_Pos).Clone()
            _Adding = False
            _Changed.Clear()
        End Sub

        ' UpdateType 1 (dbUpdateRegular) writes at once, which is all this stand-in does.
        Public Sub Update(Optional UpdateType As Integer = 1)
            If _Table Is Nothing Then Throw New InvalidOperationException("This recordset cannot be updated.")
            If _Buffer Is Nothing Then Throw New InvalidOperationException("Update without AddNew or Edit.")
            Dim names = _Changed.Select(Function(i) "[" & _Fields.List(i).Name & "]").ToArray()
            Dim values = _Changed.Select(Function(i) _Buffer(i)).ToList()
            If _Adding Then
                Dim marks = Enumerable.Range(0, names.Length).Select(Function(i) "@p" & i)
                _Db.Run("INSERT INTO [" & _Table & "] (" & String.Join(", ", names) & ") VALUES (" & String.Join(", ", marks) & ")", values.ToArray())
                Using cmd = _Db.Command("SELECT last_insert_rowid()")
                    _RowIds.Add(CLng(cmd.ExecuteScalar()))
                End Using
                ' The current row stays the one before AddNew (EOF stays EOF).
                Dim atEnd = EOF
                _Rows.Add(_Buffer)
                If atEnd Then _Pos = _Rows.Count
            Else
                Dim sets = Enumerable.Range(0, names.Length).Select(Function(i) names(i) & " = @p" & i)
                values.Add(_RowIds(_Pos))
                _Db.Run("UPDATE [" & _Table & "] SET " & String.Join(", ", sets) & " WHERE _rowid_ = @p" & names.Length, values.ToArray())
                _Rows(_Pos) = _Buffer
            End If
            _Buffer = Nothing
        End Sub

        Public Sub Close()
            ' Close only empties the rows, so the recordset then reads as EOF and can still be
            ' used. In DAO, any use after Close raises an error.
            _Rows.Clear()
        End Sub

        Friend Property Value(index As Integer) As Object
            Get
                If _Buffer IsNot Nothing Then Return _Buffer(index)
                NoCurrentCheck()
                Return _Rows(_Pos)(index)
            End Get
            Set(v As Object)
                v = ToColumnType(v, _Types(index))
                If _Buffer IsNot Nothing Then
                    _Buffer(index) = v
                    If Not _Changed.Contains(index) Then _Changed.Add(index)
                Else
                    ' Outside AddNew/Edit (e.g. rs!name passed ByRef) only the row in memory changes.
                    NoCurrentCheck()
                    ' In DAO, setting a field without AddNew or Edit raises an error instead of
                    ' changing the row.
                    _Rows(_Pos)(index) = v
                End If
            End Set
        End Property

        Private Sub NoCurrentCheck()
            If EOF Then Throw New InvalidOperationException("No current record.")
        End Sub

        Private Shared Function ToColumnType(v As Object, type As String) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DBNull.Value
            If type.Contains("INT") Then Return CLng(v)
            If type = "DOUBLE" Then Return CDbl(v)
            If type = "DATETIME" Then Return CDate(v)
            If type = "TEXT" Then Return CStr(v)
            Return v
        End Function
    End Class

    Public Class Fields
        Friend ReadOnly List As New List(Of Field)

        Default Public ReadOnly Property Item(Name As String) As Field
            Get
                For Each f In List
                    If String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase) Then Return f
                Next
                Throw New ArgumentException("Item not found in this collection: " & Name)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Sub Append(Field As Field)
            List.Add(Field)
        End Sub
    End Class

    ' A recordset field, or a column definition made by TableDef.CreateField. rs!name is a field
    ' used as its value late bound: converted (IConvertible) or compared (If !cnt <> 0).
    Public Class Field
        Implements IConvertible
        Friend ReadOnly Name As String
        Friend ReadOnly SqlType As String
        Private ReadOnly _Rs As Recordset
        Private ReadOnly _Index As Integer

        Friend Sub New(name As String, rs As Recordset, index As Integer)
            Me.Name = name
            _Rs = rs
            _Index = index
        End Sub

        Friend Sub New(name As String, sqlType As String)
            Me.Name = name
            Me.SqlType = sqlType
        End Sub

        Public Property Value As Object
            Get
                Return _Rs.Value(_Index)
            End Get
            Set(v As Object)
                _Rs.Value(_Index) = v
            End Set
        End Property

        Public Shared Operator =(a As Field, b As Object) As Object
            Return a.Value = b
        End Operator
        Public Shared Operator <>(a As Field, b As Object) As Object
            Return a.Value <> b
        End Operator

        Private Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return Convert.GetTypeCode(Value)
        End Function
        Private Function ToBoolean(p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Convert.ToBoolean(Value, p)
        End Function
        Private Function ToChar(p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Value, p)
        End Function
        Private Function ToSByte(p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Convert.ToSByte(Value, p)
        End Function
        Private Function ToByte(p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Convert.ToByte(Value, p)
        End Function
        Private Function ToInt16(p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Convert.ToInt16(Value, p)
        End Function
        Private Function ToUInt16(p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Convert.ToUInt16(Value, p)
        End Function
        Private Function ToInt32(p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Convert.ToInt32(Value, p)
        End Function
        Private Function ToUInt32(p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Convert.ToUInt32(Value, p)
        End Function
        Private Function ToInt64(p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Convert.ToInt64(Value, p)
        End Function
        Private Function ToUInt64(p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Convert.ToUInt64(Value, p)
        End Function
        Private Function ToSingle(p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Convert.ToSingle(Value, p)
        End Function
        Private Function ToDouble(p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Convert.ToDouble(Value, p)
        End Function
        Private Function ToDecimal(p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Convert.ToDecimal(Value, p)
        End Function
        Private Function ToDateTime(p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Convert.ToDateTime(Value, p)
        End Function
        Private Function ToStringP(p As IFormatProvider) As String Implements IConvertible.ToString
            Return Convert.ToString(Value, p)
        End Function
        Private Function ToType(t As Type, p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Value, t, p)
        End Function
    End Class

    Public Class TableDefs
        Implements IEnumerable
        Private ReadOnly _Db As Database

        Friend Sub New(db As Database)
            _Db = db
        End Sub

        Public Sub Append(Object1 As TableDef)
            Dim cols = Object1.Fields.List.Select(Function(f) "[" & f.Name & "] " & f.SqlType)
            _Db.Run("CREATE TABLE [" & Object1.Name & "] (" & String.Join(", ", cols) & ")")
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Dim list As New List(Of TableDef)
            Using cmd = _Db.Command("SELECT name FROM sqlite_master WHERE type = 'table'"), r = cmd.ExecuteReader()
                While r.Read()
                    list.Add(New TableDef(r.GetString(0)))
                End While
            End Using
            Return list.GetEnumerator()
        End Function
    End Class

    Public Class TableDef
        Public ReadOnly Property Name As String
        Public ReadOnly Property Fields As New Fields

        Friend Sub New(name As String)
            Me.Name = name
        End Sub

        ' The program only creates dbInteger (3) fields.
        Public Function CreateField(Name As String, Type As Object) As Field
            ' Any other type code becomes a TEXT column, whereas DAO creates a field of the
            ' requested type.
            Return New Field(Name, If(CInt(Type) = 3, "INTEGER", "TEXT"))
        End Function
    End Class

    ' Jet's CStr() in SQL: VB's CStr of the value, a stored date giving the culture's short form.
    <SqliteFunction(Name:="CStr", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class CStrFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(args() As Object) As Object
            Dim v = args(0)
            If IsDBNull(v) Then Return v
            Dim d As Date
            If TypeOf v Is String AndAlso Date.TryParseExact(v, "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture, DateTimeStyles.None, d) Then v = d
            Return CStr(v)
        End Function
    End Class

End Namespace
