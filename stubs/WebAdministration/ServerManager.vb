' Stand-in for Microsoft.Web.Administration (IIS management), which cannot be had here.
' A plain stand-in for IIS: application pools with a state that Start and Stop change, and the
' system.webServer/security/ipSecurity collection, kept in applicationHost.xml beside the program.
Imports System.Xml

Namespace Microsoft.Web.Administration

    Public Enum ObjectState
        Starting
        Started
        Stopping
        Stopped
        Unknown
    End Enum

    Public Class ServerManager
        Friend ReadOnly doc As New XmlDocument
        ''' <summary>
        ''' The stub keeps its settings in applicationHost.xml beside the program, while the real
        ''' ServerManager works on the IIS applicationHost.config; with no such file it starts from
        ''' an empty pool list.
        ''' </summary>
        Friend ReadOnly file As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "applicationHost.xml")

        Public Sub New()
            If IO.File.Exists(file) Then doc.Load(file) Else doc.LoadXml("<configuration><applicationPools/></configuration>")
        End Sub

        ''' <summary>
        ''' The server name is ignored and the local file is opened, while the real call connects to
        ''' the named server.
        ''' </summary>
        Public Shared Function OpenRemote(ByVal serverName As String) As ServerManager
            Return New ServerManager()
        End Function

        ''' <summary>The pools named in applicationHost.xml; an unknown name gives Nothing.</summary>
        Public ReadOnly Property ApplicationPools(ByVal name As String) As ApplicationPool
            Get
                Dim node = CType(doc.SelectSingleNode("/configuration/applicationPools/add[@name='" & name.Replace("'", "") & "']"), XmlElement)
                Return If(node Is Nothing, Nothing, New ApplicationPool(Me, node))
            End Get
        End Property

        Public Function GetApplicationHostConfiguration() As Configuration
            Return New Configuration(Me)
        End Function

        Public Sub CommitChanges()
            doc.Save(file)
        End Sub
    End Class

    Public Class ApplicationPool
        Private ReadOnly manager As ServerManager
        Private ReadOnly node As XmlElement

        Friend Sub New(ByVal manager As ServerManager, ByVal node As XmlElement)
            Me.manager = manager
            Me.node = node
        End Sub

        Public ReadOnly Property State As ObjectState
            Get
                ' Only the text "Stopped" reads as stopped, and every other value, even a missing
                ' one, reads as Started, so Starting, Stopping and Unknown never come back from
                ' this stub.
                Return If(node.GetAttribute("state") = "Stopped", ObjectState.Stopped, ObjectState.Started)
            End Get
        End Property

        Public Function Start() As ObjectState
            node.SetAttribute("state", "Started")
            manager.CommitChanges()
            Return State
        End Function

        Public Function [Stop]() As ObjectState
            node.SetAttribute("state", "Stopped")
            manager.CommitChanges()
            Return State
        End Function
    End Class

    Public Class Configuration
        Private ReadOnly manager As ServerManager

        Friend Sub New(ByVal manager As ServerManager)
            Me.manager = manager
        End Sub

        ''' <summary>
        ''' The locationPath is ignored here, and the missing elements of sectionPath are created
        ''' rather than reported.
        ''' </summary>
        Public Function GetSection(ByVal sectionPath As String, ByVal locationPath As String) As ConfigurationSection
            Dim node As XmlElement = manager.doc.DocumentElement
            For Each part In sectionPath.Split("/"c)
                Dim child = CType(node.SelectSingleNode(part), XmlElement)
                If child Is Nothing Then child = CType(node.AppendChild(manager.doc.CreateElement(part)), XmlElement)
                node = child
            Next
            Return New ConfigurationSection(node)
        End Function
    End Class

    Public Class ConfigurationSection
        Private ReadOnly node As XmlElement

        Friend Sub New(ByVal node As XmlElement)
            Me.node = node
        End Sub

        Public Function GetCollection() As ConfigurationElementCollection
            Return New ConfigurationElementCollection(node)
        End Function
    End Class

    Public Class ConfigurationElement
        Friend ReadOnly node As XmlElement

        Friend Sub New(ByVal node As XmlElement)
            Me.node = node
        End Sub

        Default Public Property Item(ByVal attributeName As String) As Object
            Get
                Return GetAttributeValue(attributeName)
            End Get
            Set(ByVal value As Object)
                node.SetAttribute(attributeName, CStr(value))
            End Set
        End Property

        Public Function GetAttributeValue(ByVal attributeName As String) As Object
            Return node.GetAttribute(attributeName)
        End Function
    End Class

    ''' <summary>The entries of a section; adding an element named "remove" removes the entry it names.</summary>
    Public Class ConfigurationElementCollection
        Implements IEnumerable(Of ConfigurationElement)

        Private ReadOnly node As XmlElement

        Friend Sub New(ByVal node As XmlElement)
            Me.node = node
        End Sub

        Private ReadOnly Property Entries As List(Of ConfigurationElement)
            Get
                Dim list As New List(Of ConfigurationElement)
                For Each child As XmlElement In node.SelectNodes("add")
                    list.Add(New ConfigurationElement(child))
                Next
                Return list
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return Entries.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal index As Integer) As ConfigurationElement
            Get
                Return Entries(index)
            End Get
        End Property

        Public Function CreateElement(ByVal elementTagName As String) As ConfigurationElement
            Return New ConfigurationElement(node.OwnerDocument.CreateElement(elementTagName))
        End Function

        Public Function Add(ByVal element As ConfigurationElement) As ConfigurationElement
            If element.node.Name = "remove" Then
                For Each entry In Entries
                    If entry.node.GetAttribute("ipAddress") = element.node.GetAttribute("ipAddress") Then node.RemoveChild(entry.node)
                Next
            Else
                node.AppendChild(element.node)
            End If
            Return element
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ConfigurationElement) Implements IEnumerable(Of ConfigurationElement).GetEnumerator
            Return Entries.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
