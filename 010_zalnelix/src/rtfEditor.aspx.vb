' Hosts a rich-text editor control on a page. On the first load it reads a key from the query
' string and fetches an XML parameter bundle stored under that key through rtfSession, or builds
' sample XML from b.rtf when the key is blank. It then fills the public content, print and
' read-only fields and loads the URL-decoded RTF into the control. The save button exports the
' control's RTF and passes it to a client-side getrtf function. Every step logs through sss, and
' errors also go to a file named by a per-request GUID.
Imports System.IO
Imports System.Web.UI
Imports System.Web.Handlers
Imports System
Imports System.Web
Imports TXTextControl.Web
Imports System.Web.UI.WebControls
Imports System.Xml
Imports System.Security.Cryptography

Public Class rtfEditor
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Taken from the query string and appended to every log line.
    ''' </summary>
    Public rtfKey As String

    ''' <summary>
    ''' These fields are overwritten from the XML bundle on first load; the flags stay as the
    ''' strings "true" or "false".
    ''' </summary>
    Public rtfContent As String = ""
    Public rtfError As String = ""
    Public printButton As String = "true"
    Public rtfReadOnly As String = "false"
    Dim errFile As String = ""

    Protected Sub Button1_Click(sender As Object, e As EventArgs)

        Dim rtfoutput As String = ""
        sss("RTF: Saving", "debug")


        Try

            TextControl1.SaveText(rtfoutput, StringStreamType.RichTextFormat)

            Dim txt As String = rtfoutput

            ' JavaScriptStringEncode escapes quotes and line breaks so the RTF fits inside the
            ' single-quoted script literal; the "getrtf" key means the block is registered only
            ' once per response.
            ScriptManager.RegisterClientScriptBlock(Me, Me.GetType(), "getrtf", "getrtf('" & HttpUtility.JavaScriptStringEncode(txt) & "');", True)

            sss("RTF: Saved...", "debug")

        Catch ex As Exception
            sss("RTF: Error in saving: " & ex.ToString, errFile)
        End Try

    End Sub


    ''' <summary>
    ''' Appends one line to ../debug/&lt;name&gt;.txt. A file already over 100000 bytes (say 100001)
    ''' gets no more lines, and any exception is swallowed so that logging can never fail the page.
    ''' </summary>
    Private Sub rtflog(intext As String, dfilename As String)

        Try

            Dim nFile As String = Server.MapPath("../debug/" & dfilename & ".txt")

            If (File.Exists(nFile)) Then
                Dim f As New System.IO.FileInfo(nFile)
                If (f.Length > 100000) Then
                    Exit Sub
                End If
            End If

            Dim sw As StreamWriter = File.AppendText(nFile)
            sw.WriteLine(intext & ".......rtfKey:" & rtfKey & "......" & Now())
            sw.Flush()
            sw.Close()
            sw.Dispose()

        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' When a file other than "debug" is given, the message is written to that file and also to
    ''' debug, so errors appear in both logs.
    ''' </summary>
    Private Sub sss(intext As String, Optional dFile As String = "debug")
        rtflog(intext, dFile)
        If dFile <> "debug" Then
            rtflog(intext, "debug")
        End If
    End Sub

    Private Sub rtfEditor_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Parameters load only on the initial request; postbacks keep the control's posted state.
        If Not IsPostBack Then

            rtfKey = Request.QueryString("rtfKey")

            ' A GUID with its dashes removed gives a 32-character file name unique to this
            ' request's error log.
            errFile = Replace(System.Guid.NewGuid().ToString(), "-", "") ' Replace is VB function

            sss(vbCrLf & vbCrLf & "RTF: Started process.", "debug")


            Dim XmlCollection As XmlDocument = New XmlDocument

            If Len(rtfKey) > 0 Then
                Dim c As New rtfSession
                sss("RTF: session created", "debug")
                Try
                    ' The stored key is read once and then deleted, so it is single-use. If the
                    ' file is missing, GetKey returns "", LoadXml throws, and the catch logs the
                    ' error and stops.
                    XmlCollection.LoadXml(c.GetKey(rtfKey))
                    c.DeleteKey(rtfKey)
                    sss("RTF: Loaded rtf parameters from:" & rtfKey, "debug")
                Catch ex As Exception
                    sss("RTF: ERROR in loading xml rtfKey.  Check permissions on keyStore folder: " & rtfKey & ".  Error was:" & ex.ToString, errFile)
                    Exit Sub
                End Try

            Else

                sss("RTF: Blank rtfKey...Loading test data", "debug")

                Dim sr As StreamReader = System.IO.File.OpenText(Server.MapPath("b.rtf"))
                Dim f As String
                ' The sample file is URL-encoded to match the stored format, because the parsing
                ' step below URL-decodes the content.
                f = HttpUtility.UrlEncode(sr.ReadToEnd())
                sr.Close()

                Dim t As String = "<rtfEditor><rtfKey>ABC</rtfKey><rtfTitle>my title</rtfTitle><rtfReadOnly>false</rtfReadOnly><printButton>true</printButton><rtfContent><![CDATA[" & f & "]]></rtfContent></rtfEditor>"

                XmlCollection.LoadXml(t)
                sss("RTF: Test data loaded", "debug")

            End If


            Try

                sss("RTF: Parsing rtf parameters", "debug")

                ' ChildNodes(0) is the CDATA section holding the encoded RTF. A missing node
                ' raises an exception, which is logged before the method exits.
                rtfContent = HttpUtility.UrlDecode(XmlCollection.SelectSingleNode("//rtfContent").ChildNodes(0).InnerText)
                printButton = XmlCollection.SelectSingleNode("//printButton").InnerText
                rtfReadOnly = XmlCollection.SelectSingleNode("//rtfReadOnly").InnerText
                sss("RTF: Length of content is " & Len(rtfContent) & ". printButton:" & printButton & ". rtfReadOnly:" & rtfReadOnly, "debug")

            Catch ex As Exception
                sss("RTF ERROR in reading rtf parameters: " & rtfKey & ".  Error was:" & ex.ToString, errFile)
                Exit Sub
            End Try

            Try

                sss("RTF: Loading control", "debug")

                ' Fixed to en-AU regardless of the browser's language.
                TextControl1.Culture = System.Globalization.CultureInfo.GetCultureInfo("en-AU")
                TextControl1.UICulture = System.Globalization.CultureInfo.GetCultureInfo("en-AU")

                TextControl1.LoadTextAsync(rtfContent, StringStreamType.RichTextFormat)

                sss("RTF: Control Loaded", "debug")
            Catch ex As Exception
                sss("RTF ERROR in loading TX Control: " & rtfKey & ".  Error was:" & ex.ToString, errFile)

            End Try

        End If

    End Sub


End Class
