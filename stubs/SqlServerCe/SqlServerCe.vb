' Stand-in for System.Data.SqlServerCe, the device's SQL Server Compact provider, which can't be
' had here. Only the members the program calls; the work is handed on to Mono.Data.Sqlite (Mono's
' GAC). SQL passes through as written, but for SELECT TOP(n), which SQLite spells LIMIT n. A reader
' holds its rows, read when it is made: an open SQLite read would refuse its caller's writes once
' another connection commits, where the device lets the caller write while it reads.
Imports System.Data.Common
Imports System.Text.RegularExpressions

Namespace System.Data.SqlServerCe

    Public Class SqlCeException
        Inherits DbException

        Public Sub New(ByVal message As String, ByVal inner As Exception)
            MyBase.New(message, inner)
        End Sub
    End Class

    Public Class SqlCeConnection
        Implements IDisposable

        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            ' Several threads open the file at once: WAL and a busy timeout let them wait their turn.
            Inner = New SqliteConnection(connectionString & ";Version=3;Journal Mode=WAL;Default Timeout=30")
        End Sub

        Public Sub Open()
            Try
                Inner.Open()
                Using c As SqliteCommand = Inner.CreateCommand()
                    c.CommandText = "PRAGMA busy_timeout=30000"
                    c.ExecuteNonQuery()
                End Using
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub

        Public Function CreateCommand() As SqlCeCommand
            Return New SqlCeCommand(Me)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            Inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeParameter
        Friend ReadOnly Inner As New SqliteParameter()

        Public Sub New(ByVal name As String, ByVal type As SqlDbType)
            ParameterName = name
            Inner.DbType = ToDbType(type)
        End Sub

        Public Sub New(ByVal name As String, ByVal value As Object)
            ParameterName = name
            Me.Value = value
        End Sub

        Public Property ParameterName() As String
            Get
                Return Inner.ParameterName
            End Get
            Set(ByVal value As String)
                ' Some callers name a parameter without its @, as SQL Server Compact allows.
                If value IsNot Nothing AndAlso Not value.StartsWith("@") Then value = "@" & value
                Inner.ParameterName = value
            End Set
        End Property

        Public Property Value() As Object
            Get
                Return Inner.Value
            End Get
            Set(ByVal value As Object)
                Inner.Value = value
            End Set
        End Property

        Private Shared Function ToDbType(ByVal type As SqlDbType) As DbType
            ' Only the SqlDbType values listed here get a matching DbType in this stub. Any other,
            ' such as Float, Decimal, Money or UniqueIdentifier, falls through to DbType.String,
            ' whereas SQL Server Compact gives the parameter its own type.
            Select Case type
                Case SqlDbType.Image, SqlDbType.VarBinary, SqlDbType.Binary
                    Return DbType.Binary
                Case SqlDbType.Int
                    Return DbType.Int32
                Case SqlDbType.BigInt
                    Return DbType.Int64
                Case SqlDbType.Bit
                    Return DbType.Boolean
                Case SqlDbType.TinyInt
                    Return DbType.Byte
                Case SqlDbType.DateTime
                    Return DbType.DateTime
                Case Else
                    Return DbType.String
            End Select
        End Function
    End Class

    Public Class SqlCeParameterCollection
        Private ReadOnly _command As SqliteCommand

        Friend Sub New(ByVal command As SqliteCommand)
            _command = command
        End Sub

        Public Sub Clear()
            _command.Parameters.Clear()
        End Sub

        Public Function Add(ByVal p As SqlCeParameter) As SqlCeParameter
            _command.Parameters.Add(p.Inner)
            Return p
        End Function

        Public Function Add(ByVal name As String, ByVal type As SqlDbType) As SqlCeParameter
            Return Add(New SqlCeParameter(name, type))
        End Function

        Public Function Add(ByVal name As String, ByVal value As Object) As SqlCeParameter
            Return Add(New SqlCeParameter(name, value))
        End Function
    End Class

    Public Class SqlCeCommand
        Implements IDisposable

        Private Shared ReadOnly TopPattern As New Regex("^(\s*SELECT\s+(?:DISTINCT\s+)?)TOP\s*\(?\s*(\d+)\s*\)?", RegexOptions.IgnoreCase)
        Private ReadOnly _inner As SqliteCommand
        Private ReadOnly _parameters As SqlCeParameterCollection

        Friend Sub New(ByVal connection As SqlCeConnection)
            _inner = connection.Inner.CreateCommand()
            _parameters = New SqlCeParameterCollection(_inner)
        End Sub

        Public Property CommandText() As String
            Get
                Return _inner.CommandText
            End Get
            Set(ByVal value As String)
                ' For "SELECT TOP (5) a FROM t;", group 1 is "SELECT " and group 2 is "5". The
                ' rest, with its semicolon trimmed, gives "SELECT  a FROM t LIMIT 5". A TOP
                ' anywhere but straight after the leading SELECT or SELECT DISTINCT passes through
                ' as written.
                Dim m As Match = TopPattern.Match(value)
                If m.Success Then
                    value = m.Groups(1).Value & value.Substring(m.Length).TrimEnd().TrimEnd(";"c) & " LIMIT " & m.Groups(2).Value
                End If
                _inner.CommandText = value
            End Set
        End Property

        Public ReadOnly Property Parameters() As SqlCeParameterCollection
            Get
                Return _parameters
            End Get
        End Property

        Public Function ExecuteReader() As SqlCeDataReader
            Try
                Return New SqlCeDataReader(_inner.ExecuteReader())
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteNonQuery() As Integer
            Try
                Return _inner.ExecuteNonQuery()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Function

        Public Function ExecuteScalar() As Object
            Try
                Return _inner.ExecuteScalar()
            Catch ex As SqliteException
                Throw New SqlCeException(ex.Message, ex)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeDataReader
        Implements IDisposable

        Private ReadOnly _names As New List(Of String)
        Private ReadOnly _rows As New List(Of Object())
        Private _row As Integer = -1

        Friend Sub New(ByVal inner As SqliteDataReader)
            Using inner
                For i As Integer = 0 To inner.FieldCount - 1
                    _names.Add(inner.GetName(i))
                Next
                While inner.Read()
                    Dim values(inner.FieldCount - 1) As Object
                    inner.GetValues(values)
                    _rows.Add(values)
                End While
            End Using
        End Sub

        Public Function Read() As Boolean
            _row += 1
            Return _row < _rows.Count
        End Function

        Public ReadOnly Property FieldCount() As Integer
            Get
                Return _names.Count
            End Get
        End Property

        Public Function IsDBNull(ByVal i As Integer) As Boolean
            Return GetValue(i) Is DBNull.Value
        End Function

        Public Function GetName(ByVal i As Integer) As String
            Return _names(i)
        End Function

        Public Function GetString(ByVal i As Integer) As String
            ' Here and in the getters below, Convert accepts a field of any convertible type, and
            ' GetString gives an empty string for DBNull. SQL Server Compact's typed getters
            ' instead throw when the field is not of that type.
            Return Convert.ToString(GetValue(i))
        End Function

        Public Function GetInt32(ByVal i As Integer) As Integer
            Return Convert.ToInt32(GetValue(i))
        End Function

        Public Function GetByte(ByVal i As Integer) As Byte
            Return Convert.ToByte(GetValue(i))
        End Function

        Public Function GetBoolean(ByVal i As Integer) As Boolean
            Return Convert.ToBoolean(GetValue(i))
        End Function

        Public Function GetDateTime(ByVal i As Integer) As DateTime
            Return Convert.ToDateTime(GetValue(i))
        End Function

        ''' <summary>With a Nothing buffer, returns the field's whole length.</summary>
        Public Function GetBytes(ByVal i As Integer, ByVal fieldOffset As Long, ByVal buffer As Byte(), ByVal bufferOffset As Integer, ByVal length As Integer) As Long
            Dim data As Byte() = DirectCast(GetValue(i), Byte())
            If buffer Is Nothing Then Return data.Length
            Dim n As Integer = CInt(Math.Max(0, Math.Min(length, data.Length - fieldOffset)))
            Array.Copy(data, CInt(fieldOffset), buffer, bufferOffset, n)
            Return n
        End Function

        Public Function GetValue(ByVal i As Integer) As Object
            Return _rows(_row)(i)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _rows.Clear()
        End Sub
    End Class
End Namespace
