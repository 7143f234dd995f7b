-- Sample data for the start and test commands: two virtual servers, their users and one meeting.
-- Contact 1006 has no user row.
SET NAMES utf8mb4;

INSERT INTO server_info (serverid, info) VALUES (1314816,
'<vservers>
  <vserver vid="1">
    <server serverid="101" type="M"/>
    <server serverid="102" type="S"/>
    <server serverid="103" type="M"/>
    <idrang min="1000" max="1999"/>
    <group name="教学部">
      <fri id="1001"/>
      <fri id="1002"/>
      <fri id="1003"/>
      <fri id="1006"/>
      <group name="一组">
        <fri id="1004"/>
      </group>
    </group>
    <group name="后勤部">
      <fri id="1005"/>
      <fri id="2001"/>
    </group>
  </vserver>
  <vserver vid="2">
    <server serverid="201" type="M"/>
    <idrang min="3000" max="3999"/>
    <group name="研发部">
      <fri id="3001"/>
      <fri id="3002"/>
    </group>
  </vserver>
</vservers>');

INSERT INTO user_basicinfo (userid, username, pri) VALUES
  (1001, '张伟', '<mcs>4</mcs>'),
  (1002, '王芳', '<mcs>4</mcs>'),
  (1003, '李娜', '<mcs>4</mcs>'),
  (1004, '刘洋', '<mcs>4</mcs>'),
  (1005, '陈静', '<mcs>4</mcs>'),
  (2001, '杨磊', '<mcs>4</mcs>'),
  (3001, '赵强', '<mcs>4</mcs>'),
  (3002, '周敏', '<mcs>5</mcs>');

INSERT INTO meeting_basicinfo (meetingid, createuserid, serverid, maxpeople, maxvideo, limitpeople, limitvideo,
  meetingname, meetingmode, meetingpwd, info, remark, foundtime, duration) VALUES
  (1001, 1001, 103, 20, 20, 20, 20, '周例会', 'A', '8888', '每周一上午',
   '<remark><privilege pri="1"><item id="1002" privi="268435468" /><item id="1003" privi="268435460" /><item id="3002" privi="536870914" /></privilege><meetingrecord>true</meetingrecord></remark>',
   1767258000, 946684800);
