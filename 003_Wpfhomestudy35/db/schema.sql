-- Wpfhomestudy35 schema for MariaDB 10.11; re-runnable: mysql -uroot < schema.sql
SET GLOBAL sql_mode = 'NO_ENGINE_SUBSTITUTION';

-- engcamp: accounts, academies, login log
CREATE DATABASE IF NOT EXISTS engcamp CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS engcamp.`user` (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  id VARCHAR(50) DEFAULT '',
  pw VARCHAR(255) DEFAULT '',
  power VARCHAR(20) DEFAULT 'student',
  name VARCHAR(50) DEFAULT '',
  nick VARCHAR(50) DEFAULT '',
  academy_id VARCHAR(50) DEFAULT '',
  academy_idx INT DEFAULT 0,
  point INT DEFAULT 0,
  daypoint INT DEFAULT 0,
  monthpoint INT DEFAULT 0,
  lemon DOUBLE DEFAULT 0,
  imtpoint INT DEFAULT 0,
  exp_bc INT DEFAULT 0,
  exp_vc INT DEFAULT 0,
  exp_it INT DEFAULT 0,
  exp_iv INT DEFAULT 0
);
CREATE TABLE IF NOT EXISTS engcamp.use_log (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  login_time BIGINT DEFAULT 0,
  check_time BIGINT DEFAULT 0,
  day DATE DEFAULT NULL,
  ip VARCHAR(45) DEFAULT ''
);
CREATE TABLE IF NOT EXISTS engcamp._members_ (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  mem_id VARCHAR(50) DEFAULT '',
  mem_lastdate DATETIME DEFAULT NULL,
  nowip VARCHAR(45) DEFAULT '',
  nowmac VARCHAR(45) DEFAULT '',
  nowstate INT DEFAULT 0
);
CREATE TABLE IF NOT EXISTS engcamp.academy (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  imtcode VARCHAR(50) DEFAULT '',
  server VARCHAR(100) DEFAULT ''
);

-- zalvoria: student class membership
CREATE DATABASE IF NOT EXISTS zalvoria CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS zalvoria.student (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  class_idx INT DEFAULT 0
);

-- store: published trees per class, study progress, homework progress, vocabulary papers
CREATE DATABASE IF NOT EXISTS store CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS store.bc_publish (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  class_idx INT DEFAULT 0,
  path VARCHAR(255) DEFAULT ''
);
CREATE TABLE IF NOT EXISTS store.vc_publish (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  class_idx INT DEFAULT 0,
  path VARCHAR(255) DEFAULT ''
);
CREATE TABLE IF NOT EXISTS store.bc_study (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  contents_idx INT DEFAULT 0,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  day DATE DEFAULT NULL,
  mtime BIGINT DEFAULT 0,
  complete INT DEFAULT 0,
  data MEDIUMTEXT,
  dotime DOUBLE DEFAULT 0
);
CREATE TABLE IF NOT EXISTS store.vc_study (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  contents_idx INT DEFAULT 0,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  day DATE DEFAULT NULL,
  mtime BIGINT DEFAULT 0,
  complete INT DEFAULT 0,
  data MEDIUMTEXT,
  dotime DOUBLE DEFAULT 0
);
CREATE TABLE IF NOT EXISTS store.homework_study (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  homework_idx INT DEFAULT 0,
  academy_idx INT DEFAULT 0,
  user_idx INT DEFAULT 0,
  day DATE DEFAULT NULL,
  mtime BIGINT DEFAULT 0,
  complete INT DEFAULT 0,
  data MEDIUMTEXT,
  repeated INT DEFAULT 0,
  repeated_time BIGINT DEFAULT 0,
  dotime DOUBLE DEFAULT 0
);
CREATE TABLE IF NOT EXISTS store.vc_paper (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  data MEDIUMTEXT
);

-- contents: content trees and items (bc sentences, vc words, it, iv)
CREATE DATABASE IF NOT EXISTS contents CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS contents.bc_tree (idx INT AUTO_INCREMENT PRIMARY KEY, path VARCHAR(255) DEFAULT '', text VARCHAR(255) DEFAULT '');
CREATE TABLE IF NOT EXISTS contents.vc_tree (idx INT AUTO_INCREMENT PRIMARY KEY, path VARCHAR(255) DEFAULT '', text VARCHAR(255) DEFAULT '');
CREATE TABLE IF NOT EXISTS contents.it_tree (idx INT AUTO_INCREMENT PRIMARY KEY, path VARCHAR(255) DEFAULT '', text VARCHAR(255) DEFAULT '');
CREATE TABLE IF NOT EXISTS contents.iv_tree (idx INT AUTO_INCREMENT PRIMARY KEY, path VARCHAR(255) DEFAULT '', text VARCHAR(255) DEFAULT '');
CREATE TABLE IF NOT EXISTS contents.bc_contents (idx INT AUTO_INCREMENT PRIMARY KEY, tree_idx INT DEFAULT 0, academy_idx INT DEFAULT 0, topic VARCHAR(255) DEFAULT '', text MEDIUMTEXT);
CREATE TABLE IF NOT EXISTS contents.vc_contents (idx INT AUTO_INCREMENT PRIMARY KEY, tree_idx INT DEFAULT 0, academy_idx INT DEFAULT 0, topic VARCHAR(255) DEFAULT '', text MEDIUMTEXT);
CREATE TABLE IF NOT EXISTS contents.it_contents (idx INT AUTO_INCREMENT PRIMARY KEY, tree_idx INT DEFAULT 0, academy_idx INT DEFAULT 0, topic VARCHAR(255) DEFAULT '', text MEDIUMTEXT);
CREATE TABLE IF NOT EXISTS contents.iv_contents (idx INT AUTO_INCREMENT PRIMARY KEY, tree_idx INT DEFAULT 0, academy_idx INT DEFAULT 0, topic VARCHAR(255) DEFAULT '', text MEDIUMTEXT);

-- userstore: scores (ClsQdata.Save_Result) and members
CREATE DATABASE IF NOT EXISTS userstore CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS userstore.result (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  userid VARCHAR(50) DEFAULT '',
  mark INT DEFAULT 0,
  studytime INT DEFAULT 0,
  ctime DATETIME DEFAULT NULL,
  SchooTopID VARCHAR(50) DEFAULT '',
  ClassName VARCHAR(100) DEFAULT '',
  OCnt INT DEFAULT 0,
  XCnt INT DEFAULT 0,
  TCnt INT DEFAULT 0,
  getpoint DOUBLE DEFAULT 0,
  BookName VARCHAR(100) DEFAULT '',
  pg INT DEFAULT 0,
  bookcode INT DEFAULT 0,
  NameIndex VARCHAR(100) DEFAULT ''
);
CREATE TABLE IF NOT EXISTS userstore.`user` (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  mem_id VARCHAR(50) DEFAULT '',
  mem_name VARCHAR(50) DEFAULT ''
);

-- qdb: question bank and book settings; result/user are views of userstore
CREATE DATABASE IF NOT EXISTS qdb CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS qdb.bookdata (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  bookcode INT DEFAULT 0,
  BookName VARCHAR(100) DEFAULT '',
  numidx INT DEFAULT 0,
  nameindex VARCHAR(100) DEFAULT '',
  sharenum INT DEFAULT 0,
  Qtype INT DEFAULT 0,
  Que TEXT,
  Ans TEXT,
  QExplain TEXT,
  snd VARCHAR(255) DEFAULT '',
  img VARCHAR(255) DEFAULT '',
  qsec INT DEFAULT 0,
  odabcnt INT DEFAULT 0,
  errcnt INT DEFAULT 0,
  errreport TEXT
);
CREATE TABLE IF NOT EXISTS qdb.bookcode (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  SchooTopID VARCHAR(50) DEFAULT '',
  TestQCnt INT DEFAULT 0,
  TestMin INT DEFAULT 0
);
CREATE OR REPLACE VIEW qdb.result AS SELECT * FROM userstore.result;
CREATE OR REPLACE VIEW qdb.`user` AS SELECT * FROM userstore.`user`;

-- imtstore: wrong-answer log (ClsQdata.RegOdab)
CREATE DATABASE IF NOT EXISTS imtstore CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE TABLE IF NOT EXISTS imtstore.odaball (
  idx INT AUTO_INCREMENT PRIMARY KEY,
  schootopid VARCHAR(50) DEFAULT '',
  userid VARCHAR(50) DEFAULT '',
  regdate DATETIME DEFAULT NULL,
  qidx INT DEFAULT 0
);

-- story2010, jwmjb: named only in connection strings (ConnectionTorvania, ConnectionMjb)
CREATE DATABASE IF NOT EXISTS story2010 CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;
CREATE DATABASE IF NOT EXISTS jwmjb CHARACTER SET utf8mb4 COLLATE utf8mb4_general_ci;

-- accounts from the connection strings: root keeps socket login and also takes the password over TCP
ALTER USER 'root'@'localhost' IDENTIFIED VIA unix_socket OR mysql_native_password USING PASSWORD('YOUR_PASSWORD');
CREATE USER IF NOT EXISTS 'root'@'127.0.0.1' IDENTIFIED BY 'YOUR_PASSWORD';
GRANT ALL PRIVILEGES ON *.* TO 'root'@'127.0.0.1' WITH GRANT OPTION;
CREATE USER IF NOT EXISTS 'YOUR_USER'@'%' IDENTIFIED BY 'YOUR_PASSWORD';
CREATE USER IF NOT EXISTS 'YOUR_USER'@'localhost' IDENTIFIED BY 'YOUR_PASSWORD';
CREATE USER IF NOT EXISTS 'dbuser'@'%' IDENTIFIED BY 'YOUR_DB_PASSWORD';
CREATE USER IF NOT EXISTS 'dbuser'@'localhost' IDENTIFIED BY 'YOUR_DB_PASSWORD';
GRANT ALL PRIVILEGES ON engcamp.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON zalvoria.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON store.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON contents.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON userstore.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON qdb.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON imtstore.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON story2010.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
GRANT ALL PRIVILEGES ON jwmjb.* TO 'YOUR_USER'@'%', 'YOUR_USER'@'localhost', 'dbuser'@'%', 'dbuser'@'localhost';
FLUSH PRIVILEGES;
