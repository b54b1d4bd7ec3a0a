Imports System.IO

Namespace Cylaza.Mediware.CAS.Core

    ''' <summary>
    ''' Helpers shared by the desk's pages; neither method reads or keeps any state between calls.
    ''' </summary>
    Public Class GenFunction

        ' Appends a dated line to App_Data/ErrorLog.txt in the site's folder.
        Public Sub AddToLogFile(ByVal sMessage As String, ByVal ex As Exception, ByVal sModule As String, ByVal sUser As String)
            Dim sPath As String = Path.Combine(System.Web.HttpRuntime.AppDomainAppPath, "App_Data", "ErrorLog.txt")
            ' Each call opens, appends and closes the file; ex must not be Nothing, since
            ' ex.ToString() is called on it.
            File.AppendAllText(sPath, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & sModule & " " & sUser & " " & sMessage & " " & ex.ToString() & Environment.NewLine)
        End Sub

        Public Function GetDateString(ByVal value As Object, ByVal sFormat As String) As String
            ' InvariantCulture keeps "/" as the date separator whatever the server's culture is,
            ' so "dd/MM/yyyy" on the first of September 1984 gives "01/09/1984".
            Return CDate(value).ToString(sFormat, System.Globalization.CultureInfo.InvariantCulture)
        End Function

    End Class

End Namespace
