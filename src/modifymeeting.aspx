<%@ Page Language="vb" AutoEventWireup="false" Inherits="RtxMeetingList.ModifyMt" %>
<html>
<head>
<meta http-equiv="Content-Type" content="text/html; charset=utf-8">
<title>修改会议</title>
<script type="text/javascript" src="meeting.js"></script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p>会议ID <asp:TextBox id="Tbx_MeetingID" runat="server" /> 创建者 <asp:TextBox id="Tbx_UserID" runat="server" /></p>
<p>会议名称 <asp:TextBox id="Tbx_MeetingName" runat="server" /> 密码 <asp:TextBox id="MeetingPwd" runat="server" /></p>
<p>最大人数 <asp:TextBox id="MaxPeople" runat="server" /> 会议说明 <asp:TextBox id="Meeting_OrderM" runat="server" /></p>
<p>会议模式 <asp:DropDownList id="DropDownList_Mode" runat="server">
<asp:ListItem Value="B">B</asp:ListItem>
<asp:ListItem Value="A">A</asp:ListItem>
<asp:ListItem Value="C">C</asp:ListItem>
</asp:DropDownList>
服务器 <asp:DropDownList id="Drp_DestServerId" runat="server" /></p>
<p>开始时间 <asp:TextBox id="Tbox_Year" runat="server" />年 <asp:TextBox id="Tbox_Month" runat="server" />月
<asp:TextBox id="Tbox_Day" runat="server" />日 <asp:TextBox id="Tbox_Hour" runat="server" />时
<asp:TextBox id="Tbox_Minute" runat="server" />分 <asp:TextBox id="Tbox_Seconds" runat="server" />秒</p>
<p><asp:CheckBox id="CheckBox_IsPublic" runat="server" Text="公开会议" />
<asp:CheckBox id="Che_MeetingRecord" runat="server" Text="自动记录" /></p>
<p>参会人数 <asp:Label id="Lbl_Note" runat="server" />
<asp:ImageButton id="Img_SelectAll" runat="server" AlternateText="全选" />
<asp:ImageButton id="Img_Cancel" runat="server" AlternateText="清除" /></p>
<asp:DataGrid id="DataGrid_Man" runat="server" AutoGenerateColumns="False">
<Columns>
<asp:BoundColumn DataField="userid" HeaderText="用户ID" />
<asp:BoundColumn DataField="username" HeaderText="用户名" />
<asp:BoundColumn DataField="groupname" HeaderText="组" />
<asp:TemplateColumn HeaderText="参加"><ItemTemplate>
<asp:CheckBox id="CheckBox_Attend" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "attend") %>' />
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="发言人"><ItemTemplate>
<asp:CheckBox id="Checkbox_Spokenman" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "spokenman") %>' />
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="主席"><ItemTemplate>
<asp:CheckBox id="Checkbox_Chairman" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "chairman") %>' />
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="管理员"><ItemTemplate>
<asp:CheckBox id="Checkbox_Manager" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "manager") %>' />
</ItemTemplate></asp:TemplateColumn>
<asp:TemplateColumn HeaderText="记录员"><ItemTemplate>
<asp:CheckBox id="Checkbox_Record" runat="server" Checked='<%# DataBinder.Eval(Container.DataItem, "record") %>' />
</ItemTemplate></asp:TemplateColumn>
</Columns>
</asp:DataGrid>
<p><asp:ImageButton id="Img_Sure" runat="server" AlternateText="确定" /></p>
</form>
</body>
</html>
