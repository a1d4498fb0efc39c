' Stand-in for the TX Text Control web editor (TXTextControl.Web), which cannot be had here.
' A plain stand-in: the control holds the document text and renders it in a textarea; what the
' browser posts back becomes the text again.
Imports System.Web.UI

Namespace TXTextControl.Web

    Public Enum StringStreamType
        RichTextFormat
    End Enum

    Public Class TextControl
        Inherits WebControls.WebControl
        Implements IPostBackDataHandler

        Private docText As String = ""

        Public Property Culture As Globalization.CultureInfo
        Public Property UICulture As Globalization.CultureInfo

        Public Function LoadTextAsync(ByVal text As String, ByVal type As StringStreamType) As Threading.Tasks.Task
            docText = text
            Return Threading.Tasks.Task.FromResult(True)
        End Function

        Public Sub SaveText(ByRef text As String, ByVal type As StringStreamType)
            text = docText
        End Sub

        Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
            writer.AddAttribute(HtmlTextWriterAttribute.Id, ClientID)
            writer.AddAttribute(HtmlTextWriterAttribute.Name, UniqueID)
            writer.RenderBeginTag(HtmlTextWriterTag.Textarea)
            writer.WriteEncodedText(docText)
            writer.RenderEndTag()
        End Sub

        Public Function LoadPostData(ByVal postDataKey As String, ByVal postCollection As Specialized.NameValueCollection) As Boolean Implements IPostBackDataHandler.LoadPostData
            docText = postCollection(postDataKey)
            Return False
        End Function

        Public Sub RaisePostDataChangedEvent() Implements IPostBackDataHandler.RaisePostDataChangedEvent
        End Sub
    End Class

End Namespace
