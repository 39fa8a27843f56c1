' Reads the twenty-six valN amount and valNN label columns of the current recordset row, and
' returns only the entries that differ from the previous call. The previous snapshot is kept in
' module state, so the first call returns all twenty-six entries and each later call compares
' against the call before it.
Imports ADODB

Public Class FieldData
    Public Property Key As String
    Public Property Value As Decimal
    Public Property Name As String
End Class

Module ModuleFieldProcessor
    ''' <summary>
    ''' This snapshot is replaced as a whole on every call and is shared by all callers, so calls
    ''' made with different recordsets are compared against each other.
    ''' </summary>
    Dim lastFields As New Dictionary(Of String, FieldData)()

    Public Function GetChangedFields(xr1 As Recordset) As List(Of FieldData)
        Dim currentFields As New Dictionary(Of String, FieldData)()
        For i As Integer = 1 To 26
            Dim keyName = "val" & i
            Dim keyNameVal = keyName & "N"
            Dim valValue As Decimal = 0
            Dim valName As String = String.Empty

            Try
                Dim field = xr1.Fields(keyName)
                If field IsNot Nothing AndAlso field.Value IsNot Nothing Then
                    ' A missing column, a null value or an unparsable value leaves the amount at 0
                    ' and the label empty.
                    Decimal.TryParse(field.Value.ToString(), valValue)
                End If
            Catch
            End Try

            Try
                Dim fieldName = xr1.Fields(keyNameVal)
                If fieldName IsNot Nothing AndAlso fieldName.Value IsNot Nothing Then
                    valName = fieldName.Value.ToString()
                End If
            Catch
            End Try

            currentFields(keyName) = New FieldData() With {
            .Key = keyName,
            .Value = valValue,
            .Name = valName
        }
        Next

        Dim changed As New List(Of FieldData)()

        For Each kvp As KeyValuePair(Of String, FieldData) In currentFields
            Dim key = kvp.Key
            Dim newField = kvp.Value

            If Not lastFields.ContainsKey(key) Then
                changed.Add(newField)
            Else
                Dim oldField = lastFields(key)
                ' A change in either the amount or the label counts.
                If oldField.Value <> newField.Value OrElse oldField.Name <> newField.Name Then
                    changed.Add(newField)
                End If
            End If
        Next

        lastFields = currentFields
        Return changed
    End Function
End Module
