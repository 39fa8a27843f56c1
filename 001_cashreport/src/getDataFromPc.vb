' Loads machine, customer and company data from the first .CDT file in D:\stk\ into public module
' fields, which ModuleSocket includes in its requests. get_inf must run before those fields are
' used. If it fails, each field keeps its earlier value or the value set before the error.
Imports System.Math

Module getDataFromPc
    Public pcName As String = Environment.MachineName
    Public macAddress As String
    Public hddName As String
    Public hddSerial As String
    Public cpuInfo As String
    Public customerCode As Double
    Public customerName As String
    Public companyCode As Double
    Public companyName As String
    Public pcNumber As Short
    Public prg As Short
    Public xnew_s As String
    Public type_prg As Short

    ''' <summary>
    ''' Fixed-length strings give the structure a constant size, which FileOpen uses as the
    ''' random-access record length.
    ''' </summary>
    Structure c_data
        <VBFixedString(250)> Public mac As String
        <VBFixedString(250)> Public hd As String
        <VBFixedString(250)> Public cpu As String
        Public prg As Double
        Public cust As Double
        Public ph As Double
        <VBFixedString(250)> Public cname As String
        <VBFixedString(250)> Public coname As String
        Public svr_cln As Short
        Public pc_no As Short
    End Structure

    Public Sub get_inf()

        Dim fileName As String
        Dim x_data As c_data
        Dim fileNumber As Integer

        ' Dir returns only the first matching file name, or an empty string when no file matches.
        fileName = Dir("D:\stk\*.CDT")

        If fileName = "" Then
            write_log("لم يتم العثور على أي ملفات في المسار المحدد.")
            Exit Sub
        End If

        x_data = New c_data()
        Try

            fileNumber = FreeFile()
            FileOpen(fileNumber, "D:\stk\" & fileName, OpenMode.Random, , OpenShare.Shared, Len(x_data))
            FileGet(fileNumber, x_data, 1)
            FileClose(fileNumber)

            macAddress = Trim(x_data.mac)
            hddName = Trim(x_data.hd)
            hddSerial = Trim(x_data.hd)
            cpuInfo = Trim(x_data.cpu)
            customerCode = x_data.cust
            customerName = Trim(x_data.cname)
            companyCode = x_data.ph
            companyName = Trim(x_data.coname)
            pcNumber = x_data.pc_no
            ' A prg value outside the Short range throws here, after all the other fields have
            ' already been assigned.
            prg = CShort(x_data.prg)

        Catch ex As Exception
            FileClose(fileNumber)
            write_log("fileData: " & ex.Message)
        End Try

    End Sub


    Public Class pass_prt
        Public pass_ As String

    End Class

    Function get_pass(ByVal xstr As String) As pass_prt

        Dim y As Integer
        Dim i As Integer
        Dim x_v As String
        Dim z_v As String

        ' Drops the first three characters; an input shorter than three characters makes the
        ' length negative, and Mid throws.
        xstr = Mid(xstr, 4, Len(xstr) - 3)
        For i = 1 To Len(Trim(xstr))
            ' NUL characters are skipped, and every other character is shifted down by one code.
            If Asc(Mid(Trim(xstr), i, 1)) <> 0 Then
                x_v = x_v & Chr(Asc(Mid(Trim(xstr), i, 1)) - 1)
            End If
        Next i

        xstr = Trim(x_v)

        z_v = ""
        For y = 1 To Len(xstr)

            ' Keeps only characters at even positions; for example, "xyzbcde" becomes "bcde", then
            ' "abcd", and finally "bd".
            If y Mod 2 = 0 Then
                z_v = z_v & Mid(xstr, y, 1)
            End If
        Next

        Return New pass_prt() With {.pass_ = z_v}

    End Function


End Module
