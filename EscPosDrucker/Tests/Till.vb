''' <summary>
''' A fresh till for each test: a database made from the schema, the shipped settings and no
''' printed documents. The printer stand-in writes each printer's documents to "name.prn" in the
''' working directory.
''' </summary>
Public Module Till
    Public Function DataFile(ByVal strName As String) As String
        Return IO.Path.Combine(Application.StartupPath, "data", strName)
    End Function

    Public Sub Reset()
        IO.File.Delete(DataFile("kasse.mdb"))
        IO.File.Delete(DataFile("protokoll.mdb"))
        IO.File.Copy(IO.Path.Combine(Application.StartupPath, "shipped-config.ini"), DataFile("config.ini"), True)
        For Each strFile In IO.Directory.GetFiles(Environment.CurrentDirectory, "*.prn")
            IO.File.Delete(strFile)
        Next
    End Sub

    Public Sub Exec(ByVal strSQL As String, ParamArray values() As Object)
        Dim conn As OleDb.OleDbConnection = DBHelper.GetConnection()
        Dim cmd As New OleDb.OleDbCommand(strSQL, conn)
        For Each value In values
            cmd.Parameters.AddWithValue("?", value)
        Next
        conn.Open()
        cmd.ExecuteNonQuery()
        conn.Close()
    End Sub

    ''' <summary>
    ''' Each row of the query as its columns' text joined by "|".
    ''' </summary>
    Public Function Rows(ByVal strSQL As String, ByVal strColumns As String, Optional ByVal conn As OleDb.OleDbConnection = Nothing) As List(Of String)
        conn = If(conn, DBHelper.GetConnection())
        Dim lstRows As New List(Of String)
        conn.Open()
        Dim reader As OleDb.OleDbDataReader = New OleDb.OleDbCommand(strSQL, conn).ExecuteReader()
        While reader.Read()
            lstRows.Add(String.Join("|", strColumns.Split(","c).Select(Function(c) reader(c).ToString())))
        End While
        conn.Close()
        Return lstRows
    End Function

    ''' <summary>
    ''' An open item of a table, as the till books it into TBL_TEMP.
    ''' </summary>
    Public Sub Item(ByVal iTisch As Integer, ByVal strName As String, ByVal dPreis As Double, ByVal dMenge As Double, ByVal iMode As Integer,
                    Optional ByVal strPLU As String = "100", Optional ByVal dTax As Double = 19, Optional ByVal dTax2 As Double = 19,
                    Optional ByVal strEAN As String = "")
        Exec("INSERT INTO TBL_TEMP (tpBonID, tpTerminalID, tpPLU, tpEAN, tpProdName, tpProdPrice, tpProdVol, tpProdTax, tpProdTax2, tpMode, tpCatID) VALUES (?, '1', ?, ?, ?, ?, ?, ?, ?, ?, 1)",
             iTisch, strPLU, strEAN, strName, dPreis, dMenge, dTax, dTax2, iMode)
    End Sub

    Public Function Printed(ByVal strPrinter As String) As String
        Dim strFile As String = IO.Path.Combine(Environment.CurrentDirectory, strPrinter & ".prn")
        Return If(IO.File.Exists(strFile), IO.File.ReadAllText(strFile, Text.Encoding.GetEncoding(1252)), "")
    End Function

    ''' <summary>
    ''' The window as the program opens it.
    ''' </summary>
    Public Function OpenForm() As Form1
        Dim frm As New Form1
        frm.Show()
        Application.DoEvents()
        Return frm
    End Function

    Public Function Ctl(Of T As Control)(ByVal frm As Form, ByVal strName As String) As T
        Return CType(frm.Controls.Find(strName, True)(0), T)
    End Function

    ''' <summary>
    ''' Runs the action and closes each message box that it shows; returns how many there were.
    ''' </summary>
    Public Function ClosingMessages(ByVal action As Action) As Integer
        Dim iClosed As Integer = 0
        Dim tmr As New Timer With {.Interval = 100}
        AddHandler tmr.Tick, Sub()
                                 For Each frm In Application.OpenForms.Cast(Of Form)().Where(Function(f) f.Modal).ToList()
                                     frm.Close()
                                     iClosed += 1
                                 Next
                             End Sub
        tmr.Start()
        Try
            action()
        Finally
            tmr.Dispose()
        End Try
        Return iClosed
    End Function
End Module
