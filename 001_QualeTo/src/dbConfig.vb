Imports System.Web.HttpContext
Imports System.Web
Imports System.Xml

''' <summary>
''' Reads and writes an XML configuration document cached in Application state. Every accessor first
''' calls CacheConfig, which reparses the file when its last write time changes. The plain db.config
''' is used when it exists; otherwise dbEnc.config is decrypted with a key built from the machine
''' name and MAC.
''' </summary>
Public Class dbConfig

    ''' <summary>
    ''' XPath of the section that GetValue, SetValue and GetSection search; it must be set before
    ''' those calls.
    ''' </summary>
    Public selectPath As String

    <DebuggerStepThrough()>
    Public Function GetValue(ByVal sKey As String, Optional ByVal bTest As Boolean = False) As String

        CacheConfig()

        If selectPath = "" Then Return Nothing

        Dim xnFound As XmlNode, xnChildFound As XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)

        xnFound = appConfig.SelectSingleNode(selectPath)

        If IsNothing(xnFound) Then
            If bTest Then
                Return "~notfound"
            Else
                Throw New ApplicationException("Error in reading " & sKey & " from " & selectPath)
            End If
        End If


        xnChildFound = xnFound.SelectSingleNode(sKey)

        If IsNothing(xnChildFound) Then
            If bTest Then
                Return "~notfound"
            Else
                Throw New ApplicationException("Error in reading " & sKey & " from " & selectPath)
            End If
        End If

        ' By this point the child node exists, because every missing case has already returned or
        ' thrown.
        GetValue = Nothing
        If Not IsNothing(xnChildFound) Then
            GetValue = xnChildFound.InnerText

        End If

    End Function

    ''' <summary>
    ''' Uses the same lookup as GetValue, then changes the cached document's text, saves it and
    ''' returns the new text.
    ''' </summary>
    Public Function SetValue(ByVal sKey As String, ByVal sValue As String, Optional ByVal bTest As Boolean = False) As String

        CacheConfig()

        Dim xnFound As XmlNode, xnChildFound As XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)

        xnFound = appConfig.SelectSingleNode(selectPath)

        If IsNothing(xnFound) Then
            If bTest Then
                Return "~notfound"
            Else
                Throw New ApplicationException("Error in reading " & sKey & " from " & selectPath)
            End If
        End If


        xnChildFound = xnFound.SelectSingleNode(sKey)

        If IsNothing(xnChildFound) Then
            If bTest Then
                Return "~notfound"
            Else
                Throw New ApplicationException("Error in reading " & sKey & " from " & selectPath)
            End If
        End If

        SetValue = Nothing
        If Not IsNothing(xnChildFound) Then
            xnChildFound.InnerText = sValue
            ' Saves in whichever form CacheConfig loads: the plain file when present, otherwise
            ' the encrypted whole document.
            Dim spath As String = Current.Server.MapPath("~/admin/db.config")
            If System.IO.File.Exists(spath) Then
                appConfig.Save(spath)
            Else
                System.IO.File.WriteAllText(Current.Server.MapPath("~/admin/dbEnc.config"), (New encdec).AES_Encrypt(appConfig.OuterXml, GetGlobalKey))
            End If
            ' Rerunning the cache check after saving makes the stored modification date follow the
            ' file just written.
            CacheConfig()
            SetValue = xnChildFound.InnerText

        End If

    End Function

    ''' <summary>
    ''' A missing section makes raiseErr throw, so Nothing is never returned.
    ''' </summary>
    Public Function GetSection() As XmlNode

        CacheConfig()

        Dim xnFound As XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)

        xnFound = appConfig.SelectSingleNode(selectPath)

        If IsNothing(xnFound) Then
            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_SECTION_NOT_FOUND, selectPath)

        End If

        GetSection = xnFound

    End Function

    ''' <summary>
    ''' Matches the entryPoint whose qcode attribute, lower-cased by translate, equals qcode, so the
    ''' caller must pass lower case. For example, attribute "ABC" matches "abc" but not "ABC". When
    ''' the entry or child is missing, defVal is returned if non-empty; otherwise raiseErr throws.
    ''' </summary>
    Public Function Config(ByVal qcode As String, ByVal nodename As String, Optional ByVal defVal As String = "") As String
        CacheConfig()

        Dim xnFound As XmlNode, xnNodeVal As XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)


        xnFound = appConfig.SelectSingleNode("//entryPoint[translate(@qcode, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz') = '" & qcode & "']")

        If IsNothing(xnFound) Then
            If defVal <> "" Then Return defVal

            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_ITEM_NOT_FOUND, qcode & "/" & nodename)
        End If


        xnNodeVal = xnFound.SelectSingleNode(nodename)

        If IsNothing(xnNodeVal) Then
            If defVal <> "" Then Return defVal
            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_ITEM_NOT_FOUND, qcode & "/" & nodename)

        End If

        Config = xnFound.SelectSingleNode(nodename).InnerText


    End Function

    ''' <summary>
    ''' Same lookup as Config, but under the first setup element; an empty default counts as no
    ''' default.
    ''' </summary>
    Public Function Setup(ByVal nodename As String, Optional ByVal defVal As String = "") As String
        CacheConfig()

        Dim xnFound As XmlNode, xnNodeVal As XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)


        xnFound = appConfig.SelectSingleNode("//setup")

        If IsNothing(xnFound) Then
            If defVal <> "" Then Return defVal

            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_ITEM_NOT_FOUND, "setup/" & nodename)
        End If


        xnNodeVal = xnFound.SelectSingleNode(nodename)

        If IsNothing(xnNodeVal) Then
            If defVal <> "" Then Return defVal
            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_ITEM_NOT_FOUND, "setup/" & nodename)

        End If

        Setup = xnFound.SelectSingleNode(nodename).InnerText


    End Function

    ''' <summary>
    ''' Returns the named attribute of the connectionSpec matching type and host. The ?. operator
    ''' makes a missing spec yield Nothing, which is treated like a missing attribute.
    ''' </summary>
    Public Function Connection(ByVal type As String, ByVal host As String, ByVal attrib As String, Optional ByVal defVal As String = "") As String
        CacheConfig()

        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)
        Dim qString As String = "//connectionSpec[@type='" & type & "' and @host='" & host & "']"

        Dim xmlAtt As XmlAttribute = appConfig.SelectSingleNode(qString)?.Attributes.GetNamedItem(attrib)

        If IsNothing(xmlAtt) Then
            If defVal <> "" Then Return defVal
            Dim dbEx As New dbError
            dbEx.raiseErr(dbEx.E_CONFIG_ITEM_NOT_FOUND, type & "/" & host & "/" & attrib)

        End If

        Connection = xmlAtt.InnerText

    End Function


    ''' <summary>
    ''' Returns a two-item array of user and password. It tries four sources in order: the qcode
    ''' entry point; a connectionSpec matching host and type with default login attributes; any
    ''' entry point whose loginHost, loginHostType and loginAccount match; and finally the entry
    ''' point with an empty or absent qcode. If none supplies credentials it throws.
    ''' </summary>
    Public Function getLoginAndPass(dbHost As String, dbType As String, dbAccount As String, Optional ByVal qcode As String = "notavalidgalbezaqcode")
        CacheConfig()

        Dim strArrResult As String()


        Dim dbConnections As Xml.XmlNodeList
        Dim connectionNode As Xml.XmlNode
        Dim appConfig As System.Xml.XmlDocument = CType(Current.Application("configXML"), System.Xml.XmlDocument)

        dbConnections = appConfig.SelectNodes("//entryPoint")

        Dim dbConnections2 As Xml.XmlNodeList = appConfig.SelectNodes("//connectionSpec")

        'Get default node executed from specific point
        Dim defDbUser As String = ""
        Dim defDbPass As String = ""

        If qcode <> "notavalidgalbezaqcode" Then
            Dim dbNode As Xml.XmlNode = appConfig.SelectSingleNode("//entryPoint[translate(@qcode, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz') = '" & qcode & "']")

            If Not IsNothing(dbNode) Then


                If Not IsNothing(dbNode.SelectSingleNode("loginUser")) And Not IsNothing(dbNode.SelectSingleNode("loginPassword")) Then
                    ' Joining on "||^|" and splitting back yields {user, password}; a value
                    ' containing that separator would give more items.
                    Dim dbUserPwd As String = dbNode.SelectSingleNode("loginUser").InnerText & "||^|" & dbNode.SelectSingleNode("loginPassword").InnerText
                    strArrResult = Split(dbUserPwd, "||^|")
                    Return strArrResult
                End If
            End If
        End If

        'Get default from connection spec
        If Not IsNothing(dbConnections2) Then
            For Each connectionNode In dbConnections2
                ' Each connectionSpec must carry host and type attributes. Defaults picked up from
                ' an earlier matching spec carry over to later iterations.
                If connectionNode.Attributes.GetNamedItem("host").InnerText = dbHost And connectionNode.Attributes.GetNamedItem("type").InnerText = dbType Then
                    If Not IsNothing(connectionNode.Attributes.GetNamedItem("defaultloginUser")) Then defDbUser = connectionNode.Attributes.GetNamedItem("defaultloginUser").InnerText
                    If Not IsNothing(connectionNode.Attributes.GetNamedItem("defaultloginPassword")) Then defDbPass = connectionNode.Attributes.GetNamedItem("defaultloginPassword").InnerText

                End If

                If defDbUser <> "" And defDbPass <> "" Then
                    Dim dbUserPwd As String = defDbUser & "||^|" & defDbPass
                    strArrResult = Split(dbUserPwd, "||^|")
                    Return strArrResult
                End If

            Next
        End If


        For Each connectionNode In dbConnections

            If Not IsNothing(connectionNode.SelectSingleNode("loginUser")) And Not IsNothing(connectionNode.SelectSingleNode("loginPassword")) Then
                ' Entry points that hold credentials must also have loginHost, loginHostType and
                ' loginAccount children to be compared.
                If connectionNode.SelectSingleNode("loginHost").InnerText = dbHost And connectionNode.SelectSingleNode("loginHostType").InnerText = dbType And connectionNode.SelectSingleNode("loginAccount").InnerText = dbAccount Then
                    Dim dbUserPwd As String = connectionNode.SelectSingleNode("loginUser").InnerText & "||^|" & connectionNode.SelectSingleNode("loginPassword").InnerText
                    strArrResult = Split(dbUserPwd, "||^|")
                    Return strArrResult
                End If

            End If

        Next


        ' translate on an absent attribute gives an empty string, so this also matches an entry
        ' point with no qcode.
        Dim connectionNodeDef As Xml.XmlNode = appConfig.SelectSingleNode("//entryPoint[translate(@qcode, 'ABCDEFGHIJKLMNOPQRSTUVWXYZ', 'abcdefghijklmnopqrstuvwxyz') = '']")

        If Not IsNothing(connectionNodeDef) Then

            If Not IsNothing(connectionNodeDef.SelectSingleNode("loginUser")) And Not IsNothing(connectionNodeDef.SelectSingleNode("loginPassword")) Then
                Dim dbUserPwd As String = connectionNodeDef.SelectSingleNode("loginUser").InnerText & "||^|" & connectionNodeDef.SelectSingleNode("loginPassword").InnerText
                strArrResult = Split(dbUserPwd, "||^|")
                Return strArrResult
            End If
        End If

        Throw New ApplicationException("QCODE login credentials have not been defined:" & qcode & ".")

    End Function


    ''' <summary>
    ''' Reloads the cached document when the chosen file's last write time differs from the stored
    ''' one. On first use nothing is stored, so the file is loaded.
    ''' </summary>
    Public Sub CacheConfig()
        Dim usePath As String = Current.Server.MapPath("~/admin/db.config")
        Dim dbDecrypt As Boolean = False

        Dim tDate As Date
        Dim tXml As String = ""

        If Not System.IO.File.Exists(usePath) Then
            dbDecrypt = True
            usePath = Current.Server.MapPath("~/admin/dbEnc.config")
        End If

        tDate = System.IO.File.GetLastWriteTime(usePath)


        If Current.Application("configModDate") <> tDate Then
            Current.Application.Lock()


            Dim cXML As String = ""

            If dbDecrypt Then
                Dim modcryto As New encdec
                tXml = modcryto.AES_Decrypt(System.IO.File.ReadAllText(usePath), GetGlobalKey)

            Else
                tXml = System.IO.File.ReadAllText(usePath)
            End If

            Dim temp As New System.Xml.XmlDocument
            temp.LoadXml(tXml)
            Current.Application("configXML") = temp
            ' Every reload resets this flag to False.
            Current.Application("started") = False
            ' The recorded date is read again after parsing, so it belongs to the file that was
            ' just loaded.
            tDate = System.IO.File.GetLastWriteTime(usePath)

            Current.Application("configModDate") = tDate
            Current.Application.UnLock()

        End If


    End Sub

    ''' <summary>
    ''' Base64 of the computer name joined with the MAC, so the encrypted file decrypts only where
    ''' both match.
    ''' </summary>
    Public Function GetGlobalKey() As String
        Dim gEnc As New dbSystem
        GetGlobalKey = gEnc.convertToBase64(gEnc.GetComputerName & gEnc.GetMAC)
    End Function

    Public Sub ValidateConfig()

    End Sub

End Class
