Imports System.Data
Imports Xunit

''' <summary>
''' One test a job of both controls (G: CtrlGrpItemData, P: CtrlPayGrpItemData), driven through the
''' example page, then the rules the jobs rest on. Each test works on a record number of its own.
''' </summary>
<Collection("site")>
Public Class JobTests

    ''' <summary>
    ''' The fixture of the "site" collection: one running site and one database file serve every
    ''' test in this class.
    ''' </summary>
    Private ReadOnly objSite As Site
    ''' <summary>
    ''' Shared by all instances and raised only through Interlocked.Increment, so each test gets a
    ''' record number no other test uses. The first number handed out is 101.
    ''' </summary>
    Private Shared intNextNo As Integer = 100
    ''' <summary>
    ''' This test's record number, set by Open. Rows and the direct inserts read it, so Open must
    ''' run before them.
    ''' </summary>
    Private intAcmNo As Integer

    ''' <summary>
    ''' xUnit builds a new instance for each test and passes in the collection's fixture. intAcmNo
    ''' therefore belongs to one test only.
    ''' </summary>
    Public Sub New(ByVal objSite As Site)
        Me.objSite = objSite
    End Sub

    ''' <summary>
    ''' The page showing a new record of its own (kind code empty: every kind).
    ''' </summary>
    Private Function Open() As WebPage
        ' Increment returns the raised value. If two tests open at once, they still get, for
        ' example, 101 and 102, never the same number.
        intAcmNo = Threading.Interlocked.Increment(intNextNo)
        ' No button is pressed. The fetched form is posted with only TxtAcmNo changed, so the page
        ' switches to the fresh record, which has no stored rows yet.
        Return New WebPage(objSite.Url).Post(Nothing, "TxtAcmNo", intAcmNo.ToString())
    End Function

    ''' <summary>
    ''' Turns a control letter and an action into the posted button name. For example, ("P", "Save")
    ''' gives "BtnPSave". Reload is a button inside the control, so ("G", "Reload") gives
    ''' "CtrlGrpItemData1$BtnLoadItem".
    ''' </summary>
    Private Shared Function Btn(ByVal strCtrl As String, ByVal strAction As String) As String
        If strAction = "Reload" Then Return If(strCtrl = "G", "CtrlGrpItemData1", "CtrlPayGrpItemData1") & "$BtnLoadItem"
        Return "Btn" & strCtrl & strAction
    End Function

    ''' <summary>
    ''' The stored rows of the record, in their numbering: no (the detail number), atdNo, atdNameHtml.
    ''' </summary>
    Private Function Rows(ByVal strCtrl As String) As DataRowCollection
        ' Both tables alias their detail-number column as no, so tests read one column name. Order
        ' By 1 sorts on it, so row index i holds detail i+1.
        Return objSite.Query(If(strCtrl = "G", "Select acmNo2 As no, atdNo, atdNameHtml From ActMainAtt", _
            "Select acpNo2 As no, atdNo, atdNameHtml From ActPayAtt") & " Where acmNo = @p0 Order By 1", intAcmNo).Rows
    End Function

    ''' <summary>
    ''' Takes the first input tag in the control's part that mentions BtnLoadItem and is true when
    ''' that tag lacks "disabled". With no such tag, Value is empty, IndexOf gives -1, and the
    ''' result is also true.
    ''' </summary>
    Private Shared Function ReloadEnabled(ByVal objPage As WebPage, ByVal strCtrl As String) As Boolean
        Return Text.RegularExpressions.Regex.Match(objPage.Section(strCtrl), "<input [^>]*BtnLoadItem[^>]*>").Value.IndexOf("disabled") = -1
    End Function

    ''' <summary>
    ''' Input names are read from the page returned by Add, because the renamed names exist only
    ''' there.
    ''' </summary>
    Private Function Saved(ByVal strCtrl As String) As WebPage
        Dim objPage As WebPage = Open().Post(Btn(strCtrl, "Add"))
        ' Ticks detail 1's checkbox and types 8 into detail 5's text. The later tests expect five
        ' stored rows with detail 5 holding 8.
        Return objPage.Post(Btn(strCtrl, "Save"), objPage.Name(strCtrl, 1, 1), "Y", objPage.Name(strCtrl, 5, 1), "8")
    End Function

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub ViewShowsStoredDetailsAndHidesTheHeadingOfASingleItem(ByVal strCtrl As String)
        Dim objPage As WebPage = Open()
        ' The payment table also needs the payment keys and atmName. strKeys and strMid add them
        ' only for P.
        Dim strSql As String = If(strCtrl = "G", _
            "Insert Into ActMainAtt (acmYear, acmNo, acmNo1, acmNo2, atkCode, atmCode, atdNo, atkName, atdNameHtml) Values ", _
            "Insert Into ActPayAtt (acmYear, acmNo, acmNo1, acpPayYear, acpPayNo, acpPayNo1, acpNo2, atkCode, atmCode, atdNo, atkName, atmName, atdNameHtml) Values ")
        Dim strKeys As String = If(strCtrl = "G", "(2026, @p0, 1, ", "(2026, @p0, 1, 2026, 1, 1, ")
        Dim strMid As String = If(strCtrl = "G", "", ", 'x'")
        ' Doubled quotes become single quotes in the stored HTML. Three rows are stored: detail 1
        ' with an input, detail 3 as plain text, and detail 4 under kind B.
        objSite.Query(strSql & strKeys & "1, 'A', 'A1', 1, 'Leave'" & strMid & ", 'days <input type=''text'' name=''s1'' value=''4'' />'), " & _
            strKeys & "2, 'A', 'A2', 3, 'Leave'" & strMid & ", 'half day'), " & _
            strKeys & "3, 'B', 'B1', 4, 'Overtime'" & strMid & ", 'paid')", intAcmNo)

        ' Posting with no button re-renders the record from its stored rows.
        Dim strView As String = objPage.Post(Nothing).Section(strCtrl)
        Assert.Contains("days <input type='text' name='s1' value='4' />", strView)
        Assert.Contains("half day", strView)
        Assert.Contains(">Overtime<", strView)
        If strCtrl = "G" Then Assert.Contains(">Sick leave<", strView)
        Assert.DoesNotContain(">Weekday overtime<", strView)
        ' In the view the stored HTML is shown unchanged. The input keeps its stored name s1, and
        ' no name carries a _tm suffix.
        Assert.DoesNotContain("_tm", strView)
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub AddRenamesEveryPlaceholderAfterItsListAndDetail(ByVal strCtrl As String)
        Dim objPage As WebPage = Open().Post(Btn(strCtrl, "Add"))
        Dim strAdd As String = objPage.Section(strCtrl)
        Assert.DoesNotContain("##", strAdd)
        Dim objNames As New List(Of String)
        ' Group 1 is the whole name, group 2 the part before _tm, and group 3 the detail and input
        ' numbers, such as "3_2".
        For Each m As Text.RegularExpressions.Match In Text.RegularExpressions.Regex.Matches(strAdd, "name='(([^']*)_tm(\d+_\d+))'")
            ' The part before _tm must match the id of a table that is also rendered.
            Assert.Contains("<table id=""" & m.Groups(2).Value & """", strAdd)
            objNames.Add(m.Groups(3).Value)
        Next
        ' In page order: details 1, 2, 4 and 5 hold one input each, and detail 3 holds two.
        Assert.Equal({"1_1", "2_1", "3_1", "3_2", "4_1", "5_1"}, objNames)
        Assert.True(ReloadEnabled(objPage, strCtrl))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub EntriesSurviveAPostbackWhileAdding(ByVal strCtrl As String)
        Dim objPage As WebPage = Open().Post(Btn(strCtrl, "Add"))
        ' Posted with no button, so the values only go through a postback. Detail 3's second input
        ' is left unchanged and stays empty.
        objPage.Post(Nothing, objPage.Name(strCtrl, 1, 1), "Y", objPage.Name(strCtrl, 2, 1), "3|4", objPage.Name(strCtrl, 3, 1), "Y")
        Assert.Contains("value='Y' CHECKED />", objPage.Tag(strCtrl, 1, 1))
        Assert.Contains("value='3|4' />", objPage.Tag(strCtrl, 2, 1))
        Assert.Contains("value='' />", objPage.Tag(strCtrl, 3, 2))

        ' Nothing drops detail 1 from the form, as a browser does with an unticked checkbox. Post
        ' re-sends every other input from the current Html, which keeps 3_1 ticked and 2_1 at
        ' "3|4".
        objPage.Post(Nothing, objPage.Name(strCtrl, 1, 1), Nothing)
        Assert.DoesNotContain("CHECKED", objPage.Tag(strCtrl, 1, 1))
        Assert.Contains("CHECKED", objPage.Tag(strCtrl, 3, 1))
        Assert.Contains("value='3|4' />", objPage.Tag(strCtrl, 2, 1))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub SaveAfterAddStoresEveryDetailNumberedAcrossTheGrid(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl)
        Dim objRows As DataRowCollection = Rows(strCtrl)
        Assert.Equal(5, objRows.Count)
        For intIndex As Integer = 0 To 4
            ' The detail number and atdNo both run 1 to 5 across the grid.
            Assert.Equal(intIndex + 1, CInt(objRows(intIndex)("no")))
            Assert.Equal(intIndex + 1, CInt(objRows(intIndex)("atdNo")))
        Next
        ' Stored HTML is the rendered markup, with the renamed name and the tick in place.
        Assert.Equal("<input type='checkbox' name='" & objPage.Name(strCtrl, 1, 1) & "' value='Y' CHECKED /> with certificate", objRows(0)("atdNameHtml"))
        Assert.Contains("value='8' />", CStr(objRows(4)("atdNameHtml")))
        Assert.Contains("value='8' />", objPage.Tag(strCtrl, 5, 1))
        ' After saving, the control leaves editing and Reload is disabled.
        Assert.False(ReloadEnabled(objPage, strCtrl))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub EditLoadsTheStoredRowsAndSaveReplacesThem(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl).Post(Btn(strCtrl, "Edit"))
        Assert.Contains("value='8' />", objPage.Tag(strCtrl, 5, 1))
        Assert.True(ReloadEnabled(objPage, strCtrl))

        ' Only detail 5 is changed. Post re-sends the ticked checkbox, so row 1 keeps CHECKED
        ' after the rows are replaced.
        objPage.Post(Btn(strCtrl, "Save"), objPage.Name(strCtrl, 5, 1), "9")
        Dim objRows As DataRowCollection = Rows(strCtrl)
        Assert.Equal(5, objRows.Count)
        Assert.Equal(5, CInt(objRows(4)("no")))
        Assert.Contains("value='9' />", CStr(objRows(4)("atdNameHtml")))
        Assert.Contains("CHECKED", CStr(objRows(0)("atdNameHtml")))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub DeleteRemovesTheStoredRows(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl).Post(Btn(strCtrl, "Delete"))
        Assert.Equal(0, Rows(strCtrl).Count)
        ' After deletion the control shows no renamed inputs.
        Assert.DoesNotContain("_tm", objPage.Section(strCtrl))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub CancelShowsTheStoredDetails(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl).Post(Btn(strCtrl, "Edit"))
        ' The 9 posted with Cancel must neither show nor be stored.
        objPage.Post(Btn(strCtrl, "Cancel"), objPage.Name(strCtrl, 5, 1), "9")
        Assert.Contains("value='8' />", objPage.Tag(strCtrl, 5, 1))
        Assert.False(ReloadEnabled(objPage, strCtrl))
        Assert.Contains("value='8' />", CStr(Rows(strCtrl)(4)("atdNameHtml")))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub ReloadClearsTicksAndText(ByVal strCtrl As String)
        Dim objPage As WebPage = Open().Post(Btn(strCtrl, "Add"))
        ' The tick and the text posted with Reload must be cleared, not carried over.
        objPage.Post(Btn(strCtrl, "Reload"), objPage.Name(strCtrl, 1, 1), "Y", objPage.Name(strCtrl, 2, 1), "3")
        Assert.DoesNotContain("CHECKED", objPage.Section(strCtrl))
        Assert.Contains("value='' />", objPage.Tag(strCtrl, 2, 1))
        Assert.True(ReloadEnabled(objPage, strCtrl))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub RestoreAppliesThePostedValuesToTheShownDetails(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl)
        ' Restore changes only what is shown. The stored row 5 still holds 8.
        objPage.Post(Btn(strCtrl, "Restore"), objPage.Name(strCtrl, 5, 1), "9", objPage.Name(strCtrl, 1, 1), Nothing)
        Assert.Contains("value='9' />", objPage.Tag(strCtrl, 5, 1))
        Assert.DoesNotContain("CHECKED", objPage.Tag(strCtrl, 1, 1))
        Assert.Contains("value='8' />", CStr(Rows(strCtrl)(4)("atdNameHtml")))
    End Sub

    <Theory, InlineData("G"), InlineData("P")>
    Public Sub AFailingSaveIsShownAndKeepsAddingOrEditingAndTheStoredRows(ByVal strCtrl As String)
        Dim objPage As WebPage = Saved(strCtrl)
        ' G: the record is already stored. P: kind B's rows, numbered from 1 again, meet kind A's.
        objPage.Post(Btn(strCtrl, "Add"), "TxtAtkCode", If(strCtrl = "G", "", "B")).Post(Btn(strCtrl, "Save"))
        Assert.Contains("alert(""", objPage.Html)
        Assert.Contains("constraint", objPage.Html)
        ' After the failure the control stays in adding mode, with Reload enabled and renamed
        ' inputs still present.
        Assert.True(ReloadEnabled(objPage, strCtrl))
        Assert.Contains("_tm", objPage.Section(strCtrl))
        ' The failed insert added nothing, so the five saved rows remain.
        Assert.Equal(5, Rows(strCtrl).Count)

        ' Editing, where the database (a trigger of the stand-in's SQLite) refuses a changed
        ' detail: the rows deleted before the insert stay too.
        objPage.Post(Btn(strCtrl, "Cancel"), "TxtAtkCode", "").Post(Btn(strCtrl, "Edit"))
        ' Aborts any insert whose HTML contains "refused", so the save fails only at detail 5.
        objSite.Query("Create Trigger Refuse Before Insert On " & If(strCtrl = "G", "ActMainAtt", "ActPayAtt") & _
            " When NEW.atdNameHtml Like '%refused%' Begin Select Raise(Abort, 'refused'); End")
        Try
            objPage.Post(Btn(strCtrl, "Save"), objPage.Name(strCtrl, 5, 1), "refused")
        Finally
            ' Dropped even if Post throws, so later tests on the shared database can still insert.
            objSite.Query("Drop Trigger Refuse")
        End Try
        Assert.Contains("alert(""", objPage.Html)
        Assert.True(ReloadEnabled(objPage, strCtrl))
        ' Row 5 still holds the 8 saved earlier.
        Assert.Contains("value='8' />", CStr(Rows(strCtrl)(4)("atdNameHtml")))
    End Sub

    ''' <summary>
    ''' get_LiteralArray, get_RangeValue, get_PostLiteral and the renaming, on a kind whose details
    ''' hold no input, a text input with a value and a ticked checkbox.
    ''' </summary>
    <Theory, InlineData("G"), InlineData("P")>
    Public Sub PostedValuesReplaceTheDetailsOwnAndTextWithoutInputsStays(ByVal strCtrl As String)
        Dim objPage As WebPage = Open()
        ' Detail numbers derived from the record number keep the test clear of other details. For
        ' record 101, the input detail is 1011 and the plain-text detail is 1010.
        Dim intAtdNo As Integer = 10 * intAcmNo + 1
        ' A kind of this test's own, so Add with it shows only these two details.
        Dim strKind As String = "T" & intAcmNo
        objSite.Query("Insert Into attKind (atkCode, atkName, atkOrderNo) Values (@p0, 'Rules', 9)", strKind)
        objSite.Query("Insert Into attMain (atmCode, atmName, atkCode, atmOrderNo) Values (@p0, 'Rule item', @p0, 1)", strKind)
        objSite.Query("Insert Into attDetail (atdNo, atdNameHtml, atmCode, atdOrderNo) Values (@p0, 'no input | <b>here</b>', @p1, 1)", intAtdNo - 1, strKind)
        objSite.Query("Insert Into attDetail (atdNo, atdNameHtml, atmCode, atdOrderNo) Values (@p0, 'a <input type=''text'' name=''##''" & _
            " value=''old'' /> b <input type=''checkbox'' name=''##'' value=''Y'' CHECKED /> c', @p1, 2)", intAtdNo, strKind)
        Try
            objPage.Post(Btn(strCtrl, "Add"), "TxtAtkCode", strKind)
            Assert.Contains("value='old' />", objPage.Tag(strCtrl, intAtdNo, 1))
            Assert.Contains("CHECKED", objPage.Tag(strCtrl, intAtdNo, 2))

            ' Types "new" into the text input and leaves the checkbox out, which unticks it.
            objPage.Post(Nothing, objPage.Name(strCtrl, intAtdNo, 1), "new", objPage.Name(strCtrl, intAtdNo, 2), Nothing)
            Dim strRules As String = objPage.Section(strCtrl)
            Assert.Contains("no input | <b>here</b>", strRules)
            Assert.Contains("a <input type='text' name='" & objPage.Name(strCtrl, intAtdNo, 1) & "' value='new' /> b", strRules)
            Assert.DoesNotContain("old", strRules)
            Assert.DoesNotContain("CHECKED", objPage.Tag(strCtrl, intAtdNo, 2))
        Finally
            ' Removes details first and the kind last, so no extra kind remains in the shared
            ' database for later tests.
            objSite.Query("Delete From attDetail Where atmCode = @p0", strKind)
            objSite.Query("Delete From attMain Where atmCode = @p0", strKind)
            objSite.Query("Delete From attKind Where atkCode = @p0", strKind)
        End Try
    End Sub

End Class
