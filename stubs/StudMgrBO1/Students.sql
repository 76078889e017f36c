-- Data of the stand-in for the remote StudMgrBO1 server: the Students table its SQL runs on.
CREATE TABLE Students (Id INTEGER PRIMARY KEY, Name TEXT NOT NULL, Course TEXT NOT NULL, Year INTEGER NOT NULL);
INSERT INTO Students (Id, Name, Course, Year) VALUES
    (1, 'Ada Lovelace', 'Mathematics', 2),
    (2, 'Alan Turing', 'Computer Science', 3),
    (3, 'Grace Hopper', 'Computer Science', 1),
    (4, 'Edsger Dijkstra', 'Physics', 2),
    (5, 'Barbara Liskov', 'Mathematics', 1);
