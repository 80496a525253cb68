-- The PQView database: the tables and columns the data layer (PQView3Connection, PQDMLib) reads.
-- Dates are UTC. The samples columns hold the records decoded by PQDMLib.EventTrendRecord and
-- PQDMLib.SteadyStateRecord (layout in 002_PQView/src/PQView/PQDMLib/SampleRecords.cs).

CREATE TABLE Info (version INT, description NVARCHAR(255), sourceCount INT, siteCount INT, eventCount INT,
    eventWhenStart DATETIME, eventWhenEnd DATETIME, steadyStateCount INT, steadyStateWhenStart DATETIME, steadyStateWhenEnd DATETIME);

CREATE TABLE Source (id INT PRIMARY KEY, name NVARCHAR(255), specification NVARCHAR(255), rank INT);
CREATE TABLE Site (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT,
    uctOffset FLOAT, dst BIT, connectionTypeID SMALLINT, nominalBaseV FLOAT, nominalFundFreq FLOAT);
CREATE TABLE SiteSource (id INT PRIMARY KEY, siteID INT, sourceID INT);
CREATE TABLE Channel (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT);

CREATE TABLE SiteProperty (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT, defaultValueText NVARCHAR(255));
CREATE TABLE SourceProperty (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT, defaultValueText NVARCHAR(255));
CREATE TABLE ChannelProperty (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT, defaultValueText NVARCHAR(255));
CREATE TABLE EventProperty (id INT PRIMARY KEY, name NVARCHAR(255), description NVARCHAR(255), rank INT, parentID INT, defaultValueText NVARCHAR(255));
CREATE TABLE SitePropertyValue (siteID INT, sitePropertyID INT, whenStart DATETIME, whenEnd DATETIME,
    valueNumber FLOAT, valueText NVARCHAR(MAX), valueObject VARBINARY(MAX));
CREATE TABLE SourcePropertyValue (sourceID INT, sourcePropertyID INT, whenStart DATETIME, whenEnd DATETIME,
    valueNumber FLOAT, valueText NVARCHAR(MAX), valueObject VARBINARY(MAX));
CREATE TABLE ChannelPropertyValue (channelID INT, channelPropertyID INT, valueNumber FLOAT, valueText NVARCHAR(MAX), valueObject VARBINARY(MAX));
CREATE TABLE EventPropertyValue (eventID INT, eventPropertyID INT, valueNumber FLOAT, valueText NVARCHAR(MAX), valueObject VARBINARY(MAX));

CREATE TABLE Event (id INT PRIMARY KEY, siteSourceID INT, whenStart DATETIME, startTime FLOAT, baseV FLOAT, fundFreq FLOAT,
    gps BIT, cycleNumber INT, bSpurious BIT, bLoadInterruption BIT, bRMSVariation BIT, bInterruption BIT,
    b1 BIT, b2 BIT, b3 BIT, sourceSARFI INT, systemEventID INT);
CREATE TABLE EventTrend (eventID INT, channelID INT, startTime FLOAT, status INT, numberSamples INT, samplePeriod FLOAT, samples VARBINARY(MAX));
CREATE TABLE EventTrigger (eventID INT, channelID INT, startTime FLOAT);
CREATE TABLE RMSVariation (eventID INT, channelID INT, startTime FLOAT, status INT, duration FLOAT,
    minimum FLOAT, maximum FLOAT, average FLOAT, area FLOAT);
CREATE TABLE TransientType (id INT PRIMARY KEY, name NVARCHAR(255));
CREATE TABLE Transient (eventID INT, channelID INT, startTime FLOAT, status INT, transientTypeID INT, riseTime FLOAT,
    duration FLOAT, principalFreq FLOAT, posPkMag FLOAT, negPkMag FLOAT, fPosPkMag FLOAT, fNegPkMag FLOAT,
    area FLOAT, area2 FLOAT, minimum FLOAT, maximum FLOAT, average FLOAT);

CREATE TABLE Fault (eventID INT, faultIndex INT, faultType NVARCHAR(50), faultTime FLOAT, faultDuration FLOAT,
    estimatedXTF FLOAT, actualXTF FLOAT, actualLineName NVARCHAR(255), actualNodeName NVARCHAR(255), actualNodeX FLOAT, actualNodeY FLOAT,
    whenLocal DATETIME, whenLocalFormat NVARCHAR(50),
    Va FLOAT, VaAng FLOAT, Vb FLOAT, VbAng FLOAT, Vc FLOAT, VcAng FLOAT, Vab FLOAT, VabAng FLOAT, Vbc FLOAT, VbcAng FLOAT, Vca FLOAT, VcaAng FLOAT,
    Ia FLOAT, IaAng FLOAT, Ib FLOAT, IbAng FLOAT, Ic FLOAT, IcAng FLOAT, I0 FLOAT, i0Ang FLOAT, k1 FLOAT, Vthd FLOAT, Ithd FLOAT,
    rmsDuration FLOAT, I2t FLOAT, Nt FLOAT, DeltaP FLOAT, SecondFaultEventID INT);
CREATE TABLE Impedance (line NVARCHAR(255), section NVARCHAR(255), distance FLOAT, phaseCode INT, node1 INT, node2 INT,
    locationX1 FLOAT, locationY1 FLOAT, locationX2 FLOAT, locationY2 FLOAT,
    R1 FLOAT, X1 FLOAT, R0 FLOAT, X0 FLOAT, R1_Cmltv FLOAT, X1_Cmltv FLOAT, R0_Cmltv FLOAT, X0_Cmltv FLOAT);

CREATE TABLE SteadyState (siteSourceID INT, channelID INT, whenStart DATETIME, startTime FLOAT, whenEnd DATETIME, endTime FLOAT,
    numberSamples INT, samples VARBINARY(MAX));
CREATE TABLE SourcePoint (siteID INT, channelID INT, sourceID INT, pointName NVARCHAR(255), formatID INT, harmonic FLOAT, scale FLOAT, offset FLOAT);

CREATE TABLE SystemEvent (systemEventID INT PRIMARY KEY, [when] DATETIME, causeCodeID INT, weatherCodeID INT, isoDeviceID INT,
    equipCodeID INT, sourceCodeID INT, impactProvider FLOAT, impactUser FLOAT, equipID INT, lineID INT,
    relatedDatabaseID INT, causeSpecific NVARCHAR(255));
CREATE TABLE SystemEventCauseCode (causeCodeID INT PRIMARY KEY, causeCode NVARCHAR(255));
CREATE TABLE SystemEventWeatherCode (weatherCodeID INT PRIMARY KEY, weatherCode NVARCHAR(255));
CREATE TABLE SystemEventIsoDeviceCode (isoDeviceID INT PRIMARY KEY, isoDeviceCode NVARCHAR(255));
CREATE TABLE SystemEventEquipCode (equipCodeID INT PRIMARY KEY, equipCode NVARCHAR(255));
CREATE TABLE SystemEventEquip (equipID INT PRIMARY KEY, equipName NVARCHAR(255));
CREATE TABLE SystemEventLine (lineID INT PRIMARY KEY, lineName NVARCHAR(255));
CREATE TABLE SystemEventSourceCode (sourceCodeID INT PRIMARY KEY, sourceCode NVARCHAR(255));

-- The version CheckDatabaseVersion compares with (3.20.0.0).
INSERT INTO Info (version, description, sourceCount, siteCount, eventCount, steadyStateCount) VALUES (3200000, 'PQView database', 0, 0, 0, 0);
