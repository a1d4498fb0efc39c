Imports System
Imports System.Web.Util
Imports System.Web

''' <summary>
''' Extends ASP.NET request validation so that any value containing the literal text \x3c is
''' rejected, matched character for character since VB strings have no escapes, before the built-in
''' checks run. Values without it fall through to the base validator, and a public wrapper exposes
''' this protected check to outside callers.
''' </summary>
Public Class CustomRequestValidation : Inherits RequestValidator

    Protected Overrides Function IsValidRequestString(ByVal context As HttpContext, ByVal value As String, ByVal requestValidationSource As RequestValidationSource, ByVal collectionKey As String, ByRef validationFailureIndex As Integer) As Boolean
        ' The early rejection path computes no position, so the caller still gets a defined index.
        validationFailureIndex = -1

        ' InStr gives the 1-based match position, or 0 when absent or value is Nothing, so any
        ' match rejects.
        If InStr(value, "\x3c") Then
            Return False
        End If

        ' The base method declares this index as an out parameter, so it sets its own value and
        ' replaces the -1.
        Return MyBase.IsValidRequestString(context, value, requestValidationSource, collectionKey, validationFailureIndex)
    End Function

    ''' <summary>
    ''' Passes every argument unchanged to the override, so callers get the same combined check.
    ''' </summary>
    Public Function InvokeIsValidRequestString(ByVal context As HttpContext, ByVal value As String, ByVal requestValidationSource As RequestValidationSource, ByVal collectionKey As String, ByRef validationFailureIndex As Integer) As Boolean
        Return IsValidRequestString(context, value, requestValidationSource, collectionKey, validationFailureIndex)
    End Function
End Class
