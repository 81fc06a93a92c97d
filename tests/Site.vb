Imports System.Collections.Specialized
Imports System.Data
Imports System.Data.SqlClient
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Xunit

''' <summary>
''' The site started as the README's start command starts it, on a fresh database file, for all
''' tests; stopped at the end.
''' </summary>
Public Class Site
    Implements IDisposable

    Public Shared ReadOnly Root As String = FindRoot()
    Public ReadOnly Url As String = "http://127.0.0.1:18080/Default.aspx"
    Private ReadOnly objStart As Process
    Private ReadOnly strDb As String = Path.Combine(Path.GetTempPath(), "appctrlgrpitem-test-" & Guid.NewGuid().ToString("N") & ".db")
    Private ReadOnly strConn As String = Regex.Match(File.ReadAllText(Path.Combine(Root, "src", "web.config")), "connectionString=""([^""]*)""").Groups(1).Value

    Public Sub New()
        Dim objInfo As New ProcessStartInfo("bash", """" & Path.Combine(Root, "start.sh") & """") With {.UseShellExecute = False}
        objInfo.EnvironmentVariables("PORT") = "18080"
        objInfo.EnvironmentVariables("FCGI_PORT") = "19000"
        objInfo.EnvironmentVariables("DB") = strDb
        objStart = Process.Start(objInfo)
        For intTry As Integer = 1 To 300
            Try
                Call New WebClient().DownloadString(Url)
                Return
            Catch ex As WebException
                Threading.Thread.Sleep(500)
            End Try
        Next
        Dispose()
        Throw New Exception("The site did not start.")
    End Sub

    Private Shared Function FindRoot() As String
        Dim strDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(strDir, "start.sh"))
            strDir = Path.GetDirectoryName(strDir.TrimEnd("/"c))
        End While
        Return strDir
    End Function

    ''' <summary>
    ''' Runs SQL on the site's database through SqlClient, the values bound as @p0, @p1, ...
    ''' </summary>
    Public Function Query(ByVal strSql As String, ByVal ParamArray objValues() As Object) As DataTable
        Dim objTable As New DataTable
        Using objConn As New SqlConnection(strConn), objCmd As New SqlCommand(strSql, objConn)
            For intIndex As Integer = 0 To objValues.Length - 1
                objCmd.Parameters.AddWithValue("@p" & intIndex, objValues(intIndex))
            Next
            Call New SqlDataAdapter(objCmd).Fill(objTable)
        End Using
        Return objTable
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Process.Start("kill", "-TERM " & objStart.Id).WaitForExit()
        objStart.WaitForExit(30000)
        File.Delete(strDb)
    End Sub

End Class

<CollectionDefinition("site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>
''' The example page as a browser holds it: every input of the form is posted back, a checkbox
''' only when ticked, with the button pressed.
''' </summary>
Public Class WebPage

    Public Html As String
    Private ReadOnly strUrl As String

    Public Sub New(ByVal strUrl As String)
        Me.strUrl = strUrl
        Html = New WebClient With {.Encoding = Encoding.UTF8}.DownloadString(strUrl)
    End Sub

    ''' <summary>
    ''' Posts the form; pairs of name and value change it, a value of Nothing leaves the input out.
    ''' </summary>
    Public Function Post(ByVal strButton As String, ByVal ParamArray strPairs() As String) As WebPage
        Dim objForm As New NameValueCollection
        For Each m As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim strName As String = Attribute(m.Value, "name")
            Dim strType As String = Attribute(m.Value, "type")
            If strType = "submit" OrElse (strType = "checkbox" AndAlso m.Value.IndexOf("checked", StringComparison.OrdinalIgnoreCase) = -1) Then Continue For
            objForm(strName) = WebUtility.HtmlDecode(Attribute(m.Value, "value"))
        Next
        If strButton IsNot Nothing Then objForm(strButton) = "x"
        For intIndex As Integer = 0 To strPairs.Length - 1 Step 2
            objForm.Remove(strPairs(intIndex))
            If strPairs(intIndex + 1) IsNot Nothing Then objForm(strPairs(intIndex)) = strPairs(intIndex + 1)
        Next
        Html = Encoding.UTF8.GetString(New WebClient().UploadValues(strUrl, objForm))
        Return Me
    End Function

    Private Shared Function Attribute(ByVal strTag As String, ByVal strName As String) As String
        Return Regex.Match(strTag, " " & strName & "=([""'])(.*?)\1").Groups(2).Value
    End Function

    ''' <summary>
    ''' The part of the page that the control renders: G before the payment control, P after it.
    ''' </summary>
    Public Function Section(ByVal strCtrl As String) As String
        Dim intSplit As Integer = Html.IndexOf("Payment items")
        Return If(strCtrl = "G", Html.Substring(0, intSplit), Html.Substring(intSplit))
    End Function

    ''' <summary>
    ''' The renamed input n of detail atdNo in the control's part, as rendered.
    ''' </summary>
    Public Function Tag(ByVal strCtrl As String, ByVal intAtdNo As Integer, ByVal intN As Integer) As String
        Return Regex.Match(Section(strCtrl), "<input [^>]*name='[^']*_tm" & intAtdNo & "_" & intN & "'[^>]*>").Value
    End Function

    Public Function Name(ByVal strCtrl As String, ByVal intAtdNo As Integer, ByVal intN As Integer) As String
        Return Attribute(Tag(strCtrl, intAtdNo, intN), "name")
    End Function

End Class
