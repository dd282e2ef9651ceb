-- The Logger table that cLog's INSERT (WriteToDatabase) and the log4net appender's INSERT write.
CREATE TABLE [Logger] (
	[Date] DATETIME NULL,
	[Thread] NVARCHAR(255) NULL,
	[Level] NVARCHAR(64) NULL,
	[Logger] NVARCHAR(255) NULL,
	[Message] NVARCHAR(4000) NULL,
	[Exception] NVARCHAR(2000) NULL,
	[User] NVARCHAR(50) NULL,
	[TenantName] NVARCHAR(50) NULL,
	[CustomerNumber] NVARCHAR(50) NULL,
	[Machine] NVARCHAR(255) NULL,
	[Module] NVARCHAR(50) NULL
)
