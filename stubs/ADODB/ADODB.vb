' Stand-in for the ADODB library (COM, not to be had here), with only the members that
' cashreport calls. It hands on to MySqlConnector; MariaDB stands in for the customer's SQL Server.
Imports MySqlConnector

Public Class Connection
    Friend Conn As MySqlConnection

    ''' <summary>
    ''' Takes the SQL Server connection string that cashreport builds, dropping Provider and the
    ''' \instance of Data Source; MySqlConnector reads the other keys as they are.
    ''' </summary>
    Public Sub Open(ConnectionString As String)
        Dim builder As New Data.Common.DbConnectionStringBuilder() With {.ConnectionString = ConnectionString}
        builder.Remove("Provider")
        builder("Data Source") = Split(builder("Data Source"), "\")(0)
        Conn = New MySqlConnection(builder.ConnectionString)
        Conn.Open()
    End Sub
End Class

Public Class Field
    Public Property Value As Object
End Class

Public Class Recordset
    Private rows As New Data.DataTable()
    Private position As Integer

    Public Sub Open(Source As String, ActiveConnection As Connection)
        Using reader = New MySqlCommand(Source, ActiveConnection.Conn).ExecuteReader()
            rows.Load(reader)
        End Using
        position = 0
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return position >= rows.Rows.Count
        End Get
    End Property

    Public Sub MoveNext()
        position += 1
    End Sub

    ''' <summary>DBNull for NULL; a column the query did not return throws.</summary>
    Public ReadOnly Property Fields(Name As String) As Field
        Get
            Return New Field() With {.Value = rows.Rows(position)(Name)}
        End Get
    End Property

    Public Sub Close()
        rows = New Data.DataTable()
    End Sub
End Class
