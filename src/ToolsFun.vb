Imports System.Configuration
Imports System.Data.SqlClient

Namespace Global.ToolsFun

    Public Module MsDbFun
        ''' <summary>
        ''' A new, closed connection from the connection string "MsDb" in web.config.
        ''' </summary>
        Public Function NewConn() As SqlConnection
            Return New SqlConnection(ConfigurationManager.ConnectionStrings("MsDb").ConnectionString)
        End Function
    End Module

    Public Module WebMsgFun
        ''' <summary>
        ''' Shows the message to the user of the running page as a script alert.
        ''' </summary>
        Public Sub Show(ByVal strMessage As String)
            Dim objPage As Page = CType(HttpContext.Current.Handler, Page)
            objPage.ClientScript.RegisterStartupScript(GetType(WebMsgFun), strMessage, _
                "alert(" & HttpUtility.JavaScriptStringEncode(strMessage, True) & ");", True)
        End Sub
    End Module

End Namespace
