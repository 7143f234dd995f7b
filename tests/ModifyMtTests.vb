Imports Xunit

Public Class ModifyMtTests
    <Fact>
    Public Sub OpenShowsTheMeeting()
        ' Meeting 1001 must already be stored with the values checked below.
        Dim page = WebPage.Open("modifymeeting.aspx?meetingid=1001&vsid=1")
        Assert.Equal("周例会", page.Fields("Tbx_MeetingName"))
        Assert.Equal("8888", page.Fields("MeetingPwd"))
        Assert.Equal("20", page.Fields("MaxPeople"))
        Assert.Equal("每周一上午", page.Fields("Meeting_OrderM"))
        Assert.Equal("A", page.Fields("DropDownList_Mode"))
        ' The six time fields are the stored foundtime split into parts, here 2026-01-01 09:00:00.
        Assert.Equal({"2026", "1", "1", "9", "0", "0"},
                     {page.Fields("Tbox_Year"), page.Fields("Tbox_Month"), page.Fields("Tbox_Day"),
                      page.Fields("Tbox_Hour"), page.Fields("Tbox_Minute"), page.Fields("Tbox_Seconds")})
        Assert.Equal("1001", page.Fields("Tbx_UserID"))
        Assert.Equal("103", page.Fields("Drp_DestServerId"))
        ' Only ticked boxes get a key in Fields, so this means the public box is shown unticked
        ' and the record box ticked.
        Assert.False(page.Fields.ContainsKey("CheckBox_IsPublic"))
        Assert.True(page.Fields.ContainsKey("Che_MeetingRecord"))
        ' Unlike the create form, this grid also lists user 3002.
        Assert.Equal({"1002 王芳 教学部", "1003 李娜 教学部", "1006 &nbsp; 教学部", "1004 刘洋 一组", "3002 周敏 超级管理员"}, page.Rows())
        Dim columns = {"CheckBox_Attend", "Checkbox_Spokenman", "Checkbox_Chairman", "Checkbox_Manager", "Checkbox_Record"}
        ' Each array follows the column order of columns: attend, spokenman, chairman, manager,
        ' record.
        Assert.Equal({True, True, True, False, False}, columns.Select(Function(column) page.Checked("1002", column)))
        Assert.Equal({True, True, False, False, False}, columns.Select(Function(column) page.Checked("1003", column)))
        Assert.Equal({False, False, False, False, False}, columns.Select(Function(column) page.Checked("1004", column)))
        Assert.Equal({False, False, False, True, True}, columns.Select(Function(column) page.Checked("3002", column)))
    End Sub

    <Fact>
    Public Sub OpenUnknownMeetingSaysSo()
        Assert.Contains("会议ID不存在！", WebPage.Open("modifymeeting.aspx?meetingid=999&vsid=1").Html)
    End Sub

    <Fact>
    Public Sub SaveUpdatesMeetingAndAddsCommand()
        ' Copies meeting 1001 under a fresh id, so the save changes only the copy and 1001 keeps
        ' the values other tests expect.
        Dim meetingid = CInt(Db.Scalar("select max(meetingid) from meeting_basicinfo")) + 1
        Db.Row("insert into meeting_basicinfo select @p0, createuserid, serverid, maxpeople, maxvideo, limitpeople, limitvideo, " &
               "meetingname, meetingmode, meetingpwd, info, remark, foundtime, duration from meeting_basicinfo where meetingid=1001", meetingid)
        Dim page = WebPage.Open("modifymeeting.aspx?meetingid=" & meetingid & "&vsid=1")
        page.Fields("Tbx_MeetingName") = "改过的会"
        page.Fields("DropDownList_Mode") = "C"
        page.Fields("MaxPeople") = "30"
        ' Only the year and month change; day and time keep 1 09:00:00 from the copy, giving a
        ' start of 2027-05-01 09:00:00.
        page.Fields("Tbox_Year") = "2027"
        page.Fields("Tbox_Month") = "5"
        ' The form did not render this box, so setting the key adds it to the post as ticked.
        page.Fields("CheckBox_IsPublic") = "on"
        page.Tick("1004", "CheckBox_Attend")

        Assert.Contains("修改成功!", page.Click("Img_Sure").Alerts())

        Dim meeting = Db.Row("select * from meeting_basicinfo where meetingid=@p0", meetingid)
        Assert.Equal("改过的会", meeting("meetingname"))
        Assert.Equal("C", meeting("meetingmode"))
        Assert.Equal("30", meeting("limitvideo"))
        ' The password field was not touched, so 8888 stays.
        Assert.Equal("8888", meeting("meetingpwd"))
        Dim start = New Date(2027, 5, 1, 9, 0, 0)
        Assert.Equal(CStr(start.Subtract(New Date(1970, 1, 1)).TotalSeconds), meeting("foundtime"))
        ' Unlike create, duration is measured from the current time plus thirty years back to the
        ' new start, so a 60-second window is allowed.
        Dim duration = Date.Now.AddYears(30).Subtract(start).TotalSeconds
        Assert.InRange(CDbl(meeting("duration")), duration - 60, duration + 1)
        ' The new remark holds no pri attribute and keeps user 3002 next to 1004, who was just
        ' ticked.
        Assert.Equal("<remark><privilege><item id=""1002"" privi=""268435468"" /><item id=""1003"" privi=""268435460"" />" &
                     "<item id=""1004"" privi=""268435456"" /><item id=""3002"" privi=""536870914"" /></privilege>" &
                     "<meetingrecord>true</meetingrecord></remark>", meeting("remark"))
        Dim command = Db.Row("select * from meeting_command where command='modifymeeting' and content like @p0", "%<minfo id=""" & meetingid & """%")
        Assert.Equal("103", command("serverid"))
        ' All four people and video limits in the command take the single MaxPeople value of 30.
        Assert.EndsWith(" name=""改过的会"" pwd=""8888"" stime=""" & meeting("foundtime") & """ duration=""" & meeting("duration") & """ mode=""C"" maxpeople=""30"" maxvideo=""30"" limitpeople=""30"" limitvideo=""30""></minfo>" &
                        meeting("remark") & "</mt>", command("content"))
    End Sub

    <Fact>
    Public Sub SelectAllTicksEveryAttendBox()
        ' The added user 3002 must be ticked too.
        Dim page = WebPage.Open("modifymeeting.aspx?meetingid=1001&vsid=1").Click("Img_SelectAll")
        Assert.All({"1002", "1003", "1004", "3002"}, Sub(userid) Assert.True(page.Checked(userid, "CheckBox_Attend")))
    End Sub
End Class
