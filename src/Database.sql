-- The schema that the service's jobs need (SQL Server). MsgState stays NULL until a send is tried,
-- then holds 1 (sent) or 0 (failed), so a failed message is not sent again.
CREATE TABLE Messages (
    Id INT IDENTITY(1,1) PRIMARY KEY,
    MobileNo NVARCHAR(20) NOT NULL,
    MSGText NVARCHAR(4000) NOT NULL,
    MsgPriority NVARCHAR(1) NOT NULL DEFAULT '0',
    MsgState INT NULL,
    Reason NVARCHAR(MAX) NULL,
    SentDate DATETIME NULL,
    IntSentDate NVARCHAR(12) NULL
);
GO
CREATE TABLE MessagesArchive (
    Id INT PRIMARY KEY,
    MobileNo NVARCHAR(20) NOT NULL,
    MSGText NVARCHAR(4000) NOT NULL,
    MsgPriority NVARCHAR(1) NOT NULL,
    MsgState INT NULL,
    Reason NVARCHAR(MAX) NULL,
    SentDate DATETIME NULL,
    IntSentDate NVARCHAR(12) NULL
);
GO
CREATE PROCEDURE GetNotSentMessages @MsgPriority NVARCHAR(1) AS
    SELECT Id, MSGText, MobileNo FROM Messages WHERE MsgPriority = @MsgPriority AND MsgState IS NULL;
GO
CREATE PROCEDURE UpdatePending @Reason NVARCHAR(MAX), @MsgState INT, @SentDate DATETIME, @IntSentDate NVARCHAR(12), @Id INT AS
    UPDATE Messages SET Reason = @Reason, MsgState = @MsgState, SentDate = @SentDate, IntSentDate = @IntSentDate WHERE Id = @Id;
GO
CREATE PROCEDURE MoveMessagesToArchive AS
    DELETE FROM Messages
    OUTPUT DELETED.Id, DELETED.MobileNo, DELETED.MSGText, DELETED.MsgPriority, DELETED.MsgState, DELETED.Reason, DELETED.SentDate, DELETED.IntSentDate
    INTO MessagesArchive (Id, MobileNo, MSGText, MsgPriority, MsgState, Reason, SentDate, IntSentDate)
    WHERE MsgState IS NOT NULL;
GO
