' Stand-in for ADODB (ActiveX Data Objects): Connection, Recordset and Command over a SQLite file, running the reports' Access SQL through AccessSql.
Imports System.Collections.Generic
Imports Mono.Data.Sqlite

Namespace ADODB

    Public Enum CursorTypeEnum
        adOpenUnspecified = -1
        adOpenDynamic = 2
        adOpenStatic = 3
    End Enum

    Public Enum LockTypeEnum
        adLockUnspecified = -1
        adLockPessimistic = 2
        adLockOptimistic = 3
    End Enum

    Public Enum ObjectStateEnum
        adStateClosed = 0
        adStateOpen = 1
    End Enum

    Public Enum ParameterDirectionEnum
        adParamInput = 1
    End Enum

    Public Enum DataTypeEnum
        adInteger = 3
        adDouble = 5
        adDate = 7
        adBoolean = 11
        adVarWChar = 202
    End Enum

    Public Enum CommandTypeEnum
        adCmdUnspecified = -1
        adOptionUnspecified = -1
        adCmdText = 1
    End Enum

    Public Class Connection
        Public Property ConnectionString As String = ""
        Friend Db As SqliteConnection

        ''' <summary>The user, password and options are not used: the file is opened as it is.</summary>
        Public Sub Open(Optional ByVal ConnectionString As String = "", Optional ByVal UserID As String = "", Optional ByVal Password As String = "", Optional ByVal Options As Integer = -1)
            If ConnectionString <> "" Then Me.ConnectionString = ConnectionString
            Db = AccessSql.OpenDb(Me.ConnectionString)
        End Sub

        Public ReadOnly Property State As Integer
            Get
                Return If(Db Is Nothing, 0, 1)
            End Get
        End Property

        Public Sub Close()
            Db.Close()
            Db = Nothing
        End Sub
    End Class

    Public Class Parameter
        Friend Type As DataTypeEnum
        Friend Value As Object
    End Class

    Public Class Parameters
        Friend List As New List(Of Parameter)

        Public Sub Append(ByVal Parameter As Parameter)
            List.Add(Parameter)
        End Sub
    End Class

    Public Class Command
        Public Property ActiveConnection As Connection
        Public Property CommandText As String = ""
        Public Property CommandType As CommandTypeEnum = CommandTypeEnum.adCmdUnspecified
        Public ReadOnly Property Parameters As New Parameters

        Public Function CreateParameter(Optional ByVal Name As String = "", Optional ByVal Type As DataTypeEnum = 0, Optional ByVal Direction As ParameterDirectionEnum = ParameterDirectionEnum.adParamInput, Optional ByVal Size As Integer = 0, Optional ByVal Value As Object = Nothing) As Parameter
            ' Name, Direction and Size are dropped here: the parameter keeps only its type and
            ' value, while ADO keeps all of them on the Parameter.
            Return New Parameter With {.Type = Type, .Value = Value}
        End Function
    End Class

    ''' <summary>One column of a Recordset; its value is that of the current row. Like ADO's Field it
    ''' stands for its Value when converted, joined to a string or passed on late-bound.</summary>
    <Reflection.DefaultMember("Value")>
    Public Class Field
        Implements IConvertible
        Private ReadOnly Owner As Recordset
        Private ReadOnly Index As Integer
        Friend ReadOnly DeclaredType As String
        Public ReadOnly Property Name As String

        Friend Sub New(ByVal owner As Recordset, ByVal index As Integer, ByVal name As String, ByVal declaredType As String)
            Me.Owner = owner : Me.Index = index : Me.Name = name : Me.DeclaredType = declaredType.ToUpperInvariant()
        End Sub

        Public Property Value As Object
            Get
                Return Owner.CurrentRow()(Index)
            End Get
            Set(ByVal v As Object)
                ' Setting Value on a row that was already read changes only the in-memory copy.
                ' Update writes only rows begun by AddNew. ADO instead writes such an edit back on
                ' Update, or rejects it when the recordset is read-only.
                Owner.CurrentRow()(Index) = v
            End Set
        End Property

        Public ReadOnly Property Type As DataTypeEnum
            Get
                Select Case DeclaredType
                    Case "INTEGER" : Return DataTypeEnum.adInteger
                    Case "DOUBLE" : Return DataTypeEnum.adDouble
                    Case "DATETIME" : Return DataTypeEnum.adDate
                    Case "BOOLEAN" : Return DataTypeEnum.adBoolean
                    Case Else : Return DataTypeEnum.adVarWChar
                End Select
            End Get
        End Property

        Public ReadOnly Property DefinedSize As Integer
            Get
                Select Case Type
                    Case DataTypeEnum.adInteger : Return 4
                    Case DataTypeEnum.adDouble, DataTypeEnum.adDate : Return 8
                    Case DataTypeEnum.adBoolean : Return 2
                    ' Every text column reports 255 here, whatever its declared width, while ADO
                    ' gives the column's own defined size.
                    Case Else : Return 255
                End Select
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return Value.ToString()
        End Function

        Public Shared Narrowing Operator CType(ByVal f As Field) As String
            Return CStr(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Date
            Return CDate(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Double
            Return CDbl(f.Value)
        End Operator
        Public Shared Narrowing Operator CType(ByVal f As Field) As Integer
            Return CInt(f.Value)
        End Operator
        Public Shared Operator &(ByVal f As Field, ByVal o As Object) As Object
            Return Microsoft.VisualBasic.CompilerServices.Operators.ConcatenateObject(f.Value, o)
        End Operator
        Public Shared Operator &(ByVal o As Object, ByVal f As Field) As Object
            Return Microsoft.VisualBasic.CompilerServices.Operators.ConcatenateObject(o, f.Value)
        End Operator
        Public Shared Operator +(ByVal f As Field, ByVal o As Object) As Object
            Return Microsoft.VisualBasic.CompilerServices.Operators.AddObject(f.Value, o)
        End Operator
        Public Shared Operator +(ByVal o As Object, ByVal f As Field) As Object
            Return Microsoft.VisualBasic.CompilerServices.Operators.AddObject(o, f.Value)
        End Operator

        ' Late-bound code (CStr, CDate, Val of an Object) converts a Field through its Value.
        Private Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return System.Type.GetTypeCode(Value.GetType())
        End Function
        Private Function ToBoolean(ByVal p As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            Return Convert.ToBoolean(Value, p)
        End Function
        Private Function ToChar(ByVal p As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Value, p)
        End Function
        Private Function ToSByte(ByVal p As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Convert.ToSByte(Value, p)
        End Function
        Private Function ToByte(ByVal p As IFormatProvider) As Byte Implements IConvertible.ToByte
            Return Convert.ToByte(Value, p)
        End Function
        Private Function ToInt16(ByVal p As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Convert.ToInt16(Value, p)
        End Function
        Private Function ToUInt16(ByVal p As IFormatProvider) As UShort Implements IConvertible.ToUInt16
            Return Convert.ToUInt16(Value, p)
        End Function
        Private Function ToInt32(ByVal p As IFormatProvider) As Integer Implements IConvertible.ToInt32
            Return Convert.ToInt32(Value, p)
        End Function
        Private Function ToUInt32(ByVal p As IFormatProvider) As UInteger Implements IConvertible.ToUInt32
            Return Convert.ToUInt32(Value, p)
        End Function
        Private Function ToInt64(ByVal p As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Convert.ToInt64(Value, p)
        End Function
        Private Function ToUInt64(ByVal p As IFormatProvider) As ULong Implements IConvertible.ToUInt64
            Return Convert.ToUInt64(Value, p)
        End Function
        Private Function ToSingle(ByVal p As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Convert.ToSingle(Value, p)
        End Function
        Private Function ToDouble(ByVal p As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Convert.ToDouble(Value, p)
        End Function
        Private Function ToDecimal(ByVal p As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Convert.ToDecimal(Value, p)
        End Function
        Private Function ToDateTime(ByVal p As IFormatProvider) As Date Implements IConvertible.ToDateTime
            Return Convert.ToDateTime(Value, p)
        End Function
        Private Function ToStringWith(ByVal p As IFormatProvider) As String Implements IConvertible.ToString
            Return Convert.ToString(Value, p)
        End Function
        Private Function ToType(ByVal t As System.Type, ByVal p As IFormatProvider) As Object Implements IConvertible.ToType
            Return Convert.ChangeType(Value, t, p)
        End Function
    End Class

    Public Class Fields
        Friend List As New List(Of Field)

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                If TypeOf Index Is String Then
                    Dim found As Field = List.Find(Function(f) String.Equals(f.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                    If found Is Nothing Then Throw New ArgumentException("Item cannot be found in the collection corresponding to the requested name or ordinal: " & CStr(Index))
                    Return found
                End If
                Return List(CInt(Index))
            End Get
        End Property
    End Class

    ''' <summary>Reads the whole result into memory on Open, as a static cursor holds it; a
    ''' forward-only cursor counts -1 records, as in ADO.</summary>
    Public Class Recordset
        Private Db As SqliteConnection
        Private OwnDb As Boolean
        Private LastConnection As Object
        Private Sql As String
        Private Rows As List(Of Object())
        Private Position As Integer
        Private CountKnown As Boolean
        Private Adding As Object()
        Public ReadOnly Property Fields As New Fields

        Default Public ReadOnly Property Item(ByVal Index As Object) As Field
            Get
                Return Fields(Index)
            End Get
        End Property

        ''' <summary>
        ''' LockType and Options are ignored, so a recordset opened read-only in ADO still accepts
        ''' AddNew and Update here.
        ''' </summary>
        Public Sub Open(ByVal Source As Object, Optional ByVal ActiveConnection As Object = Nothing, Optional ByVal CursorType As CursorTypeEnum = CursorTypeEnum.adOpenUnspecified, Optional ByVal LockType As LockTypeEnum = LockTypeEnum.adLockUnspecified, Optional ByVal Options As Integer = -1)
            Dim values As New List(Of Object)
            If TypeOf Source Is Command Then
                Dim cmd As Command = CType(Source, Command)
                Sql = cmd.CommandText
                If Not TypeOf ActiveConnection Is Connection AndAlso Not TypeOf ActiveConnection Is String Then ActiveConnection = cmd.ActiveConnection
                For Each p As Parameter In cmd.Parameters.List
                    values.Add(AccessSql.ParameterValue(p.Type, p.Value))
                Next
            Else
                Sql = CStr(Source)
            End If
            ' With no connection named, the one it was last opened on is used again, as in ADO.
            If ActiveConnection Is Nothing Then ActiveConnection = LastConnection
            LastConnection = ActiveConnection
            OwnDb = TypeOf ActiveConnection Is String
            Db = If(OwnDb, AccessSql.OpenDb(CStr(ActiveConnection)), CType(ActiveConnection, Connection).Db)
            CountKnown = CursorType = CursorTypeEnum.adOpenStatic OrElse CursorType = CursorTypeEnum.adOpenDynamic
            Run(Sql, values)
        End Sub

        Private Sub Run(ByVal text As String, ByVal values As List(Of Object))
            Fields.List.Clear()
            Rows = New List(Of Object())
            Position = 0
            Using cmd As SqliteCommand = AccessSql.CreateCommand(Db, text, values), r As SqliteDataReader = cmd.ExecuteReader()
                Dim names(r.FieldCount - 1) As String
                For i As Integer = 0 To r.FieldCount - 1
                    names(i) = r.GetName(i)
                Next
                ' As in Jet, a table's column that shares its name with an alias is named "table.column".
                If names.Distinct(StringComparer.OrdinalIgnoreCase).Count() < names.Length Then
                    Dim schema As DataTable = r.GetSchemaTable()
                    For i As Integer = 0 To names.Length - 1
                        Dim n As String = names(i)
                        If Not Equals(schema.Rows(i)("IsAliased"), True) AndAlso Enumerable.Range(0, names.Length).Any(Function(j) j <> i AndAlso String.Equals(names(j), n, StringComparison.OrdinalIgnoreCase) AndAlso Equals(schema.Rows(j)("IsAliased"), True)) Then names(i) = schema.Rows(i)("BaseTableName") & "." & n
                    Next
                End If
                For i As Integer = 0 To r.FieldCount - 1
                    Fields.List.Add(New Field(Me, i, names(i), r.GetDataTypeName(i)))
                Next
                While r.Read()
                    Dim row(r.FieldCount - 1) As Object
                    For i As Integer = 0 To r.FieldCount - 1
                        row(i) = AccessSql.ReadValue(r, i)
                    Next
                    Rows.Add(row)
                End While
            End Using
            ' A statement that returns no columns leaves the recordset closed, as in ADO.
            If Fields.Count = 0 Then Close()
        End Sub

        ''' <summary>Shows only the rows that meet the criteria, e.g. "pcode=5".</summary>
        Public WriteOnly Property Filter As String
            Set(ByVal criteria As String)
                ' The criteria run again on the database as SQLite SQL, without the command's
                ' parameter values. An empty string, which in ADO removes the filter, gives
                ' invalid SQL here.
                Run("SELECT * FROM (" & Sql & ") WHERE " & criteria, New List(Of Object))
            End Set
        End Property

        Friend Function CurrentRow() As Object()
            If Adding IsNot Nothing Then Return Adding
            If Position < 0 OrElse Position >= Rows.Count Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Return Rows(Position)
        End Function

        Public ReadOnly Property State As Integer
            Get
                Return If(Rows Is Nothing, 0, 1)
            End Get
        End Property

        Public ReadOnly Property EOF As Boolean
            Get
                Return Position >= Rows.Count
            End Get
        End Property

        Public ReadOnly Property RecordCount As Integer
            Get
                Return If(CountKnown, Rows.Count, -1)
            End Get
        End Property

        Public ReadOnly Property AbsolutePosition As Integer
            Get
                Return If(EOF, -3, Position + 1)
            End Get
        End Property

        Public Sub MoveFirst()
            Position = 0
        End Sub

        Public Sub MoveLast()
            ' On an empty recordset this sets the position to -1, so EOF reads False, while ADO
            ' raises an error there and keeps both BOF and EOF true.
            Position = Rows.Count - 1
        End Sub

        Public Sub MoveNext()
            If EOF Then Throw New InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.")
            Position += 1
        End Sub

        Public Sub AddNew()
            Adding = New Object(Fields.Count - 1) {}
            For i As Integer = 0 To Adding.Length - 1
                Adding(i) = DBNull.Value
            Next
        End Sub

        ''' <summary>Inserts the row begun by AddNew into the table that the recordset's SQL reads.</summary>
        Public Sub Update()
            ' With no AddNew pending, Update does nothing; ADO would save the edited fields of the
            ' current row.
            If Adding Is Nothing Then Return
            Dim table As String = Text.RegularExpressions.Regex.Match(Sql, "\bfrom\s+\[?(\w+)", Text.RegularExpressions.RegexOptions.IgnoreCase).Groups(1).Value
            Dim values As New List(Of Object)
            For Each f As Field In Fields.List
                Dim v As Object = Adding(values.Count)
                ' A text assigned to a date field is read as a date, in the order the machine's culture gives.
                If f.DeclaredType = "DATETIME" AndAlso TypeOf v Is String Then v = AccessSql.ToDate(v)
                Adding(values.Count) = v
                values.Add(AccessSql.DbValue(v))
            Next
            Dim names As String = String.Join(",", Fields.List.ConvertAll(Function(f) "[" & f.Name & "]"))
            Dim marks As String = String.Join(",", Fields.List.ConvertAll(Function(f) "?"))
            Using cmd As SqliteCommand = AccessSql.CreateCommand(Db, "INSERT INTO [" & table & "] (" & names & ") VALUES (" & marks & ")", values, False)
                cmd.ExecuteNonQuery()
            End Using
            Rows.Add(Adding)
            Position = Rows.Count - 1
            Adding = Nothing
        End Sub

        ''' <summary>
        ''' A second Close passes silently here, while ADO raises an error when a recordset that is
        ''' already closed is closed again.
        ''' </summary>
        Public Sub Close()
            If OwnDb Then Db.Close()
            Db = Nothing
            Rows = Nothing
        End Sub
    End Class

End Namespace
