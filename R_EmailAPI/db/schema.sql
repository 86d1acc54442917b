-- Tables of R_EmailAPI (R_SendAPI): the e-mail outbox and its attachment and embedded rows.
-- Plain SQLite DDL; values always go in as parameters or through R_SendAPI's own SQL.

-- One mail to send. CSTATUS: '00' waiting, '01' taken by a run on CPROCESS_DATE (yyyyMMdd).
-- CVALID_UNTIL (yyyyMMdd, '' = no end): past it the row is deleted unsent. LFLAG_ACTIVE = 0: held;
-- deleted once it is older than its creation day. LFLAG_ERROR / CERROR_MESSAGE: the last failed
-- try. CEMAIL_TO, CEMAIL_CC, CEMAIL_BCC: addresses separated by ';' or ','.
CREATE TABLE IF NOT EXISTS GST_EMAIL_OUTBOX (
    CEMAIL_ID       VARCHAR(50)    NOT NULL PRIMARY KEY,
    CEMAIL_FROM     VARCHAR(255)   NULL,
    CEMAIL_TO       VARCHAR(4000)  NULL,
    CEMAIL_CC       VARCHAR(4000)  NULL,
    CEMAIL_BCC      VARCHAR(4000)  NULL,
    CEMAIL_SUBJECT  VARCHAR(500)   NULL,
    CEMAIL_BODY     TEXT           NULL,
    LFLAG_HTML      BIT            NOT NULL DEFAULT 0,
    LFLAG_ACTIVE    BIT            NOT NULL DEFAULT 1,
    LFLAG_PRIORITY  BIT            NOT NULL DEFAULT 0,
    CSTATUS         VARCHAR(2)     NOT NULL DEFAULT '00',
    CVALID_UNTIL    VARCHAR(8)     NOT NULL DEFAULT '',
    CPROCESS_DATE   VARCHAR(8)     NOT NULL DEFAULT '',
    LFLAG_ERROR     BIT            NOT NULL DEFAULT 0,
    CERROR_MESSAGE  VARCHAR(4000)  NOT NULL DEFAULT '',
    DCREATE_DATE    DATETIME       NOT NULL DEFAULT CURRENT_TIMESTAMP
);

-- Files sent with a mail, numbered by ISEQ_NO.
CREATE TABLE IF NOT EXISTS GST_EMAIL_ATTACHMENT (
    CEMAIL_ID        VARCHAR(50)   NOT NULL,
    ISEQ_NO          INTEGER       NOT NULL,
    CFILE_NAME       VARCHAR(255)  NOT NULL,
    CFILE_EXTENSION  VARCHAR(20)   NOT NULL DEFAULT '',
    OFILE            BLOB,
    PRIMARY KEY (CEMAIL_ID, ISEQ_NO)
);

-- Files embedded in a mail's body, numbered by ISEQ_NO.
CREATE TABLE IF NOT EXISTS GST_EMAIL_EMBEDDED (
    CEMAIL_ID        VARCHAR(50)   NOT NULL,
    ISEQ_NO          INTEGER       NOT NULL,
    CFILE_NAME       VARCHAR(255)  NOT NULL,
    CFILE_EXTENSION  VARCHAR(20)   NOT NULL DEFAULT '',
    OFILE            BLOB,
    PRIMARY KEY (CEMAIL_ID, ISEQ_NO)
);
