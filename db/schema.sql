-- Tables the pages read and write, for MariaDB.
CREATE TABLE server_info (
  serverid INT PRIMARY KEY,
  info TEXT
) CHARACTER SET utf8mb4;

CREATE TABLE user_basicinfo (
  userid INT PRIMARY KEY,
  username VARCHAR(64),
  pri VARCHAR(255)
) CHARACTER SET utf8mb4;

CREATE TABLE meeting_basicinfo (
  meetingid INT PRIMARY KEY,
  createuserid INT,
  serverid INT,
  maxpeople INT,
  maxvideo INT,
  limitpeople INT,
  limitvideo INT,
  meetingname VARCHAR(255),
  meetingmode CHAR(1),
  meetingpwd VARCHAR(64),
  info TEXT,
  remark TEXT,
  foundtime BIGINT,
  duration BIGINT
) CHARACTER SET utf8mb4;

CREATE TABLE meeting_command (
  serverid INT,
  executetime DOUBLE,
  command VARCHAR(32),
  content TEXT
) CHARACTER SET utf8mb4;
