Imports System.Web
Imports System.Web.Services
Imports System.IO
Imports System.Xml

''' <summary>
''' Answers polling requests. It returns 1 for getpdfsize, the setup section XML for getsetup, and
''' otherwise the progress state of the PDF at the virtual path p.
''' </summary>
Public Class isready : Implements System.Web.IHttpHandler


    Private oSetup As New dbConfig
    Private oLog As New dbLogs
    Private sTime As Object

    Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        context.Response.ContentType = "text/plain"

        Dim sgetProcessSize As String = context.Request.QueryString("getpdfsize")
        ' Response.End stops the request here, so later branches do not write to the response.
        If Len(sgetProcessSize) > 0 Then
            Dim iReplay As Object = getPDFprocessSize()
            context.Response.Write(iReplay.ToString)
            context.Response.End()
        End If
        Dim sGetSetup As String = context.Request.QueryString("getsetup")
        If Len(sGetSetup) > 0 Then
            Dim sReturn As String = ""
            Dim xSetupNode As XmlNode = getSetupNode()
            If Not IsNothing(xSetupNode) Then
                sReturn = xSetupNode.OuterXml
            End If
            context.Response.Write(sReturn)
            context.Response.End()
        End If


        Dim sPath As String = context.Request.QueryString("p")
        ' MapPath turns the virtual path into a physical path on the server.
        Dim drive As String = context.Server.MapPath(sPath)


        Dim returnString As String = isFileReady(drive)
        context.Response.Write(returnString)

    End Sub
    Private Function getPDFprocessSize()
        Return 1
    End Function
    Private Function getSetupNode() As XmlNode
        Try
            Dim ds As New dbConfig
            ds.selectPath = "//setup"
            Dim nd As XmlNode = ds.GetSection()
            Return nd
        Catch ex As Exception


        End Try


        Return Nothing
    End Function
    Private Function isFileReady(ByVal infile) As String
        Dim sfileName As String = Replace(infile, ".pdf", ".progress", , , vbTextCompare)
        sfileName = Replace(sfileName, "uploads" & Path.DirectorySeparatorChar, "uplprogress" & Path.DirectorySeparatorChar, , , vbTextCompare)
        Dim sreturn As String = ""
        Try

            If System.IO.File.Exists(sfileName) Then
                sreturn = System.IO.File.ReadAllText(sfileName)
                Dim sstrings = Split(sreturn, "/")
                ' Expects three slash-separated parts. "5/5/1000" becomes OK, while "3/10/1000" is
                ' returned as it is. Non-numeric parts make the comparison throw, which gives
                ' CONTINUE.
                If UBound(sstrings) = 2 Then
                    Dim sa As String = sstrings(0)
                    Dim sb As String = sstrings(1)
                    If sa > 0 And sb > 0 Then
                        If sstrings(0) = sstrings(1) Then
                            sreturn = "OK"

                        End If
                    End If
                End If
            Else
                ' With no progress file yet, a placeholder of 1/100/1000 is returned.
                sreturn = "1/100/1000"
            End If
        Catch ex As Exception
            sreturn = "CONTINUE"
        End Try


        ' If the PDF itself exists, that overrides any progress result.
        If System.IO.File.Exists(infile) = True Then
            sreturn = "OK"
        End If

        If sreturn = "OK" Then
            Try
                ' The open fails while another process still holds the file for writing, and the
                ' status then drops back to 98/100/1000.
                Using fstream As New FileStream(infile, FileMode.Open)
                    'lock so file not tampered with
                End Using
            Catch
                sreturn = "98/100/1000"
            End Try
        End If
        ' The extension check stops the PDF itself from being deleted when the path had no .pdf to
        ' replace.
        If (sreturn = "FAILED" Or sreturn = "OK") And LCase(Path.GetExtension(sfileName)) = ".progress" Then
            RobustDeleteFile(sfileName)
        End If
        Return sreturn
    End Function
    ''' <summary>
    ''' False makes ASP.NET create a new handler for each request, so the dbConfig and dbLogs fields
    ''' are not shared between requests.
    ''' </summary>
    ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Makes up to three delete attempts and sleeps 500 ms after each failure. It returns True once
    ''' the file is deleted or is already missing, and False after three failures.
    ''' </summary>
    Private Function RobustDeleteFile(ByVal srcFile As String) As Boolean
        If Not (System.IO.File.Exists(srcFile)) Then Return True

        Dim ok As Boolean = False

        Dim tries As Integer = 3

        Dim sMessage As String = ""
        While (Not ok And (tries > 0))
            tries -= 1

            Try
                System.IO.File.Delete(srcFile)
                ok = True
            Catch ex As Exception
                sMessage = ex.Message
                System.Threading.Thread.Sleep(500)
            End Try
        End While

        Return ok
    End Function


    ''' <summary>
    ''' Sets the config path to //setup on first use, then reads sKey from it. It returns
    ''' defaultReturn if the lookup throws.
    ''' </summary>
    Protected Friend Function setup(ByVal sKey As String, Optional ByVal bTest As Boolean = False, Optional ByVal defaultReturn As String = "") As String
        If Len(oSetup.selectPath) = 0 Then oSetup.selectPath = "//setup"
        Try
            Return oSetup.GetValue(sKey, bTest)
        Catch
            Return defaultReturn
        End Try

    End Function
End Class
