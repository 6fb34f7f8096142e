-- The License database, made from the entity mappings (T-SQL for SQL Server).

CREATE TABLE [dbo].[contracts] (
    [id] INT IDENTITY(1,1) NOT NULL,
    [soldchannel] NVARCHAR(250) NOT NULL,
    [product] NVARCHAR(250) NOT NULL,
    [lictype] NVARCHAR(250) NOT NULL,
    [ccm_ip] NVARCHAR(250) NOT NULL,
    [versions] NVARCHAR(250) NOT NULL,
    [licmax] INT NOT NULL,
    [paid] NVARCHAR(250) NOT NULL,
    [currency] NVARCHAR(250) NOT NULL,
    [dateregistered] DATETIME NOT NULL,
    [datepurchased] DATETIME NOT NULL,
    [dategrantedfirstlicense] DATETIME NOT NULL,
    [subscriptionperiod] INT NOT NULL,
    [emailpurchaser] NVARCHAR(250) NOT NULL,
    [company] NVARCHAR(250) NOT NULL,
    [address1] NVARCHAR(250) NOT NULL,
    [address2] NVARCHAR(250) NOT NULL,
    [country] NVARCHAR(250) NOT NULL,
    [emaildomain] NVARCHAR(250) NOT NULL,
    [password] NVARCHAR(250) NOT NULL,
    [billinginfo] TEXT NOT NULL,
    [contractnotificationsent] BIT NOT NULL,
    [worldwide] BIT NOT NULL,
    [renewed] BIT NOT NULL,
    [dateexpiry] DATETIME NOT NULL,
    [status] INT NOT NULL,
    [datelastnotified] DATETIME NOT NULL,
    [remarks] NVARCHAR(MAX) NOT NULL,
    CONSTRAINT [PK_contracts] PRIMARY KEY ([id])
)
GO

CREATE TABLE [dbo].[licenses] (
    [id] INT IDENTITY(1,1) NOT NULL,
    [fk_contracts] INT NOT NULL,
    [ticket] NVARCHAR(250) NOT NULL,
    [status] NVARCHAR(250) NOT NULL,
    [hid] NVARCHAR(250) NOT NULL,
    [daterequested] DATETIME NOT NULL,
    [dategranted] DATETIME NOT NULL,
    [owner_first] NVARCHAR(250) NOT NULL,
    [owner_last] NVARCHAR(250) NOT NULL,
    [owner_email] NVARCHAR(250) NOT NULL,
    [owner_comment] NVARCHAR(250) NOT NULL,
    [filehash] NVARCHAR(250) NOT NULL,
    [mode] VARCHAR(250) NOT NULL,
    [dateexpiry] DATETIME NOT NULL,
    [reactivation_code] NVARCHAR(255) NOT NULL,
    [version] INT NOT NULL,
    CONSTRAINT [PK_licenses] PRIMARY KEY ([id]),
    CONSTRAINT [FK_licenses_contracts] FOREIGN KEY ([fk_contracts]) REFERENCES [dbo].[contracts] ([id])
)
GO

CREATE TABLE [dbo].[approvers] (
    [id] INT IDENTITY(1,1) NOT NULL,
    [fk_contract] INT NOT NULL,
    [firstname] NVARCHAR(250) NOT NULL,
    [lastname] NVARCHAR(250) NOT NULL,
    [email] NVARCHAR(250) NOT NULL,
    [password_md5] NVARCHAR(250) NOT NULL,
    [receivedcontractnotification] BIT NOT NULL,
    [random_password] NVARCHAR(250) NOT NULL,
    CONSTRAINT [PK_approvers] PRIMARY KEY ([id]),
    CONSTRAINT [FK_approvers_contracts] FOREIGN KEY ([fk_contract]) REFERENCES [dbo].[contracts] ([id])
)
GO

CREATE TABLE [dbo].[logs] (
    [id] INT IDENTITY(1,1) NOT NULL,
    [fk_contracts] INT NULL,
    [status] TINYINT NOT NULL,
    [time] DATETIME NOT NULL,
    [entry] NVARCHAR(250) NOT NULL,
    CONSTRAINT [PK_logs] PRIMARY KEY ([id]),
    CONSTRAINT [FK_logs_contracts] FOREIGN KEY ([fk_contracts]) REFERENCES [dbo].[contracts] ([id])
)
GO

CREATE TABLE [dbo].[globals] (
    [id] INT IDENTITY(1,1) NOT NULL,
    [keyname] NVARCHAR(50) NOT NULL,
    [value] NVARCHAR(MAX) NOT NULL,
    CONSTRAINT [PK_globals] PRIMARY KEY ([id])
)
GO

CREATE TABLE [dbo].[MailServer] (
    [ID] INT IDENTITY(1,1) NOT NULL,
    [Name] NVARCHAR(50) NOT NULL,
    [Host] NVARCHAR(50) NOT NULL,
    [Port] NVARCHAR(50) NOT NULL,
    [FromEmailAddr] NVARCHAR(50) NOT NULL,
    [User] NVARCHAR(50) NOT NULL,
    [Password] NVARCHAR(50) NOT NULL,
    [SSL] BIT NOT NULL,
    [AuthenticateBefore] BIT NOT NULL,
    CONSTRAINT [PK_MailServer] PRIMARY KEY ([ID])
)
GO
