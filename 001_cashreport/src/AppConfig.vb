''' <summary>
''' Shape of config.json; intervalMs is the polling interval in milliseconds.
''' </summary>
Public Class AppConfig
    Public Property intervalMs As Integer
End Class
