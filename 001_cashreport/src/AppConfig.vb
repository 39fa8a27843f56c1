''' <summary>
''' Shape of config.json; intervalMs is the polling interval in milliseconds, serverUrl the report
''' server, and the rest the database settings that Module1 holds.
''' </summary>
Public Class AppConfig
    Public Property intervalMs As Integer
    Public Property serverUrl As String
    Public Property xip As String
    Public Property xsqlserver As String
    Public Property xsqldata As String
    Public Property xpass_net As String
End Class
