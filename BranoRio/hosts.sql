-- Schema of the hosts database hosts.mdb that the ads suppressor reads, with a few ad servers.
-- The program creates the database from this script when the file is missing.
CREATE TABLE Hosts (
    HostName TEXT(255) NOT NULL PRIMARY KEY
);
INSERT INTO Hosts (HostName) VALUES ('ad.doubleclick.net');
INSERT INTO Hosts (HostName) VALUES ('googleads.g.doubleclick.net');
INSERT INTO Hosts (HostName) VALUES ('pagead2.googlesyndication.com');
INSERT INTO Hosts (HostName) VALUES ('adservice.google.com');
INSERT INTO Hosts (HostName) VALUES ('ads.yahoo.com');
