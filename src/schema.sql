-- Tables of the mail service for PostgreSQL: the mails to send, and the program's options (GetOption).
CREATE TABLE IF NOT EXISTS EMailsToSend (
    emID varchar(50) PRIMARY KEY,
    emTo text,
    emCC text,
    emBCC text,
    emFrom text,
    emSubject text,
    emBody text,
    emHTMLBody text,
    emAttachments text,
    emPrioritaet integer,
    SendeDatumGeplant timestamp,
    SendeDatum timestamp,
    Status integer,
    Freigabe integer,
    ec integer,
    LetzterFehler text,
    DeliveredTo text,
    Code text,
    Name text,
    AdressenName text
);

CREATE TABLE IF NOT EXISTS Optionen (
    Name varchar(100) PRIMARY KEY,
    Wert text
);
