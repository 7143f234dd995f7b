Imports Xunit

Public Class AddMtTests
    ''' <summary>
    ''' Virtual server 1 with user 1001 as creator; the expected values in these tests need the
    ''' database to already hold users 1002 to 1006 for this server and servers 101 to 103.
    ''' </summary>
    Private Const Url As String = "AddMt.aspx?vsid=1&userid=1001"

    <Fact>
    Public Sub OpenFillsTheForm()
        Dim page = WebPage.Open(Url)
        ' The proposed meeting id is one above the largest meetingid already stored, so a maximum
        ' of 1005 would be shown as "1006".
        Assert.Equal(CStr(CInt(Db.Scalar("select max(meetingid) from meeting_basicinfo")) + 1), page.Fields("Tbx_MeetingID"))
        Assert.Equal("1001", page.Fields("Tbx_UserID"))
        Assert.Equal(CStr(Date.Now.Year), page.Fields("Tbox_Year"))
        Assert.Contains("<option value=""101"">101</option>", page.Html)
        Assert.Contains("<option value=""103"">103</option>", page.Html)
        ' Server 102 exists between the other two but must not be offered in the server list.
        Assert.DoesNotContain("<option value=""102"">", page.Html)
        ' Grid rows in expected order; 1006 has no name, so its name cell holds &nbsp;, and the
        ' creator 1001 is not listed.
        Assert.Equal({"1002 王芳 教学部", "1003 李娜 教学部", "1006 &nbsp; 教学部", "1004 刘洋 一组"}, page.Rows())
        ' Lbl_Note is expected to match the four grid rows.
        Assert.Contains("<span id=""Lbl_Note"">4</span>", page.Html)
        Assert.False(page.Checked("1002", "CheckBox_Attend"))
    End Sub

    <Fact>
    Public Sub OpenOnAnEmptyTableProposesMeeting1001()
        ' Moves the filled table aside and creates an empty one with the same columns; the Finally
        ' block restores the data even when the assertion fails, so the later tests still find it.
        Db.Row("rename table meeting_basicinfo to meeting_saved")
        Try
            Db.Row("create table meeting_basicinfo like meeting_saved")
            ' With no meeting stored, the page falls back to proposing 1001.
            Assert.Equal("1001", WebPage.Open(Url).Fields("Tbx_MeetingID"))
        Finally
            Db.Row("drop table if exists meeting_basicinfo")
            Db.Row("rename table meeting_saved to meeting_basicinfo")
        End Try
    End Sub

    <Fact>
    Public Sub OpenForUserOutsideTheVirtualServerAlerts()
        ' User 9999 does not belong to virtual server 1.
        Assert.Contains("此用户还没有添加到虚拟服务器！", WebPage.Open("AddMt.aspx?vsid=1&userid=9999").Alerts())
    End Sub

    <Fact>
    Public Sub CreateWritesMeetingAndCommand()
        Dim page = WebPage.Open(Url)
        Dim meetingid = page.Fields("Tbx_MeetingID")
        page.Fields("Tbx_MeetingName") = "新会议"
        page.Fields("MaxPeople") = "12"
        page.Fields("DropDownList_Mode") = "C"
        page.Fields("Drp_DestServerId") = "103"
        ' Fields 172 to 177 make a start of 2027-03-04 05:06:07, which start below repeats.
        page.Fields("Tbox_Year") = "2027"
        page.Fields("Tbox_Month") = "3"
        page.Fields("Tbox_Day") = "4"
        page.Fields("Tbox_Hour") = "5"
        page.Fields("Tbox_Minute") = "6"
        page.Fields("Tbox_Seconds") = "7"
        ' Giving the key any value posts the box as ticked, because unticked boxes are left out of
        ' Fields.
        page.Fields("Che_MeetingRecord") = "on"
        page.Tick("1002", "CheckBox_Attend")
        page.Tick("1002", "Checkbox_Spokenman")
        page.Tick("1003", "Checkbox_Chairman")
        page.Tick("1004", "Checkbox_Manager")
        page.Tick("1004", "Checkbox_Record")

        ' Click posts every field plus the Img_Sure click coordinates and reads the alerts from
        ' the page that comes back.
        Assert.Contains("创建成功!", page.Click("Img_Sure").Alerts())

        Dim start = New Date(2027, 3, 4, 5, 6, 7)
        Dim epoch = New Date(1970, 1, 1)
        Dim meeting = Db.Row("select * from meeting_basicinfo where meetingid=@p0", meetingid)
        Assert.Equal("1001", meeting("createuserid"))
        Assert.Equal("103", meeting("serverid"))
        Assert.Equal("12", meeting("limitvideo"))
        Assert.Equal("新会议", meeting("meetingname"))
        Assert.Equal("C", meeting("meetingmode"))
        ' foundtime is the start counted in seconds from 1970-01-01, with no time-zone shift
        ' applied to either date.
        Assert.Equal(CStr(start.Subtract(epoch).TotalSeconds), meeting("foundtime"))
        ' Thirty years from 2027-03-04 spans 10958 days, counting 8 leap days, so this expects
        ' 946771200 seconds.
        Assert.Equal(CStr(start.AddYears(30).Subtract(start).TotalSeconds), meeting("duration"))
        ' The expected privi value for each user comes from the boxes ticked above; 1003 gets a
        ' privilege without an attend box.
        Assert.Equal("<remark><privilege pri=""1""><item id=""1002"" privi=""268435460"" /><item id=""1003"" privi=""12"" />" &
                     "<item id=""1004"" privi=""536870914"" /></privilege><meetingrecord>true</meetingrecord></remark>", meeting("remark"))

        ' The command row is found by the minfo id in its content, because the meeting id has no
        ' column of its own in the command table.
        Dim command = Db.Row("select * from meeting_command where command='createmeeting' and content like @p0", "%<minfo id=""" & meetingid & """%")
        Assert.Equal("103", command("serverid"))
        Dim secondsNow = Date.Now.Subtract(epoch).TotalSeconds
        ' executetime is in epoch seconds and must fall within the last minute, with one second of
        ' slack for clock rounding.
        Assert.InRange(CDbl(command("executetime")), secondsNow - 60, secondsNow + 1)
        Assert.Contains(" name=""新会议"" pwd="""" stime=""" & meeting("foundtime") & """", command("content"))
        ' The command content must end with the same remark XML that was stored with the meeting.
        Assert.EndsWith("></minfo>" & meeting("remark") & "</mt>", command("content"))
    End Sub

    <Fact>
    Public Sub TwoFormsOpenedTogetherCreateTwoMeetings()
        ' Both forms are loaded before either posts, so both carry the same proposed
        ' Tbx_MeetingID.
        Dim first = WebPage.Open(Url)
        Dim second = WebPage.Open(Url)
        first.Fields("Tbx_MeetingName") = "先开"
        second.Fields("Tbx_MeetingName") = "后开"
        first.Fields("MaxPeople") = "10"
        second.Fields("MaxPeople") = "10"
        Assert.Contains("创建成功!", first.Click("Img_Sure").Alerts())
        Assert.Contains("创建成功!", second.Click("Img_Sure").Alerts())
        ' The second post must be stored under the next id instead of reusing the id its form
        ' proposed.
        Assert.Equal(CInt(Db.Scalar("select meetingid from meeting_basicinfo where meetingname='先开'")) + 1,
                     CInt(Db.Scalar("select meetingid from meeting_basicinfo where meetingname='后开'")))
    End Sub

    <Fact>
    Public Sub CreateRefusesBadTimeAndUserOutsideTheIdRange()
        Dim page = WebPage.Open(Url)
        page.Fields("Tbx_MeetingName") = "坏时间"
        ' Month 13 gives an invalid date.
        page.Fields("Tbox_Month") = "13"
        Assert.Contains("请输入的时间不正确！", page.Click("Img_Sure").Alerts())

        ' User 2001 lies outside the id range of virtual server 1's users.
        page = WebPage.Open("AddMt.aspx?vsid=1&userid=2001")
        page.Fields("Tbx_MeetingName") = "号段外"
        Assert.Contains("请为此虚拟服务器的用户添加教室！", page.Click("Img_Sure").Alerts())

        ' Row returns Nothing when no row matches, so this proves neither refused form was stored.
        Assert.Null(Db.Row("select * from meeting_basicinfo where meetingname in ('坏时间', '号段外')"))
    End Sub

    <Fact>
    Public Sub SelectAllAndClearSetTheAttendBoxes()
        Dim page = WebPage.Open(Url).Click("Img_SelectAll")
        Assert.All({"1002", "1003", "1004"}, Sub(userid) Assert.True(page.Checked(userid, "CheckBox_Attend")))
        ' The Cancel click posts the fields of the page that Select All returned, so it starts
        ' with every box ticked.
        page = page.Click("Img_Cancel")
        Assert.All({"1002", "1003", "1004"}, Sub(userid) Assert.False(page.Checked(userid, "CheckBox_Attend")))
    End Sub
End Class
