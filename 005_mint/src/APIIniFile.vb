Imports System.Runtime.InteropServices
Class APIIniFile
    'NOTE: The APIIniFile class is used to access ini type files
    <DllImport("kernel32.dll", EntryPoint:="WritePrivateProfileString", SetLastError:=True)>
    Private Shared Function WritePrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpString As String, ByVal lpFileName As String) As Boolean
    End Function

    <DllImport("kernel32.dll", EntryPoint:="GetPrivateProfileString", SetLastError:=True)>
    Private Shared Function GetPrivateProfileString(ByVal lpAppName As String, ByVal lpKeyName As String, ByVal lpDefault As String, ByVal lpReturnedString As String, ByVal nSize As Integer, ByVal lpFileName As String) As Integer
    End Function

    Friend Function WriteTo(ByRef iniFileName As String, ByVal sSection As String, ByVal sItem As String, ByRef sText As String) As Boolean
        'NOTE: Returns True or False if successful
        On Error GoTo ErrorHandler
        Dim ii As Short = WritePrivateProfileString(sSection, sItem, sText, iniFileName)
        Return True
ErrorHandler:
        Return False
    End Function

    Friend Function ReadFrom(ByRef iniFileName As String, ByVal sSection As String, ByVal sItem As String, Optional ByVal sDefault As String = "") As String
        Dim ii As Short
        Dim sTempBfr As String
        sTempBfr = New String(Chr(0), 500)
        ii = GetPrivateProfileString(sSection, sItem, sDefault, sTempBfr, CType(Len(sTempBfr), Integer), iniFileName)
        sTempBfr = Left(sTempBfr, ii)
        Return sTempBfr
    End Function
End Class
