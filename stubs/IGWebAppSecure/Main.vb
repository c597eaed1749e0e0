' Stand-in for Main of the maker's IGWebAppSecure library: the portal's sign-in. The login
' comes from the appSetting LoginID, and what it may see is the rows whose field names it.
Imports System.Configuration

Public Class Main
    Public Shared Function GetCurrentLoginID() As String
        Return ConfigurationManager.AppSettings.Item("LoginID")
    End Function

    ''' <summary>A SQL condition that limits FieldName to what LoginID may see.</summary>
    Public Shared Function GenerateRecipientQueryStringForLoginID(ByVal LoginID As String, ByVal FieldName As String) As String
        Return FieldName & " = " & SQLQuotes(LoginID, DBType.DBStringN)
    End Function
End Class
