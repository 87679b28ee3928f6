-- The events database (SQL Server): what the project's SQL, mappers and DTOs use.

CREATE SCHEMA Seminars
GO
CREATE SCHEMA InfoAccess
GO
CREATE SCHEMA DeptEvents
GO

-- Organizers, as the directory of people holds them.
CREATE TABLE [Seminars].[organizers] (
    user_id int NOT NULL PRIMARY KEY,
    first_name nvarchar(50) NULL,
    last_name nvarchar(50) NULL,
    mail nvarchar(100) NULL,
    office_phone nvarchar(30) NULL
)
GO

CREATE TABLE [Seminars].[seminars] (
    seminarID smallint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    title nvarchar(255) NOT NULL,
    shortTitle nvarchar(50) NULL,
    slug nvarchar(20) NOT NULL,
    showOnWeb bit NOT NULL,
    sortIndex smallint NOT NULL,
    organizer_user_id int NULL,
    isActive bit NOT NULL,
    start_time time NULL,
    end_time time NULL,
    location nvarchar(255) NULL
)
GO

CREATE TABLE [Seminars].[events] (
    eventID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    seminarID smallint NOT NULL REFERENCES [Seminars].[seminars] (seminarID),
    title nvarchar(255) NULL,
    presenter nvarchar(255) NULL,
    presenter_info nvarchar(255) NULL,
    presenter_institution nvarchar(255) NULL,
    presenter_dept nvarchar(255) NULL,
    startDate datetime NOT NULL,
    endDate datetime NOT NULL,
    location nvarchar(255) NULL,
    abstract nvarchar(max) NULL,
    isCancelled bit NOT NULL,
    diffDay bit NOT NULL,
    sequence smallint NOT NULL,
    uid uniqueidentifier NOT NULL,
    is_job_market bit NOT NULL,
    photo_id int NULL,
    tm_add datetime2 NOT NULL,
    tm_update datetime2 NULL
)
GO

CREATE TABLE [Seminars].[files] (
    fileID int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    eventID int NULL REFERENCES [Seminars].[events] (eventID) ON DELETE CASCADE,
    link_text nvarchar(255) NULL,
    filename nvarchar(255) NOT NULL,
    mime_type nvarchar(100) NULL,
    data varbinary(max) NULL,
    tm_add datetime2 NOT NULL
)
GO

CREATE VIEW [Seminars].[vw_seminars] AS
SELECT s.*, o.first_name, o.last_name, o.mail, o.office_phone
FROM [Seminars].[seminars] AS s
LEFT JOIN [Seminars].[organizers] AS o ON o.user_id = s.organizer_user_id
GO

-- One row an event and file; an event without files is one row with a NULL fileID.
CREATE VIEW [Seminars].[vw_events] AS
SELECT e.*, s.title AS seminar_title, s.shortTitle AS seminar_short_title, s.slug, s.isActive,
    s.sortIndex AS seminar_sort, f.fileID, f.link_text, f.filename, f.mime_type,
    CAST(len(f.data) AS int) AS file_size
FROM [Seminars].[events] AS e
INNER JOIN [Seminars].[seminars] AS s ON s.seminarID = e.seminarID
LEFT JOIN [Seminars].[files] AS f ON f.eventID = e.eventID
GO

-- Held by the student records system; created empty here.
CREATE TABLE [InfoAccess].[STDNT_TERM_CODES] (
    TERM nvarchar(10) NOT NULL PRIMARY KEY,
    TERM_BEGIN_DATE date NOT NULL,
    TERM_END_DATE date NOT NULL
)
GO

CREATE TABLE [DeptEvents].[categories] (
    category_id smallint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    descr nvarchar(100) NOT NULL,
    sort_index smallint NOT NULL,
    is_active bit NOT NULL
)
GO

CREATE TABLE [DeptEvents].[sub_categories] (
    sub_category_id smallint IDENTITY(1,1) NOT NULL PRIMARY KEY,
    category_id smallint NOT NULL REFERENCES [DeptEvents].[categories] (category_id),
    descr nvarchar(100) NOT NULL,
    sort_index smallint NOT NULL,
    is_active bit NOT NULL
)
GO

CREATE TABLE [DeptEvents].[events] (
    event_id int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    summary nvarchar(255) NOT NULL,
    descr_html nvarchar(max) NULL,
    descr_text nvarchar(max) NULL,
    sub_category_id smallint NULL REFERENCES [DeptEvents].[sub_categories] (sub_category_id),
    dt_start datetime NOT NULL,
    dt_end datetime NOT NULL,
    location nvarchar(255) NULL,
    rrule nvarchar(255) NULL,
    uid uniqueidentifier NULL,
    sequence smallint NULL,
    tm_add datetime2 NULL,
    tm_update datetime2 NULL
)
GO

CREATE VIEW [DeptEvents].[vw_events] AS
SELECT e.*, c.descr AS cate_descr, sc.descr AS sub_descr, c.sort_index AS cate_sort_index,
    sc.sort_index AS sub_sort_index, CAST(NULL AS int) AS photo_id
FROM [DeptEvents].[events] AS e
LEFT JOIN [DeptEvents].[sub_categories] AS sc ON sc.sub_category_id = e.sub_category_id
LEFT JOIN [DeptEvents].[categories] AS c ON c.category_id = sc.category_id
GO
