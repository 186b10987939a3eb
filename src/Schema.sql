-- Tables and procedures that _Error reads and writes.

CREATE TABLE IF NOT EXISTS fsLanguage (
    Type VARCHAR(20) NOT NULL,
    Language VARCHAR(3) NOT NULL,
    Code INT NOT NULL,
    Description VARCHAR(1000) NOT NULL
);

-- Rows of ENG and at most one other language. The other language's rows come first, so that
-- language becomes the current one; with only ENG rows it is ENG.
CREATE OR REPLACE PROCEDURE objUTLGetFromfsLanguage(IN Type VARCHAR(20))
    SELECT * FROM fsLanguage WHERE fsLanguage.Type = Type ORDER BY fsLanguage.Language = 'ENG';

CREATE TABLE IF NOT EXISTS fsErrorLog (
    LogTime TIMESTAMP NOT NULL DEFAULT CURRENT_TIMESTAMP,
    ErrorCode INT NULL,
    Message TEXT NULL,
    ForeignMessage TEXT NULL,
    ErrorNumber INT NULL,
    StackTrace TEXT NULL
);

CREATE OR REPLACE PROCEDURE objUTLInsertfsErrorLog(IN ErrorCode INT, IN Message TEXT, IN ForeignMessage TEXT,
                                                   IN ErrorNumber INT, IN StackTrace TEXT)
    INSERT INTO fsErrorLog (ErrorCode, Message, ForeignMessage, ErrorNumber, StackTrace)
    VALUES (ErrorCode, Message, ForeignMessage, ErrorNumber, StackTrace);
