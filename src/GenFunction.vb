Imports System.Globalization
Imports System.IO
Imports System.Web

' The site's common helpers: dates in fixed formats, the error log, the sign-in check.
Public Class GenFunction

    Public Function ConvertToDate(ByVal text As String, ByRef result As Date, ByVal format As String) As Boolean
        Return Date.TryParseExact(text, format, CultureInfo.InvariantCulture, DateTimeStyles.None, result)
    End Function

    Public Function GetDateString(ByVal value As Date, ByVal format As String) As String
        Return value.ToString(format, CultureInfo.InvariantCulture)
    End Function

    ' Appends a dated line to App_Data/ErrorLog.txt.
    Public Sub AddToLogFile(ByVal message As String, ByVal ex As Exception, ByVal str1 As String, ByVal str2 As String)
        Dim folder As String = Convert.ToString(AppDomain.CurrentDomain.GetData("DataDirectory"))
        If folder = "" Then folder = AppDomain.CurrentDomain.BaseDirectory
        Dim line As String = Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) + " " + message
        If ex IsNot Nothing Then line += " | " + ex.ToString().Replace(Environment.NewLine, " ")
        If str1 <> "" Then line += " | " + str1
        If str2 <> "" Then line += " | " + str2
        File.AppendAllText(Path.Combine(folder, "ErrorLog.txt"), line + Environment.NewLine)
    End Sub

    ' Sends a visitor who has not signed in to the sign-in page.
    Public Sub CheckSession()
        If Convert.ToString(HttpContext.Current.Session("UserCode")) = "" Then
            HttpContext.Current.Response.Redirect("~/Login.aspx?Logout=1")
        End If
    End Sub
End Class
