' Declares Win32 calls that read the Windows and system directories and change the system locale's
' short date format, plus module-level fields, including an ADODB connection, that code across the
' program can share.
Imports System.Net.Mail
Imports System.Text
Imports System.Security.Cryptography.X509Certificates

Imports Newtonsoft.Json
Imports SocketIoLibrary
Imports System.Net.Sockets

Partial Module Module1
    ''' <summary>
    ''' Fills the StringBuilder, which needs a capacity of at least nSize, with the Windows
    ''' directory path and returns its length, or zero on failure.
    ''' </summary>
    Private Declare Function GetWindowsDirectory Lib "kernel32.dll" Alias "GetWindowsDirectoryA" (ByVal lpBuffer As System.Text.StringBuilder, ByVal nSize As Integer) As Integer
    Declare Function GetSystemDirectory Lib "kernel32" Alias "GetSystemDirectoryA" (ByVal lpBuffer As String, ByVal nSize As Long) As Long
    Declare Function SetLocaleInfo Lib "kernel32" Alias "SetLocaleInfoA" (ByVal Locale As Integer, ByVal LCType As Integer, ByVal lpLCData As String) As Boolean
    Declare Function GetSystemDefaultLCID Lib "kernel32" () As Int32

    Public SysdirN As String
    ''' <summary>
    ''' Win32 LCType value for the short date pattern, passed to SetLocaleInfo.
    ''' </summary>
    Public Const LOCALE_SSHORTDATE As Short = 31



    Public db As ADODB.Connection
    Public xsqldata As String
    Public xip As String
    Public xsqlserver As String
    Public xpass_net As String
    Public xdrive As Integer
    Public Const xfs As String = "TmKOK"
    Public code_cash As Integer
    Public name_cash As String
    ''' <summary>
    ''' Private fields are visible to every part of this partial module, but not outside it.
    ''' </summary>
    Private aTimer As System.Timers.Timer
    Public x As Integer
    Public xdate1 As String
    Public xdate2 As String
    Public xst_c As Integer
    Public xmach_no As Integer
    Public xcocode As String
    Public fcust As Integer
    Private intervalMs As Integer
End Module
