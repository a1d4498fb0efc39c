Imports System.Web.HttpContext
''' <summary>
''' Maps error codes to message prefixes and throws.
''' </summary>
Public Class dbError

    'System constants used for error definition
    Public ReadOnly E_QCODE_NOT_FOUND As Long = 1001
    Public ReadOnly E_CONFIG_SECTION_NOT_FOUND As Long = 1002
    Public ReadOnly E_CONFIG_ITEM_NOT_FOUND As Long = 1003


    ''' <summary>
    ''' Always throws ApplicationException. For example, 1003 with "setup/cookiePath" gives
    ''' "Configuration parameter not found. setup/cookiePath"; an unknown code gives addMore alone.
    ''' </summary>
    Public Sub raiseErr(ByVal inCode As Long, ByVal addMore As String)
        Dim sMsg As String = ""

        Select Case inCode
            Case E_QCODE_NOT_FOUND
                sMsg = "Invalid query string parameter in url. "
            Case E_CONFIG_SECTION_NOT_FOUND
                sMsg = "Configuration section not found. "
            Case E_CONFIG_ITEM_NOT_FOUND
                sMsg = "Configuration parameter not found. "
        End Select

        Throw New ApplicationException(sMsg & addMore)
    End Sub
End Class
