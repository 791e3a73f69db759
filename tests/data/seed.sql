-- Seed for the SQL Server stand-in: a small NotifyMe-like source (NotifyMe and NotifyMeArchive).
CREATE LOGIN [nmuser] WITH PASSWORD = N'Nm#User1'
GO
CREATE DATABASE [NotifyMe]
GO
CREATE DATABASE [NotifyMeArchive]
GO
USE [NotifyMe]
GO
CREATE USER [nmuser] FOR LOGIN [nmuser]
GO
CREATE TABLE [SiteInfos] (
    [SiteInfo_ID] [int] IDENTITY(1,1) NOT NULL,
    [SiteName] [nvarchar](100) NULL,
    CONSTRAINT [PK_SiteInfos] PRIMARY KEY CLUSTERED ([SiteInfo_ID] ASC)
);
GO
INSERT INTO [SiteInfos] ([SiteName]) VALUES (N'Harbour View')
GO
CREATE TABLE [NotifyEvents] (
    [NotifyEvent_ID] [int] IDENTITY(1,1) NOT NULL,
    [Name] [nvarchar](50) NOT NULL,
    [Priority] [tinyint] NOT NULL CONSTRAINT [DF_NotifyEvents_Priority] DEFAULT ((3)),
    CONSTRAINT [PK_NotifyEvents] PRIMARY KEY CLUSTERED ([NotifyEvent_ID] ASC)
);
GO
INSERT INTO [NotifyEvents] ([Name]) VALUES (N'Fall'), (N'Door open')
GO
CREATE TABLE [Zones] (
    [Zone_ID] [int] NOT NULL,
    [ZoneName] [varchar](40) NOT NULL,
    [Photo] [varbinary](max) NULL,
    CONSTRAINT [PK_Zones] PRIMARY KEY CLUSTERED ([Zone_ID] ASC)
);
GO
INSERT INTO [Zones] ([Zone_ID], [ZoneName], [Photo]) VALUES (1, 'North wing', 0x89504E47), (2, 'South wing', NULL)
GO
CREATE TABLE [MessageDatas] (
    [MessageData_ID] [bigint] IDENTITY(100,1) NOT NULL,
    [Time_Received] [datetime] NOT NULL,
    [Zone_ID] [int] NULL,
    [Message] [nvarchar](max) NULL,
    [Cost] [decimal](10, 2) NULL,
    [CallGuid] [uniqueidentifier] NULL,
    [Acknowledged] [bit] NOT NULL CONSTRAINT [DF_MessageDatas_Acknowledged] DEFAULT ((0)),
    CONSTRAINT [PK_MessageDatas] PRIMARY KEY CLUSTERED ([MessageData_ID] ASC)
);
GO
CREATE NONCLUSTERED INDEX [IX_MessageDatas_Time] ON [MessageDatas] ([Time_Received] DESC) INCLUDE ([Zone_ID]);
GO
INSERT INTO [MessageDatas] ([Time_Received], [Zone_ID], [Message], [Cost], [CallGuid], [Acknowledged]) VALUES
    ('2020-12-31 23:59:59', 1, N'Before the range', 1.50, 'c56a4180-65aa-42ec-a945-5fd21dec0538', 1),
    ('2021-01-01 00:00:00', 1, N'First in range', 2.25, NULL, 0),
    ('2021-03-15 08:30:00', 2, NULL, NULL, '0f8fad5b-d9cb-469f-a165-70867728950e', 1),
    ('2021-07-01 00:00:00', 2, N'At the end, outside', 3.00, NULL, 0)
GO
CREATE TRIGGER [trMessageDatas_Ack] ON [dbo].[MessageDatas] AFTER INSERT AS SET NOCOUNT ON; UPDATE [MessageDatas] SET [Acknowledged] = 0 WHERE 1 = 0
GO
DISABLE TRIGGER [trMessageDatas_Ack] ON [MessageDatas];
GO
CREATE TABLE [SensorDatas] (
    [SensorData_ID] [int] IDENTITY(1,1) NOT NULL,
    [Time_Received] [datetime] NOT NULL,
    [Reading] [float] NULL,
    CONSTRAINT [PK_SensorDatas] PRIMARY KEY CLUSTERED ([SensorData_ID] ASC)
);
GO
INSERT INTO [SensorDatas] ([Time_Received], [Reading]) VALUES ('2020-06-01', 20.5), ('2021-02-01', 21.75)
GO
CREATE TABLE [SensorDatas_202012312359] (
    [SensorData_ID] [int] NOT NULL,
    [Time_Received] [datetime] NOT NULL,
    [Reading] [float] NULL
);
GO
INSERT INTO [SensorDatas_202012312359] ([SensorData_ID], [Time_Received], [Reading]) VALUES (1, '2020-11-02', 19.0), (2, '2020-12-30', 18.5)
GO
CREATE TABLE [SensorTables] (
    [TableName] [nvarchar](128) NOT NULL,
    [FirstDate] [datetime] NULL,
    [LastDate] [datetime] NULL
);
GO
INSERT INTO [SensorTables] ([TableName], [FirstDate], [LastDate]) VALUES (N'SensorDatas_202012312359', '2020-11-01', '2020-12-31 23:59')
GO
CREATE TABLE [WalkthroughRuns] (
    [WalkthroughRun_ID] [int] IDENTITY(1,1) NOT NULL,
    [StartedAt] [datetime2](7) NOT NULL,
    CONSTRAINT [PK_WalkthroughRuns] PRIMARY KEY CLUSTERED ([WalkthroughRun_ID] ASC)
);
GO
INSERT INTO [WalkthroughRuns] ([StartedAt]) VALUES ('2020-05-05 10:00:00'), ('2021-05-05 10:00:00')
GO
CREATE TABLE [WalkthroughRunSteps] (
    [WalkthroughRunStep_ID] [int] IDENTITY(1,1) NOT NULL,
    [WalkthroughRun_ID] [int] NOT NULL,
    [Note] [nvarchar](200) NULL,
    CONSTRAINT [PK_WalkthroughRunSteps] PRIMARY KEY CLUSTERED ([WalkthroughRunStep_ID] ASC)
);
GO
INSERT INTO [WalkthroughRunSteps] ([WalkthroughRun_ID], [Note]) VALUES (1, N'old step'), (2, N'step one'), (2, N'step two')
GO
ALTER TABLE [WalkthroughRunSteps] WITH NOCHECK ADD CONSTRAINT [FK_WalkthroughRunSteps_Runs] FOREIGN KEY ([WalkthroughRun_ID]) REFERENCES [WalkthroughRuns] ([WalkthroughRun_ID]) ON DELETE CASCADE;
GO
CREATE TABLE [NMConnections] (
    [NMConnection_ID] [int] IDENTITY(1,1) NOT NULL,
    [Host] [nvarchar](100) NOT NULL,
    CONSTRAINT [PK_NMConnections] PRIMARY KEY CLUSTERED ([NMConnection_ID] ASC)
);
GO
ALTER TABLE [NMConnections] ADD CONSTRAINT [UQ_NMConnections_Host] UNIQUE NONCLUSTERED ([Host] ASC);
GO
INSERT INTO [NMConnections] ([Host]) VALUES (N'source-pc:5000'), (N'source-pc:5001')
GO
CREATE TABLE [ServiceDevices] (
    [ServiceDevice_ID] [int] IDENTITY(1,1) NOT NULL,
    [Port] [nvarchar](20) NULL,
    CONSTRAINT [PK_ServiceDevices] PRIMARY KEY CLUSTERED ([ServiceDevice_ID] ASC)
);
GO
INSERT INTO [ServiceDevices] ([Port]) VALUES (N'COM3')
GO
CREATE TABLE [IMSettings] (
    [IMSetting_ID] [int] IDENTITY(1,1) NOT NULL,
    [NMConnection_ID] [int] NOT NULL,
    [Setting] [nvarchar](50) NULL,
    CONSTRAINT [PK_IMSettings] PRIMARY KEY CLUSTERED ([IMSetting_ID] ASC)
);
GO
INSERT INTO [IMSettings] ([NMConnection_ID], [Setting]) VALUES (2, N'source setting')
GO
ALTER TABLE [IMSettings] WITH CHECK ADD CONSTRAINT [FK_IMSettings_NMConnections] FOREIGN KEY ([NMConnection_ID]) REFERENCES [NMConnections] ([NMConnection_ID]);
GO
USE [NotifyMeArchive]
GO
CREATE TABLE [MD202007202012] (
    [MessageData_ID] [bigint] NOT NULL,
    [Time_Received] [datetime] NOT NULL,
    [Message] [nvarchar](max) NULL
);
GO
INSERT INTO [MD202007202012] ([MessageData_ID], [Time_Received], [Message]) VALUES (1, '2020-08-08', N'archived call')
GO
CREATE TABLE [MD202101202106] (
    [MessageData_ID] [bigint] NOT NULL,
    [Time_Received] [datetime] NOT NULL,
    [Message] [nvarchar](max) NULL
);
GO
INSERT INTO [MD202101202106] ([MessageData_ID], [Time_Received], [Message]) VALUES (5, '2021-02-02', N'archived in range'), (6, '2021-08-08', N'late')
GO
CREATE USER [nmuser] FOR LOGIN [nmuser]
GO
