Imports System
Imports System.IO
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports QRCoder
Imports System.Drawing.Imaging
Imports System.Web.UI.HtmlControls


Public Class dbRecycle

    ''' <summary>
    ''' Updating web.config's write time makes ASP.NET restart the application; errors are
    ''' swallowed.
    ''' </summary>
    Public Sub RecylePool()

        Try

            Dim physicalPath As String = Path.Combine(HttpContext.Current.Request.PhysicalApplicationPath, "web.config")

            File.SetLastWriteTimeUtc(physicalPath, DateTime.UtcNow)

        Catch ex As Exception

        End Try


    End Sub


End Class
