Imports System.Web
Imports System.Web.UI.WebControls
Imports System.Configuration
Imports System.Data
Imports System.Xml
Imports System.Data.OleDb

''' <summary>
''' Edits an existing meeting. Page_Load checks the query string and, on first load only, fills the
''' server list and then the form. Img_Sure_Click writes the edits back and queues a command for the
''' chosen server.
''' </summary>
Public Class ModifyMt
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Creator's user id, set by binddata from the meeting row. It is used to find the creator's
    ''' fri node in the server XML.
    ''' </summary>
    Private userid As String
    ''' <summary>
    ''' Numeric virtual server id from the query string; it picks the vserver element in every XPath
    ''' lookup that filters by vid.
    ''' </summary>
    Private vsid As String

#Region " Web 窗体设计器生成的代码 "

    '该调用是 Web 窗体设计器所必需的。
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub
    Protected WithEvents Tbx_MeetingID As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbx_UserID As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbx_MeetingName As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Year As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Month As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Day As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Hour As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Minute As System.Web.UI.WebControls.TextBox
    Protected WithEvents Tbox_Seconds As System.Web.UI.WebControls.TextBox
    Protected WithEvents MaxPeople As System.Web.UI.WebControls.TextBox
    Protected WithEvents DropDownList_Mode As System.Web.UI.WebControls.DropDownList
    Protected WithEvents MeetingPwd As System.Web.UI.WebControls.TextBox
    Protected WithEvents Meeting_OrderM As System.Web.UI.WebControls.TextBox
    Protected WithEvents CheckBox_IsPublic As System.Web.UI.WebControls.CheckBox
    Protected WithEvents Che_MeetingRecord As System.Web.UI.WebControls.CheckBox
    ''' <summary>
    ''' Grid of candidate participants bound from the table built in binddata. Each row holds
    ''' checkboxes CheckBox_Attend, Checkbox_Spokenman, Checkbox_Chairman, Checkbox_Manager and
    ''' Checkbox_Record, and its first cell is read as the user id when saving.
    ''' </summary>
    Protected WithEvents DataGrid_Man As System.Web.UI.WebControls.DataGrid
    Protected WithEvents Img_SelectAll As System.Web.UI.WebControls.ImageButton

    '注意: 以下占位符声明是 Web 窗体设计器所必需的。
    '不要删除或移动它。
    Private designerPlaceholderDeclaration As System.Object
    Protected WithEvents Img_Cancel As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Img_Sure As System.Web.UI.WebControls.ImageButton
    Protected WithEvents Table1 As System.Web.UI.HtmlControls.HtmlTable
    Protected WithEvents people_my As System.Web.UI.HtmlControls.HtmlTable
    ''' <summary>
    ''' Filled by bindserverID with one entry per server id, where text and value are equal. Its
    ''' selected value becomes the serverid of the queued command.
    ''' </summary>
    Protected WithEvents Drp_DestServerId As System.Web.UI.WebControls.DropDownList
    Protected WithEvents Lbl_Note As System.Web.UI.WebControls.Label
    ''' <summary>
    ''' Meeting id from the query string, checked as numeric in Page_Load before binddata puts it
    ''' into a query.
    ''' </summary>
    Dim mid As String
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: Web 窗体设计器要求此调用。
        '不要使用代码编辑器修改它。
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Runs on every request, but binding happens only on the first load, so postbacks keep the
    ''' grid state the user edited.
    ''' </summary>
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim errinfo As String

        mid = Request.QueryString("meetingid")
        vsid = Request.QueryString("vsid")
        ' Both ids must be present and numeric; otherwise the browser is sent to the error page
        ' and the request ends. Or evaluates every operand, and IsNumeric on Nothing returns
        ' False.
        If mid Is Nothing Or Not IsNumeric(mid) Or vsid Is Nothing Or Not IsNumeric(vsid) Then
            errinfo = "参数不对"

            Response.Redirect("error.aspx?info=" & errinfo)
            Response.End()
            Exit Sub
        End If
        ' On a postback the grid checkboxes and text boxes come back from view state, and that
        ' state is what Img_Sure_Click and the select buttons read.
        If Not IsPostBack Then

            ' Client handlers: cancel runs cheonclick and returns false, confirm submits only if
            ' checkData returns true, and the date and size boxes call isnum on change; these
            ' script functions are expected in the page markup.
            Img_Cancel.Attributes.Add("onclick", "javascript: cheonclick(this.id,false);return false;")
            Img_Sure.Attributes.Add("onclick", "javascript: return  checkData();")

            Tbox_Year.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Month.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Day.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Hour.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Minute.Attributes.Add("onchange", "javascript: isnum(this);")
            Tbox_Seconds.Attributes.Add("onchange", "javascript: isnum(this);")

            MaxPeople.Attributes.Add("onchange", "javascript: isnum(this);")
            ' bindserverID must run before binddata, because binddata looks up the meeting's
            ' stored server id among the list items.
            bindserverID()
            binddata(mid)
        End If

    End Sub
#Region "绑定 Drp_DestServerId "
    ''' <summary>
    ''' Reads the info XML of the server_info row with a fixed serverid and lists each server
    ''' element of type M below the vserver whose vid is vsid. If the row is missing or info is
    ''' null, the list stays empty.
    ''' </summary>
    Private Sub bindserverID()
        Dim i As Int32
        Dim conn As New OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        Dim cmd As OleDbCommand
        Dim dr As OleDbDataReader
        Dim strsql As String
        conn.Open()
        strsql = "select * from server_info where  serverid=1314816"
        cmd = New OleDbCommand(strsql, conn)
        dr = cmd.ExecuteReader()
        Dim value As String
        ' AndAlso skips reading the column when no row was returned.
        If dr.Read() AndAlso dr("info") IsNot DBNull.Value Then
            value = dr("info")
        Else
            dr.Close()
            conn.Close()
            Exit Sub
        End If
        dr.Close()
        Dim doc As New System.Xml.XmlDocument()
        ' With XmlResolver set to Nothing, LoadXml resolves no external entities or DTDs.
        doc.XmlResolver = Nothing
        doc.LoadXml(value)
        Dim listservernode As XmlNodeList
        ' The double slash lets server elements sit at any depth below the matching vserver
        ' element.
        listservernode = doc.SelectNodes("//vserver[@vid='" & vsid & "']//server[@type='M']")
        For i = 0 To listservernode.Count - 1
            Dim str As String
            str = listservernode(i).Attributes.GetNamedItem("serverid").Value
            Drp_DestServerId.Items.Add(str)
            ' Items.Add(String) sets only the text, so the value is copied over. FindByText
            ' returns the first match, so a repeated id sets the first item again.
            Drp_DestServerId.Items.FindByText(str).Value = str
        Next
        conn.Close()
    End Sub
#End Region
#Region "绑定数据"
    ''' <summary>
    ''' Loads one meeting joined with its creator and fills the form fields. It then decodes the
    ''' remark XML into the two checkboxes and builds the participant grid: members of the creator's
    ''' group and of groups whose names contain it, plus every super administrator, minus the
    ''' creator.
    ''' </summary>
    Private Sub binddata(ByVal mid As String)
        Dim conn As New OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        conn.Open()

        Dim cmd As OleDbCommand
        Dim dr As OleDbDataReader
        Dim strsql As String
        strsql = "select meetingname,meetingpwd,meetingmode,info,remark,foundtime,duration,username,userid,serverid,maxpeople " & _
        " from meeting_basicinfo m,user_basicinfo u where m.createuserid=u.userid and " & _
        " meetingid = " & mid
        cmd = New OleDbCommand(strsql, conn)
        dr = cmd.ExecuteReader()
        ' foundtime holds seconds since 1970-01-01; for example 86400 becomes 1970-01-02 00:00:00,
        ' split into the six boxes below. No time zone conversion is applied, and Img_Sure_Click
        ' converts back on the same base.
        Dim Tempdate As DateTime = New DateTime(1970, 1, 1)
        Dim username As String
        Dim userid As String
        Dim remark As String
        If dr.Read Then
            Tbx_MeetingName.Text = dr("meetingname")
            MeetingPwd.Text = dr("meetingpwd")
            username = dr("username")
            userid = dr("userid")
            Tbx_UserID.Text = dr("userid")
            Me.userid = dr("userid")

            ' Selects the stored server id if bindserverID listed it, otherwise the first list
            ' item.
            If Drp_DestServerId.Items.FindByValue(dr("serverid")) IsNot Nothing Then
                Drp_DestServerId.Items.FindByValue(dr("serverid")).Selected = True
            Else
                Drp_DestServerId.SelectedIndex = 0
            End If
            Tbx_MeetingID.Text = mid
            MaxPeople.Text = dr("maxpeople")
            Meeting_OrderM.Text = dr("info")
            ' Maps stored mode letters to list positions: B to 0, A to 1, C to 2. Any other letter
            ' leaves the list's default selection.
            If dr("meetingmode").ToString = "A" Then
                DropDownList_Mode.SelectedIndex = 1
            ElseIf dr("meetingmode").ToString = "B" Then
                DropDownList_Mode.SelectedIndex = 0
            ElseIf dr("meetingmode").ToString = "C" Then
                DropDownList_Mode.SelectedIndex = 2
            End If
            Tempdate = Tempdate.AddSeconds(dr("foundtime"))
            Tbox_Year.Text = Tempdate.Year.ToString
            Tbox_Month.Text = Tempdate.Month.ToString
            Tbox_Day.Text = Tempdate.Day.ToString
            Tbox_Hour.Text = Tempdate.Hour.ToString
            Tbox_Minute.Text = Tempdate.Minute.ToString
            Tbox_Seconds.Text = Tempdate.Second.ToString
            remark = dr("remark")
        Else
            dr.Close()
            conn.Close()
            ' When no meeting row matches, a message is written and Response.End stops the
            ' request, so the remark parsing below does not run.
            Response.Write("会议ID不存在！")
            Response.End()
        End If
        dr.Close()
        Dim xmlremark As New XmlDocument
        xmlremark.XmlResolver = Nothing
        ' LoadXml throws unless remark is well-formed XML; the lookups below expect a remark root.
        xmlremark.LoadXml(remark)
        Dim remarknode As XmlNode
        'privilege
        remarknode = xmlremark.SelectSingleNode("/remark/privilege[@pri='1']")
        If remarknode Is Nothing Then
            CheckBox_IsPublic.Checked = True
        Else
            CheckBox_IsPublic.Checked = False
        End If
        'record
        remarknode = xmlremark.SelectSingleNode("/remark/meetingrecord")
        ' Record stays unchecked unless the meetingrecord text is exactly "true" after trimming.
        If remarknode IsNot Nothing AndAlso remarknode.InnerText.Trim = "true" Then
            Che_MeetingRecord.Checked = True
        End If

        ' Source rows for the grid. The five privilege columns receive the "True"/"False" strings
        ' from getpri, or False when the user has no stored item.
        Dim fridata As New DataTable
        fridata.Columns.Add("userid", Type.GetType("System.Int32"))
        fridata.Columns.Add("username", Type.GetType("System.String"))
        fridata.Columns.Add("groupname", Type.GetType("System.String"))
        fridata.Columns.Add("attend", Type.GetType("System.String"))
        fridata.Columns.Add("spokenman", Type.GetType("System.String"))
        fridata.Columns.Add("chairman", Type.GetType("System.String"))
        fridata.Columns.Add("manager", Type.GetType("System.String"))
        fridata.Columns.Add("record", Type.GetType("System.String"))

        ' Same fixed server_info row as bindserverID, read again here for group membership.
        strsql = "select info from server_info  where serverid=1314816"
        cmd = New OleDbCommand(strsql, conn)
        dr = cmd.ExecuteReader()

        If Not dr.Read() Then
            dr.Close()
            conn.Close()
            Exit Sub
        End If
        Dim value As String = ""

        If dr("info") IsNot DBNull.Value Then
            value = dr("info")
        Else
            alert("没有虚拟服务器信息！")
            dr.Close()
            conn.Close()
            Exit Sub
        End If
        dr.Close()
        Dim doc As New System.Xml.XmlDocument()
        doc.XmlResolver = Nothing
        doc.LoadXml(value)
        Dim vfrinode As System.Xml.XmlNode
        ' Searches the whole document for the creator's fri entry, not only the vsid subtree. The
        ' parent element's name attribute is taken as the creator's group.
        vfrinode = doc.SelectSingleNode("//fri[@id='" & Me.userid.Trim & "']")
        If vfrinode Is Nothing Then
            alert("此用户还没有添加到虚拟服务器！")
            conn.Close()
            Exit Sub
        End If
        Dim groupname As String
        groupname = vfrinode.ParentNode.Attributes.GetNamedItem("name").Value

        Dim groupnode As XmlNodeList
        ' contains() matches by substring, so for group "Sales" both "Sales" and "Sales East" in
        ' this vserver are included.
        groupnode = doc.SelectNodes("//vserver[@vid='" & vsid & "']//group[contains(@name,'" & groupname & "')]")
        Dim userids As New ArrayList
        Dim usergroups As New ArrayList
        Dim chil As System.Xml.XmlElement
        Dim v As Integer
        Dim i As Integer
        ' userids and usergroups are filled in step, so index v in both refers to the same fri
        ' entry. GetElementsByTagName also returns fri elements of nested groups, so a user can be
        ' listed more than once.
        For i = 0 To groupnode.Count - 1
            chil = groupnode(i)
            Dim vfri As XmlNodeList
            vfri = chil.GetElementsByTagName("fri")
            For v = 0 To vfri.Count - 1
                usergroups.Add(vfri(v).ParentNode.Attributes.GetNamedItem("name").Value)
                userids.Add(vfri(v).Attributes.GetNamedItem("id").Value)
            Next


        Next

        '#3级组管理

        Dim superman As XmlDocument = New XmlDocument
        superman.XmlResolver = Nothing
        Dim xn As System.Xml.XmlNode
        ' Adds each user whose pri XML has bit 1 set in its mcs value as a super administrator,
        ' unless the id is already listed. A pri value that fails to parse falls back to mcs 4,
        ' which lacks bit 1.
        strsql = "select pri ,userid from user_basicinfo "
        cmd = New OleDbCommand(strsql, conn)
        dr = cmd.ExecuteReader()
        While dr.Read()
            Try
                superman.LoadXml(dr("pri"))
            Catch ex As Exception
                superman.LoadXml("<mcs>4</mcs>")
            End Try
            Dim xr As System.Xml.XmlNode
            xr = superman.SelectSingleNode("/mcs")
            ' getuserpri returns the string "True" or "False", and comparing it with True converts
            ' it to Boolean.
            If getuserpri(CType(xr.InnerText, Integer), "SM") = True Then
                If Not userids.Contains(dr("userid").ToString.Trim) Then
                    userids.Add(dr("userid").ToString.Trim)
                    usergroups.Add("超级管理员")
                End If
            End If
        End While

        dr.Close()
        ' Builds one grid row per collected id, skipping the creator; the local userid holds the
        ' same value as Me.userid. Each row gets its name from a separate query and its privileges
        ' from the matching item in the stored remark.
        For v = 0 To userids.Count - 1
            If userid = userids(v) Then
                Continue For
            End If
            ' Item elements carry the id and privi attributes written by Img_Sure_Click.
            xn = xmlremark.SelectSingleNode("/remark/privilege/item[@id='" & userids(v) & "']")

            Dim row As DataRow
            row = fridata.NewRow

            Dim r As OleDbDataReader
            strsql = "select username from user_basicinfo where userid=" & userids(v)
            cmd = New OleDbCommand(strsql, conn)
            r = cmd.ExecuteReader()
            row("userid") = userids(v)
            If r.Read() Then row("username") = r("username")
            row("groupname") = usergroups(v)
            r.Close()
            If xn Is Nothing Then
                row("attend") = False
                row("spokenman") = False
                row("chairman") = False
                row("manager") = False
                row("record") = False
            Else
                Dim privi As String
                privi = xn.Attributes.GetNamedItem("privi").Value
                ' privi is a bitmask; for example 268435458 (268435456 Or 2) gives attend and
                ' manager True and the other three False.
                row("attend") = getpri(CType(privi, Integer), "attend")
                row("spokenman") = getpri(CType(privi, Integer), "spokenman")
                row("chairman") = getpri(CType(privi, Integer), "chairman")
                row("manager") = getpri(CType(privi, Integer), "manager")
                row("record") = getpri(CType(privi, Integer), "record")
            End If
            fridata.Rows.Add(row)
        Next
        DataGrid_Man.DataSource = fridata
        DataGrid_Man.DataBind()
        ' The note label shows how many participant rows were bound.
        Lbl_Note.Text = DataGrid_Man.Items.Count

    End Sub

#End Region

    ''' <summary>
    ''' Tests one bit of a user's global pri value by rule name and returns "True" or "False" as a
    ''' string; an unknown rule returns Nothing. For example, pri 5 gives True for SM and createmt
    ''' and False for VS.
    ''' </summary>
    Private Function getuserpri(ByVal pri As Integer, ByVal rule As String) As Object
        'item id="1" 　超级管理员 
        '     <item id="2"　视频会议管理员 
        '    <item id="4" >创建会议
        'item id="8" ＞匿名会议
        'item id="16"＞公告板消息 
        If rule = "SM" Then
            If (pri And 1) = 1 Then Return "True" Else Return "False"
        End If
        If rule = "VS" Then
            If (pri And 2) = 2 Then Return "True" Else Return "False"
        End If

        If rule = "createmt" Then
            If (pri And 4) = 4 Then Return "True" Else Return "False"
        End If

        If rule = "anonymous" Then
            If (pri And 8) = 8 Then Return "True" Else Return "False"
        End If


        If rule = "boardmsg" Then
            If (pri And 16) = 16 Then Return "True" Else Return "False"
        End If

    End Function
    ''' <summary>
    ''' Tests a meeting privilege mask by rule name; an unknown rule returns Nothing. Chairman needs
    ''' both bits 4 and 8, and Img_Sure_Click stores chairman as &amp;HC, so any chairman also reads
    ''' as spokenman.
    ''' </summary>
    Private Function getpri(ByVal pri As Integer, ByVal rule As String) As Object
        '"268435456" attend 旁听人
        ' 1  'createmt 创建会议
        '"2" 'manager 管理员
        '"536870912" 'Record 记录员

        If rule = "attend" Then
            If (pri And 268435456) = 268435456 Then Return "True" Else Return "False"
        End If
        If rule = "chairman" Then
            If (pri And 4) = 4 And (pri And 8) = 8 Then Return "True" Else Return "False"
        End If
        If rule = "spokenman" Then
            If (pri And 4) = 4 Then Return "True" Else Return "False"
        End If
        If rule = "createmt" Then
            If (pri And 1) = 1 Then Return "True" Else Return "False"
        End If
        If rule = "manager" Then
            If (pri And 2) = 2 Then Return "True" Else Return "False"
        End If
        If rule = "record" Then
            If (pri And 536870912) = 536870912 Then Return "True" Else Return "False"
        End If


    End Function


    ''' <summary>
    ''' Escapes ampersands, angle brackets, quotes and apostrophes so the value can sit inside a
    ''' double-quoted XML attribute in the command content.
    ''' </summary>
    Private Function xmlattr(ByVal s As String) As String
        Return System.Security.SecurityElement.Escape(s)
    End Function

    Private Sub alert(ByVal note As String)
        ' Registers a script that shows the message and closes the window. Registrations share the
        ' empty key, so only the first one in a request takes effect.
        Page.RegisterStartupScript("", "<script language=javascript> alert(""" & note & """);self.close();</script>")
    End Sub
    ''' <summary>
    ''' When flag is True, shows the message, reloads the opener window and closes this one; when
    ''' False it does nothing.
    ''' </summary>
    Private Sub reloadornot(ByVal note As String, ByVal flag As Boolean)
        If flag Then
            Page.RegisterStartupScript("", "<script language=javascript>alert(""" & note & """); opener.location=opener.location;self.close();</script>")
        End If

    End Sub
    ''' <summary>
    ''' Saves the form. It rereads the server XML and returns silently if the row is absent, parses
    ''' the date, and rebuilds remark from the grid. It then updates the meeting and inserts a
    ''' modifymeeting command in one transaction.
    ''' </summary>
    Private Sub Img_Sure_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_Sure.Click
#Region "校验数据"
        Dim conn As New OleDbConnection(ConfigurationSettings.AppSettings("connString"))
        conn.Open()
        Dim cmd As OleDbCommand
        Dim remarktext As String
        Dim dr As OleDbDataReader
        Dim strsql As String
        strsql = "select info from server_info  where serverid=1314816"
        cmd = New OleDbCommand(strsql, conn)
        dr = cmd.ExecuteReader()
        If Not dr.Read() Then
            dr.Close()
            conn.Close()
            Exit Sub
        End If
        Dim value As String = ""
        If dr("info") IsNot DBNull.Value Then
            value = dr("info")
        Else
            alert("没有虚拟服务器信息！")
            dr.Close()
            conn.Close()
            Exit Sub
        End If
        dr.Close()
        Dim doc As New System.Xml.XmlDocument()
        doc.XmlResolver = Nothing
        doc.LoadXml(value)
        Dim privi As Integer
        Dim CreateDateGmt As DateTime = New DateTime(1970, 1, 1, 0, 0, 0)
        Dim CreateDate As DateTime
        Try
            ' A non-integer box or an impossible date such as day 30 of month 2 throws, and the
            ' save ends with an alert.
            CreateDate = New DateTime(CType(Tbox_Year.Text, Integer), CType(Tbox_Month.Text, Integer), CType(Tbox_Day.Text, Integer), CType(Tbox_Hour.Text, Integer), CType(Tbox_Minute.Text, Integer), CType(Tbox_Seconds.Text, Integer))
        Catch ex As Exception
            alert("请输入的时间不正确！")
            conn.Close()
            Exit Sub
        End Try
        ' The meeting runs until thirty years from now, and Duration is the whole seconds from the
        ' entered start to that point. Created counts seconds since 1970-01-01, so 1970-01-02
        ' 00:00:00 gives "86400".
        Dim DestroyDate As DateTime = DateTime.Now.AddYears(30)
        Dim Created As String = CreateDate.Subtract(CreateDateGmt).TotalSeconds
        Dim Duration As String = Int(DestroyDate.Subtract(CreateDate).TotalSeconds)

#End Region
#Region "处理remark"
        Dim remark As XmlDocument = New XmlDocument
        ' remark is rebuilt from scratch rather than edited from the stored copy, so every
        ' privilege item reflects the grid as submitted.
        Dim strremark As String = "<remark><privilege/></remark>"
        remark.LoadXml(strremark)
        Dim re As XmlNode
        If remark.SelectSingleNode("/remark/privilege") Is Nothing Then
            re = remark.CreateElement("privilege")
            remark.SelectSingleNode("/remark").AppendChild(re)
        End If

        Dim Attend As Integer = 0
        Dim Chairman As Integer
        Dim Spokenman As Integer
        Dim Manager As Integer
        Dim Record As Integer
        Dim chk As CheckBox
        '把表中数据装载进remark
        Dim savenum As Integer = 0
        Dim i As Integer
        ' Bits per checkbox are attend &H10000000, spokenman &H4, chairman &HC, manager &H2 and
        ' record &H20000000, matching getpri's masks. For example, spokenman plus record gives 4
        ' Or 536870912 = 536870916.
        For i = 0 To DataGrid_Man.Items.Count - 1
            chk = DataGrid_Man.Items(i).FindControl("CheckBox_Attend")
            If chk.Checked Then
                Attend = &H10000000
            Else
                Attend = 0
            End If
            chk = DataGrid_Man.Items(i).FindControl("Checkbox_Spokenman")
            If chk.Checked Then
                Spokenman = &H4
            Else
                Spokenman = 0
            End If
            chk = DataGrid_Man.Items(i).FindControl("Checkbox_Chairman")
            If chk.Checked Then
                Chairman = &HC
            Else
                Chairman = 0
            End If
            chk = DataGrid_Man.Items(i).FindControl("Checkbox_Manager")
            If chk.Checked Then
                Manager = &H2
            Else
                Manager = 0
            End If
            chk = DataGrid_Man.Items(i).FindControl("Checkbox_Record")
            If chk.Checked Then
                Record = &H20000000
            Else
                Record = 0
            End If
            privi = Attend Or Spokenman Or Chairman Or Manager Or Record
            ' Only rows with some privilege are stored, at most 100. savenum counts the saved
            ' items, and the loop exits at the 101st such row; rows with every box clear are not
            ' counted.
            If privi <> 0 Then
                If savenum > 99 Then
                    Exit For
                Else
                    savenum = savenum + 1
                End If
                Dim itemnode As XmlNode
                itemnode = remark.SelectSingleNode("/remark/privilege/item[@id='" + DataGrid_Man.Items(i).Cells(0).Text + "']")
                ' If a user id appears twice in the grid, only the first row's privileges are
                ' kept.
                If itemnode Is Nothing Then
                    Dim elem As XmlElement
                    Dim itemattr As XmlAttribute
                    elem = remark.CreateElement("item")
                    itemattr = remark.CreateAttribute("id")
                    itemattr.Value = DataGrid_Man.Items(i).Cells(0).Text
                    elem.Attributes.Append(itemattr)
                    itemattr = remark.CreateAttribute("privi")
                    itemattr.Value = privi.ToString()
                    elem.Attributes.Append(itemattr)
                    Dim privnode As XmlNode
                    privnode = remark.SelectSingleNode("/remark/privilege")
                    privnode.AppendChild(elem)
                End If
            End If
        Next

        Dim xn As XmlNode
        xn = remark.SelectSingleNode("/remark/privilege")
        If xn Is Nothing Then
            xn = remark.CreateElement("privilege")
            remark.DocumentElement.AppendChild(xn)
        End If
        Dim attr As XmlAttribute = CType(xn.Attributes.GetNamedItem("pri"), XmlAttribute)
        ' Unchecked Public adds pri="1" to privilege and checked removes it, which is the form
        ' binddata reads back.
        If CheckBox_IsPublic.Checked = False Then
            If attr Is Nothing Then
                attr = remark.CreateAttribute("pri")
                attr.Value = "1"
                xn.Attributes.Append(attr)
            End If
        Else
            If attr IsNot Nothing Then
                xn.Attributes.Remove(attr)
            End If
        End If
        Dim recordNode As XmlNode
        recordNode = remark.SelectSingleNode("/remark/meetingrecord")
        If recordNode Is Nothing Then
            recordNode = remark.CreateElement("meetingrecord")
            remark.DocumentElement.AppendChild(recordNode)
        End If
        ' meetingrecord ends up with the text "true" or "false" according to the checkbox.
        If Che_MeetingRecord.Checked Then
            If Not recordNode.InnerText = "true" Then
                recordNode.InnerText = "true"

            End If
        Else
            If Not recordNode.InnerText = "false" Then
                recordNode.InnerText = "false"
            End If


        End If

        remarktext = remark.InnerXml

#End Region
        ' Both writes share one transaction. If the update, the insert, or a CInt/CLng conversion
        ' of the text boxes fails, everything is rolled back and an alert is shown.
        Dim tran As OleDbTransaction = conn.BeginTransaction
        Try
            Dim elapsed As TimeSpan = DateTime.Now.Subtract(CreateDateGmt)
            strsql = "update meeting_basicinfo " & _
           " set meetingname=?,meetingmode=?,meetingpwd=?,info=?,remark=?" & _
          ",maxpeople=?,maxvideo=?,limitpeople=?" & _
                  ",limitvideo=?,foundtime=?,duration=?" & _
           " where meetingid=?"
            cmd = New OleDbCommand(strsql, conn)
            cmd.Transaction = tran
            cmd.Parameters.AddWithValue("?", Tbx_MeetingName.Text)
            cmd.Parameters.AddWithValue("?", DropDownList_Mode.SelectedValue)
            cmd.Parameters.AddWithValue("?", MeetingPwd.Text)
            cmd.Parameters.AddWithValue("?", Meeting_OrderM.Text)
            cmd.Parameters.AddWithValue("?", remarktext)
            ' MaxPeople fills maxpeople, maxvideo, limitpeople and limitvideo alike. OleDb
            ' parameters are positional, so the order of AddWithValue calls must follow the
            ' placeholders in the SQL.
            cmd.Parameters.AddWithValue("?", CInt(MaxPeople.Text))
            cmd.Parameters.AddWithValue("?", CInt(MaxPeople.Text))
            cmd.Parameters.AddWithValue("?", CInt(MaxPeople.Text))
            cmd.Parameters.AddWithValue("?", CInt(MaxPeople.Text))
            cmd.Parameters.AddWithValue("?", CLng(Created))
            cmd.Parameters.AddWithValue("?", CLng(Duration))
            cmd.Parameters.AddWithValue("?", CLng(Tbx_MeetingID.Text.Trim))
            cmd.ExecuteNonQuery()

            '向command表中插入记录
            Dim cmdstr As String
            ' The command content is a minfo element with escaped meeting fields, followed by the
            ' new remark, inside an mt root. stime and duration are the same values stored in the
            ' row.
            cmdstr = "<mt> <minfo id=""" & xmlattr(Tbx_MeetingID.Text) & """" & _
                            " serverid=""" & xmlattr(Drp_DestServerId.SelectedValue) & """" & _
                            " name=""" & xmlattr(Tbx_MeetingName.Text) & """" & _
                            " pwd=""" & xmlattr(MeetingPwd.Text) & """" & _
                            " stime=""" & Created & """" & _
                            " duration=""" & Duration & """" & _
                            " mode=""" & xmlattr(DropDownList_Mode.SelectedItem.Value.ToString) & """" & _
                                 " maxpeople=""" & xmlattr(MaxPeople.Text) & """" & _
                                 " maxvideo=""" & xmlattr(MaxPeople.Text) & """" & _
                                 " limitpeople=""" & xmlattr(MaxPeople.Text) & """" & _
      " limitvideo=""" & xmlattr(MaxPeople.Text) & """" & _
                            "></minfo>" & remarktext & "</mt>"

            strsql = "insert into meeting_command (serverid,executetime,command,content)" & _
                 "values("
            strsql = strsql & "?"
            ' executetime is the current time in whole seconds since 1970-01-01, on the same base
            ' as Created.
            strsql = strsql & "," & Int(elapsed.TotalSeconds)
            strsql = strsql & ",'modifymeeting'"
            strsql = strsql & ",?"
            strsql = strsql & ")"

            cmd = New OleDbCommand(strsql, conn)
            cmd.Transaction = tran
            cmd.Parameters.AddWithValue("?", CLng(Drp_DestServerId.SelectedValue))
            cmd.Parameters.AddWithValue("?", cmdstr)
            cmd.ExecuteNonQuery()

            tran.Commit()
        Catch ex As Exception
            alert("修改失败!!")

            tran.Rollback()
            conn.Close()
            Exit Sub
        End Try
        ' Runs only after a commit; it reloads the opener window and closes this one.
        reloadornot("修改成功!", True)

        conn.Close()


    End Sub

    ''' <summary>
    ''' Checks Attend for the first 100 rows and clears it on the rest, in line with the 100-item
    ''' limit when saving.
    ''' </summary>
    Private Sub Img_SelectAll_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_SelectAll.Click
        Dim chk As CheckBox
        Dim i As Integer
        For i = 0 To DataGrid_Man.Items.Count - 1
            chk = DataGrid_Man.Items(i).FindControl("CheckBox_Attend")
            If i < 100 Then
                chk.Checked = True
            Else
                chk.Checked = False
            End If

        Next
    End Sub

    ''' <summary>
    ''' Clears Attend on every row and leaves the other privilege boxes as they are.
    ''' </summary>
    Private Sub Img_Cancel_Click(ByVal sender As System.Object, ByVal e As System.Web.UI.ImageClickEventArgs) Handles Img_Cancel.Click
        Dim chk As CheckBox
        Dim i As Integer
        For i = 0 To DataGrid_Man.Items.Count - 1
            chk = DataGrid_Man.Items(i).FindControl("CheckBox_Attend")
            chk.Checked = False
        Next
    End Sub
End Class
