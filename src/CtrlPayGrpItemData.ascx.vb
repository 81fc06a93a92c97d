' Shows a three-level tree of group items and saves the choices made in it: GridView1 rows keyed
' by atkCode, a DataList1 in each row keyed by atmCode, and a DataList2 in each item whose Literal
' holds HTML markup with input tags. Three DataTables hold the levels and are linked by
' parent-code columns, and BindGridView1 binds them nested in PreRender. In add or edit mode,
' Page_Load rebuilds the tables from the posted-back controls. In any other mode, PreRender
' reloads them from GetActPayAttTable. Saving walks the same control tree and merges each posted
' form value into its item's markup through get_LiteralArray and get_PostLiteral. It then writes
' one row per DataList2 item inside a transaction, so the host must set the public key fields and
' status before Load.
Imports Microsoft.VisualBasic
Imports System.Web.UI.WebControls
Imports ToolsFun.FunData

Public Class CtrlPayGrpItemData
    Inherits System.Web.UI.UserControl

    '變數宣告
    Public strCtrlModFlag As String ''異動註記
    Public strCtrlAtmCode As String ''事假代碼
    Public strCtrlMenuCode As String

    ''' <summary>
    ''' These six integers form the record key given to every GetActPayAttTable call. InsertData
    ''' also receives all six. DeleteData receives all of them except intCtrlAcmNo1.
    ''' </summary>
    Public intCtrlAcmYear As Integer
    Public intCtrlAcmNo As Integer
    Public intCtrlAcmNo1 As Integer
    Public intCtrlAcpPayYear As Integer
    Public intCtrlAcpPayNo As Integer
    Public intCtrlAcpPayNo1 As Integer

    ''' <summary>
    ''' Set to "add" or "edit", the tables are rebuilt from the posted controls and PreRender skips
    ''' the database reload. SaveData sets it to "save", CancelData to "cancel", and a successful
    ''' DeleteData to "".
    ''' </summary>
    Public strCtrlWorkStatus As String
    ''' <summary>
    ''' objGrid3DT holds atkCode and atkName, objList1DT holds atm rows with their parent atkCode,
    ''' and objList2DT holds atd rows with their atdNameHtml markup and parent atmCode. As instance
    ''' fields, they start as Nothing on every request.
    ''' </summary>
    Private objGrid3DT As DataTable
    Private objList1DT As DataTable
    Private objList2DT As DataTable


    ''' <summary>
    ''' Passed as a filter to every query and to DeleteData.
    ''' </summary>
    Public strCtrlAtkCode As String



    Protected Sub Page_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

        ' The trailing " And 1=2 " condition matches no rows, so each table gets its columns and
        ' no data. SaveGrid2Data needs these columns to add rows. A table already set earlier in
        ' the same request is kept.
        If objGrid3DT Is Nothing Then objGrid3DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atkCode, atkName ", " And 1=2 ")
        If objList1DT Is Nothing Then objList1DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atmCode, atmName, atkCode ", " And 1=2 ")
        If objList2DT Is Nothing Then objList2DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atdNo, atdNameHtml, atmCode ", " And 1=2 ")

        ' In add or edit mode, the tables are refilled from the controls as posted, so the user's
        ' ticks and typed text survive the round trip and PreRender rebinds them.
        If strCtrlWorkStatus = "add" OrElse strCtrlWorkStatus = "edit" Then
            SaveGrid2Data()
        End If

        ' Returning false from onclick cancels the postback, so BtnLoadItem_Click runs only when
        ' both confirmations are accepted.
        BtnLoadItem.Attributes.Add("onclick", "if(confirm('是否重新載入可用事項?')) return confirm('會清除現有勾選項目，確定是否要重新載入?'); else return false;")
    End Sub
    ''' <summary>
    ''' Raised in PreRender just before the tables are reloaded from the database. Because it is
    ''' Shared, handlers attach to the class rather than to one control instance.
    ''' </summary>
    Public Shared Event GetCurrentAcmNo1Val()

    ''' <summary>
    ''' Click handlers run after Load and before PreRender. Tables set by BtnLoadItem_Click, AddData
    ''' or EditData are therefore the ones bound here, as long as the status is "add" or "edit". Any
    ''' other status replaces them with the full saved entries, because this time the query has no "
    ''' And 1=2 " condition.
    ''' </summary>
    Private Sub Page_PreRender(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.PreRender

        If strCtrlWorkStatus <> "add" And strCtrlWorkStatus <> "edit" Then
            RaiseEvent GetCurrentAcmNo1Val()

            objGrid3DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atkCode, atkName ")
            objList1DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atmCode, atmName, atkCode ")
            objList2DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atdNo, atdNameHtml, atmCode ")
        Else
        End If

        BindGridView1()
    End Sub

#Region "GridView1"
    ''' <summary>
    ''' Binds the grid to objGrid3DT. Each row's atkCode is read back from the ToolTip of
    ''' LBdgAtkName, and that row's DataList1 is bound to objList1DT filtered by it. Each DataList1
    ''' item's atmCode is then read from LBdlName's ToolTip, and its DataList2 is bound to
    ''' objList2DT filtered the same way.
    ''' </summary>
    Private Sub BindGridView1()
        With GridView1
            .DataSource = objGrid3DT
            .DataBind()

            Dim objGRow As GridViewRow


            Dim objLBdgAtkName As Label
            Dim objDList1 As DataList

            Dim objLBdlName As Label
            Dim objDList2 As DataList

            Dim strId_atkCode As String
            Dim strId_atmCode As String
            For index = 0 To .Rows.Count - 1
                objGRow = .Rows(index)

                objLBdgAtkName = objGRow.FindControl("LBdgAtkName")
                If objLBdgAtkName IsNot Nothing Then strId_atkCode = objLBdgAtkName.ToolTip Else strId_atkCode = ""

                objDList1 = objGRow.FindControl("DataList1")
                If (objDList1 IsNot Nothing) Then

                    With objDList1
                        ' DefaultView is shared by every row, so the filter is set right before
                        ' each DataBind. Items are created from the rows visible at that moment.
                        ' For example, a row with ToolTip "A1" gets only the atm rows whose
                        ' atkCode is "A1".
                        objList1DT.DefaultView.RowFilter = "atkCode='" & strId_atkCode & "'"
                        .DataSource = objList1DT.DefaultView
                        .DataBind()


                        Dim objItemObj As DataListItem


                        For index1 = 0 To objDList1.Items.Count - 1
                            objItemObj = .Items(index1)

                            objLBdlName = objItemObj.FindControl("LBdlName")
                            If objLBdlName IsNot Nothing Then strId_atmCode = objLBdlName.ToolTip Else strId_atmCode = ""
                            ' When a group has only one atm item, that item's name label is
                            ' hidden. With two or more items, every label is shown.
                            If objDList1.Items.Count <= 1 Then objLBdlName.Visible = False Else objLBdlName.Visible = True

                            objDList2 = objItemObj.FindControl("DataList2")
                            If objDList2 IsNot Nothing Then
                                With objDList2
                                    objList2DT.DefaultView.RowFilter = "atmCode='" & strId_atmCode & "'"
                                    .DataSource = objList2DT.DefaultView
                                    .DataBind()
                                End With
                            End If

                        Next
                    End With
                End If
            Next
        End With
    End Sub


    ''' <summary>
    ''' 點選打勾時把使用者勾選資料寫入grid2中
    ''' </summary>
    Private Sub SaveGrid2Data()

        ' Clear drops the rows but keeps the columns, which is why Page_Load loads the empty
        ' schemas first. The tables are then rebuilt from the controls: one objGrid3DT row per
        ' grid row, one objList1DT row per DataList1 item tagged with its atkCode, and one
        ' objList2DT row per DataList2 item tagged with its atmCode.
        objGrid3DT.Clear()
        objList1DT.Clear()
        objList2DT.Clear()

        Dim objNewGridRow As DataRow

        Dim objGRow As GridViewRow


        Dim objLBdgAtkName As Label
        Dim objDList1 As DataList

        Dim objLBdlName As Label
        Dim objDList2 As DataList


        Dim objLBdl2Name As Label

        Dim strId_atkCode As String
        Dim strId_atkName As String
        Dim strId_atmCode As String
        Dim strId_atmName As String
        Dim strId_atdNo As String
        Dim strId_atdName As String
        Dim objLiteral As Literal


        With GridView1

            For index = 0 To .Rows.Count - 1
                objGRow = .Rows(index)


                objLBdgAtkName = objGRow.FindControl("LBdgAtkName")
                If objLBdgAtkName IsNot Nothing Then
                    strId_atkCode = objLBdgAtkName.ToolTip
                    ' Label text is decoded before storing, so for example "&amp;" is stored as
                    ' "&".
                    strId_atkName = Server.HtmlDecode(objLBdgAtkName.Text)
                Else
                    strId_atkCode = ""
                    strId_atkName = ""
                End If
                objNewGridRow = objGrid3DT.NewRow
                objNewGridRow("atkCode") = strId_atkCode
                objNewGridRow("atkName") = strId_atkName
                objGrid3DT.Rows.Add(objNewGridRow)


                objDList1 = objGRow.FindControl("DataList1")
                If (objDList1 IsNot Nothing) Then
                    With objDList1
                        For index1 = 0 To objDList1.Items.Count - 1

                            objLBdlName = objDList1.Items(index1).FindControl("LBdlName")
                            If objLBdlName IsNot Nothing Then
                                strId_atmCode = objLBdlName.ToolTip
                                strId_atmName = Server.HtmlDecode(objLBdlName.Text)
                            Else
                                strId_atmCode = ""
                                strId_atmName = ""
                            End If


                            objNewGridRow = objList1DT.NewRow
                            objNewGridRow("atkCode") = strId_atkCode
                            objNewGridRow("atmCode") = strId_atmCode
                            objNewGridRow("atmName") = strId_atmName
                            objList1DT.Rows.Add(objNewGridRow)


                            objDList2 = objDList1.Items(index1).FindControl("DataList2")
                            If objDList2 IsNot Nothing Then
                                With objDList2




                                    For index2 = 0 To objDList2.Items.Count - 1


                                        objLBdl2Name = objDList2.Items(index2).FindControl("LBdl2Name")
                                        If objLBdlName IsNot Nothing Then
                                            strId_atdNo = objLBdl2Name.ToolTip
                                            strId_atdName = objLBdl2Name.Text
                                        Else
                                            strId_atdNo = ""
                                            strId_atdName = ""
                                        End If

                                        objLiteral = objDList2.Items(index2).FindControl("Literal1")


                                        ' The stored atdNameHtml is the item's markup with the
                                        ' current posted values merged in, not the label text.
                                        ' When PreRender rebinds it, the inputs show what the user
                                        ' entered.
                                        strId_atdName = get_PostLiteral(get_LiteralArray(objLiteral.Text))



                                        objNewGridRow = objList2DT.NewRow
                                        objNewGridRow("atmCode") = strId_atmCode
                                        objNewGridRow("atdNo") = strId_atdNo
                                        objNewGridRow("atdNameHtml") = strId_atdName
                                        objList2DT.Rows.Add(objNewGridRow)
                                    Next
                                End With
                            End If
                        Next
                    End With
                End If
            Next
        End With

    End Sub

#End Region


#Region "DataList1的事件"

    Public Sub DataList1_ItemCreated(sender As Object, e As System.Web.UI.WebControls.DataListItemEventArgs)


    End Sub

    Public Sub DataList1_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataListItemEventArgs)


    End Sub

#End Region

#Region "DataList2的事件"
    Public Sub DataList2_ItemCreated(sender As Object, e As System.Web.UI.WebControls.DataListItemEventArgs)


    End Sub


    ''' <summary>
    ''' Each input in the Literal markup carries the placeholder name='##'. Each placeholder is
    ''' replaced in order with a name built from the DataList's ClientID, "_tm", the LBdl2Name text
    ''' and the 1-based position. Every input is then posted under its own key, which
    ''' get_PostLiteral reads back through Request. For example, with ClientID "G_DL2", label "5"
    ''' and two placeholders, the names become G_DL2_tm5_1 and G_DL2_tm5_2.
    ''' </summary>
    Public Sub DataList2_ItemDataBound(sender As Object, e As System.Web.UI.WebControls.DataListItemEventArgs)
        Dim objItemObj As DataListItem = e.Item

        Dim objLiteral As Literal
        Dim objCheckBox As CheckBox
        Dim objLabel As Label

        If objItemObj.ItemType = ListItemType.Item Or objItemObj.ItemType = ListItemType.AlternatingItem Then
            objCheckBox = objItemObj.FindControl("CheckBox1")
            objLabel = objItemObj.FindControl("LBdl2Name")
            objLiteral = objItemObj.FindControl("Literal1")

            ' The text and the pattern are encoded the same way, character by character. The count
            ' therefore equals the number of raw placeholders in the markup.
            Dim vCnt As Integer = CountStrings(Server.HtmlEncode(objLiteral.Text), Server.HtmlEncode("name='##'"))
            If vCnt > 0 Then
                For vIdx As Integer = 1 To vCnt
                    ' Earlier placeholders were already replaced, so IndexOf always finds the next
                    ' one still pending. vRight skips the 9 characters of name='##'.
                    Dim vIndex As Integer = objLiteral.Text.IndexOf("name='##'")
                    Dim vLeft As String = Left(objLiteral.Text, vIndex)
                    Dim vAddString As String = "name='" & sender.clientID & "_tm" & objLabel.Text & "_" & vIdx & "'"
                    Dim vRight As String = Right(objLiteral.Text, Len(objLiteral.Text) - vIndex - Len("name='##'"))
                    objLiteral.Text = vLeft & vAddString & vRight
                Next
            End If

        End If
    End Sub

    ''' <summary>
    ''' The second argument is used as a regular expression, and the number of non-overlapping
    ''' matches is returned. Callers pass plain text such as "&lt;input ", which holds no pattern
    ''' characters.
    ''' </summary>
    Function CountStrings(ByVal searchString As String, ByVal regexString As String) As Int32
        Dim rxExpression As New Text.RegularExpressions.Regex(regexString)
        Return rxExpression.Matches(searchString).Count
    End Function

    ''' <summary>
    ''' 將已放入DB的資料重新載入至checkbox與radiobutton中
    ''' </summary>
    Public Sub DataList_Restore()

        ' Rewrites every DataList2 Literal with its posted values merged in, using the same
        ' split-and-merge path as saving, so the rendered inputs keep what was entered.
        Dim objDList1 As DataList
        Dim objDList2 As DataList
        Dim objCheckBox As CheckBox
        Dim objLiteral As Literal

        With GridView1
            For index = 0 To .Rows.Count - 1
                objDList1 = .Rows(index).FindControl("DataList1")
                If Not objDList1 Is Nothing Then
                    With objDList1
                        For index1 = 0 To objDList1.Items.Count - 1
                            objDList2 = objDList1.Items(index1).FindControl("DataList2")
                            If Not objDList2 Is Nothing Then
                                With objDList2
                                    For index2 = 0 To objDList2.Items.Count - 1
                                        objCheckBox = objDList2.Items(index2).FindControl("CheckBox1")
                                        objLiteral = objDList2.Items(index2).FindControl("Literal1")
                                        objLiteral.Text = get_PostLiteral(get_LiteralArray(objLiteral.Text))
                                    Next
                                End With
                            End If
                        Next
                    End With
                End If
            Next
        End With
    End Sub

    ''' <summary>
    ''' 將已放入DB的資料重新載入至checkbox與radiobutton中
    ''' </summary>
    Public Function get_PostLiteral(ByVal objTextArray As Array, Optional ByVal objItemName As String = Nothing) As String


        ' Works on the pieces from get_LiteralArray. A piece containing "<input " has its
        ' single-quoted name, type and value attributes read, then its posted value is looked up
        ' in Request under that name. Only "text" and "checkbox" are changed, so any other type,
        ' radio included, passes through unchanged.
        Dim vReturn As String = ""

        For index = 0 To UBound(objTextArray)
            Dim vName As String
            Dim vType As String
            Dim vValue As String
            If objTextArray(index).IndexOf("<input ") <> -1 Then
                vName = Me.get_RangeValue(objTextArray(index), "name='", "'")
                vType = Me.get_RangeValue(objTextArray(index), "type='", "'")
                vValue = Me.get_RangeValue(objTextArray(index), "value='", "'")

                Select Case vType
                    Case "text"
                        ' The old value attribute is removed and the posted one is inserted,
                        ' encoded, before "/>". For example, "<input type='text' name='n' value=''
                        ' />" with "a<b" posted becomes "<input type='text' name='n'
                        ' value='a&lt;b' />".
                        objTextArray(index) = objTextArray(index).Replace(" value=''", "")
                        objTextArray(index) = objTextArray(index).Replace(" value='" & vValue & "'", "")
                        objTextArray(index) = objTextArray(index).Replace("/>", "value='" & Server.HtmlEncode(Request(vName)) & "' />")
                    Case "checkbox"
                        ' For a box with a non-empty value, an unchecked box posts nothing, so the
                        ' comparison fails and CHECKED is removed. A checked box gets CHECKED
                        ' added once, even across repeated postbacks.
                        If vValue = Request(vName) Then
                            If objTextArray(index).IndexOf("CHECKED") = -1 Then
                                objTextArray(index) = objTextArray(index).Replace("/>", "CHECKED />")
                            End If
                        Else
                            objTextArray(index) = objTextArray(index).Replace("CHECKED", "")
                        End If
                End Select

            End If
            ' The pieces are consecutive slices of the original markup, so joining them with no
            ' separator rebuilds it, with only the edited tags changed.
            vReturn &= objTextArray(index)
        Next

        Return vReturn
    End Function

    ''' <summary>
    ''' 將以放入DB的資料自Split，以array呈現
    ''' </summary>
    Public Function get_LiteralArray(ByVal objText As String) As Array

        ' Cuts the markup into alternating text and tag pieces, with vbNullChar as the separator.
        ' The loop runs once per "<input " found, and each pass takes the text before the next
        ' "<", whatever tag that opens, then the tag up to and including "/>". For example, "Hours
        ' <input type='text' name='a' /> h" gives "Hours ", the input tag and " h". Markup that
        ' starts with a tag yields an empty first piece.
        Dim vReturn As String = ""
        Dim vText As String = objText
        Dim vCnt As Integer
        Dim vReturnText As String = ""
        Dim vArray As String()

        vCnt = CountStrings(vText, "<input ")
        If vCnt > 0 Then
            For i As Integer = 1 To vCnt
                Dim vIndex As Integer = -1

                vIndex = vText.IndexOf("<")
                Try
                    ' If no "<" is left, Left gets -1 and throws before anything is appended. The
                    ' loop then stops and the rest of the text becomes one final piece.
                    vReturn &= Left(vText, vIndex) & vbNullChar
                    vText = Right(vText, Len(vText) - vIndex)
                    vIndex = vText.IndexOf("/>") + 2
                    vReturn &= Left(vText, vIndex) & vbNullChar
                    vText = Right(vText, Len(vText) - vIndex)
                Catch : Exit For
                End Try
            Next
        End If

        vReturnText = vReturn & vText

        ' A trailing separator appears when the markup ends with a tag. It is dropped so the array
        ' has no empty last element. The separator is vbNullChar, which neither typed text nor the
        ' HTML holds, so a "|" in either stays whole.
        If Right(vReturnText, 1) = vbNullChar Then
            vReturnText = Left(vReturnText, Len(vReturnText) - 1)
        End If

        vArray = Split(vReturnText, vbNullChar)

        Return vArray
    End Function
    ''' <summary>
    ''' Returns the text between the first startStr and the next endStr after it, or "" when
    ''' startStr is absent. For example, "&lt;input type='text' name='n1' /&gt;" with "name='" gives
    ''' "n1".
    ''' </summary>
    Public Function get_RangeValue(ByVal targetStr As String, ByVal startStr As String, Optional ByVal endStr As String = "'") As String
        Dim vReturn As String = ""

        Dim vIndex As Integer = targetStr.IndexOf(startStr)
        If vIndex <> -1 Then
            vIndex += Len(startStr)
            targetStr = Right(targetStr, Len(targetStr) - vIndex)
            vIndex = targetStr.IndexOf(endStr)
            vReturn = Left(targetStr, vIndex)
        End If

        Return vReturn
    End Function
#End Region

    ''' <summary>
    ''' 新增時用來初始化相關元件
    ''' </summary>
    Public Sub AddData()

        ' Loads all three tables through GetAttTable, the same source BtnLoadItem_Click uses. The
        ' status must be "add" so that PreRender keeps these tables instead of reloading.
        TxtClear()
        BtnAddStatus()


        objGrid3DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct K.atkCode, K.atkName ")
        objList1DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct TM.atmCode, TM.atmName, TM.atkCode ")
        objList2DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct TD.atdNo, TD.atdNameHtml, TD.atmCode ")
    End Sub

    ''' <summary>
    ''' 顯示所選的相關資料
    ''' </summary>
    Public Sub EditData()
        ' Uses the same queries PreRender runs, so the user starts from the saved entries. The
        ' status must be "edit" so that PreRender binds these tables unchanged.
        BtnAddStatus()

        objGrid3DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atkCode, atkName ")
        objList1DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atmCode, atmName, atkCode ")
        objList2DT = DB.AttItems.DAT.attGroupItem.GetActPayAttTable(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcmNo1, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, , , strCtrlWorkStatus, " Select Distinct atdNo, atdNameHtml, atmCode ")

    End Sub

    ''' <summary>
    ''' 刪除資料
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)
        ' Parameters other than parTrans are not used. Clearing the status only on success makes
        ' the next PreRender reload from the database.
        If UpdateDeleteData(parTrans) = "Y" Then
            strCtrlWorkStatus = ""
        End If
    End Sub

    ''' <summary>
    ''' 儲存資料
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlClient.SqlCommand = Nothing, Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing)

        ' The tables are rebuilt from the controls before validating. A non-"OK" result is thrown
        ' as an Exception carrying the message. If the update reports "N", the status stays "add"
        ' or "edit", so the reload button and the entered data remain.
        SaveGrid2Data()
        Dim chkRet As String = CheckAllInputData(parTrans)

        If chkRet = "OK" Then
            If strCtrlWorkStatus = "add" Then
                If UpdateAddData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strCtrlWorkStatus = "save"

                End If

            ElseIf strCtrlWorkStatus = "edit" Then
                If UpdateEditData(parTrans) = "Y" Then
                    BtnSaveStatus()
                    strCtrlWorkStatus = "save"
                End If
            End If
        Else
            Throw New Exception(chkRet)
        End If

    End Sub

    ''' <summary>
    ''' 取消資料
    ''' </summary>
    Public Sub CancelData()
        ' "cancel" is neither add nor edit, so this request's PreRender reloads the saved entries,
        ' and unsaved changes are dropped from the display.
        BtnSaveStatus()
        strCtrlWorkStatus = "cancel"
    End Sub

    ''' <summary>
    ''' 新增時啟用重新載入按鈕
    ''' </summary>
    Public Sub BtnAddStatus()
        BtnLoadItem.Enabled = True

    End Sub

    ''' <summary>
    ''' 儲存後停用重新載入按鈕
    ''' </summary>
    Public Sub BtnSaveStatus()

        BtnLoadItem.Enabled = False

    End Sub

    ''' <summary>
    ''' 清空元件裡存在的資料
    ''' </summary>
    Public Sub TxtClear()

    End Sub

    ''' <summary>
    ''' 檢查資料正確性，沒問題時回傳OK，否則就會回傳錯誤訊息提示
    ''' </summary>
    Private Function CheckAllInputData(Optional ByVal parSqlTrans As SqlClient.SqlTransaction = Nothing)

        ' Returns the string "OK" or the error text, which SaveData throws as an Exception.
        Dim ThisErMsg As String = ""
        Dim checkCount As Integer = 0

        If ThisErMsg & "" = "" Then
            Return "OK"
        Else
            Return ThisErMsg
        End If
    End Function

    ''' <summary>
    ''' 更新指定假單底下的會計事項與付款事項之新增資料，而舊資料將被刪除。
    ''' </summary>
    Private Function UpdateAddData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing) As String

        ' Without a caller transaction, a connection and transaction are opened here, and this
        ' method commits, rolls back and disposes them. With a caller transaction, its connection
        ' is used, errors are rethrown, and commit and cleanup are left to the caller.
        Dim vTrans As SqlClient.SqlTransaction
        Dim vConn As SqlClient.SqlConnection
        Dim vCom As SqlClient.SqlCommand


        If parTrans Is Nothing Then
            If vConn Is Nothing Then
                vConn = ToolsFun.MsDbFun.NewConn()
            End If
            vConn.Open()
            vTrans = vConn.BeginTransaction
        Else
            vTrans = parTrans
            vConn = parTrans.Connection
        End If

        ' Binding the command to the transaction makes every InsertData call below part of it.
        vCom = vConn.CreateCommand
        vCom.CommandType = CommandType.Text
        vCom.Connection = vConn
        vCom.Transaction = vTrans

        Try
            '帶入共用條件變數
            Dim intDl2SeqNo As Integer = 0

            Dim strDl2NameHtml As String
            Dim objLBdl2Name As Label
            Dim objLiteral As Literal

            Dim strId_atkCode As String
            Dim strId_atkName As String
            Dim strId_atmCode As String
            Dim strId_atmName As String

            Dim objGRow As GridViewRow
            Dim objLBdgAtkName As Label
            Dim objDList1 As DataList
            Dim objLBdlName As Label
            Dim objDList2 As DataList

            ' Earlier entries for the record are deleted first, in the same transaction, so saving
            ' replaces them instead of appending and a failing save keeps them.
            UpdateDeleteData(vTrans)

            With GridView1
                For index = 0 To .Rows.Count - 1
                    objGRow = .Rows(index)



                    objLBdgAtkName = objGRow.FindControl("LBdgAtkName")
                    If objLBdgAtkName IsNot Nothing Then
                        strId_atkCode = objLBdgAtkName.ToolTip
                        strId_atkName = Server.HtmlDecode(objLBdgAtkName.Text)
                    Else
                        strId_atkCode = ""
                        strId_atkName = ""
                    End If

                    objDList1 = objGRow.FindControl("DataList1")
                    If (objDList1 IsNot Nothing) Then

                        With objDList1
                            For index1 = 0 To objDList1.Items.Count - 1

                                objLBdlName = objDList1.Items(index1).FindControl("LBdlName")
                                If objLBdlName IsNot Nothing Then
                                    strId_atmCode = objLBdlName.ToolTip
                                    strId_atmName = Server.HtmlDecode(objLBdlName.Text)
                                Else
                                    strId_atmCode = ""
                                    strId_atmName = ""
                                End If


                                objDList2 = objDList1.Items(index1).FindControl("DataList2")
                                If objDList2 IsNot Nothing Then
                                    With objDList2
                                        For index2 = 0 To objDList2.Items.Count - 1
                                            objLiteral = objDList2.Items(index2).FindControl("Literal1")
                                            objLBdl2Name = objDList2.Items(index2).FindControl("LBdl2Name")
                                            ' The stored markup is the item's Literal with the
                                            ' current posted values merged in.
                                            strDl2NameHtml = get_PostLiteral(get_LiteralArray(objLiteral.Text))
                                            ' The counter is declared outside all loops, so
                                            ' numbering runs across every group for this save. For
                                            ' example, groups with 3 and 2 atd items get 1 to 5.
                                            intDl2SeqNo += 1

                                            DB.AttItems.DAT.ActPayAtt.InsertData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strId_atkCode, intDl2SeqNo, strId_atmCode, objLBdl2Name.Text, strId_atkName, strId_atmName, strDl2NameHtml, intCtrlAcmNo1, , , 0, vCom, vConn, vTrans)
                                        Next
                                    End With
                                End If
                            Next
                        End With
                    End If
                Next
            End With


            If parTrans Is Nothing Then
                vTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            ' Only the transaction owner rolls back and shows the message. Otherwise the exception
            ' reaches the caller, whose own rollback undoes the delete and the inserts together.
            If parTrans Is Nothing Then
                vTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                vCom.Dispose()
                vConn.Close()
                vConn.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' 刪除指定此假單的所有會計事項與付款事項資料
    ''' </summary>
    Private Function UpdateDeleteData(Optional ByRef parTrans As SqlClient.SqlTransaction = Nothing) As String

        ' Removes the entries stored under the key fields and strCtrlAtkCode. With no transaction,
        ' a failure shows its message and returns "N". With one, the failure is rethrown so the
        ' caller's rollback applies.
        Try

            DB.AttItems.DAT.ActPayAtt.DeleteData(intCtrlAcmYear, intCtrlAcmNo, intCtrlAcpPayYear, intCtrlAcpPayNo, intCtrlAcpPayNo1, strCtrlAtkCode, 0, Nothing, Nothing, parTrans) '刪除


            If parTrans Is Nothing Then
            End If

            Return "Y"
        Catch ex As Exception
            If parTrans Is Nothing Then
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
            End If
        End Try
    End Function

    ''' <summary>
    ''' 先刪除原有資料再新增
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parTrans As SqlClient.SqlTransaction = Nothing) As String
        ' With no caller transaction, the delete and the insert share one opened here, so a failing
        ' insert also rolls the delete back.
        Dim vTrans As SqlClient.SqlTransaction = parTrans
        Dim vConn As SqlClient.SqlConnection

        If parTrans Is Nothing Then
            vConn = ToolsFun.MsDbFun.NewConn()
            vConn.Open()
            vTrans = vConn.BeginTransaction
        End If

        ' Return values are ignored here. Both calls receive a transaction, so any failure in them
        ' is rethrown and reaches the Catch below.
        Try
            UpdateDeleteData(vTrans)
            UpdateAddData(vTrans)
            If parTrans Is Nothing Then
                vTrans.Commit()
            End If
            Return "Y"
        Catch ex As Exception
            If parTrans Is Nothing Then
                vTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)
                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                vConn.Close()
                vConn.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Replaces the tables with the full item list, dropping any ticks and text. The replacement
    ''' happens after Page_Load has run SaveGrid2Data and before PreRender binds. The reloaded items
    ''' show only while the status is "add" or "edit", since any other status makes PreRender reload
    ''' the saved entries.
    ''' </summary>
    Protected Sub BtnLoadItem_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BtnLoadItem.Click

        objGrid3DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct K.atkCode, K.atkName ")
        objList1DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct TM.atmCode, TM.atmName, TM.atkCode ")
        objList2DT = DB.AttItems.DAT.attGroupItem.GetAttTable(strCtrlAtkCode, , , " Select Distinct TD.atdNo, TD.atdNameHtml, TD.atmCode ")


    End Sub
End Class
