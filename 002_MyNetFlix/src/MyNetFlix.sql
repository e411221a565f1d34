-- The plug-in's database, created when its file is missing: trailers by title, and the titles
-- watched, by title ref.
CREATE TABLE trailers (title TEXT PRIMARY KEY, url TEXT NOT NULL);
CREATE TABLE watched (titleRef TEXT PRIMARY KEY);
