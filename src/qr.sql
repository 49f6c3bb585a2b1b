CREATE TABLE [dbo].[qr] (
    [secretKey] uniqueidentifier NOT NULL PRIMARY KEY,
    [response] nvarchar(4000) NULL,
    [date] datetime NOT NULL
);
