''' <summary>
''' An empty class that declares no members or behaviour of its own.
''' </summary>
Friend Class Form1

End Class
