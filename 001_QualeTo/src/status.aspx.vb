' Renders a runtime status page as HTML into dstat. It shows the IIS app pool ID and a table with
' one row per connection held in Application("cons"), each row produced by the connection itself.
' It then lists each IP key in Application("ipList"), marking blocked entries.
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Collections.Generic

Public Class status
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        Dim aHead As String = "</td><td class='shead'>"
        Dim tabHead() As String = {"ID", "channelStatus", "loginHostType", "loginHost", "loginAccount", "loginUser", "free", "lastHitDuration", "avgHitDuration", "hitCount"}
        Dim sResult, tab As String
        ' Joining with aHead places each name in its own header cell, for example ID</td><td
        ' class='shead'>channelStatus.
        tab = "<tr><td class='shead'>" & Join(tabHead, aHead) & "</td></tr>"
        Try
            ' Any exception, including a missing "cons" entry, replaces the whole table, header
            ' row included, with a single message row.
            For Each conn As dbConnection In CType(Application("cons"), IEnumerable)
                tab = tab & conn.GetStatusRow()
            Next
        Catch ex As Exception
            tab = "<tr><td>GalbeZa Pooler is not being used</td></tr>"
        End Try
        sResult = "<h1>&nbsp;</h1><h3>IP List</h3><table>"
        If Not IsNothing(Application("ipList")) Then
            ' ipList is accessed late-bound, so it must expose Keys, and each item must have a
            ' blocked member.
            For Each k As String In Application("ipList").Keys
                Dim ipBlocked As String = "&nbsp;"
                If Application("ipList")(k).blocked Then
                    ipBlocked = "Intrusion Detected"
                End If
                sResult = sResult & "<tr><td>" & k & "</td><td>" & ipBlocked & "</td></tr>"
            Next
            sResult = sResult & "</table>"
        End If
        dstat.InnerHtml = "<table><tr><td>IIS App Pool:</td><td>" & System.Environment.GetEnvironmentVariable("APP_POOL_ID", EnvironmentVariableTarget.Process) & "</td></tr></table>" &
                            "<table border='1'>" & tab & "</table>" & sResult
    End Sub
End Class
