Imports System.Configuration
Imports System.Web.UI.WebControls

''' <summary>
''' Code-behind for the meeting-creation page. It reads `vsid` and `userid` from the query string on
''' every request. On the first request it pre-fills the form, the contact grid and the server list.
''' On confirm it builds a remark XML of per-user privileges. It then inserts a meeting row and a
''' `createmeeting` command row in one transaction.
''' </summary>
Public Class AddMt
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' When unchecked, the remark XML's privilege element gets `pri="1"`; when checked, no `pri`
    ''' attribute is written.
    ''' </summary>
    Protected WithEvents CheckBox_IsPublic As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Its text is stored in the `info` column of `meeting_basicinfo`; it is not placed in the
    ''' command XML.
    ''' </summary>
    Protected WithEvents Meeting_OrderM As System.Web.UI.WebControls.TextBox
    Protected WithEvents MeetingPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownList_Mode As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' One value feeds four columns and four XML attributes: `maxpeople`, `maxvideo`, `limitpeople`
    ''' and `limitvideo`.
    ''' </summary>
    Protected WithEvents MaxPeople As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbx_MeetingName As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Shows the ID computed at load as max+1. `Img_Sure_Click` overwrites it with a fresh max+1
    ''' inside the save transaction when the table has rows.
    ''' </summary>
    Protected WithEvents Tbx_MeetingID As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' The six time boxes are combined into the start date in `Img_Sure_Click`. The client script
    ''' `isnum` runs on change, and the `Date` constructor is the server-side check.
    ''' </summary>
    Protected WithEvents Tbox_Year As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Month As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Day As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Hour As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Minute As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Seconds As System.Web.UI.WebControls.TextBox
    ''' <summary>
    ''' Each grid item's cell 0 text is the contact's userid. Its template checkboxes
    ''' (`CheckBox_Attend`, `Checkbox_Spokenman`, `Checkbox_Chairman`, `Checkbox_Manager`,
    ''' `Checkbox_Record`) are looked up by ID on save.
    ''' </summary>
    Protected WithEvents DataGrid_Man As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Img_SelectAll As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Img_Cancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Img_Sure As System.Web.UI.WebControls.ImageButton

    Protected WithEvents people_my As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Checked writes `true` and unchecked writes `false` into the `meetingrecord` element of the
    ''' remark XML.
    ''' </summary>
    Protected WithEvents Che_MeetingRecord As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Filled with the serverid of each type-M server under the current vserver. The selected value
    ''' is the target serverid for both inserts.
    ''' </summary>
    Protected WithEvents Drp_DestServerId As System.Web.UI.WebControls.DropDownList
    ''' <summary>
    ''' Shows the number of contacts bound to the grid.
    ''' </summary>
    Protected WithEvents Lbl_Note As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Holds the creator id. Saving reads this box rather than the query string.
    ''' </summary>
    Protected WithEvents Tbx_UserID As System.Web.UI.WebControls.TextBox

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private designerPlaceholderDeclaration As System.Object

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region
    ''' <summary>
    ''' Set from the query string on every request, postbacks included. It must be numeric, and it
    ''' is spliced into the XPath queries.
    ''' </summary>
    Private vsid As String
    Private userid As String
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        vsid = Request.QueryString("vsid")
        userid = Request.QueryString("userid")
        ' `Or` evaluates all four tests. `Response.Redirect` ends the request, so nothing later in
        ' `Page_Load` runs for missing or non-numeric parameters.
        If (vsid Is Nothing) Or (Not IsNumeric(vsid)) Or (userid Is Nothing) Or (Not (IsNumeric(userid))) Then
            Response.Write("参数不对！")
            Dim note As String = "参数不对"
            Response.Redirect("error.aspx?info=" & note)
            Response.End()
        End If
        ' Binding runs only on the first request. On postback the grid and dropdown keep their
        ' items through view state, which the save handler depends on.
        If Not IsPostBack Then
            ' If `checkData` returns false, the image button does not post back, so
            ' `Img_Sure_Click` never runs.
            Img_Sure.Attributes.Add("onclick", "javascript: return checkData();")
            Tbox_Year.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Month.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Day.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Hour.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Minute.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Seconds.Attributes.Add("onchange", "javascript: isnum(this);")
            MaxPeople.Attributes.Add("onchange", "javascript: isnum(this);")
            ' Each call opens and closes its own connection. An early exit in `binddata` does not
            ' stop `bindserverid`.
            Call binddata()
            Call bindserverid()
        End If
    End Sub
    ''' <summary>
    ''' Loads the virtual-server XML stored in the `info` column of the fixed `server_info` row and
    ''' lists the master servers of `vsid`.
    ''' </summary>
    Private Sub bindserverid()

        Dim OldCon As New OleDb.OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        OldCon.Open()

        Dim i As Integer
        Dim drw As OleDb.OleDbDataReader
        Dim cmd As OleDb.OleDbCommand
        '查找虚拟服务器信息
        Dim sql As String
        sql = "select * from server_info where  serverid=1314816"
        cmd = New OleDb.OleDbCommand(sql, OldCon)
        drw = cmd.ExecuteReader
        ' `OrElse` keeps `Item` from being read when no row exists. A missing row or null `info`
        ' leaves the dropdown empty. Saving then fails inside the transaction's `Try` when
        ' `SelectedItem` is Nothing, so the user sees the failure alert.
        If Not drw.Read OrElse drw.Item("info") Is System.DBNull.Value Then
            drw.Close()
            OldCon.Close()
            Exit Sub
        End If

        Dim vs_info As String
        vs_info = drw.Item("info")

        drw.Close()

        Dim doc As System.Xml.XmlDocument
        doc = New System.Xml.XmlDocument()
        doc.LoadXml(vs_info)

        '查找此虚拟服务器的主服务器
        Dim nodelist_M As System.Xml.XmlNodeList
        ' `//server` matches servers at any depth below the matching vserver. For vsid 5 the path
        ' is `/vservers/vserver[@vid='5']//server[@type='M']`.
        nodelist_M = doc.SelectNodes("/vservers/vserver[@vid='" & vsid & "']//server[@type='M']")
        For i = 0 To nodelist_M.Count - 1
            Dim serverid As String
            serverid = nodelist_M(i).Attributes.GetNamedItem("serverid").Value
            ' `Items.Add(String)` sets only the text. `FindByText` returns the first item with
            ' that text, so with duplicate serverids the value is set on the first item again.
            Drp_DestServerId.Items.Add(serverid)
            Drp_DestServerId.Items.FindByText(serverid).Value = serverid
        Next

        OldCon.Close()
    End Sub
    ''' <summary>
    ''' Pre-fills the form and builds the contact grid. The contacts are every other user in the
    ''' groups of the vserver whose names contain the current user's group name.
    ''' </summary>
    Private Sub binddata()

        Dim OldCon As New OleDb.OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        OldCon.Open()

        '给会议信息赋值
        Dim meeting_id As String
        Dim drw As OleDb.OleDbDataReader
        Dim cmd As OleDb.OleDbCommand
        '获取会议ID
        Dim sql As String = "select max(meetingid) from meeting_basicinfo "
        cmd = New OleDb.OleDbCommand(sql, OldCon)
        drw = cmd.ExecuteReader
        If drw.Read Then
            If drw.Item(0) IsNot System.DBNull.Value Then
                ' The database value is added as a number, then stored as text: a max of 1050
                ' gives "1051". An empty table (NULL max) gives 1001. This is only a preview; the
                ' save transaction recomputes it.
                meeting_id = drw.Item(0) + 1
            Else
                meeting_id = 1001
            End If
        End If
        drw.Close()
        '给会议信息赋值
        Dim nowtime As System.DateTime = System.DateTime.Now
        ' Fills each time box with the current server time as plain numbers, so a minute of 5
        ' shows as "5" and not "05".
        Tbox_Year.Text = nowtime.Year
        Tbox_Month.Text = nowtime.Month
        Tbox_Day.Text = nowtime.Day
        Tbox_Hour.Text = nowtime.Hour
        Tbox_Minute.Text = nowtime.Minute
        Tbox_Seconds.Text = nowtime.Second
        Tbx_MeetingID.Text = meeting_id.ToString
        Tbx_UserID.Text = userid


        ' The five role columns are typed String, so assigning `False` to them stores the text
        ' "False".
        Dim table_man As New DataTable
        table_man.Columns.Add("userid", System.Type.GetType("System.Int32"))
        table_man.Columns.Add("username", System.Type.GetType("System.String"))
        table_man.Columns.Add("groupname", System.Type.GetType("System.String"))
        table_man.Columns.Add("attend", System.Type.GetType("System.String"))
        table_man.Columns.Add("spokenman", System.Type.GetType("System.String"))
        table_man.Columns.Add("chairman", System.Type.GetType("System.String"))
        table_man.Columns.Add("manager", System.Type.GetType("System.String"))
        table_man.Columns.Add("record", System.Type.GetType("System.String"))

        ' Same fixed `server_info` row as `bindserverid`, read again on this method's own
        ' connection.
        sql = "select info from server_info  where serverid=1314816"
        cmd = New OleDb.OleDbCommand(sql, OldCon)
        drw = cmd.ExecuteReader
        If Not drw.Read Then
            drw.Close()
            OldCon.Close()
            Exit Sub
        End If

        Dim vs_info As String = ""
        If drw.Item("info") IsNot System.DBNull.Value Then
            vs_info = drw.Item("info")
        Else
            ' The alert is only queued as a startup script. The page still renders, with an empty
            ' grid.
            alert("没有虚拟服务器信息！")
            drw.Close()
            OldCon.Close()
            Exit Sub
        End If
        drw.Close()

        '解析xml
        Dim doc As New System.Xml.XmlDocument
        doc.LoadXml(vs_info)

        Dim user_node As System.Xml.XmlNode
        ' Searches the whole document, not just `vsid`'s vserver, for a `fri` element with this
        ' id. The group name is taken from that element's parent.
        user_node = doc.SelectSingleNode("//fri[@id='" + userid.Trim + "']")
        If user_node Is Nothing Then
            alert("此用户还没有添加到虚拟服务器！")
            OldCon.Close()
            Exit Sub
        End If
        Dim groupname As String
        groupname = user_node.ParentNode.Attributes.GetNamedItem("name").Value
        'group
        Dim nodelist_group As System.Xml.XmlNodeList
        ' `contains` is a substring match, so a user in group `Sales` also pulls in group
        ' `Sales2`. The search is limited to `vsid`'s vserver.
        nodelist_group = doc.SelectNodes("//vserver[@vid='" + vsid + "']//group[contains(@name,'" + groupname + "')]")
        Dim i, j, k As Integer

        '联系人列表
        Dim userid_arry, userdt_array As New ArrayList
        For i = 0 To nodelist_group.Count - 1
            Dim node_group As System.Xml.XmlElement = nodelist_group(i)
            ' `GetElementsByTagName` returns all descendant `fri` elements. A contact in a nested
            ' group whose name also matches is therefore listed once per matching ancestor.
            Dim nodelist_fri As System.Xml.XmlNodeList = node_group.GetElementsByTagName("fri")
            For j = 0 To nodelist_fri.Count - 1
                ' The two lists are filled in step, so index k of each describes the same contact.
                ' The group name recorded is the contact's own parent group, not the matched
                ' group.
                userdt_array.Add(nodelist_fri(j).ParentNode.Attributes.GetNamedItem("name").Value)
                userid_arry.Add(nodelist_fri(j).Attributes.GetNamedItem("id").Value)
            Next
        Next

        '添加联系人
        Dim row As DataRow
        For k = 0 To userid_arry.Count - 1
            ' Drops the current user from the contact list; the comparison is on the id text.
            If userid <> userid_arry.Item(k) Then
                row = table_man.NewRow
                ' One lookup per contact. A userid with no `user_basicinfo` row leaves `username`
                ' null.
                sql = "select username from user_basicinfo where userid=?"
                cmd = New OleDb.OleDbCommand(sql, OldCon)
                cmd.Parameters.Add(New OleDb.OleDbParameter("?", userid_arry.Item(k)))
                drw = cmd.ExecuteReader
                row.Item("userid") = userid_arry.Item(k)
                If drw.Read() Then row.Item("username") = drw.Item("username")
                row.Item("groupname") = userdt_array.Item(k)
                drw.Close()
                ' Every role starts unchecked; the grid template presumably binds these values.
                row.Item("attend") = False
                row.Item("spokenman") = False
                row.Item("chairman") = False
                row.Item("manager") = False
                row.Item("record") = False
                table_man.Rows.Add(row)
            End If
        Next

        DataGrid_Man.DataSource = table_man
        DataGrid_Man.DataBind()
        Lbl_Note.Text = DataGrid_Man.Items.Count
    End Sub
    ''' <summary>
    ''' Maps a rule name to one bit of a user privilege mask: SM 1, VS 2, createmt 4, anonymous 8,
    ''' boardmsg 16. The result is the string "True" or "False". An unknown rule returns Nothing.
    ''' For example, pri 6 gives VS and createmt True and SM False.
    ''' </summary>
    Private Function getuserpri(ByVal pri As Integer, ByVal rule As String)
        If rule = "SM" Then
            If (pri And 1) = 1 Then
                getuserpri = "True"
            Else
                getuserpri = "False"
            End If
        ElseIf rule = "VS" Then
            If (pri And 2) = 2 Then
                getuserpri = "True"
            Else
                getuserpri = "False"
            End If
        ElseIf rule = "createmt" Then
            If (pri And 4) = 4 Then
                getuserpri = "True"
            Else
                getuserpri = "False"
            End If
        ElseIf rule = "anonymous" Then
            If (pri And 8) = 8 Then
                getuserpri = "True"
            Else
                getuserpri = "False"
            End If
        ElseIf rule = "boardmsg" Then
            If (pri And 16) = 16 Then
                getuserpri = "True"
            Else
                getuserpri = "False"
            End If
        End If

    End Function
    ''' <summary>
    ''' Decodes the meeting privilege mask that `Img_Sure_Click` writes. Chairman needs both 4 and
    ''' 8, matching the value 12 written for a chairman. So privi 12 reads as both chairman and
    ''' spokenman, while privi 4 reads as spokenman only.
    ''' </summary>
    Private Function getpri(ByVal pri As Integer, ByVal rule As String)

        If rule = "attend" Then
            If (pri And &H10000000) = &H10000000 Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        ElseIf rule = "chairman" Then
            If ((pri And &H4) = &H4) And ((pri And &H8) = &H8) Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        ElseIf rule = "spokenman" Then
            If (pri And &H4) = &H4 Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        ElseIf rule = "createmt" Then
            If (pri And &H1) = &H1 Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        ElseIf rule = "manager" Then
            If (pri And &H2) = &H2 Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        ElseIf rule = "record" Then
            If (pri And &H20000000) = &H20000000 Then
                getpri = "True"
            Else
                getpri = "False"
            End If
        End If
    End Function

    Private Sub alert(ByVal note As String)
        ' Every call uses the empty key. ASP.NET ignores a second registration with the same key,
        ' so only the first alert queued in a request is shown.
        Me.Page.RegisterStartupScript("", "<script language=javascript> alert(""" + note + """);</script>")
    End Sub
    ''' <summary>
    ''' Only when `flag` is True: shows the message, reloads the opener window and closes this
    ''' popup.
    ''' </summary>
    Private Sub reloadornot(ByVal note As String, ByVal flag As Boolean)
        If flag = True Then
            Me.Page.RegisterStartupScript("", "<script language=javascript>alert(""" + note + """); opener.location=opener.location;self.close();</script>")
        End If
    End Sub

    ''' <summary>
    ''' Validates the time and the user, and finds the user's id range in `vsid`. It then builds the
    ''' remark XML from the grid and writes the meeting and its create command in one transaction.
    ''' </summary>
    Private Sub Img_Sure_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_Sure.Click

        Dim epoch_date, start_date As Date
        ' The epoch is used to express times as seconds since 1970. No time-zone conversion is
        ' applied to the entered local time.
        epoch_date = New Date(1970, 1, 1, 0, 0, 0)
        Try
            ' Non-numeric text or an impossible date, such as month 13 or day 30 in February,
            ' throws here and shows the time alert.
            start_date = New Date(CInt(Tbox_Year.Text), CInt(Tbox_Month.Text), CInt(Tbox_Day.Text), CInt(Tbox_Hour.Text), CInt(Tbox_Minute.Text), CInt(Tbox_Seconds.Text))
        Catch ex As Exception
            alert("请输入的时间不正确！")
            Exit Sub
        End Try

        '建立打开数据库连接的句柄
        Dim OldCon As New OleDb.OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        OldCon.Open()

        Dim sql As String
        ' Confirms that the id in `Tbx_UserID` exists; `Response.End` stops the request when it
        ' does not.
        sql = "select * from user_basicinfo where userid=?"
        Dim cmd As OleDb.OleDbCommand = New OleDb.OleDbCommand(sql, OldCon)
        cmd.Parameters.Add(New OleDb.OleDbParameter("?", Tbx_UserID.Text))
        Dim drw As OleDb.OleDbDataReader
        drw = cmd.ExecuteReader
        If Not drw.Read Then
            Response.Write("此用户不存在！")
            drw.Close()
            OldCon.Close()
            Response.End()
        End If
        drw.Close()
        '查询虚拟服务器

        sql = "select info from server_info  where serverid=1314816"
        cmd = New OleDb.OleDbCommand(sql, OldCon)
        drw = cmd.ExecuteReader
        If Not drw.Read Then

            drw.Close()
            OldCon.Close()
            Exit Sub
        End If

        Dim vs_info As String = ""
        If drw.Item("info") IsNot System.DBNull.Value Then
            vs_info = drw.Item("info")
        Else
            alert("没有虚拟服务器信息！")
            drw.Close()
            OldCon.Close()
            Exit Sub
        End If
        drw.Close()
        Dim doc As System.Xml.XmlDocument
        doc = New System.Xml.XmlDocument
        doc.LoadXml(vs_info)

        '解析用户号段
        Dim nodelist_user As System.Xml.XmlNodeList
        ' Finds the first `idrang` of `vsid` whose min..max contains the user id. With min 1000
        ' and max 1999, user 1500 exits the loop with i = 0.
        nodelist_user = doc.SelectNodes("//vserver[@vid='" + vsid + "']//idrang")
        Dim user_min, user_max As Object
        Dim i As Integer
        For i = 0 To nodelist_user.Count - 1
            user_min = nodelist_user(i).Attributes.GetNamedItem("min").Value
            user_max = nodelist_user(i).Attributes.GetNamedItem("max").Value
            ' `Int` converts the text to a number, so the attribute strings are compared
            ' numerically.
            If user_min <= Int(Tbx_UserID.Text) And Int(Tbx_UserID.Text) <= user_max Then
                Exit For
            End If
        Next
        ' A `For` loop that finishes without `Exit For` leaves i equal to `Count`. That also
        ' covers an empty list, where i = 0 = `Count`.
        If i = nodelist_user.Count Then
            drw.Close()
            OldCon.Close()
            alert("请为此虚拟服务器的用户添加教室！")
            Exit Sub
        End If

        Dim end_time As Date '会议结束时间
        Dim start_time As String
        ' The meeting spans 30 calendar years from the start, so the duration includes leap days.
        ' A start one day after the epoch gives a `start_time` of 86400.
        end_time = start_date.AddYears(30)
        start_time = CStr(start_date.Subtract(epoch_date).TotalSeconds)
        Dim duration As String
        duration = CStr(end_time.Subtract(start_date).TotalSeconds)

        '保存用户信息
        Dim set_xml As New System.Xml.XmlDocument
        Dim xmlContent As String
        xmlContent = "<remark><privilege/></remark>"
        set_xml.LoadXml(xmlContent)
        '如果privilege没有，则创建privilege节点
        If set_xml.SelectSingleNode("/remark/privilege") Is Nothing Then
            Dim itemnode As System.Xml.XmlNode
            itemnode = set_xml.CreateElement("privilege")
            set_xml.SelectSingleNode("/remark").AppendChild(itemnode)
        End If

        ' Counts the users given any role. Once 100 items exist, the loop stops, matching the
        ' 100-row limit of `Img_SelectAll_Click`.
        Dim i_post As Integer = 0
        For i = 0 To DataGrid_Man.Items.Count - 1
            Dim chk_attend, chk_spokenman, chk_chairman, chk_manager, chk_record As CheckBox
            Dim attend, spokenman, chairman, manager, record As Integer
            chk_attend = DataGrid_Man.Items.Item(i).FindControl("CheckBox_Attend")
            If chk_attend.Checked Then
                attend = &H10000000
            Else
                attend = 0
            End If
            chk_spokenman = DataGrid_Man.Items.Item(i).FindControl("Checkbox_Spokenman")
            If chk_spokenman.Checked Then
                spokenman = 4
            Else
                spokenman = 0
            End If
            chk_chairman = DataGrid_Man.Items.Item(i).FindControl("Checkbox_Chairman")
            If chk_chairman.Checked Then
                ' 12 is 4 Or 8, so a chairman also carries the spokenman bit.
                chairman = 12
            Else
                chairman = 0
            End If
            chk_manager = DataGrid_Man.Items.Item(i).FindControl("Checkbox_Manager")
            If chk_manager.Checked Then
                manager = 2
            Else
                manager = 0
            End If
            chk_record = DataGrid_Man.Items.Item(i).FindControl("Checkbox_Record")
            If chk_record.Checked Then
                record = &H20000000
            Else
                record = 0
            End If
            ' The flags occupy separate bits, so `Or` combines them. Attend plus manager gives
            ' &H10000002. A row with no box checked (0) is left out of the XML.
            Dim privi As Integer = attend Or spokenman Or chairman Or manager Or record
            If privi <> 0 Then
                If i_post > 99 Then Exit For
                i_post += 1
                Dim remark, root_remark As System.Xml.XmlNode
                Dim item As System.Xml.XmlElement
                Dim attr As System.Xml.XmlAttribute

                ' The id comes from the grid's first cell. If the same id appears twice, only the
                ' first row's privi is kept.
                remark = set_xml.SelectSingleNode("/remark/privilege/item[@id='" & DataGrid_Man.Items(i).Cells(0).Text & "']")
                If remark Is Nothing Then
                    item = set_xml.CreateElement("item")
                    attr = set_xml.CreateAttribute("id")
                    attr.Value = DataGrid_Man.Items(i).Cells(0).Text
                    item.Attributes.Append(attr)
                    attr = set_xml.CreateAttribute("privi")
                    attr.Value = privi.ToString
                    item.Attributes.Append(attr)
                    root_remark = set_xml.SelectSingleNode("/remark/privilege")
                    root_remark.AppendChild(item)
                End If
            End If
        Next

        '   私有会议
        Dim priv_node As System.Xml.XmlNode
        priv_node = set_xml.SelectSingleNode("/remark/privilege")
        ' Fills in the privilege node if the remark document lacks one, so the `pri` attribute
        ' always has an element to go on.
        If priv_node Is Nothing Then
            priv_node = set_xml.CreateElement("privilege")
            set_xml.DocumentElement.AppendChild(priv_node)
        End If
        Dim priv_attr As System.Xml.XmlAttribute
        priv_attr = priv_node.Attributes.GetNamedItem("pri")
        ' A private meeting marks the privilege node with `pri="1"`; a public meeting ensures the
        ' attribute is absent.
        If CheckBox_IsPublic.Checked = False Then
            If priv_attr Is Nothing Then
                priv_attr = set_xml.CreateAttribute("pri")
                priv_attr.Value = 1
                priv_node.Attributes.Append(priv_attr)
            End If
        Else
            If Not priv_attr Is Nothing Then
                priv_node.Attributes.Remove(priv_attr)
            End If
        End If
        '   自动记录
        Dim recordNode As System.Xml.XmlNode
        recordNode = set_xml.SelectSingleNode("/remark/meetingrecord")
        If recordNode Is Nothing Then
            ' `meetingrecord` is appended after `privilege` as a child of `remark`.
            recordNode = set_xml.CreateElement("meetingrecord")
            set_xml.DocumentElement.AppendChild(recordNode)
        End If
        If Che_MeetingRecord.Checked = True Then
            If recordNode.InnerText <> "true" Then
                recordNode.InnerText = "true"
            End If
        Else
            If recordNode.InnerText <> "false" Then
                recordNode.InnerText = "false"
            End If
        End If

        Dim remark_xml As String
        ' Yields, for example, a `remark` element whose `privilege` child carries `pri="1"` and
        ' holds an item for id 1002 with privi 268435456, followed by `meetingrecord` containing
        ' `true`.
        remark_xml = set_xml.InnerXml

        '向服务器发命令
        Dim trans As OleDb.OleDbTransaction
        ' The ID recompute and both inserts share this transaction. Nothing is committed unless
        ' both inserts succeed.
        trans = OldCon.BeginTransaction
        Try
            '获取会议ID
            cmd = New OleDb.OleDbCommand("select max(meetingid) from meeting_basicinfo ", OldCon)
            cmd.Transaction = trans
            drw = cmd.ExecuteReader
            ' When the table is empty, the ID shown in the form (1001 from `binddata`) is kept.
            If drw.Read AndAlso drw.Item(0) IsNot System.DBNull.Value Then Tbx_MeetingID.Text = drw.Item(0) + 1
            drw.Close()
            Dim timenow As System.TimeSpan
            timenow = Date.Now.Subtract(epoch_date)
            ' `start_time` and `duration` are appended as numeric literals. The twelve positional
            ' markers bind in the order the parameters are added below, so that order must follow
            ' the column list.
            sql = "insert into meeting_basicinfo (meetingid,createuserid,serverid,maxpeople,maxvideo,limitpeople,limitvideo,meetingname,meetingmode,meetingpwd,info,remark,foundtime,duration) values(" + _
            "?,?,?,?,?,?,?,?,?,?,?,?," + _
            start_time + "," + _
            duration + _
            ")"
            cmd = New OleDb.OleDbCommand(sql, OldCon)
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Tbx_MeetingID.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Tbx_UserID.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Drp_DestServerId.SelectedItem.Value.ToString))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", MaxPeople.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", MaxPeople.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", MaxPeople.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", MaxPeople.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Tbx_MeetingName.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", DropDownList_Mode.SelectedValue))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", MeetingPwd.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Meeting_OrderM.Text))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", remark_xml))
            cmd.Transaction = trans
            cmd.ExecuteNonQuery()

            Dim meetingcontent As String
            ' The command XML repeats the meeting fields as escaped attributes of `minfo`, then
            ' appends the remark XML as its sibling inside `mt`.
            meetingcontent = "<mt> <minfo id=""" + System.Security.SecurityElement.Escape(Tbx_MeetingID.Text) + """" + _
             " serverid=""" + System.Security.SecurityElement.Escape(Drp_DestServerId.SelectedItem.Value.ToString) + """" + _
             " owner=""" + System.Security.SecurityElement.Escape(Tbx_UserID.Text) + """" + _
             " name=""" + System.Security.SecurityElement.Escape(Tbx_MeetingName.Text) + """" + _
             " pwd=""" + System.Security.SecurityElement.Escape(MeetingPwd.Text) + """" + _
             " stime=""" + start_time + """" + _
             " duration=""" + duration + """" + _
             " mode=""" + System.Security.SecurityElement.Escape(DropDownList_Mode.SelectedItem.Value.ToString) + """" + _
             " maxpeople=""" + System.Security.SecurityElement.Escape(MaxPeople.Text) + """" + _
             " maxvideo=""" + System.Security.SecurityElement.Escape(MaxPeople.Text) + """" + _
             " limitpeople=""" + System.Security.SecurityElement.Escape(MaxPeople.Text) + """" + _
             " limitvideo=""" + System.Security.SecurityElement.Escape(MaxPeople.Text) + """" + _
             "></minfo>" + _
             remark_xml + _
             "</mt>"
            sql = "insert into meeting_command (serverid,executetime,command,content)values("
            sql += "?"

            ' `executetime` is the current time in epoch seconds, taken before the insert. It is
            ' separate from the meeting's own start time.
            sql += "," + CStr(timenow.TotalSeconds)
            sql += ",'createmeeting'"

            sql += ",?"
            sql += ")"

            cmd = New OleDb.OleDbCommand(sql, OldCon)
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", Drp_DestServerId.SelectedItem.Value.ToString))
            cmd.Parameters.Add(New OleDb.OleDbParameter("?", meetingcontent))
            cmd.Transaction = trans
            cmd.ExecuteNonQuery()
            trans.Commit()
        Catch ex As Exception
            ' Any failure in the transaction, including an empty server dropdown or an insert
            ' error, shows the message and rolls back both inserts.
            alert("创建失败!" & ex.Message.Trim)
            trans.Rollback()
            OldCon.Close()
            Exit Sub
        End Try
        ' Only reached after a commit: the success alert refreshes the opener and closes this
        ' window.
        reloadornot("创建成功!", True)
        OldCon.Close()
    End Sub

    ''' <summary>
    ''' Checks Attend on the first 100 rows and clears it on the rest, matching the 100-item cap
    ''' applied when saving.
    ''' </summary>
    Private Sub Img_SelectAll_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_SelectAll.Click
        Dim i As Integer
        For i = 0 To DataGrid_Man.Items.Count - 1
            Dim cb_man As CheckBox
            cb_man = DataGrid_Man.Items(i).FindControl("CheckBox_Attend")
            If i < 100 Then
                cb_man.Checked = True
            Else
                cb_man.Checked = False
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears only the Attend boxes; the other role boxes keep their state.
    ''' </summary>
    Private Sub Img_Cancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_Cancel.Click
        Dim i As Integer
        For i = 0 To DataGrid_Man.Items.Count - 1
            Dim cb_man As CheckBox
            cb_man = DataGrid_Man.Items(i).FindControl("CheckBox_Attend")
            cb_man.Checked = False
        Next
    End Sub


End Class
