CREATE TABLE tblLocations (
    company nvarchar(100) NOT NULL,
    deviceid nvarchar(100) NOT NULL,
    username nvarchar(100),
    lat float,
    lng float,
    gpstime datetime,
    lastcomsreceived datetime,
    mobileappver nvarchar(50)
);

CREATE TABLE tblMetrics (
    company nvarchar(100) NOT NULL,
    deviceid nvarchar(100) NOT NULL,
    username nvarchar(100),
    feature nvarchar(100),
    capcount int,
    captureddate datetime
);

CREATE TABLE tblCompany (
    company nvarchar(100) NOT NULL,
    emaillist nvarchar(1000)
);
