-- The tables of the library's own entities, as plain SQL Server DDL: the processor states that
-- CsServiceIterationProcessorState loads and saves, the default iteration log with its events, and
-- the service configuration that LogFileTraceWarningUpdaterProcessor reads. A subclass of
-- IterationLog with its own table name needs the same two tables under that name.
CREATE TABLE [dbo].[ProcessorState] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [Name] [nvarchar](50) NOT NULL,
    [Enabled] [bit] NOT NULL,
    [PollingInterval] [int] NOT NULL,
    [Status] [int] NOT NULL,
    [LastStartedUTC] [datetime] NULL,
    [LastCompletedUTC] [datetime] NULL,
    [LastDuration] [int] NULL,
    [StartDelay] [int] NOT NULL,
    [LogFileThreadState] [int] NOT NULL
);

CREATE TABLE [dbo].[IterationLog] (
    [ID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [IterationStartUTC] [datetime] NOT NULL,
    [IterationEndUTC] [datetime] NOT NULL,
    [Description] [nvarchar](max) NULL,
    [ErroneousIteration] [bit] NOT NULL
);

CREATE TABLE [dbo].[IterationLogEvent] (
    [ID] [bigint] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [IterationLogID] [bigint] NOT NULL REFERENCES [dbo].[IterationLog] ([ID]),
    [EventType] [int] NOT NULL,
    [ObjectAlias] [nvarchar](500) NULL,
    [Action] [nvarchar](50) NULL,
    [Description] [nvarchar](max) NULL,
    [ErroneousEntry] [bit] NOT NULL
);

CREATE TABLE [dbo].[ServiceConfiguration] (
    [ID] [int] IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [WriteTraceLogEntries] [bit] NOT NULL,
    [WriteWarningLogEntries] [bit] NOT NULL
);
