' Stand-in for rocketsoftware.MVSP, the D3 database client, which cannot be had here.
' A plain stand-in: it opens no network connection; the pool only keeps its count of
' connections (capacity, open or closed, handed out and returned) in memory.
Namespace rocketsoftware.MVSP

    Public Class ConnectProperties
        Public Property HostName As String = ""
        Public Property HostPort As Integer
        Public Property LicenseType As Pick.eLicenseType
        Public Property UserName As String = ""
        Public Property UserPassword As String = ""
    End Class

    Public Class Pick
        Public Enum eLicenseType
            eLicense3DEVL
        End Enum

        Public Property dbConnected As Boolean

        Public Sub CloseConnection()
            dbConnected = False
        End Sub
    End Class

    Public Class PickPool
        Private handedOut As Integer

        Public Property MinCapacity As Integer
        Public Property MaxCapacity As Integer
        Public ReadOnly Property PoolOpen As Boolean
        Public ReadOnly Property ConnectionPoolingSupported As Boolean = True

        Public Function OpenPool(cp As ConnectProperties, account As String, accountPassword As String, connectAttempts As Integer, timeoutSeconds As Integer) As Boolean
            _PoolOpen = cp IsNot Nothing AndAlso cp.HostName <> "" AndAlso cp.UserName <> "" AndAlso account <> "" AndAlso MaxCapacity >= MinCapacity AndAlso MaxCapacity > 0
            handedOut = 0
            Return _PoolOpen
        End Function

        Public Sub ClosePool()
            _PoolOpen = False
            handedOut = 0
        End Sub

        Public Function GetConnection(ByRef conn As Pick, ByRef statusCode As Integer, ByRef statusMessage As String) As Boolean
            If Not _PoolOpen Then
                statusCode = 1 : statusMessage = "Pool is not open"
            ElseIf handedOut >= MaxCapacity Then
                statusCode = 2 : statusMessage = "No free connection in the pool"
            Else
                handedOut += 1
                conn.dbConnected = True
                statusCode = 0 : statusMessage = ""
                Return True
            End If
            Return False
        End Function

        Public Function ReleaseConnection(ByRef conn As Pick, ByRef statusCode As Integer, ByRef statusMessage As String) As Boolean
            If Not _PoolOpen OrElse conn Is Nothing OrElse Not conn.dbConnected Then
                statusCode = 3 : statusMessage = "Connection does not belong to the pool"
                Return False
            End If
            handedOut -= 1
            conn.dbConnected = False
            statusCode = 0 : statusMessage = ""
            Return True
        End Function
    End Class

End Namespace
