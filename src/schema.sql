CREATE TABLE SiteLocations (SiteID serial PRIMARY KEY, SiteLocation text NOT NULL);
CREATE TABLE HostTypes (HostTypeID serial PRIMARY KEY, HostType text NOT NULL);
CREATE TABLE OperatingSystems (HostTypeID int NOT NULL REFERENCES HostTypes, OperatingSystem text NOT NULL);
CREATE TABLE Hosts (
    HostID serial PRIMARY KEY,
    HostName text NOT NULL,
    HostType text NOT NULL,
    OperatingSystem text NOT NULL,
    DatabaseServerType text NOT NULL DEFAULT '',
    SiteID int NOT NULL DEFAULT 0,
    Unmanaged boolean NOT NULL DEFAULT false,
    RemoteConnectionPortNumber int NOT NULL DEFAULT 22,
    Notes text NOT NULL DEFAULT '',
    HeartbeatStatus text NOT NULL DEFAULT '',
    HeartbeatSuccess timestamp,
    DailyPollSchedule text NOT NULL DEFAULT ''
);
CREATE TABLE Passwords (PasswordID serial PRIMARY KEY, Title text NOT NULL, HostName text NOT NULL);
CREATE TABLE FeaturePermissions (UserID text NOT NULL, Feature text NOT NULL);
CREATE TABLE GridSettings (
    UserID text NOT NULL,
    GridName text NOT NULL,
    ScreenResolution text NOT NULL,
    AllowPaging boolean NOT NULL,
    PageSize int NOT NULL,
    PRIMARY KEY (UserID, GridName, ScreenResolution)
);

INSERT INTO HostTypes (HostTypeID, HostType) VALUES (1, 'Windows'), (2, 'Linux'), (3, 'Virtual Host');
INSERT INTO OperatingSystems (HostTypeID, OperatingSystem) VALUES
    (1, 'Windows Server 2019'), (1, 'Windows Server 2022'), (2, 'Debian'), (2, 'Ubuntu'), (3, 'Windows Server 2022'), (3, 'Debian');
SELECT setval('hosttypes_hosttypeid_seq', 3);
INSERT INTO FeaturePermissions (UserID, Feature) VALUES ('admin', 'Host Permissions');
