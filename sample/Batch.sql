-- Schema of Batch.mdb: the profiles of both services. Make the file with: sqlite3 Batch.mdb < Batch.sql
CREATE TABLE eMail (
  Enabled BOOLEAN NOT NULL DEFAULT 1,
  ProfileName TEXT NOT NULL DEFAULT '',
  SRVtype TEXT NOT NULL DEFAULT 'POP3',         -- POP3, IMAP, EWS or Graph
  MailServer TEXT NOT NULL DEFAULT '',          -- host; EWS: its URL; Graph: the tenant ID
  Port INTEGER NOT NULL DEFAULT 110,
  SSL BOOLEAN NOT NULL DEFAULT 0,
  UserName TEXT NOT NULL DEFAULT '',            -- Graph: the client ID
  Password TEXT NOT NULL DEFAULT '',            -- Graph: the client secret
  FilePath TEXT NOT NULL DEFAULT '',            -- where the files go, ending with a backslash
  FileType TEXT NOT NULL DEFAULT 'PDF',         -- wanted types, e.g. PDF,TIF; "email" for the body only
  DownloadOption TEXT NOT NULL DEFAULT 'Attachments only',
  InboxFolder TEXT NOT NULL DEFAULT 'INBOX',
  InboxFolderID TEXT,
  Filter TEXT NOT NULL DEFAULT 'All',           -- All, Unseen, Seen or Flagged
  DelMove BOOLEAN NOT NULL DEFAULT 0,           -- move to DeleteMoveBox instead of deleting
  DeleteMoveBox TEXT NOT NULL DEFAULT '',
  MoveToFolderID TEXT,
  UseSharedMailbox BOOLEAN NOT NULL DEFAULT 0,
  SharedMailboxEmail TEXT NOT NULL DEFAULT '',
  DelOldBackupFiles BOOLEAN NOT NULL DEFAULT 0,
  DelOldBackupDays INTEGER NOT NULL DEFAULT 30
);
CREATE TABLE DoNotReplyList (
  Reply_email TEXT NOT NULL,
  Reply_Success TEXT NOT NULL DEFAULT 'False',   -- 'True': no success reply to this address
  Reply_Failed TEXT NOT NULL DEFAULT 'False'     -- 'True': no failure reply to this address
);
CREATE TABLE Batch1 (
  PUID TEXT NOT NULL DEFAULT '',
  Enabled BOOLEAN NOT NULL DEFAULT 1,
  ProfileName TEXT NOT NULL DEFAULT '',
  Path TEXT NOT NULL DEFAULT '',                -- the watched folder
  Subfolders BOOLEAN NOT NULL DEFAULT 0,
  FileType TEXT NOT NULL DEFAULT 'TIF,PDF',
  FilesInFolder INTEGER NOT NULL DEFAULT 0,
  Separation TEXT NOT NULL DEFAULT 'Loose pages',
  BatchName TEXT NOT NULL DEFAULT '',           -- the batch class
  BatchDescription TEXT NOT NULL DEFAULT '',
  FormType TEXT NOT NULL DEFAULT '',
  prio INTEGER NOT NULL DEFAULT 5,
  IndexFields BOOLEAN NOT NULL DEFAULT 0,
  CSVfile BOOLEAN NOT NULL DEFAULT 0,
  BatchFieldsEnabled BOOLEAN NOT NULL DEFAULT 0,
  BatchFieldName01 TEXT NOT NULL DEFAULT '', BatchFieldValue01 TEXT NOT NULL DEFAULT '',
  BatchFieldName02 TEXT NOT NULL DEFAULT '', BatchFieldValue02 TEXT NOT NULL DEFAULT '',
  BatchFieldName03 TEXT NOT NULL DEFAULT '', BatchFieldValue03 TEXT NOT NULL DEFAULT '',
  NewBatchSubfolder BOOLEAN NOT NULL DEFAULT 0,
  DeleteSubfolder BOOLEAN NOT NULL DEFAULT 0
);
CREATE TABLE IndexFields (
  PUID TEXT NOT NULL,                           -- the Batch1 row
  IndexField TEXT NOT NULL,
  IndexValue TEXT NOT NULL DEFAULT ''           -- text, or {CSV1}, {CSV2}, ..., {File_Name}, ...
);
