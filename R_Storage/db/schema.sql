-- Tables of R_Storage (R_StorageUtility): the stored files and each company's storage setup.
-- Plain SQLite DDL.

-- One stored file. CSTORAGE_TYPE: '0' database (the bytes in ODATA), '1' cloud
-- (CSTORAGE_PROVIDER_ID 'azure' or 'google'; CURL_DATA, once set, is where ReadFile fetches the
-- bytes). The business key is CCOMPANY_ID, CDATA_TYPE and CKEY01..CKEY10. DeleteFile removes a
-- database file and marks a cloud file LDELETE_FLAG = 1.
CREATE TABLE IF NOT EXISTS STORAGE_DATA_TABLE (
    CSTORAGE_ID           VARCHAR(50)   NOT NULL PRIMARY KEY,
    CCOMPANY_ID           VARCHAR(8)    NOT NULL,
    CDATA_TYPE            VARCHAR(50)   NOT NULL,
    CKEY01                VARCHAR(100)  NOT NULL,
    CKEY02                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY03                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY04                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY05                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY06                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY07                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY08                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY09                VARCHAR(100)  NOT NULL DEFAULT '',
    CKEY10                VARCHAR(100)  NOT NULL DEFAULT '',
    CSTORAGE_TYPE         VARCHAR(1)    NOT NULL DEFAULT '0',
    CSTORAGE_PROVIDER_ID  VARCHAR(20)   NOT NULL DEFAULT '',
    CFILE_NAME            VARCHAR(255)  NOT NULL,
    CFILE_EXTENSION       VARCHAR(20)   NOT NULL,
    ODATA                 BLOB,
    CURL_DATA             VARCHAR(2000) NOT NULL DEFAULT '',
    CSTATUS               VARCHAR(1)    NOT NULL DEFAULT '0',
    LDELETE_FLAG          BIT           NOT NULL DEFAULT 0,
    CCREATE_BY            VARCHAR(20),
    DCREATE_DATE          DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP,
    CUPDATE_BY            VARCHAR(20),
    DUPDATE_DATE          DATETIME      NOT NULL DEFAULT CURRENT_TIMESTAMP
);

CREATE INDEX IF NOT EXISTS STORAGE_DATA_TABLE_KEY ON STORAGE_DATA_TABLE (CCOMPANY_ID, CDATA_TYPE, CKEY01, CKEY02);

-- Where a company's new files go: CSTORAGE_TYPE '0' database, '1' cloud with
-- CSTORAGE_PROVIDER_ID 'azure' or 'google'. The package jobs use the company's first row.
CREATE TABLE IF NOT EXISTS STORAGE_DATA_SETUP (
    CCOMPANY_ID           VARCHAR(8)    NOT NULL,
    CSTORAGE_TYPE         VARCHAR(1)    NOT NULL DEFAULT '0',
    CSTORAGE_PROVIDER_ID  VARCHAR(20)   NOT NULL DEFAULT ''
);
