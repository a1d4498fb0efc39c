''' <summary>
''' On load, a post with a non-empty testdata field gets 20,000 "C" characters back; any other
''' request gets the server time and runtime version.
''' </summary>
Public Class test
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim s As String
        s = New String("C"c, 20000)

        If Len(Request.Form("testdata")) > 0 Then
            Response.Write("RETURNED:  " & s)
        Else
            Response.Write("TIME IS:" & Now & " ASP.NET:" & System.Environment.Version.ToString)
        End If
    End Sub

End Class
