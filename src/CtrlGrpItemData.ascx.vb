' Lets a user pick detail entries from a three-level tree and saves the picks. A GridView holds
' the top rows; each row holds DataList1 with the middle rows, and each middle item holds
' DataList2 with detail rows whose Literal carries HTML with input fields. Three DataTables carry
' the tree between the database and the controls: Page_Load rebuilds them from the posted controls
' while strCtrlWorkStatus is add or edit, and Page_PreRender otherwise reloads the saved record
' before binding. The host calls AddData or EditData to start and SaveData or CancelData to
' finish, and SaveData writes every detail through ActMainAtt in one transaction.
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web.UI.WebControls
Imports DB.AttItems.DAT
Imports ToolsFun.MsDbFun
Imports System.Text.RegularExpressions

Public Class CtrlGrpItemData
    Inherits System.Web.UI.UserControl

    Public strCtrlModFlag As String '模式 act, rsp ...
    Public strCtrlAtmCode As String '主要事項代碼

    Public strCtrlMenuCode As String '目錄代碼

    ''' <summary>
    ''' Year and numbers that key the saved record; they are passed to the saved-data queries and to
    ''' every ActMainAtt insert and delete.
    ''' </summary>
    Public intCtrlAcmYear As Integer
    Public intCtrlAcmNo As Integer
    Public intCtrlAcmNo1 As Integer

    ''' <summary>
    ''' Drives the page cycle. With add or edit, Page_Load rebuilds the tables from the posted
    ''' controls and Page_PreRender keeps them; with any other value, including save, cancel or
    ''' empty, Page_PreRender reloads the saved record.
    ''' </summary>
    Public strCtrlWorkStatus As String '儲存時的作業模式: add, edit

    ''' <summary>
    ''' Working copies of the three levels: top rows keyed by atkCode, middle rows by atmCode with
    ''' their atkCode, and detail rows by atdNo with their atmCode. BindGridView1 nests them through
    ''' these codes, and each table carries an order column used for sorting.
    ''' </summary>
    Dim objGrid3DT, objList1DT, objList2DT As DataTable

    Public strCtrlAtkCode As String '項目類別

    Protected Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        ' Tables already set earlier in this request are kept. Otherwise the extra condition 1=2
        ' matches no row, so the query returns only the columns, giving an empty table with the
        ' right schema for SaveGrid2Data to fill.
        If objGrid3DT Is Nothing Then
            objGrid3DT = attGroupItem.GetAttTable( _
            Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct K.atkCode, K.atkName, 0 As acmAtkOrderNo ", _
            " And 1=2 ", Nothing, Nothing)
        End If
        If objList1DT Is Nothing Then
            objList1DT = attGroupItem.GetAttTable( _
            Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct TM.atmCode, TM.atmName, TM.atkCode, 0 As acmAtmOrderNo ", _
            " And 1=2 ", Nothing, Nothing)
        End If
        If objList2DT Is Nothing Then
            objList2DT = attGroupItem.GetAttTable( _
            Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct TD.atdNo, TD.atdNameHtml, TD.atmCode, 0 As acmAttOrderNo ", _
            " And 1=2 ", Nothing, Nothing)
        End If

        ' This runs before any button click handler, so the tree a handler sees is the one just
        ' posted, with the user's typed and checked values.
        If Me.strCtrlWorkStatus = "add" OrElse Me.strCtrlWorkStatus = "edit" Then
            Call SaveGrid2Data()
        End If

        ' Both browser confirms must pass; returning false from onclick stops the postback, so the
        ' reload click handler never runs.
        Me.BtnLoadItem.Attributes.Add("onclick", _
        "if(confirm('是否重新載入可用事項?')) return confirm('會清除現有勾選項目，確定是否要重新載入?'); else return false;")

    End Sub

    Private Sub Page_PreRender(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.PreRender
        ' Outside add and edit the tables come from the saved record. An unset order number falls
        ' back to the code, so such rows sort by their code.
        If Me.strCtrlWorkStatus <> "add" And Me.strCtrlWorkStatus <> "edit" Then
            objGrid3DT = attGroupItem.GetAttSaveTable( _
            Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct atkCode, atkName, " & _
            " IsNull(convert(varchar, acmAtkOrderNo), atkCode ) As acmAtkOrderNo ", _
            Nothing, _
            "  IsNull(convert(varchar, acmAtkOrderNo), atkCode )", Nothing)
            objList1DT = attGroupItem.GetAttSaveTable( _
            Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct atmCode, atmName, atkCode, " & _
            " IsNull(convert(varchar, acmAtmOrderNo), atmCode ) As acmAtmOrderNo ", _
            Nothing, _
            " IsNull(convert(varchar, acmAtmOrderNo), atmCode )", Nothing)
            objList2DT = attGroupItem.GetAttSaveTable( _
            Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
            " Select Distinct atdNo, atdNameHtml, atmCode, IsNull(acmAttOrderNo, atdNo) As acmAttOrderNo ", _
            Nothing, _
            " IsNull(acmAttOrderNo, atdNo) ", Nothing)
        Else
            '新增時，放在Page_Load即無作用
        End If

        ' Binding happens in every mode, after click handlers have replaced the tables, so the
        ' screen shows the final state of this request.
        Call BindGridView1()
    End Sub

    ''' <summary>
    ''' Builds the visible tree. Each GridView row's LBdgAtkName tooltip holds its code, which
    ''' filters the shared default view of the middle table, and each middle item's LBdlName tooltip
    ''' filters the detail table in turn. Reusing one DefaultView per table works because DataBind
    ''' reads the view before the filter changes for the next row.
    ''' </summary>
    Private Sub BindGridView1()
        Dim objGrid1 As GridView, objGrid1Row As GridViewRow
        Dim objList1 As System.Web.UI.WebControls.DataList, strAtkCode As String, LBdgAtkName As Label
        Dim LBdlName As Label
        Dim objList2 As System.Web.UI.WebControls.DataList, strAtmCode As String
        Dim Row1Index, Row2Index As Integer

        objGrid1 = Me.GridView1
        objGrid1.DataSource = objGrid3DT
        objGrid1.DataBind()

        For Row1Index = 0 To objGrid1.Rows.Count - 1
            objGrid1Row = objGrid1.Rows(Row1Index)
            LBdgAtkName = CType(objGrid1Row.FindControl("LBdgAtkName"), Label)
            If LBdgAtkName IsNot Nothing Then
                strAtkCode = LBdgAtkName.ToolTip
            Else
                strAtkCode = ""
            End If

            objList1 = CType(objGrid1Row.FindControl("DataList1"), System.Web.UI.WebControls.DataList)
            If objList1 IsNot Nothing Then
                With objList1
                    ' For a row whose tooltip is A1 the filter becomes atkCode='A1'. A row without
                    ' the label gets an empty code and so matches only rows with an empty atkCode.
                    objList1DT.DefaultView.RowFilter = "atkCode='" & strAtkCode & "'"
                    objList1DT.DefaultView.Sort = "acmAtmOrderNo"
                    .DataSource = objList1DT.DefaultView
                    .DataBind()

                    For Row2Index = 0 To objList1.Items.Count - 1
                        LBdlName = CType(.Items(Row2Index).FindControl("LBdlName"), Label)
                        If LBdlName IsNot Nothing Then
                            strAtmCode = LBdlName.ToolTip
                        Else
                            strAtmCode = ""
                        End If
                        ' A lone middle item hides its name label, so a top row with a single
                        ' group shows only its details.
                        If objList1.Items.Count <= 1 Then
                            LBdlName.Visible = False
                        Else
                            LBdlName.Visible = True
                        End If

                        objList2 = CType(.Items(Row2Index).FindControl("DataList2"), System.Web.UI.WebControls.DataList)
                        If objList2 IsNot Nothing Then
                            With objList2
                                objList2DT.DefaultView.RowFilter = ""
                                objList2DT.DefaultView.RowFilter = "atmCode='" & strAtmCode & "'"
                                objList2DT.DefaultView.Sort = "acmAttOrderNo"
                                .DataSource = objList2DT.DefaultView
                                ' Binding DataList2 raises its ItemDataBound, which gives each
                                ' detail's input fields unique names before the HTML is rendered.
                                .DataBind()
                            End With
                        End If

                    Next

                End With
            End If

        Next

    End Sub

    '依目前頁面輸入資料存入(含新增列)DataTable
    Private Sub SaveGrid2Data()
        ' Walks the same three nesting levels as BindGridView1, reading codes from label tooltips
        ' and names from label text. It appends one table row per control found, so the tables
        ' mirror what was posted, in on-screen order.
        Dim objGrid1 As GridView, objGrid1Row As GridViewRow
        Dim objList1 As System.Web.UI.WebControls.DataList, LBdgAtkName As Label, LBdlName As Label
        Dim objList2 As System.Web.UI.WebControls.DataList, LBdl2Name As Label
        Dim objRow As DataRow, strAtkCode, strAtkName, strAtmCode, strAtmName, strAtdNo, strAtdName As String
        Dim Row1Index, Row2Index, Row3Index As Integer

        ' Clearing keeps the schema, so rows can be re-added with the same columns; the order
        ' columns stay unset in the rows added below.
        objGrid3DT.Clear()
        objList1DT.Clear()
        objList2DT.Clear()

        objGrid1 = Me.GridView1
        For Row1Index = 0 To objGrid1.Rows.Count - 1
            objGrid1Row = objGrid1.Rows(Row1Index)
            LBdgAtkName = CType(objGrid1Row.FindControl("LBdgAtkName"), Label)
            If LBdgAtkName IsNot Nothing Then
                strAtkCode = LBdgAtkName.ToolTip
                strAtkName = LBdgAtkName.Text
            Else
                strAtkCode = ""
                strAtkName = ""
            End If

            '存在資料起來
            objRow = objGrid3DT.NewRow
            objRow("atkCode") = strAtkCode
            objRow("atkName") = strAtkName
            objGrid3DT.Rows.Add(objRow)

            objList1 = CType(objGrid1Row.FindControl("DataList1"), System.Web.UI.WebControls.DataList)
            If objList1 IsNot Nothing Then
                With objList1

                    For Row2Index = 0 To objList1.Items.Count - 1
                        LBdlName = CType(.Items(Row2Index).FindControl("LBdlName"), Label)
                        If LBdlName IsNot Nothing Then
                            strAtmCode = LBdlName.ToolTip
                            strAtmName = LBdlName.Text
                        Else
                            strAtmCode = ""
                            strAtmName = ""
                        End If

                        '存在資料起來
                        objRow = objList1DT.NewRow
                        objRow("atkCode") = strAtkCode
                        objRow("atmCode") = strAtmCode
                        objRow("atmName") = strAtmName
                        objList1DT.Rows.Add(objRow)

                        objList2 = CType(.Items(Row2Index).FindControl("DataList2"), System.Web.UI.WebControls.DataList)
                        If objList2 IsNot Nothing Then
                            With objList2

                                For Row3Index = 0 To objList2.Items.Count - 1
                                    LBdl2Name = CType(.Items(Row3Index).FindControl("LBdl2Name"), Label)
                                    If LBdlName IsNot Nothing Then
                                        strAtdNo = LBdl2Name.ToolTip
                                        strAtdName = LBdl2Name.Text
                                    Else
                                        strAtdNo = ""
                                        strAtdName = ""
                                    End If

                                    '存在資料起來
                                    Dim objLiteral As Literal
                                    objLiteral = CType(.Items(Row3Index).FindControl("Literal1"), Literal)
                                    ' The detail HTML is taken from the Literal with the posted
                                    ' input values merged in, replacing the label text read above,
                                    ' so typed text and check marks survive into the rebuilt
                                    ' table.
                                    strAtdName = get_PostLiteral(get_LiteralArray(objLiteral.Text))

                                    objRow = objList2DT.NewRow
                                    objRow("atmCode") = strAtmCode
                                    objRow("atdNo") = strAtdNo
                                    objRow("atdNameHtml") = strAtdName
                                    objList2DT.Rows.Add(objRow)

                                Next

                            End With
                        End If

                    Next

                End With
            End If

        Next

    End Sub


    Public Sub DataList1_ItemCreated(ByVal sender As Object, _
                                     ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
    End Sub

    Public Sub DataList1_ItemDataBound(ByVal sender As Object, _
                                     ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
    End Sub

    Public Sub DataList2_ItemCreated(ByVal sender As Object, _
                                     ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
    End Sub

    ''' <summary>
    ''' Gives each name='##' placeholder in a detail's HTML a unique field name built from the
    ''' list's client ID, the detail label text and a 1-based counter, so posted values can be
    ''' matched back to their inputs.
    ''' </summary>
    Public Sub DataList2_ItemDataBound(ByVal sender As Object, _
                                     ByVal e As System.Web.UI.WebControls.DataListItemEventArgs)
        Dim objCheckBox As CheckBox, LBdl2Name As Label
        Dim intNumber As Integer, objLiteral As Literal, intIndex As Integer, intPosition As Integer
        Dim strPreText As String, strPostText As String

        ' Header, footer and separator items have no detail controls, so only data items are
        ' handled.
        If e.Item.ItemType = ListItemType.Item Or e.Item.ItemType = ListItemType.AlternatingItem Then
            objCheckBox = CType(e.Item.FindControl("CheckBox1"), CheckBox)
            LBdl2Name = CType(e.Item.FindControl("LBdl2Name"), Label)
            objLiteral = CType(e.Item.FindControl("Literal1"), Literal)

            ' The text and the pattern are HTML-encoded the same way, so the count equals the
            ' number of raw placeholders.
            intNumber = CountStrings(Server.HtmlEncode(objLiteral.Text), Server.HtmlEncode("name='##'"))
            If intNumber > 0 Then
                For intIndex = 1 To intNumber
                    ' Each pass rewrites the first remaining placeholder, because the ones before
                    ' it are already replaced; the length cut off below is 9, the Len of
                    ' name='##'.
                    intPosition = objLiteral.Text.IndexOf("name='##'")
                    strPreText = Left(objLiteral.Text, intPosition)
                    ' With client ID L_DataList2_0, label text 12 and two placeholders, the fields
                    ' become name='L_DataList2_0_tm12_1' and name='L_DataList2_0_tm12_2'.
                    strPostText = "name='" & sender.clientID & "_tm" & LBdl2Name.Text & "_" & intIndex & "'"
                    strPostText = strPostText & Right(objLiteral.Text, Len(objLiteral.Text) - intPosition - Len("name='##'"))

                    objLiteral.Text = strPreText & strPostText
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Counts non-overlapping matches. The second argument is read as a regular expression, so
    ''' callers here pass text without regex metacharacters.
    ''' </summary>
    Function CountStrings(ByVal searchString As String, ByVal regexString As String) As Integer
        '計算相同字串的個數
        'usage: Dim intResult As Integer = CountStrings(sInput, sRegex)
        'CountString("When in Rome, do as the Romans.", "Rom")
        'Return 2
        Dim r As Regex = New Regex(regexString)
        Dim matches As MatchCollection = r.Matches(searchString)
        Return matches.Count
    End Function

    ''' <summary>
    ''' Rewrites every detail Literal in place with the posted values merged in, so after a postback
    ''' the rendered inputs show what the user submitted. It follows the same nesting as
    ''' BindGridView1 and leaves the tables untouched.
    ''' </summary>
    Public Sub DataList_Restore()
        Dim objGrid1 As GridView, objGrid1Row As GridViewRow
        Dim objList1 As System.Web.UI.WebControls.DataList
        Dim objList2 As System.Web.UI.WebControls.DataList
        Dim Row1Index, Row2Index, Row3Index As Integer

        objGrid1 = Me.GridView1
        For Row1Index = 0 To objGrid1.Rows.Count - 1
            objGrid1Row = objGrid1.Rows(Row1Index)
            objList1 = CType(objGrid1Row.FindControl("DataList1"), System.Web.UI.WebControls.DataList)
            If objList1 IsNot Nothing Then
                With objList1

                    For Row2Index = 0 To objList1.Items.Count - 1
                        objList2 = CType(.Items(Row2Index).FindControl("DataList2"), System.Web.UI.WebControls.DataList)
                        If objList2 IsNot Nothing Then
                            With objList2
                                Dim objCheckBox As CheckBox, objLiteral As Literal
                                For Row3Index = 0 To objList2.Items.Count - 1
                                    objCheckBox = CType(.Items(Row3Index).FindControl("CheckBox1"), CheckBox)
                                    objLiteral = CType(.Items(Row3Index).FindControl("Literal1"), Literal)
                                    objLiteral.Text = get_PostLiteral(get_LiteralArray(objLiteral.Text))
                                Next

                            End With
                        End If

                    Next

                End With
            End If
        Next

    End Sub

    ''' <summary>
    ''' Rebuilds HTML from the pieces made by get_LiteralArray, changing only pieces that contain an
    ''' input tag and joining everything back in order. The form field is looked up by the tag's
    ''' name attribute, so this relies on the unique names set in DataList2_ItemDataBound.
    ''' </summary>
    Public Function get_PostLiteral(ByVal objTextArray As Array, Optional ByVal objItemName As String = Nothing) As String
        Dim strText As String = ""
        Dim intIndex As Integer
        Dim strItemName, strItemType, strItemValue As String

        For intIndex = 0 To UBound(objTextArray)
            If objTextArray(intIndex).IndexOf("<input ") <> -1 Then
                ' Attributes are read only when single-quoted; a missing attribute yields an empty
                ' string.
                strItemName = get_RangeValue(objTextArray(intIndex), "name='", "'")
                strItemType = get_RangeValue(objTextArray(intIndex), "type='", "'")
                strItemValue = get_RangeValue(objTextArray(intIndex), "value='", "'")

                Select Case strItemType
                    Case "text"
                        ' Both forms of the old value attribute are dropped, so the tag ends up
                        ' with only the posted value added below.
                        objTextArray(intIndex) = objTextArray(intIndex).Replace(" value=''", "")
                        objTextArray(intIndex) = objTextArray(intIndex).Replace(" value='" & strItemValue & "'", "")
                        ' The old value attribute is dropped and the posted value is inserted
                        ' before "/>". It is HTML-encoded, and ' becomes &#39; so it cannot close
                        ' the single-quoted attribute. A missing form value gives an empty string.
                        objTextArray(intIndex) = objTextArray(intIndex).Replace("/>", "value='" & Server.HtmlEncode(Request(strItemName) & "").Replace("'", "&#39;") & "' />")
                    Case "checkbox"
                        ' The box counts as checked when the posted field carries the tag's own
                        ' value; Request searches the query string, form, cookies and server
                        ' variables.
                        If strItemValue = Request(strItemName) Then
                            ' Checking for CHECKED first avoids adding a second one when the tag
                            ' already has it.
                            If objTextArray(intIndex).IndexOf("CHECKED") = -1 Then
                                objTextArray(intIndex) = objTextArray(intIndex).Replace("/>", "CHECKED />")
                            End If
                        Else
                            ' Removing all CHECKED text clears the mark when the field was not
                            ' posted with this value.
                            objTextArray(intIndex) = objTextArray(intIndex).Replace("CHECKED", "")
                        End If
                    ' All other input types pass through unchanged.
                    Case Else
                End Select
            End If
            strText = strText & objTextArray(intIndex)
        Next

        Return strText
    End Function

    ''' <summary>
    ''' Splits HTML into alternating text and input-tag pieces for get_PostLiteral, which joins them
    ''' back, changed only inside the tags.
    ''' </summary>
    Public Function get_LiteralArray(ByVal objText As String) As Array
        Dim strTextList As String = ""
        Dim strText As String = objText
        Dim intInputNumber As Integer
        Dim intIndex As Integer
        Dim intPosition As Integer
        Dim strPre As String = ""
        Dim objTextArray As Array

        ' One pass per "<input " occurrence. Each pass takes the text before the next "<" and then
        ' the tag up to and including "/>". For example, "A<input type='text' />B" gives "A",
        ' "<input type='text' />", "B". The pieces are joined with vbNullChar, which neither typed
        ' text nor the HTML holds, so a "|" in either stays whole.
        intInputNumber = CountStrings(strText, "<input ")
        If intInputNumber > 0 Then
            For intIndex = 1 To intInputNumber
                intPosition = -1    '最後一次索引
                intPosition = strText.IndexOf("<")
                ' When no < remains, IndexOf gives -1 and Left throws, so the loop ends and the
                ' rest is kept as one last piece.
                Try
                    strTextList = strTextList & Left(strText, intPosition) & vbNullChar
                    '剩下文字
                    strText = Right(strText, Len(strText) - intPosition)

                    ' The +2 keeps the closing /> inside the tag piece.
                    intPosition = strText.IndexOf("/>") + 2
                    strTextList = strTextList & Left(strText, intPosition) & vbNullChar
                    '剩下文字
                    strText = Right(strText, Len(strText) - intPosition)
                Catch
                    Exit For
                End Try
            Next
        End If
        ' Whatever follows the last tag becomes the final piece.
        strPre = strTextList & strText

        'Remove the last deliminator  
        If Right(strPre, 1) = vbNullChar Then
            strPre = Left(strPre, Len(strPre) - 1)
        End If

        objTextArray = Split(strPre, vbNullChar)

        Return objTextArray
    End Function

    ''' <summary>
    ''' Returns the text between the first startStr and the next endStr after it. For example, from
    ''' &lt;input type='checkbox' value='3' /&gt; with value=' it returns 3. Without startStr it
    ''' returns an empty string.
    ''' </summary>
    Public Function get_RangeValue(ByVal targetStr As String, ByVal startStr As String, Optional ByVal endStr As String = "'") As String
        Dim intIndex As Integer

        Dim strValue As String = ""
        intIndex = targetStr.IndexOf(startStr)
        If intIndex = -1 Then Return strValue

        intIndex = intIndex + Len(startStr)
        targetStr = Right(targetStr, Len(targetStr) - intIndex)
        intIndex = targetStr.IndexOf(endStr)
        strValue = Left(targetStr, intIndex)
        Return strValue
    End Function

    ''' <summary>
    ''' Starts a new entry. It enables the reload button and loads the full catalog for
    ''' strCtrlAtkCode into the three tables, ordering each level by its own order number, or by its
    ''' code where that is null. It does not set strCtrlWorkStatus.
    ''' </summary>
    Public Sub AddData()
        Call TxtClear() '新增時為不選年次，所以在此先清空
        Call BtnAddStatus()

        objGrid3DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct K.atkCode, K.atkName, IsNull(K.atkOrderNo, K.atkCode) As acmAtkOrderNo ", _
        Nothing, _
        " IsNull(K.atkOrderNo, K.atkCode) ", Nothing)
        objList1DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct TM.atmCode, TM.atmName, TM.atkCode, IsNull(TM.atmOrderNo, TM.atmCode) As acmAtmOrderNo ", _
        Nothing, _
        " IsNull(TM.atmOrderNo, TM.atmCode) ", Nothing)
        objList2DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct TD.atdNo, TD.atdNameHtml, TD.atmCode, IsNull(TD.atdOrderNo, TD.atdNo) As acmAttOrderNo ", _
        Nothing, _
        " IsNull(TD.atdOrderNo, TD.atdNo) ", Nothing)
    End Sub

    ''' <summary>
    ''' Loads the saved selection for the current year and numbers, ordered by the stored order
    ''' numbers, and enables reload. It does not set strCtrlWorkStatus; unless that is add or edit,
    ''' Page_PreRender replaces these tables with the saved record.
    ''' </summary>
    Public Sub EditData()
        Call BtnAddStatus()

        objGrid3DT = attGroupItem.GetEditTable( _
        Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct atkCode, atkName, acmAtkOrderNo ", _
        Nothing, _
        " acmAtkOrderNo ", Nothing)
        objList1DT = attGroupItem.GetEditTable( _
        Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct atmCode, atmName, atkCode, acmAtmOrderNo ", _
        Nothing, _
        " acmAtmOrderNo", Nothing)
        objList2DT = attGroupItem.GetEditTable( _
        Me.intCtrlAcmYear, Me.intCtrlAcmNo, Me.intCtrlAcmNo1, Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct atdNo, atdNameHtml, atmCode, acmAttOrderNo ", _
        Nothing, _
        " acmAttOrderNo ", Nothing)
    End Sub

    ''' <summary>
    ''' Only the transaction is passed on; parSqlCm is not used. On success the work status is
    ''' cleared, so Page_PreRender reloads from the database.
    ''' </summary>
    Public Sub DeleteData(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                          Optional ByVal parTrans As SqlTransaction = Nothing)

        If UpdateDeleteData(parTrans) = "Y" Then
            strCtrlWorkStatus = ""
        End If
    End Sub

    ''' <summary>
    ''' The posted tree is captured into the tables first, and any check result other than OK is
    ''' thrown as an exception. Add inserts the posted details; edit deletes the saved ones and
    ''' inserts again. On success, reload is disabled and the status becomes save. Any other status
    ''' saves nothing.
    ''' </summary>
    Public Sub SaveData(Optional ByVal parSqlCm As SqlCommand = Nothing, _
                        Optional ByVal parTrans As SqlTransaction = Nothing)
        Dim strResult As String

        Call SaveGrid2Data()
        strResult = CheckAllInputData(parTrans)

        If strResult = "OK" Then
            If Me.strCtrlWorkStatus = "add" Then
                If UpdateAddData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    Me.strCtrlWorkStatus = "save"
                End If
            ElseIf Me.strCtrlWorkStatus = "edit" Then
                If UpdateEditData(parTrans) = "Y" Then
                    Call BtnSaveStatus()
                    Me.strCtrlWorkStatus = "save"
                End If
            Else
            End If
        Else
            Throw New Exception(strResult)
        End If
    End Sub

    ''' <summary>
    ''' Disables reload and sets a status outside add and edit, so Page_PreRender shows the saved
    ''' record and discards unsaved changes.
    ''' </summary>
    Public Sub CancelData()
        Call BtnSaveStatus()
        Me.strCtrlWorkStatus = "cancel"
    End Sub

    Public Sub BtnAddStatus()
        Me.BtnLoadItem.Enabled = True
    End Sub

    Public Sub BtnSaveStatus()
        Me.BtnLoadItem.Enabled = False
    End Sub

    Public Sub TxtClear()

    End Sub

#Region " General Function "

    ''' <summary>
    ''' Returns OK when no message was collected; SaveData throws any other text as the error.
    ''' </summary>
    Private Function CheckAllInputData(Optional ByVal parSqlTrans As SqlTransaction = Nothing)
        '檢查輸入資料
        Dim showMsg As String = ""
        Dim showErr As Integer = 0

        If showMsg & "" = "" Then showMsg = "OK"
        Return showMsg
    End Function

    '執行新增資料功能
    Private Function UpdateAddData(Optional ByVal parTrans As SqlTransaction = Nothing) As String
        ' Inserts one ActMainAtt row per detail item on screen, in on-screen order. With no
        ' transaction passed, it opens its own connection and transaction and commits, rolls back
        ' and closes them itself. With one passed, it borrows that transaction's connection and
        ' leaves commit, rollback and closing to the caller.
        Dim MyConn As SqlConnection
        Dim MyTrans As SqlTransaction
        Dim MyCmd As SqlCommand

        Dim strAtdName As String
        Dim objGrid1 As GridView, objGrid1Row As GridViewRow
        Dim objList1 As System.Web.UI.WebControls.DataList, strAtkCode As String, LBdgAtkName As Label
        Dim objList2 As System.Web.UI.WebControls.DataList, strAtkName As String, LBdlName As Label
        Dim strAtmCode As String
        Dim Row1Index, Row2Index, Row3Index As Integer
        Dim acmNo2 As Integer

        If parTrans Is Nothing Then
            If MyConn Is Nothing Then
                MyConn = ToolsFun.MsDbFun.NewConn()
            End If

            MyConn.Open()
            MyTrans = MyConn.BeginTransaction
        Else
            MyTrans = parTrans
            MyConn = parTrans.Connection
        End If

        MyCmd = MyConn.CreateCommand()
        MyCmd.CommandType = CommandType.Text
        MyCmd.Connection = MyConn
        MyCmd.Transaction = MyTrans

        Try

            ' acmNo2 runs 1, 2, 3 across all details of all groups, while Row1Index+1 and
            ' Row2Index+1 give the 1-based positions of the top row and group. For two top rows
            ' holding 2 and 1 details, the calls get acmNo2 1, 2, 3 with top positions 1, 1, 2.
            acmNo2 = 0
            objGrid1 = Me.GridView1
            For Row1Index = 0 To objGrid1.Rows.Count - 1
                objGrid1Row = objGrid1.Rows(Row1Index)
                LBdgAtkName = CType(objGrid1Row.FindControl("LBdgAtkName"), Label)
                If LBdgAtkName IsNot Nothing Then
                    strAtkCode = LBdgAtkName.ToolTip
                    strAtkName = LBdgAtkName.Text
                Else
                    strAtkCode = ""
                    strAtkName = ""
                End If

                objList1 = CType(objGrid1Row.FindControl("DataList1"), System.Web.UI.WebControls.DataList)
                If objList1 IsNot Nothing Then
                    With objList1

                        For Row2Index = 0 To objList1.Items.Count - 1
                            LBdlName = CType(.Items(Row2Index).FindControl("LBdlName"), Label)
                            If LBdlName IsNot Nothing Then
                                strAtmCode = LBdlName.ToolTip
                            Else
                                strAtmCode = ""
                            End If

                            objList2 = CType(.Items(Row2Index).FindControl("DataList2"), System.Web.UI.WebControls.DataList)
                            If objList2 IsNot Nothing Then
                                With objList2
                                    Dim Literal1 As Literal, LBdl2Name As Label

                                    For Row3Index = 0 To objList2.Items.Count - 1
                                        Literal1 = CType(.Items(Row3Index).FindControl("Literal1"), Literal)
                                        LBdl2Name = CType(.Items(Row3Index).FindControl("LBdl2Name"), Label)

                                        ' The HTML stored is the detail's markup with the posted
                                        ' text and check marks merged in.
                                        strAtdName = get_PostLiteral(get_LiteralArray(Literal1.Text))

                                        ' The detail number comes from the LBdl2Name text parsed
                                        ' as Integer; a non-numeric label throws and goes to the
                                        ' Catch below.
                                        acmNo2 += 1
                                        '呼叫資料
                                        Call ActMainAtt.InsertData(intCtrlAcmYear, intCtrlAcmNo, Me.intCtrlAcmNo1, acmNo2, _
                                        strAtkCode, strAtmCode, Integer.Parse(LBdl2Name.Text), strAtkName, strAtdName, Nothing, Nothing, _
                                        0, Row1Index + 1, Row2Index + 1, _
                                        MyCmd, MyConn, MyTrans)
                                    Next

                                End With
                            End If

                        Next

                    End With
                End If
            Next

            If parTrans Is Nothing Then
                MyTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            ' An own transaction is rolled back, the message shown and N returned. With a borrowed
            ' transaction the exception is rethrown, so the caller decides.
            If parTrans Is Nothing Then
                MyTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)

                Return "N"
            Else
                Throw ex
            End If
        Finally
            ' Only resources opened here are released; a borrowed connection stays open for the
            ' caller.
            If parTrans Is Nothing Then
                MyCmd.Dispose()
                MyConn.Close()
                MyConn.Dispose()
            End If
        End Try

    End Function

    '執行刪除資料功能，並順便更新類別資料
    Private Function UpdateDeleteData(Optional ByRef parTrans As SqlTransaction = Nothing) As String

        ' Deletes the saved rows for the current year and numbers through ActMainAtt, inside
        ' parTrans when one is given. Without a transaction the error is shown and N is returned;
        ' with one it is rethrown, so UpdateEditData rolls back.
        Try

            '呼叫 Delete
            Call ActMainAtt.DeleteData( _
                intCtrlAcmYear, intCtrlAcmNo, Me.intCtrlAcmNo1, 0, Nothing, Nothing, Nothing, parTrans)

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
    ''' Replaces the saved rows with the posted ones by deleting and then inserting. Both steps get
    ''' MyTrans, so they run on its connection.
    ''' </summary>
    Private Function UpdateEditData(Optional ByVal parTrans As SqlTransaction = Nothing) As String
        Dim MyConn As SqlConnection
        Dim MyTrans As SqlTransaction = parTrans

        ' With no transaction passed, the delete and the insert share one opened here, so a
        ' failing insert also rolls the delete back.
        If parTrans Is Nothing Then
            MyConn = ToolsFun.MsDbFun.NewConn()
            MyConn.Open()
            MyTrans = MyConn.BeginTransaction
        End If

        ' Because both calls receive a transaction, their errors are rethrown to here instead of
        ' being shown, and the result is decided once.
        Try
            Call UpdateDeleteData(MyTrans)
            Call UpdateAddData(MyTrans)

            If parTrans Is Nothing Then
                MyTrans.Commit()
            End If

            Return "Y"
        Catch ex As Exception
            If parTrans Is Nothing Then
                MyTrans.Rollback()
                ToolsFun.WebMsgFun.Show(ex.Message)

                Return "N"
            Else
                Throw ex
            End If
        Finally
            If parTrans Is Nothing Then
                MyConn.Close()
                MyConn.Dispose()
            End If
        End Try
    End Function

#End Region

#Region " Click Function "

    ''' <summary>
    ''' Runs after Page_Load has captured the posted tree and replaces it with the full catalog,
    ''' dropping every check mark. The result shows only while the status is add or edit, since
    ''' otherwise Page_PreRender reloads the saved record.
    ''' </summary>
    Protected Sub BtnLoadItem_Click(ByVal sender As Object, ByVal e As EventArgs) Handles BtnLoadItem.Click
        '重新載入項目類別資料，即清除已勾
        objGrid3DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct K.atkCode, K.atkName, IsNull(K.atkOrderNo,K.atkCode) As acmAtkOrderNo ", _
        Nothing, _
        " IsNull(K.atkOrderNo,K.atkCode) ", Nothing)
        objList1DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct TM.atmCode, TM.atmName, TM.atkCode, IsNull(TM.atmOrderNo, TM.atmCode) As acmAtmOrderNo ", _
        Nothing, _
        " IsNull(TM.atmOrderNo, TM.atmCode) ", Nothing)
        objList2DT = attGroupItem.GetAttTable( _
        Me.strCtrlAtkCode, Nothing, Nothing, _
        " Select Distinct TD.atdNo, TD.atdNameHtml, TD.atmCode, IsNull(TD.atdOrderNo, TD.atdNo) As acmAttOrderNo ", _
        Nothing, _
        " IsNull(TD.atdOrderNo, TD.atdNo) ", Nothing)
    End Sub

#End Region

End Class
