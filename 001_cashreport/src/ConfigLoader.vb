Imports Newtonsoft.Json
Imports System.IO

Module ConfigLoader
    Public Function GetIntervalMs() As Integer
        Return LoadConfig().intervalMs
    End Function

    Public Function LoadConfig() As AppConfig
        Dim dir As String = "D:\stk\"
        Dim configPath As String = Path.Combine(dir, "config.json")

        ' إنشاء المجلد إذا لم يوجد
        If Not Directory.Exists(dir) Then
            Directory.CreateDirectory(dir)
        End If

        ' إذا لم يكن الملف موجودًا، نكتب ملف افتراضي
        If Not File.Exists(configPath) Then
            Dim defaultConfig As New AppConfig()
            defaultConfig.intervalMs = 120000
            defaultConfig.serverUrl = "https://socket-server.example/"
            File.WriteAllText(configPath, JsonConvert.SerializeObject(defaultConfig))
        End If

        ' قراءة وتحويل JSON إلى كائن
        Dim json As String = File.ReadAllText(configPath)
        ' An empty file or the text null deserializes to Nothing, and the callers then throw.
        Dim config As AppConfig = JsonConvert.DeserializeObject(Of AppConfig)(json)

        Return config
    End Function
End Module
