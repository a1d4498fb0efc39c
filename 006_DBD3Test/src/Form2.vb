Imports rocketsoftware.MVSP

Public Class Form2

    Const NUMBER_CONNS As Integer = 1  'Number of connections in this pool

    Private Sub Form2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' OpenPool uses cp, so these settings must be in place before the first open.
        cp = New ConnectProperties()
        cp.HostName = "172.31.27.206"
        cp.HostPort = 9000
        cp.LicenseType = Pick.eLicenseType.eLicense3DEVL
        cp.UserName = "dbnetuser"
        cp.UserPassword = "YOUR_PASSWORD"

    End Sub

    ''' <summary>
    ''' statusCode and statusMessage are shared by every get and release call, so each call
    ''' overwrites the last values.
    ''' </summary>
    Dim statusCode As Integer = 0
    Dim statusMessage As String = ""
    Dim d3Pool As PickPool
    Dim d3Conns() As Pick
    Dim cp As ConnectProperties

    Private Sub makePoolButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles makePoolButton.Click

        If d3Pool Is Nothing Then
            d3Pool = New PickPool
            With d3Pool
                .MinCapacity = NUMBER_CONNS
                .MaxCapacity = NUMBER_CONNS
            End With
            WriteStatus("Pool created")
            makePoolButton.Text = "Destroy Pool"
        Else
            ' An open pool is closed first, so its connections go back to the server.
            If d3Pool.PoolOpen Then d3Pool.ClosePool()
            openPoolButton.Text = "Open Pool"
            d3Pool = Nothing
            WriteStatus("Pool destroyed")
            makePoolButton.Text = "Make Pool"
        End If

    End Sub

    ' Takes action on a d3Pool, made on a past button press.  Toggles open - to - close - to - open.
    Private Sub openPoolButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles openPoolButton.Click

        If d3Pool Is Nothing Then WriteStatus("Pool didn't open") : Exit Sub
        If d3Pool.PoolOpen = False Then

            ' Adjust the parameters of OpenPool() to match your implementation.
            If d3Pool.OpenPool(cp, "DBINET.DEMO", "", 1, 3) Then  ' will block until connections are made, unless you choose to implement a call using AsyncCallback()
                WriteStatus("Connection pooling " & If(d3Pool.ConnectionPoolingSupported, "is", "is NOT") & " supported")
                ' The caption changes only on success, so a failed open leaves "Open Pool" for
                ' another try.
                openPoolButton.Text = "Close Pool"
            Else
                WriteStatus("Pool didn't open")
            End If

        Else

            d3Pool.ClosePool()
            WriteStatus("Pool Closed")
            openPoolButton.Text = "Open Pool"

        End If

    End Sub

    'Attempt to acquire a connection from the d3Pool and return it to the pool.  A d3Conn may not be useable after it is returned to a d3Pool.
    Private Sub getConnButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles getConnButton.Click

        ' ReDim Preserve keeps the connections of an earlier Get; each goes back to the pool before
        ' a new one is taken in its place.
        ReDim Preserve d3Conns(NUMBER_CONNS - 1)

        For i = 0 To NUMBER_CONNS - 1
            If d3Pool IsNot Nothing AndAlso d3Conns(i) IsNot Nothing Then d3Pool.ReleaseConnection(d3Conns(i), statusCode, statusMessage)
            d3Conns(i) = New Pick
            ' AndAlso checks dbConnected only when GetConnection returned True; both must hold to
            ' report the connection as acquired.
            If d3Pool IsNot Nothing AndAlso d3Pool.GetConnection(d3Conns(i), statusCode, statusMessage) AndAlso d3Conns(i).dbConnected Then       'note that statusCode and statusMessage are also reported on events
                MessageBox.Show("Connection " & i & " acquired")
            Else
                MessageBox.Show("Connection " & i & " NOT acquired")
            End If
        Next

    End Sub

    'Attempt to release connections
    Private Sub releaseConnButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles releaseConnButton.Click
        For i = 0 To NUMBER_CONNS - 1
            If d3Pool IsNot Nothing AndAlso d3Conns IsNot Nothing AndAlso d3Pool.ReleaseConnection(d3Conns(i), statusCode, statusMessage) Then
                MessageBox.Show("Connection " & i & " released")
            Else
                MessageBox.Show("Connection " & i & " NOT released")
            End If

        Next
    End Sub

    'This function is simply for updating status information on the form
    Private Sub WriteStatus(ByVal statusText As String)
        notificationTextBox.Text = statusText

    End Sub
End Class
