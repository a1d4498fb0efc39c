' Sends a test email from values posted by the page form and reports the result. On a request with
' any posted fields, Page_Load stores the from, to, sender, CC and BCC values and passes them to
' SendMail, which fills a DBMail object and returns its send result. On a request without a form,
' the from and to values are prefilled from the adminEmail setup entry. The values stay in public
' fields after Page_Load finishes.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class emailTest
    Inherits System.Web.UI.Page
    Public sResult As String = "Ready.."
    Public myFromVal As String = ""
    Public myToVal As String = ""
    Public mySenderVal As String = ""
    Public myCCVal As String = ""
    Public myBCCVal As String = ""
    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' Any posted field at all is treated as a send request; a plain first visit goes to the
        ' Else branch instead.
        If Request.Form.Count > 0 Then
            myFromVal = Request.Form("tfrom")
            myToVal = Request.Form("tto")
            mySenderVal = Request.Form("msgsender")
            myCCVal = Request.Form("CC")
            myBCCVal = Request.Form("BCC")
            Dim sRes As String = ""
            sRes = SendMail(myFromVal, mySenderVal, myToVal, myCCVal, myBCCVal)
            ' Appending the current long time makes repeated sends show different text, even when
            ' the result message is the same.
            sResult = sRes + "..." + FormatDateTime(Now, DateFormat.LongTime)
        Else
            Dim db As dbConfig = New dbConfig
            myFromVal = db.Setup("adminEmail", "admin@placeholder.example")
            ' From and to both read the same adminEmail setting, so a first visit sends to the
            ' sender's own address.
            myToVal = db.Setup("adminEmail", "admin@placeholder.example")

            sResult = "Ready.."
        End If
    End Sub
    Protected Function SendMail(ByVal thisFrom As String, thisSender As String, ByVal thisTo As String, thisCC As String, thisBCC As String) As String
        Dim mySend As DBMail
        Dim myMessage As String = "<div style='color:red'>Test message..</div>"
        ' The body is the inline red test message unless documents/test.html exists, in which case
        ' that file's content replaces it.
        If IO.File.Exists(Server.MapPath("~/documents/test.html")) Then
            Dim myDoc As New DBFile
            myDoc.filePath = Server.MapPath("~/documents/test.html")
            myDoc.ReadFromFile()
            myMessage = myDoc.fileContent

        End If
        ' A failing DBMail constructor returns a configuration message instead of throwing, and it
        ' does so before any mail field is set.
        Try
            mySend = New DBMail
        Catch ex As Exception
            Dim sb As String = "Can't send email due to configuration error.  Please check the 'setup' node of your db.config file."
            Return sb
        End Try
        mySend.eLog = True
        mySend.eFrom = thisFrom
        mySend.eSender = thisSender
        mySend.eTo = thisTo
        mySend.eCc = thisCC
        mySend.eBcc = thisBCC

        mySend.eSubject = "Test Subject"
        mySend.eMessage = myMessage
        mySend.SendMail()

        Return mySend.eSendResult
    End Function
End Class
