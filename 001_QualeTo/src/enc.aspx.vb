' Switches the admin configuration file between plain and AES-encrypted form, using the key from
' dbConfig.GetGlobalKey. Page_Load only inspects which file exists and labels the button. The
' click handler does the conversion: db.config is encrypted into dbEnc.config, or, when db.config
' is missing, dbEnc.config is decrypted into db.config. The source file is then renamed with a
' GUID suffix before the converted text is written.
Imports System.Web.UI
Imports System.Web.UI.WebControls

Public Class enc
    Inherits System.Web.UI.Page

    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        If Not Page.IsPostBack Then
            Dim configPath As String = Server.MapPath("~/admin/db.config")
            Dim sKey As String
            Dim db As dbConfig
            Dim plainFilePath As String = Server.MapPath("~/admin/dbEnc.config")
            Dim encdec As New encdec

            db = New dbConfig
            sKey = db.GetGlobalKey

            Dim sEncrypted As String = ""
            Dim sDecoded As String = ""
            ' Uses non-short-circuit And, so both files are checked, and the button is hidden only
            ' when neither exists.
            If System.IO.File.Exists(configPath) = False And System.IO.File.Exists(plainFilePath) = False Then
                messages.InnerHtml = "No config file found in your admin folder.  One of the files (db.config or dbEnc.config) must exist"
                cxButton.Visible = False
            Else
                cxButton.Visible = True
                ' When both files exist, db.config takes precedence, so the page offers
                ' encryption.
                If System.IO.File.Exists(configPath) = True Then
                    messages.InnerHtml = "admin/db.config file will be encrypted to generate admin/dbEnc.config"
                    cxButton.Text = "Encrypt"
                Else
                    messages.InnerHtml = "admin/dbEnc.config will be decrypted to generate admin/db.config"
                    cxButton.Text = "Decrypt"
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Checks for the files again on click, because they may have changed since the page was
    ''' rendered.
    ''' </summary>
    Private Sub cxButton_Click(sender As Object, e As EventArgs) Handles cxButton.Click
        Dim configPath As String = Server.MapPath("~/admin/db.config")
        Dim sKey As String
        Dim db As dbConfig
        Dim plainFilePath As String = Server.MapPath("~/admin/dbEnc.config")
        Dim encdec As New encdec
        db = New dbConfig
        sKey = db.GetGlobalKey

        Dim sConverted As String = ""
        If System.IO.File.Exists(configPath) = False And System.IO.File.Exists(plainFilePath) = False Then
            messages.InnerHtml = "No config file found in your admin folder.  One of the files (db.config or dbEnc.config) must exist"
            cxButton.Visible = False
        Else
            cxButton.Visible = True
            Dim thisMess As String = "Your current configuration file is now in PLAIN text."
            Dim thisFileContents As String = ""
            ' The decrypt branch swaps the paths, so after either branch configPath is always the
            ' source and plainFilePath is always the target, despite its name.
            If Not System.IO.File.Exists(configPath) = True Then
                configPath = Server.MapPath("~/admin/dbEnc.config")
                plainFilePath = Server.MapPath("~/admin/db.config")
                thisFileContents = IO.File.ReadAllText(configPath)
                sConverted = encdec.AES_Decrypt(thisFileContents, sKey)
            Else
                thisFileContents = IO.File.ReadAllText(configPath)
                sConverted = encdec.AES_Encrypt(thisFileContents, sKey)
                thisMess = "Your current configuration file is now ENCRYPTED."
            End If

            ' Removing the dashes gives a name such as db.config_ followed by 32 hex digits, so
            ' each backup name is distinct. Moving the source first leaves no file at its original
            ' name, and WriteAllText replaces any existing target.
            Dim backupGuid As Guid = Guid.NewGuid()
            Dim sBackupGuid As String = backupGuid.ToString()
            IO.File.Move(configPath, configPath & "_" & Replace(sBackupGuid, "-", ""))
            IO.File.WriteAllText(plainFilePath, sConverted)
            messages.InnerHtml = "The existing file has been saved as:<br /><br />" & configPath & "_" & Replace(sBackupGuid, "-", "") & "<br /><br />Please move this file to a secure location manually.<br /><hr /><br />" & thisMess
            ' Hiding the button prevents a second conversion from this render, which would reverse
            ' the one just made.
            cxButton.Visible = False
        End If
    End Sub

End Class
