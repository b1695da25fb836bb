Imports System.IO

Namespace Calrevel.Common
    Public Class Config

        ''' <summary>
        ''' The root folder of the installation: the environment variable CALREVEL_ROOT, or the
        ''' folder of the running program when it is unset or empty.
        ''' </summary>
        Public Shared Function GetCalrevelRootPath() As String
            Dim sRoot As String = Environment.GetEnvironmentVariable("CALREVEL_ROOT")
            If String.IsNullOrEmpty(sRoot) Then sRoot = AppDomain.CurrentDomain.BaseDirectory
            Return sRoot
        End Function

        ''' <summary>
        ''' Appends the message, and the exception when one is given, to &lt;root&gt;/&lt;appName&gt;.log.
        ''' </summary>
        Public Shared Sub LogMessage(ByVal appName As String, ByVal message As String, ByVal ex As Exception)
            Dim sEntry As String = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & message & Environment.NewLine
            If ex IsNot Nothing Then sEntry &= ex.ToString() & Environment.NewLine
            File.AppendAllText(Path.Combine(GetCalrevelRootPath(), appName & ".log"), sEntry)
        End Sub

    End Class
End Namespace
