' Holds shared application state, including the CON connection, and the email format check that
' Mail uses.
Imports System.Text.RegularExpressions 'for validating email

Module modVar
    Public SQLCONN As SqlClient.SqlConnection
    Public STR_MYAPP_PATH As String = My.Application.Info.DirectoryPath

    Public Alert_INSTANCE, PRODUCT_NAME As String
    Public dbname, Pwd As String
    Public ErrMsg As String
    Public CON As classConnection
    ''' <summary>
    ''' The domain needs at least one dotted label before a final part of two or more letters or one
    ''' to three digits, so a bare host name fails; Nothing makes Regex.IsMatch throw
    ''' ArgumentNullException.
    ''' </summary>
    Public Function IsValidEmail(ByVal strIn As String) As Boolean
        ' Return true if strIn is in valid e-mail format.
        Return Regex.IsMatch(strIn, _
               "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,}|[0-9]{1,3})(\]?)$")
    End Function

    Private IsSysError As Boolean
    Dim errStreamWtr As System.IO.StreamWriter

End Module
