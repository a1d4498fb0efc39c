Imports System.Net
Imports System.Xml
Imports System.Web
Imports eWAY.Rapid
Imports eWAY.Rapid.Enums
Imports eWAY.Rapid.Models

''' <summary>
''' Reads payment and customer fields from an XML request into public fields, sends a direct MOTO
''' card transaction through the eWAY Rapid client, and returns the request fields plus the result
''' as XML.
''' </summary>
Public Class ewayPCI
    Public rapidEndpoint As String = "Sandbox"
    Public apiKey As String = "YOUR_EWAY_API_KEY"
    Public password As String = "YOUR_EWAY_API_PASSWORD"
    ''' <summary>
    ''' Holds the amount in cents once buildFromXML runs, because it multiplies the incoming value
    ''' by 100.
    ''' </summary>
    Public ewayTotalAmount As Long = 10
    Public ewayCardNumber As String = "eCrypted:ENCRYPTED_CARD_NUMBER_PLACEHOLDER"
    Public ewayCVN As String = "eCrypted:ENCRYPTED_CVN_PLACEHOLDER"
    Public ewayCardExpiryMonth As String = "09"
    Public ewayCardExpiryYear As String = "2050"
    Public ewayCardHoldersName As String = "Kale Arugula"

    '<!-- Customer data -->
    Public ewayCustomerInvoiceDescription As String = ""
    Public ewayCustomerInvoiceRef As String = ""
    Public ewayCustomerFirstName As String = ""
    Public ewayCustomerLastName As String = ""
    Public ewayCustomerEmail As String = ""
    Public ewayCustomerAddress As String = ""
    Public ewayCustomerPostcode As String = ""


    Public ewayOption1 As String = ""
    Public ewayOption2 As String = ""
    Public ewayOption3 As String = ""


    ''' <summary>
    ''' These fields are filled by paynow from the transaction response and then written into the
    ''' response XML. They stay empty when the call fails before they are assigned.
    ''' </summary>
    Public ewayTrxnStatus As String = ""
    Public ewayTrxnNumber As String = ""
    Public ewayTrxnReference As String = ""
    Public ewayAuthCode As String = ""
    Public ewayReturnAmount As String = ""
    Public ewayTrxnError As String = ""


    ''' <summary>
    ''' The request is parsed first so that paynow sends the values just read. The result wraps
    ''' three things in one eway element: the children of the ewaypci node, the whole ewayResponse
    ''' element, and a fixed baAction tag.
    ''' </summary>
    Public Function GetEWAY(fromBA As String) As String

        ' Must run before paynow, which reads the fields this call sets.
        Dim baStrings As XmlNode = buildFromXML(fromBA)
        Dim pcistrings As XmlDocument = paynow()

        'build return data
        Dim rs As String = "<eway>" & baStrings.InnerXml & pcistrings.InnerXml & "<baAction>GETW3EWAY</baAction></eway>"

        Return rs
    End Function

    ''' <summary>
    ''' Finds the first ewaypci element anywhere in the document and copies each child's text into
    ''' the field of the same name. Every child up to ewayCustomerPostcode must exist, because a
    ''' missing node makes SelectSingleNode return Nothing and reading InnerText then throws. The
    ''' three option nodes may be absent.
    ''' </summary>
    Private Function buildFromXML(fromBA As String) As XmlNode
        Dim rootNode As XmlNode

        Dim doc As New XmlDocument
        doc.LoadXml(fromBA)

        rootNode = doc.SelectSingleNode("//ewaypci")

        rapidEndpoint = rootNode.SelectSingleNode("rapidEndpoint").InnerText
        apiKey = rootNode.SelectSingleNode("apiKey").InnerText
        password = rootNode.SelectSingleNode("password").InnerText
        ' Val reads the leading number and ignores trailing text. For example, "10.50" gives 1050
        ' cents, and "abc" gives 0.
        ewayTotalAmount = Math.Round(Val(rootNode.SelectSingleNode("ewayTotalAmount").InnerText) * 100)
        ewayCardNumber = rootNode.SelectSingleNode("ewayCardNumber").InnerText
        ewayCVN = rootNode.SelectSingleNode("ewayCVN").InnerText
        ewayCardExpiryMonth = rootNode.SelectSingleNode("ewayCardExpiryMonth").InnerText
        ewayCardExpiryYear = rootNode.SelectSingleNode("ewayCardExpiryYear").InnerText
        ewayCardHoldersName = rootNode.SelectSingleNode("ewayCardHoldersName").InnerText

        '<!-- Customer data -->
        ewayCustomerInvoiceDescription = rootNode.SelectSingleNode("ewayCustomerInvoiceDescription").InnerText
        ewayCustomerInvoiceRef = rootNode.SelectSingleNode("ewayCustomerInvoiceRef").InnerText
        ewayCustomerFirstName = rootNode.SelectSingleNode("ewayCustomerFirstName").InnerText
        ewayCustomerLastName = rootNode.SelectSingleNode("ewayCustomerLastName").InnerText
        ewayCustomerEmail = rootNode.SelectSingleNode("ewayCustomerEmail").InnerText
        ewayCustomerAddress = rootNode.SelectSingleNode("ewayCustomerAddress").InnerText
        ewayCustomerPostcode = rootNode.SelectSingleNode("ewayCustomerPostcode").InnerText
        ' Each option is read in its own Try, so a missing node only leaves that field at its
        ' previous value and does not stop the parse.
        Try
            ewayOption1 = rootNode.SelectSingleNode("ewayOption1").InnerText
        Catch ex As Exception

        End Try
        Try
            ewayOption2 = rootNode.SelectSingleNode("ewayOption2").InnerText
        Catch ex As Exception

        End Try
        Try
            ewayOption3 = rootNode.SelectSingleNode("ewayOption3").InnerText
        Catch ex As Exception

        End Try

        Return rootNode
    End Function

    ''' <summary>
    ''' Looks up the code in the ErrorMessages global resource and returns an empty string if the
    ''' lookup throws.
    ''' </summary>
    Private Function getEwayError(ByVal errCode As String) As String
        Dim rs As String = ""
        Try
            rs = HttpContext.GetGlobalResourceObject("ErrorMessages", errCode)
        Catch ex As Exception

        End Try

        Return rs
    End Function

    ''' <summary>
    ''' Runs the transaction and copies the status, transaction ID, auth ID, amount and joined error
    ''' text into the result fields. It then builds an ewayResponse document from those fields. Any
    ''' exception is appended to ewayTrxnError, so a document is still built.
    ''' </summary>
    Public Function paynow() As XmlDocument

        Dim tr As CreateTransactionResponse
        Dim returnXML As String = ""
        Try
            tr = paynowExec()

            Dim errString As String = ""

            Dim cardErrorCode As String
            If tr.Errors IsNot Nothing Then
                For Each cardErrorCode In tr.Errors
                    ' Each message is followed by a bar. For example, two codes give "msgA|msgB|"
                    ' before the trailing bar is removed below.
                    errString += getEwayError(cardErrorCode) & "|"
                Next
            End If

            If Len(errString) > 0 Then
                'remove extra last vertical bar
                errString = errString.Remove(errString.Length - 1)
                ' Double quotes are stripped from the joined messages before they go into the
                ' response XML.
                errString = Replace(errString, Chr(34), "")
            End If

            'update data values
            Me.ewayTrxnStatus = tr.TransactionStatus.Status.ToString
            Me.ewayTrxnNumber = tr.TransactionStatus.TransactionID.ToString
            Me.ewayTrxnReference = ""
            Me.ewayAuthCode = tr.Transaction.AuthTransactionID.ToString
            ' Assigned to a String field, so the returned amount is the cents value as text, for
            ' example "1050".
            Me.ewayReturnAmount = tr.Transaction.PaymentDetails.TotalAmount
            Me.ewayTrxnError = errString

        Catch ex As Exception
            ' The text is appended, so any earlier value in ewayTrxnError stays in front of the
            ' exception message.
            Me.ewayTrxnError = Me.ewayTrxnError + " Error generated by WEBCOMP:" + ex.Message
        End Try

        ' LoadXml below parses this concatenated text, so every field value must be valid XML text
        ' content for the document to load.
        returnXML = "<ewayResponse>"
        returnXML = returnXML + "<ewayTrxnStatus>" + Me.ewayTrxnStatus + "</ewayTrxnStatus>"
        returnXML = returnXML + "<ewayTrxnNumber>" + Me.ewayTrxnNumber + "</ewayTrxnNumber>"
        returnXML = returnXML + "<ewayTrxnReference></ewayTrxnReference>"
        returnXML = returnXML + "<ewayAuthCode>" + Me.ewayAuthCode + "</ewayAuthCode>"
        returnXML = returnXML + "<ewayReturnAmount>" + Me.ewayReturnAmount + "</ewayReturnAmount>"
        returnXML = returnXML + "<ewayTrxnError>" + Me.ewayTrxnError + "</ewayTrxnError>"
        returnXML = returnXML + "</ewayResponse>"

        Dim newXMLDoc As New XmlDocument
        newXMLDoc.LoadXml(returnXML)

        Return newXMLDoc
    End Function
    ''' <summary>
    ''' Builds card, address, customer and payment objects from the fields. It submits them with
    ''' Direct as the payment method and MOTO as the transaction type, and returns the raw response.
    ''' </summary>
    Private Function paynowExec() As CreateTransactionResponse

        ' Sets TLS 1.2 for the whole process before the client connects.
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12 ' TLS 1.2
        Dim myCardDetails As CardDetails
        Dim myCustomer As Customer
        Dim myAddress As Address

        Dim rapidclientsvc As IRapidClient = RapidClientFactory.NewRapidClient(Me.apiKey, Me.password, Me.rapidEndpoint)
        myCustomer = New Customer()
        Dim myPayment As PaymentDetails = New PaymentDetails()

        Dim myTransaction As Transaction = New Transaction()
        myCardDetails = New CardDetails()
        myCardDetails.Number = Me.ewayCardNumber
        myCardDetails.CVN = Me.ewayCVN
        myCardDetails.ExpiryMonth = Me.ewayCardExpiryMonth
        myCardDetails.ExpiryYear = Me.ewayCardExpiryYear
        myCardDetails.Name = Me.ewayCardHoldersName

        myAddress = New Address()
        myAddress.Street1 = Me.ewayCustomerAddress
        myAddress.PostalCode = Me.ewayCustomerPostcode

        myCustomer.CardDetails = myCardDetails
        myCustomer.Address = myAddress
        myCustomer.FirstName = Me.ewayCustomerFirstName
        myCustomer.LastName = Me.ewayCustomerLastName
        myCustomer.Email = Me.ewayCustomerEmail
        ' CInt narrows the Long cents value and throws OverflowException above Integer.MaxValue,
        ' which is 21,474,836.47 in currency units. paynow catches that exception.
        myPayment.TotalAmount = CInt(Me.ewayTotalAmount)
        myPayment.InvoiceDescription = Me.ewayCustomerInvoiceDescription
        myPayment.InvoiceReference = Me.ewayCustomerInvoiceRef
        myTransaction.Customer = myCustomer
        myTransaction.PaymentDetails = myPayment
        myTransaction.TransactionType = TransactionTypes.MOTO
        Return rapidclientsvc.Create(PaymentMethod.Direct, myTransaction)

    End Function
End Class
