Imports System.Data.SqlClient

Namespace Global.DB.AttItems.DAT

    ''' <summary>
    ''' Reads the catalog (K kinds, TM items, TD details) and the details stored for a record. The
    ''' caller gives the select list, an extra condition and the order expression; these add the
    ''' FROM, the joins and the WHERE on the keys. An empty kind code reads every kind.
    ''' </summary>
    Public Class attGroupItem

        Public Shared Function GetAttTable(ByVal parAtkCode As String, _
                Optional ByVal parAtmCode As String = Nothing, Optional ByVal parAtdNo As String = Nothing, _
                Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing, _
                Optional ByVal parOrder As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return FillTable(parSelect & " From attKind K Inner Join attMain TM On TM.atkCode = K.atkCode" & _
                " Inner Join attDetail TD On TD.atmCode = TM.atmCode Where 1 = 1" & _
                If(parAtkCode & "" = "", "", " And K.atkCode = @atkCode"), parWhere, parOrder, parTrans, _
                NewParam("@atkCode", parAtkCode))
        End Function

        ''' <summary>
        ''' The details stored for a record of CtrlGrpItemData, with the item names of the catalog.
        ''' </summary>
        Public Shared Function GetAttSaveTable(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                ByVal parAcmNo1 As Integer, ByVal parAtkCode As String, _
                Optional ByVal parAtmCode As String = Nothing, Optional ByVal parAtdNo As String = Nothing, _
                Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing, _
                Optional ByVal parOrder As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return FillTable(parSelect & " From (Select A.*, TM.atmName From ActMainAtt A" & _
                " Inner Join attMain TM On TM.atmCode = A.atmCode) S" & _
                " Where acmYear = @acmYear And acmNo = @acmNo And acmNo1 = @acmNo1" & _
                If(parAtkCode & "" = "", "", " And atkCode = @atkCode"), parWhere, parOrder, parTrans, _
                NewParam("@acmYear", parAcmYear), NewParam("@acmNo", parAcmNo), NewParam("@acmNo1", parAcmNo1), _
                NewParam("@atkCode", parAtkCode))
        End Function

        ''' <summary>
        ''' The stored details to edit: the same rows as GetAttSaveTable.
        ''' </summary>
        Public Shared Function GetEditTable(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                ByVal parAcmNo1 As Integer, ByVal parAtkCode As String, _
                Optional ByVal parAtmCode As String = Nothing, Optional ByVal parAtdNo As String = Nothing, _
                Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing, _
                Optional ByVal parOrder As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return GetAttSaveTable(parAcmYear, parAcmNo, parAcmNo1, parAtkCode, parAtmCode, parAtdNo, _
                parSelect, parWhere, parOrder, parTrans)
        End Function

        ''' <summary>
        ''' The details stored for a payment of CtrlPayGrpItemData. They are the same in every work
        ''' status.
        ''' </summary>
        Public Shared Function GetActPayAttTable(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, _
                ByVal parAcmNo1 As Integer, ByVal parAcpPayYear As Integer, ByVal parAcpPayNo As Integer, _
                ByVal parAcpPayNo1 As Integer, ByVal parAtkCode As String, _
                Optional ByVal parAtmCode As String = Nothing, Optional ByVal parAtdNo As String = Nothing, _
                Optional ByVal parWorkStatus As String = Nothing, _
                Optional ByVal parSelect As String = Nothing, Optional ByVal parWhere As String = Nothing, _
                Optional ByVal parOrder As String = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing) As DataTable
            Return FillTable(parSelect & " From ActPayAtt Where acmYear = @acmYear And acmNo = @acmNo And acmNo1 = @acmNo1" & _
                " And acpPayYear = @acpPayYear And acpPayNo = @acpPayNo And acpPayNo1 = @acpPayNo1" & _
                If(parAtkCode & "" = "", "", " And atkCode = @atkCode"), parWhere, parOrder, parTrans, _
                NewParam("@acmYear", parAcmYear), NewParam("@acmNo", parAcmNo), NewParam("@acmNo1", parAcmNo1), _
                NewParam("@acpPayYear", parAcpPayYear), NewParam("@acpPayNo", parAcpPayNo), _
                NewParam("@acpPayNo1", parAcpPayNo1), NewParam("@atkCode", parAtkCode))
        End Function

        Friend Shared Function NewParam(ByVal strName As String, ByVal objValue As Object) As SqlParameter
            Return New SqlParameter(strName, If(objValue, DBNull.Value))
        End Function

        Private Shared Function FillTable(ByVal strSql As String, ByVal parWhere As String, ByVal parOrder As String, _
                ByVal parTrans As SqlTransaction, ByVal ParamArray objParams() As SqlParameter) As DataTable
            Dim objTable As New DataTable
            Dim objConn As SqlConnection = If(parTrans Is Nothing, ToolsFun.MsDbFun.NewConn(), parTrans.Connection)
            strSql = strSql & parWhere & If(parOrder & "" = "", "", " Order By " & parOrder)
            Using objCmd As New SqlCommand(strSql, objConn, parTrans)
                For Each objParam In objParams
                    If strSql.Contains(objParam.ParameterName) Then objCmd.Parameters.Add(objParam)
                Next
                Call New SqlDataAdapter(objCmd).Fill(objTable)
            End Using
            If parTrans Is Nothing Then objConn.Dispose()
            Return objTable
        End Function

        ''' <summary>
        ''' Runs on the caller's command and transaction; without a transaction it opens its own
        ''' connection and closes it.
        ''' </summary>
        Friend Shared Function ExecSql(ByVal strSql As String, ByVal parSqlCm As SqlCommand, ByVal parConn As SqlConnection, _
                ByVal parTrans As SqlTransaction, ByVal ParamArray objParams() As SqlParameter) As Integer
            Dim objConn As SqlConnection
            Dim objCmd As SqlCommand
            If parTrans Is Nothing Then
                objConn = ToolsFun.MsDbFun.NewConn()
                objConn.Open()
                objCmd = objConn.CreateCommand()
            Else
                objConn = If(parConn, parTrans.Connection)
                objCmd = If(parSqlCm, objConn.CreateCommand())
                objCmd.Connection = objConn
                objCmd.Transaction = parTrans
            End If
            Try
                objCmd.CommandText = strSql
                objCmd.Parameters.Clear()
                For Each objParam In objParams
                    If strSql.Contains(objParam.ParameterName) Then objCmd.Parameters.Add(objParam)
                Next
                Return objCmd.ExecuteNonQuery()
            Finally
                If parTrans Is Nothing Then objConn.Dispose()
            End Try
        End Function

    End Class

    ''' <summary>
    ''' The detail rows of a record of CtrlGrpItemData.
    ''' </summary>
    Public Class ActMainAtt

        Public Shared Sub InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, _
                ByVal parAcmNo2 As Integer, ByVal parAtkCode As String, ByVal parAtmCode As String, ByVal parAtdNo As Integer, _
                ByVal parAtkName As String, ByVal parAtdNameHtml As String, _
                Optional ByVal parAttRemark As String = Nothing, Optional ByVal parUpdUser As String = Nothing, _
                Optional ByVal parAttStatus As Integer = 0, Optional ByVal parAcmAtkOrderNo As Integer = 0, _
                Optional ByVal parAcmAtmOrderNo As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, _
                Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            attGroupItem.ExecSql("Insert Into ActMainAtt (acmYear, acmNo, acmNo1, acmNo2, atkCode, atmCode, atdNo," & _
                " atkName, atdNameHtml, attStatus, acmAtkOrderNo, acmAtmOrderNo) Values (@acmYear, @acmNo, @acmNo1," & _
                " @acmNo2, @atkCode, @atmCode, @atdNo, @atkName, @atdNameHtml, @attStatus, @acmAtkOrderNo, @acmAtmOrderNo)", _
                parSqlCm, parConn, parTrans, _
                attGroupItem.NewParam("@acmYear", parAcmYear), attGroupItem.NewParam("@acmNo", parAcmNo), _
                attGroupItem.NewParam("@acmNo1", parAcmNo1), attGroupItem.NewParam("@acmNo2", parAcmNo2), _
                attGroupItem.NewParam("@atkCode", parAtkCode), attGroupItem.NewParam("@atmCode", parAtmCode), _
                attGroupItem.NewParam("@atdNo", parAtdNo), attGroupItem.NewParam("@atkName", parAtkName), _
                attGroupItem.NewParam("@atdNameHtml", parAtdNameHtml), attGroupItem.NewParam("@attStatus", parAttStatus), _
                attGroupItem.NewParam("@acmAtkOrderNo", parAcmAtkOrderNo), attGroupItem.NewParam("@acmAtmOrderNo", parAcmAtmOrderNo))
        End Sub

        ''' <summary>
        ''' Removes every detail row of the record.
        ''' </summary>
        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcmNo1 As Integer, _
                Optional ByVal parAcmNo2 As Integer = 0, Optional ByVal parAtkCode As String = Nothing, _
                Optional ByVal parSqlCm As SqlCommand = Nothing, Optional ByVal parConn As SqlConnection = Nothing, _
                Optional ByVal parTrans As SqlTransaction = Nothing)
            attGroupItem.ExecSql("Delete From ActMainAtt Where acmYear = @acmYear And acmNo = @acmNo And acmNo1 = @acmNo1", _
                parSqlCm, parConn, parTrans, _
                attGroupItem.NewParam("@acmYear", parAcmYear), attGroupItem.NewParam("@acmNo", parAcmNo), _
                attGroupItem.NewParam("@acmNo1", parAcmNo1))
        End Sub

    End Class

    ''' <summary>
    ''' The detail rows of a payment of CtrlPayGrpItemData.
    ''' </summary>
    Public Class ActPayAtt

        Public Shared Sub InsertData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAtkCode As String, _
                ByVal parAcpNo2 As Integer, ByVal parAtmCode As String, ByVal parAtdNo As Integer, ByVal parAtkName As String, _
                ByVal parAtmName As String, ByVal parAtdNameHtml As String, ByVal parAcmNo1 As Integer, _
                Optional ByVal parAttRemark As String = Nothing, Optional ByVal parUpdUser As String = Nothing, _
                Optional ByVal parAttStatus As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, _
                Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            attGroupItem.ExecSql("Insert Into ActPayAtt (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpNo2," & _
                " atkCode, atmCode, atdNo, atkName, atmName, atdNameHtml, attStatus) Values (@acmYear, @acmNo, @acmNo1," & _
                " @acpPayYear, @acpPayNo, @acpPayNo1, @acpNo2, @atkCode, @atmCode, @atdNo, @atkName, @atmName," & _
                " @atdNameHtml, @attStatus)", parSqlCm, parConn, parTrans, _
                attGroupItem.NewParam("@acmYear", parAcmYear), attGroupItem.NewParam("@acmNo", parAcmNo), _
                attGroupItem.NewParam("@acmNo1", parAcmNo1), attGroupItem.NewParam("@acpPayYear", parAcpPayYear), _
                attGroupItem.NewParam("@acpPayNo", parAcpPayNo), attGroupItem.NewParam("@acpPayNo1", parAcpPayNo1), _
                attGroupItem.NewParam("@acpNo2", parAcpNo2), attGroupItem.NewParam("@atkCode", parAtkCode), _
                attGroupItem.NewParam("@atmCode", parAtmCode), attGroupItem.NewParam("@atdNo", parAtdNo), _
                attGroupItem.NewParam("@atkName", parAtkName), attGroupItem.NewParam("@atmName", parAtmName), _
                attGroupItem.NewParam("@atdNameHtml", parAtdNameHtml), attGroupItem.NewParam("@attStatus", parAttStatus))
        End Sub

        ''' <summary>
        ''' Removes the payment's detail rows of one kind, or of every kind when the code is empty.
        ''' </summary>
        Public Shared Sub DeleteData(ByVal parAcmYear As Integer, ByVal parAcmNo As Integer, ByVal parAcpPayYear As Integer, _
                ByVal parAcpPayNo As Integer, ByVal parAcpPayNo1 As Integer, ByVal parAtkCode As String, _
                Optional ByVal parAcpNo2 As Integer = 0, Optional ByVal parSqlCm As SqlCommand = Nothing, _
                Optional ByVal parConn As SqlConnection = Nothing, Optional ByVal parTrans As SqlTransaction = Nothing)
            attGroupItem.ExecSql("Delete From ActPayAtt Where acmYear = @acmYear And acmNo = @acmNo" & _
                " And acpPayYear = @acpPayYear And acpPayNo = @acpPayNo And acpPayNo1 = @acpPayNo1" & _
                If(parAtkCode & "" = "", "", " And atkCode = @atkCode"), parSqlCm, parConn, parTrans, _
                attGroupItem.NewParam("@acmYear", parAcmYear), attGroupItem.NewParam("@acmNo", parAcmNo), _
                attGroupItem.NewParam("@acpPayYear", parAcpPayYear), attGroupItem.NewParam("@acpPayNo", parAcpPayNo), _
                attGroupItem.NewParam("@acpPayNo1", parAcpPayNo1), attGroupItem.NewParam("@atkCode", parAtkCode))
        End Sub

    End Class

End Namespace
