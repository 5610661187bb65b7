-- One active account and its domain: SMTP on 127.0.0.1 port 2525, no SSL.
insert into TA_MAIL_Domain_SETTINGS (TMDS_id, TMDS_SMTPSER, TMDS_POP3SER, TMDS_PORT, TMDS_SMTPPort, TMDS_SMTP_SSL, TMDS_POP3Port, TMDS_POP3_SSL)
values (1, '127.0.0.1', '127.0.0.1', 25, 2525, 0, 110, 0);
insert into TA_MAIL_SETTINGS (TA_ACCNAME, TA_USERNAME, TA_PASSWD, TA_MAILADDR, TA_domain_id, TA_isactive)
values ('Mail Service', 'mailservice', 'secret', 'mailservice@example.com', 1, 1);
