-- 022 MusicLine: a small table set of one artist, one album and its cuts (lengths in whole seconds), which the
-- MusicLine example (examples/MusicLine.Example) reads through its data store.
CREATE TABLE IF NOT EXISTS MusicLine_Artist (ArtistId INT PRIMARY KEY, Name VARCHAR(50) NOT NULL);
CREATE TABLE IF NOT EXISTS MusicLine_Album (AlbumId INT PRIMARY KEY, ArtistId INT NOT NULL, Title VARCHAR(50) NOT NULL, LengthInSeconds INT NOT NULL);
CREATE TABLE IF NOT EXISTS MusicLine_Cut (AlbumId INT NOT NULL, CutNumber INT NOT NULL, Title VARCHAR(50) NOT NULL, LengthInSeconds INT NOT NULL, PRIMARY KEY (AlbumId, CutNumber));
INSERT INTO MusicLine_Artist VALUES (1, 'The Quiet Hours');
INSERT INTO MusicLine_Album VALUES (10, 1, 'First Light', 455);
INSERT INTO MusicLine_Cut VALUES (10, 1, 'Opening', 245), (10, 2, 'Morning Road', 210);
