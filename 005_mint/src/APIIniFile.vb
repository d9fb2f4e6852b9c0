Imports System.Runtime.InteropServices
''' <summary>
''' Wraps the kernel32 profile-string functions so that callers can write or read one key in a named
''' section of an INI file, given the file's path.
''' </summary>
Class APIIniFile
    'NOTE: The APIIniFile class is used to access ini type files
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function

    ''' <summary>
    ''' GetPrivateProfileString copies the value, or lpDefault when the key is absent, into the
    ''' buffer and returns the number of characters copied, not counting the terminator.
    ''' </summary>
    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)>
    Private Shared Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As System.Text.StringBuilder, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    ''' <summary>
    ''' Returns True only when the API reports success; any exception raised by the call jumps to
    ''' ErrorHandler and yields False.
    ''' </summary>
    Friend Function WriteTo(ByRef iniFileName As String, ByVal sSection As String, ByVal sItem As String, ByRef sText As String) As Boolean
        'NOTE: Returns True or False if successful
        On Error GoTo ErrorHandler
        ' The API's Boolean result converts to -1 or 0, so the nonzero test maps it straight back.
        Dim ii As Short = WritePrivateProfileString(sSection, sItem, sText, iniFileName)
        Return ii <> 0
ErrorHandler:
        Return False
    End Function

    Friend Function ReadFrom(ByRef iniFileName As String, ByVal sSection As String, ByVal sItem As String, Optional ByVal sDefault As String = "") As String
        Dim ii As Short
        Dim sTempBfr As New System.Text.StringBuilder(500)
        ii = GetPrivateProfileString(sSection, sItem, sDefault, sTempBfr, sTempBfr.Capacity, iniFileName)
        Return Left(sTempBfr.ToString, ii)
    End Function
End Class
