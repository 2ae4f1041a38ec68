' Stand-in for System.Data.OleDb: Mono's OleDb is not implemented and the Access engine is
' Windows-only. It holds the classes and members that the program calls and hands the work on to
' SQLite through Mono.Data.Sqlite, doing what Jet does for the program's SQL: parameters bind by
' position, whether written ? or @name, and CBool and CDbl are there as SQL functions.
Namespace System.Data.OleDb

    Public Class OleDbConnection
        Private ReadOnly strFile As String
        Friend Sqlite As SqliteConnection

        Shared Sub New()
            SqliteFunction.RegisterFunction(GetType(CBoolFunction))
            SqliteFunction.RegisterFunction(GetType(CDblFunction))
        End Sub

        ''' <summary>
        ''' The Data Source names the database file. A file that does not exist yet is created on
        ''' Open from the schema script of the same name beside it, e.g. kasse.mdb from kasse.sql.
        ''' </summary>
        Public Sub New(ByVal connectionString As String)
            For Each strPart As String In connectionString.Split(";"c)
                Dim iPos As Integer = strPart.IndexOf("=")
                If iPos > 0 AndAlso String.Equals(strPart.Substring(0, iPos).Trim(), "Data Source", StringComparison.OrdinalIgnoreCase) Then
                    strFile = strPart.Substring(iPos + 1).Trim().Replace("\", "/")
                End If
            Next
        End Sub

        ''' <summary>
        ''' As with OleDb, a connection that is already open cannot be opened again.
        ''' </summary>
        Public Sub Open()
            If Sqlite IsNot Nothing Then Throw New InvalidOperationException("The connection is already open.")
            Dim blnNew As Boolean = Not IO.File.Exists(strFile)
            Sqlite = New SqliteConnection("Data Source=" & strFile)
            Sqlite.Open()
            If blnNew Then
                Using cmd As New SqliteCommand(IO.File.ReadAllText(IO.Path.ChangeExtension(strFile, ".sql")), Sqlite)
                    cmd.ExecuteNonQuery()
                End Using
            End If
        End Sub

        Public Sub Close()
            If Sqlite IsNot Nothing Then Sqlite.Close()
            Sqlite = Nothing
        End Sub
    End Class

    Public Class OleDbCommand
        Private ReadOnly strSQL As String
        Private ReadOnly objConnection As OleDbConnection

        Public ReadOnly Property Parameters As New OleDbParameterCollection

        Public Sub New(ByVal sql As String, ByVal connection As OleDbConnection)
            strSQL = sql
            objConnection = connection
        End Sub

        Private Function Prepare() As SqliteCommand
            If objConnection.Sqlite Is Nothing Then Throw New InvalidOperationException("The connection is not open.")
            Dim cmd As New SqliteCommand(PositionalSql(strSQL), objConnection.Sqlite)
            For Each objValue In Parameters.Values
                cmd.Parameters.Add(New SqliteParameter() With {.Value = objValue})
            Next
            Return cmd
        End Function

        ''' <summary>
        ''' Jet binds parameters by position, so every @name outside a quoted text becomes ?.
        ''' </summary>
        Private Shared Function PositionalSql(ByVal sql As String) As String
            Dim sb As New Text.StringBuilder
            Dim chQuote As Char = Nothing
            Dim i As Integer = 0
            While i < sql.Length
                Dim ch As Char = sql(i)
                If chQuote <> Nothing Then
                    If ch = chQuote Then chQuote = Nothing
                ElseIf ch = "'"c OrElse ch = """"c Then
                    chQuote = ch
                ElseIf ch = "@"c Then
                    i += 1
                    While i < sql.Length AndAlso (Char.IsLetterOrDigit(sql(i)) OrElse sql(i) = "_"c)
                        i += 1
                    End While
                    sb.Append("?")
                    Continue While
                End If
                sb.Append(ch)
                i += 1
            End While
            Return sb.ToString()
        End Function

        Public Function ExecuteReader() As OleDbDataReader
            Using cmd As SqliteCommand = Prepare(), reader As SqliteDataReader = cmd.ExecuteReader()
                Return New OleDbDataReader(reader)
            End Using
        End Function

        Public Function ExecuteNonQuery() As Integer
            Using cmd As SqliteCommand = Prepare()
                Return cmd.ExecuteNonQuery()
            End Using
        End Function

        Public Sub Dispose()
        End Sub
    End Class

    Public Class OleDbParameterCollection
        Friend ReadOnly Values As New List(Of Object)

        ''' <summary>
        ''' The name is not used: parameters bind in the order they are added.
        ''' </summary>
        Public Sub AddWithValue(ByVal parameterName As String, ByVal value As Object)
            Values.Add(value)
        End Sub
    End Class

    ''' <summary>
    ''' Holds the rows of the query, read at once: Jet keeps no lock for a reader that is left
    ''' unread, where SQLite would keep the whole file locked.
    ''' </summary>
    Public Class OleDbDataReader
        Private ReadOnly lstNames As New List(Of String)
        Private ReadOnly lstRows As New List(Of Object())
        Private iRow As Integer = -1

        Friend Sub New(ByVal reader As SqliteDataReader)
            For i As Integer = 0 To reader.FieldCount - 1
                lstNames.Add(reader.GetName(i))
            Next
            While reader.Read()
                Dim values(reader.FieldCount - 1) As Object
                reader.GetValues(values)
                lstRows.Add(values)
            End While
        End Sub

        Public Function Read() As Boolean
            iRow += 1
            Return iRow < lstRows.Count
        End Function

        Public Sub Close()
        End Sub

        ''' <summary>
        ''' The column's value by name, matched ignoring case; NULL comes back as DBNull.
        ''' </summary>
        Default Public ReadOnly Property Item(ByVal name As String) As Object
            Get
                Dim i As Integer = lstNames.FindIndex(Function(n) String.Equals(n, name, StringComparison.OrdinalIgnoreCase))
                If i < 0 Then Throw New IndexOutOfRangeException(name)
                Return lstRows(iRow)(i)
            End Get
        End Property
    End Class

    <SqliteFunction(Name:="CBool", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class CBoolFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then Return DBNull.Value
            Return If(Convert.ToDouble(args(0), Globalization.CultureInfo.InvariantCulture) <> 0, 1, 0)
        End Function
    End Class

    <SqliteFunction(Name:="CDbl", Arguments:=1, FuncType:=FunctionType.Scalar)>
    Friend Class CDblFunction
        Inherits SqliteFunction

        Public Overrides Function Invoke(ByVal args() As Object) As Object
            If args(0) Is DBNull.Value Then Return DBNull.Value
            Return Convert.ToDouble(args(0), Globalization.CultureInfo.InvariantCulture)
        End Function
    End Class

End Namespace
