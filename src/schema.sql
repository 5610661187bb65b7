-- The mail tables that MailService reads and writes. Plain T-SQL that SQLite also runs.
-- A queued mail is a TA_Mail_Sent_History row (its status) and a TA_Mail_Content_sts row
-- whose TMCS_HIS_ID is that row's TMSH_id.
create table TA_Mail_Sent_History (
    TMSH_id int primary key,
    TMSH_status nvarchar(50),
    TMSH_error_desc nvarchar(4000)
);
create table TA_Mail_Content_sts (
    TMCS_HIS_ID int primary key,
    TMCS_ToEmailID nvarchar(4000),
    TMCS_Subject nvarchar(4000),
    TMCS_Content nvarchar(4000),
    tmcs_databasename nvarchar(128),
    TMCS_is_attach int not null default 0,
    TMCS_ReportId nvarchar(50),
    TMCS_FileName nvarchar(4000)
);
create table TA_MAIL_Domain_SETTINGS (
    TMDS_id int primary key,
    TMDS_SMTPSER nvarchar(255),
    TMDS_POP3SER nvarchar(255),
    TMDS_PORT int,
    TMDS_SMTPPort int,
    TMDS_SMTP_SSL int,
    TMDS_POP3Port int,
    TMDS_POP3_SSL int
);
create table TA_MAIL_SETTINGS (
    TA_ACCNAME nvarchar(255),
    TA_USERNAME nvarchar(255),
    TA_PASSWD nvarchar(255),
    TA_MAILADDR nvarchar(255),
    TA_domain_id int,
    TA_isactive int
);
