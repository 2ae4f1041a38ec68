''' <summary>
''' Each call returns a new, closed connection. The till's database and the protocol database that
''' LogWrite writes lie in the data folder beside config.ini.
''' </summary>
Public Class DBHelper
    Public Shared Function GetConnection() As OleDb.OleDbConnection
        Return New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\data\kasse.mdb")
    End Function

    Public Shared Function GetConnectionProtokoll() As OleDb.OleDbConnection
        Return New OleDb.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & Application.StartupPath & "\data\protokoll.mdb")
    End Function
End Class
