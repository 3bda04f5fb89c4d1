-- Seed of the SQL Server stand-in's "News" catalog (stubs/host.sh loads it into News.db).
CREATE TABLE [Stories] (
    [Reference] INTEGER PRIMARY KEY,
    [GUID] TEXT,
    [Created] TEXT,
    [Title] TEXT,
    [Abstract] TEXT,
    [Body] TEXT,
    [WebBodyShort] TEXT
);
CREATE TABLE [StoryAttachments] (
    [StoryReference] INTEGER,
    [ImageFilename] TEXT,
    [position] INTEGER
);
INSERT INTO [Stories] VALUES (42, '6f1c2b7e-3d4a-4e0b-9a51-2c8d7e6f5a40', '2026-12-16 07:30:00',
    'Storm & floods close <Main Street>', 'Heavy rain closed the town centre overnight.',
    'Council crews worked through the night as the river rose "above its banks".',
    'Main Street is closed after overnight flooding.');
INSERT INTO [Stories] VALUES (43, '9b2e4d10-7c6f-4a3b-8e21-5f0a1d2c3b43', '2026-12-16 08:00:00',
    'Match postponed', 'The weekend fixture is off.', '', 'The weekend fixture is off.');
INSERT INTO [Stories] VALUES (44, 'c4d5e6f7-0a1b-4c2d-8e3f-4a5b6c7d8e44', '2026-12-16 09:00:00',
    'Bypass reopens', 'The bypass reopened at noon.', 'Traffic is moving again after the repairs.',
    'The bypass reopened at noon.');
INSERT INTO [StoryAttachments] VALUES (42, 'second.png', 2);
INSERT INTO [StoryAttachments] VALUES (42, 'photo.png', 1);
