Imports System
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Data.SqlClient
Imports System.Net.Mail
Imports System.Web.RegularExpressions

''' <summary>
''' The page holds no logic of its own: it forwards its Load and Error events to a dbSystem
''' instance.
''' </summary>
Public Class calmezo
    Inherits System.Web.UI.Page


    Dim m_oSystem As New dbSystem

    Private Sub Page_Error(sender As Object, e As EventArgs) Handles Me.[Error]
        ' The handler passes Nothing rather than the page's exception.
        Call m_oSystem.PageError(Nothing)
    End Sub

    Protected Sub Page_Load(sender As Object, e As EventArgs) Handles Me.Load


        Call m_oSystem.PageLoad()

    End Sub


End Class
