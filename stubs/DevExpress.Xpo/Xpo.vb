' Stand-in for DevExpress XPO, which no registry here serves: only the members MPGCal, its data model and
' its example call. The work goes to Npgsql on PostgreSQL: a persistent class maps to the table of its name,
' a property to the column of its name, a reference to another persistent class to that object's key.
Imports System.Reflection
Imports DevExpress.Data.Filtering
Imports Npgsql

Namespace DevExpress.Xpo
    Public Interface IDataLayer
        ReadOnly Property ConnectionString As String
    End Interface

    Public Class SimpleDataLayer
        Implements IDataLayer
        Public Sub New(connectionString As String)
            Me.ConnectionString = connectionString
        End Sub
        Public ReadOnly Property ConnectionString As String Implements IDataLayer.ConnectionString
    End Class

    Public Class XpoDefault
        Public Shared Property DataLayer As IDataLayer

        ''' <summary>A data layer on the PostgreSQL database of this connection string.</summary>
        Public Shared Function GetDataLayer(connectionString As String) As IDataLayer
            Return New SimpleDataLayer(connectionString)
        End Function
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class KeyAttribute
        Inherits Attribute
    End Class

    ''' <summary>Base of persistent classes: the key is the property marked Key.</summary>
    Public MustInherit Class XPLiteObject
        Public ReadOnly Property Session As UnitOfWork

        Public Sub New(session As UnitOfWork)
            Me.Session = session
            session.Objects.Add(Me)
        End Sub

        Public Sub Delete()
            Session.Deleted.Add(Me)
        End Sub
    End Class

    Public Class XPCollection(Of T As XPLiteObject)
        Inherits List(Of T)
        Implements IDisposable

        ''' <summary>
        ''' Reads every matching row as soon as the collection is constructed, unlike XPO's
        ''' XPCollection, which loads on first access.
        ''' </summary>
        Public Sub New(session As UnitOfWork, Optional criteria As CriteriaOperator = Nothing)
            AddRange(session.Load(GetType(T), criteria).Cast(Of T))
        End Sub

        Public Function Lookup(key As Object) As T
            Dim keyProp = UnitOfWork.KeyProperty(GetType(T))
            Return Find(Function(o) Equals(keyProp.GetValue(o), key))
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Clear()
        End Sub
    End Class

    ''' <summary>
    ''' Keeps one object a row; CommitChanges writes what was added, changed or deleted in one transaction.
    ''' </summary>
    Public Class UnitOfWork
        Implements IDisposable
        Private ReadOnly _connectionString As String
        Friend ReadOnly Objects As New List(Of XPLiteObject)
        Friend ReadOnly Deleted As New HashSet(Of XPLiteObject)
        Private ReadOnly _committed As New Dictionary(Of XPLiteObject, Object())

        Public Sub New(layer As IDataLayer)
            _connectionString = layer.ConnectionString
        End Sub

        Friend Shared Function Columns(type As Type) As PropertyInfo()
            Return type.GetProperties(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.DeclaredOnly).Where(Function(p) p.CanWrite).ToArray()
        End Function

        Friend Shared Function KeyProperty(type As Type) As PropertyInfo
            Return Columns(type).First(Function(p) p.IsDefined(GetType(KeyAttribute)))
        End Function

        ''' <summary>The value as a column holds it: a persistent object as its key, Nothing as NULL.</summary>
        Friend Shared Function ToColumn(value As Object) As Object
            If value Is Nothing Then Return DBNull.Value
            If TypeOf value Is XPLiteObject Then Return KeyProperty(value.GetType()).GetValue(value)
            Return value
        End Function

        Private Shared Function ColumnValues(o As XPLiteObject) As Object()
            Return Columns(o.GetType()).Select(Function(p) ToColumn(p.GetValue(o))).ToArray()
        End Function

        Private Function Command(sql As String, connection As NpgsqlConnection, ParamArray values() As Object) As NpgsqlCommand
            Dim cmd As New NpgsqlCommand(sql, connection)
            For i = 0 To values.Length - 1
                cmd.Parameters.AddWithValue("p" & i, ToColumn(values(i)))
            Next
            Return cmd
        End Function

        Private Function Open() As NpgsqlConnection
            Dim connection As New NpgsqlConnection(_connectionString)
            connection.Open()
            Return connection
        End Function

        ''' <summary>The objects of the rows of type's table that meet the criteria; a row already held is that object.</summary>
        Friend Function Load(type As Type, criteria As CriteriaOperator, Optional limit As String = "") As List(Of XPLiteObject)
            Dim rows As New List(Of Dictionary(Of String, Object))
            Using connection = Open(),
                  reader = Command($"SELECT * FROM {type.Name}" & If(criteria Is Nothing, "", $" WHERE {criteria.Sql}") & limit,
                                   connection, If(criteria?.Value, New Object() {})).ExecuteReader()
                While reader.Read()
                    Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
                    For i = 0 To reader.FieldCount - 1
                        row(reader.GetName(i)) = reader.GetValue(i)
                    Next
                    rows.Add(row)
                End While
            End Using
            Dim keyProp = KeyProperty(type)
            Dim result As New List(Of XPLiteObject)
            For Each row In rows
                Dim o = Objects.FirstOrDefault(Function(x) x.GetType() Is type AndAlso Equals(keyProp.GetValue(x), row(keyProp.Name)))
                Dim old As Object() = Nothing
                If o Is Nothing Then
                    o = Activator.CreateInstance(type, Me)
                ElseIf Not _committed.TryGetValue(o, old) OrElse Not ColumnValues(o).SequenceEqual(old) Then
                    result.Add(o)
                    Continue For
                End If
                ' A row read again refreshes its object, unless that holds changes not committed yet.
                For Each p In Columns(type)
                    Dim value = row(p.Name)
                    If value Is DBNull.Value Then
                        value = Nothing
                    ElseIf GetType(XPLiteObject).IsAssignableFrom(p.PropertyType) Then
                        value = GetObjectByKey(p.PropertyType, value)
                    End If
                    p.SetValue(o, value)
                Next
                _committed(o) = ColumnValues(o)
                result.Add(o)
            Next
            Return result
        End Function

        Private Function GetObjectByKey(type As Type, key As Object) As XPLiteObject
            Return Load(type, New BinaryOperator(KeyProperty(type).Name, key)).FirstOrDefault()
        End Function

        Public Function GetObjectByKey(Of T As XPLiteObject)(key As Object) As T
            Return GetObjectByKey(GetType(T), key)
        End Function

        Public Function FindObject(Of T As XPLiteObject)(criteria As CriteriaOperator) As T
            Return Load(GetType(T), criteria, " LIMIT 1").FirstOrDefault()
        End Function

        ''' <summary>
        ''' This runs the SQL through ExecuteNonQuery on its own connection and returns nothing,
        ''' unlike XPO's ExecuteQuery, which returns the selected data.
        ''' </summary>
        Public Sub ExecuteQuery(sql As String)
            Using connection = Open()
                Command(sql, connection).ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Inserts new objects, updates changed ones and deletes deleted ones, in one transaction.</summary>
        Public Sub CommitChanges()
            Using connection = Open(), transaction = connection.BeginTransaction()
                For Each o In Objects.ToList()
                    Dim type = o.GetType(), names = Columns(type).Select(Function(p) p.Name).ToList()
                    Dim keyProp = KeyProperty(type), keyName = keyProp.Name, values = ColumnValues(o), old As Object() = Nothing
                    Dim key = values(names.IndexOf(keyName))
                    _committed.TryGetValue(o, old)
                    If Deleted.Contains(o) Then
                        If old IsNot Nothing Then Command($"DELETE FROM {type.Name} WHERE {keyName} = @p0", connection, key).ExecuteNonQuery()
                        Objects.Remove(o) : Deleted.Remove(o) : _committed.Remove(o)
                        Continue For
                    ElseIf old Is Nothing Then
                        Command($"INSERT INTO {type.Name} ({String.Join(", ", names)}) VALUES ({String.Join(", ", names.Select(Function(n, i) "@p" & i))})",
                                connection, values).ExecuteNonQuery()
                        ' A row inserted again after raw SQL deleted it replaces the object that stood for the old row.
                        Objects.RemoveAll(Function(x) x IsNot o AndAlso x.GetType() Is type AndAlso Equals(ToColumn(keyProp.GetValue(x)), key))
                    Else
                        Dim changed = Enumerable.Range(0, names.Count).Where(Function(i) Not Equals(values(i), old(i))).ToList()
                        If changed.Count = 0 Then Continue For
                        Command($"UPDATE {type.Name} SET {String.Join(", ", changed.Select(Function(i) $"{names(i)} = @p{i}"))} WHERE {keyName} = @p{values.Length}",
                                connection, values.Concat({key}).ToArray()).ExecuteNonQuery()
                    End If
                    _committed(o) = values
                Next
                transaction.Commit()
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Objects.Clear() : Deleted.Clear() : _committed.Clear()
        End Sub
    End Class
End Namespace

Namespace DevExpress.Data.Filtering
    ''' <summary>A WHERE clause: a parsed text goes in as it is written, a value as parameter @p0.</summary>
    Public Class CriteriaOperator
        Friend Sql As String
        Friend Value As Object()

        ''' <summary>
        ''' The text goes into the WHERE clause as raw SQL, unlike XPO, which parses its own
        ''' criteria language into an operator tree.
        ''' </summary>
        Public Shared Function Parse(text As String) As CriteriaOperator
            Return New CriteriaOperator With {.Sql = text}
        End Function
    End Class

    Public Class BinaryOperator
        Inherits CriteriaOperator
        ''' <summary>
        ''' The comparison here is an SQL operator string, unlike XPO's BinaryOperator, which takes
        ''' a BinaryOperatorType value.
        ''' </summary>
        Public Sub New(propertyName As String, value As Object, Optional comparison As String = "=")
            Sql = $"{propertyName} {comparison} @p0"
            Me.Value = {value}
        End Sub
    End Class

    Public Class OperandProperty
        Private ReadOnly _propertyName As String
        Public Sub New(propertyName As String)
            _propertyName = propertyName
        End Sub
        Public Shared Operator =(left As OperandProperty, right As Object) As BinaryOperator
            Return New BinaryOperator(left._propertyName, right)
        End Operator
        Public Shared Operator <>(left As OperandProperty, right As Object) As BinaryOperator
            Return New BinaryOperator(left._propertyName, right, "<>")
        End Operator
    End Class
End Namespace
