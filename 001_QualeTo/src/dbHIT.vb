' Carries per-request values as public string fields and turns them into and out of a flat XML
' string by reflection. ToString writes every public instance field as a CDATA element under <d>,
' and FromXML reads each one back by field name, so adding a field changes both sides at once. A
' second store, dbVariables, holds named values as an XML document with root <s>, kept as base64
' of its ASCII bytes; setVariable builds or extends that document and getVariable reads from it.
Imports System.Web
Imports System
Imports System.Text
Imports System.Xml
Imports System.Xml.Serialization
Imports System.Reflection

<Serializable()>
Public Class dbHIT
    Public userIP As String = ""
    Public userExtIP As String = ""
    Public loginHost As String = ""
    Public loginHostType As String = ""
    Public loginAccount As String = ""
    Public loginUser As String = ""
    Public loginPassword As String = ""
    Public loginPublicUser As String = ""
    Public allowDomainNamesInLoginNames As String = ""
    Public convertLoginNamesToLowercase As String = ""
    Public timeFormat As String = ""
    Public shortDateFormat As String = ""
    Public qcode As String = ""
    Public qstring As String = ""
    Public browserInfo As String = ""
    Public logon As String = ""
    Public webserver As String = ""
    Public baAction As String = ""
    Public screenRoot As String = ""
    Public IDBrowser As String = ""
    Public IDSession As String = ""
    Public IDWindow As String = ""
    Public IDHit As String = ""
    Public dbVersion As String = ""
    Public dbVariables As String = ""
    ''' <summary>
    ''' The only field that does not start empty, so a response time reads as 0 before anything sets
    ''' it.
    ''' </summary>
    Public dbResponseTime As String = "0"
    Public hitTime As String = ""
    Public hitURL As String = ""
    Public pooler As String = ""
    Public IDApp As String = ""
    Public DBHitKey As String = ""
    Public DBreq As String = ""
    Public IDBCnt As String = ""
    Public IDPrevWindow As String = ""
    Public IDWindowOld As String = ""
    Public loginDisplay As String = ""
    Public IDTab As String = ""
    Public connectionID As String = ""

    ''' <summary>
    ''' Writes a &lt;d&gt; root with one element per field, each value in CDATA, e.g.
    ''' &lt;d&gt;&lt;userIP&gt;&lt;![CDATA[]]&gt;&lt;/userIP&gt;...&lt;/d&gt;. A "]]&gt;" in a value is split
    ''' over two CDATA sections.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim strHIT As New StringBuilder
        strHIT.Append("<d>")
        Dim f As FieldInfo
        ' Only public instance fields are written, so private or shared members stay out of the
        ' XML and out of FromXML.
        For Each f In Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public)
            strHIT.Append("<")
            strHIT.Append(f.Name)
            strHIT.Append("><![CDATA[")
            ' Every field starts as a string, so GetValue returns a value unless code assigns
            ' Nothing, which would throw here.
            strHIT.Append(Replace(f.GetValue(Me).ToString, "]]>", "]]]]><![CDATA[>"))
            strHIT.Append("]]></")
            strHIT.Append(f.Name)
            strHIT.Append(">")
        Next
        strHIT.Append("</d>")
        Return strHIT.ToString
    End Function

    Public Sub FromXML(inxml As XmlDocument)
        Dim f As FieldInfo
        For Each f In Me.GetType.GetFields(BindingFlags.Instance Or BindingFlags.Public)
            ' Every public field must appear as an element; a missing one throws. Its text is
            ' that of all its CDATA sections. "//" takes the first match at any depth.
            f.SetValue(Me, inxml.SelectSingleNode("//" & f.Name).InnerText)
        Next

    End Sub
    Public Function getVariable(sVarName As String) As String
        Dim doc As New XmlDocument
        Dim sVarValue As String = ""
        ' An empty dbVariables decodes to an empty string, so no XML is loaded and the result
        ' stays empty; bytes are read as ASCII to match what setVariable writes.
        Dim sXML As String = (New System.Text.ASCIIEncoding).GetString(Convert.FromBase64String(dbVariables))
        If Len(sXML) > 0 Then
            doc.LoadXml(sXML)
            ' Reads the element's first child, the CDATA section that setVariable creates; for
            ' example, after setVariable("a", "1"), getVariable("a") returns "1".
            If Not IsNothing(doc.SelectSingleNode("//" + sVarName)) Then sVarValue = doc.SelectSingleNode("//" + sVarName).FirstChild.InnerText
        End If
            getVariable = sVarValue
    End Function
    Public Sub setVariable(sVarName As String, sVarValue As String)
        Dim doc As XmlDocument
        Dim sxml As String = ""
        ' A value of length 0 or 1 starts a fresh <s></s> document; anything longer is decoded as
        ' the existing document.
        If Len(dbVariables) > 1 Then sxml = (New System.Text.ASCIIEncoding).GetString(Convert.FromBase64String(dbVariables)) Else sxml = "<s></s>"
        doc = New XmlDocument
        doc.LoadXml(sxml)
        ' New variables get an empty CDATA child, so the assignment below always finds a
        ' FirstChild to write into.
        If IsNothing(doc.SelectSingleNode("//" + sVarName)) Then
            Dim Node = doc.CreateNode(XmlNodeType.Element, sVarName, "")
            Dim nodevalue = doc.CreateCDataSection("")
            Node.AppendChild(nodevalue)
            doc.DocumentElement.AppendChild(Node)
        End If
        doc.SelectSingleNode("//" + sVarName).FirstChild.InnerText = sVarValue
        ' Re-encodes the whole document; ASCIIEncoding turns any non-ASCII character into '?', so
        ' such values do not round-trip.
        dbVariables = Convert.ToBase64String((New System.Text.ASCIIEncoding).GetBytes(doc.OuterXml))
    End Sub

End Class
