Imports System.Security.Cryptography
Imports qmClientLiveVB.qmVBLive.Utils
Imports qmClientLiveVB.qmVBLive.qmVBLive

''' <summary>
''' Declares no members, so it provides only the type name.
''' </summary>
Public Class googleTokenValidator


End Class
