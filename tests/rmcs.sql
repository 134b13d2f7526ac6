CREATE TABLE Member (MemberId INT, MemberName VARCHAR(50));
INSERT INTO Member VALUES (1, 'RMCS member');
