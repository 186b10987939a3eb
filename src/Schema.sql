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
