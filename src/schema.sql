-- Database of B1 CrystalBox Tools (PostgreSQL): the tables and columns that the library's SQL uses.
-- Flags are integers (1 or 0), as the library writes them.
CREATE TABLE "Tasks" (
    "Code" serial PRIMARY KEY,
    "Name" varchar(254) NOT NULL,
    "PlanifTimeOut" integer
);

-- "Name" holds the path of the report file.
CREATE TABLE "CRFiles" (
    "Code" serial PRIMARY KEY,
    "TaskCode" integer,
    "Name" varchar(254)
);

CREATE TABLE "CRExports" (
    "Code" serial PRIMARY KEY,
    "CRFileCode" integer,
    "Name" varchar(254),
    "ParamsSQL" text,
    "DB" varchar(254),
    "CnxType" integer,
    "IfRow" integer,
    "EmailsSQL" text,
    "EmailExpediteur" varchar(254),
    "MailSubject" text,
    "MailBody" text,
    "MailBodyForceHTML" integer,
    "MailBodyEncodingHTML" integer,
    "FileType" integer,
    "PathSave" text,
    "NameSave" text,
    "RefreshHTML" integer,
    "RefreshHTML_URL" text,
    "PrinterName" varchar(254),
    "NumOfPrint" integer,
    "AttachmentsSQL" text,
    "AfterScriptOnSuccess" text,
    "AfterScriptOnError" text
);

CREATE TABLE "CRParams" (
    "Code" serial PRIMARY KEY,
    "CRExportCode" integer,
    "Params" varchar(254),
    "ParamsValues" text
);

-- A receiver is an SAP user ("UserSAP") or an e-mail address ("E_Mail").
CREATE TABLE "CRUsers" (
    "Code" serial PRIMARY KEY,
    "CRExportCode" integer,
    "UserSAP" varchar(254),
    "E_Mail" varchar(254),
    "NotifSAP" integer,
    "NotifE_Mail" integer
);

CREATE TABLE "CRAttachments" (
    "Code" serial PRIMARY KEY,
    "CRExportCode" integer,
    "FilePath" text
);

CREATE TABLE "Planifications" (
    "Code" serial PRIMARY KEY,
    "TaskCode" integer,
    "ExecMode" integer,
    "Value1" integer,
    "UnitValue1" varchar(50),
    "EachMode" integer,
    "Value2" varchar(50),
    "Monday" integer,
    "Tuesday" integer,
    "Wednesday" integer,
    "Thursday" integer,
    "Friday" integer,
    "Saturday" integer,
    "Sunday" integer,
    "Hour2" time,
    "LastExecution" timestamp,
    "DateRunningExecution" timestamp
);

CREATE TABLE "Sequences" (
    "Code" serial PRIMARY KEY,
    "PlanifCode" integer,
    "CRExportCode" integer,
    "Delays" integer
);
