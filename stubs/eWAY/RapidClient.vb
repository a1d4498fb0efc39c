' Stand-in for the eWAY Rapid payment gateway client (eWAY.Rapid), which cannot be had here.
' A plain stand-in for a payment service: it answers every transaction as declined, with an
' error code, unless a test's own call sets ApproveTransactions.
Imports eWAY.Rapid.Enums
Imports eWAY.Rapid.Models

Namespace eWAY.Rapid.Enums
    Public Enum PaymentMethod
        Direct
    End Enum

    Public Enum TransactionTypes
        MOTO
    End Enum
End Namespace

Namespace eWAY.Rapid.Models
    Public Class CardDetails
        Public Property Number As String
        Public Property CVN As String
        Public Property ExpiryMonth As String
        Public Property ExpiryYear As String
        Public Property Name As String
    End Class

    Public Class Address
        Public Property Street1 As String
        Public Property PostalCode As String
    End Class

    Public Class Customer
        Public Property CardDetails As CardDetails
        Public Property Address As Address
        Public Property FirstName As String
        Public Property LastName As String
        Public Property Email As String
    End Class

    Public Class PaymentDetails
        Public Property TotalAmount As Integer
        Public Property InvoiceDescription As String
        Public Property InvoiceReference As String
    End Class

    Public Class Transaction
        Public Property Customer As Customer
        Public Property PaymentDetails As PaymentDetails
        Public Property TransactionType As TransactionTypes
        Public Property AuthTransactionID As Integer
    End Class

    Public Class TransactionStatus
        Public Property Status As Boolean
        Public Property TransactionID As Integer
    End Class

    Public Class CreateTransactionResponse
        Public Property Errors As List(Of String)
        Public Property TransactionStatus As TransactionStatus
        Public Property Transaction As Transaction
    End Class
End Namespace

Namespace eWAY.Rapid
    Public Interface IRapidClient
        Function Create(ByVal method As PaymentMethod, ByVal transaction As Transaction) As CreateTransactionResponse
    End Interface

    Public Class RapidClientFactory
        ''' <summary>Only a test sets this; until then every transaction is declined.</summary>
        Public Shared Property ApproveTransactions As Boolean

        ''' <summary>
        ''' The key, password and endpoint are ignored and no gateway is contacted; all clients
        ''' share one approval switch and one ID counter.
        ''' </summary>
        Public Shared Function NewRapidClient(ByVal apiKey As String, ByVal password As String, ByVal rapidEndpoint As String) As IRapidClient
            Return New RapidClient()
        End Function
    End Class

    Friend Class RapidClient
        Implements IRapidClient
        Private Shared lastId As Integer

        Public Function Create(ByVal method As PaymentMethod, ByVal transaction As Transaction) As CreateTransactionResponse Implements IRapidClient.Create
            Dim id = Threading.Interlocked.Increment(lastId)
            ' Declines with the fixed code D4405 unless ApproveTransactions is set, and it checks
            ' no card or amount.
            If Not RapidClientFactory.ApproveTransactions Then
                Return New CreateTransactionResponse With {.Errors = New List(Of String) From {"D4405"},
                    .TransactionStatus = New TransactionStatus With {.Status = False, .TransactionID = id}, .Transaction = transaction}
            End If
            transaction.AuthTransactionID = id
            Return New CreateTransactionResponse With {.TransactionStatus = New TransactionStatus With {.Status = True, .TransactionID = id}, .Transaction = transaction}
        End Function
    End Class
End Namespace
