-- StudyServer's own tables (stand-in for the study web server); re-runnable:
-- mysql -uroot < stubs/StudyServer/server.sql   (after 003_Wpfhomestudy35/db/schema.sql)
CREATE DATABASE IF NOT EXISTS studyserver CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

-- Homework given to a student (exestr=hwlistshow); progress lives in store.homework_study.
CREATE TABLE IF NOT EXISTS studyserver.homework (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  topic VARCHAR(255) DEFAULT '',
  mod_id VARCHAR(10) DEFAULT 'bc',        -- bc (sentences) or vc (words)
  mod_idx INT DEFAULT 0,                  -- contents.bc_contents / vc_contents idx
  type VARCHAR(10) DEFAULT 'study',       -- study, step3, exam or quiz
  `begin` BIGINT DEFAULT 0,               -- unix seconds
  `end` BIGINT DEFAULT 0,                 -- unix seconds
  deadline INT DEFAULT 0,                 -- minutes (exam, quiz)
  data1 MEDIUMTEXT,
  KEY (academy_idx, user_idx)
);

-- A member's study plan (exestr=getsplan, regsplan): questions StartNum-ACumNum+1 .. StartNum of TextBook.
CREATE TABLE IF NOT EXISTS studyserver.splan (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  mem_id VARCHAR(50) DEFAULT '',
  StartNum INT DEFAULT 1,
  ACumNum INT DEFAULT 1,
  TextBook VARCHAR(100) DEFAULT '',
  TotalQ INT DEFAULT 0,
  MMethod VARCHAR(50) DEFAULT '',
  BookTimelen INT DEFAULT 0,
  KEY (mem_id)
);

CREATE USER IF NOT EXISTS 'YOUR_USER'@'%' IDENTIFIED BY 'YOUR_PASSWORD';
CREATE USER IF NOT EXISTS 'YOUR_USER'@'localhost' IDENTIFIED BY 'YOUR_PASSWORD';
GRANT ALL PRIVILEGES ON studyserver.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost';
FLUSH PRIVILEGES;
