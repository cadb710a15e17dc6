-- The logging database's tables, as QueryBuilder writes them. Load it into the database named
-- by the dbname setting: mysql -u<user> -p<password> <dbname> < schema.sql
CREATE TABLE measured12vsupply (Action VARCHAR(64), NewValue TEXT, ShotsCounts VARCHAR(32), LogDateTime DATETIME, MachineId VARCHAR(64), SWVersion VARCHAR(64), User VARCHAR(255));
CREATE TABLE measuredcavitypressure LIKE measured12vsupply;
CREATE TABLE measuredlasertemperature LIKE measured12vsupply;
CREATE TABLE measuredthyratronvoltage LIKE measured12vsupply;
CREATE TABLE measuredhighvoltage LIKE measured12vsupply;
CREATE TABLE laserguievents LIKE measured12vsupply;
CREATE TABLE partialgasreplacement LIKE measured12vsupply;
CREATE TABLE measuredenergy (Action VARCHAR(64), NewValue TEXT, ShotsCounts VARCHAR(32), PgrCount VARCHAR(32), HighVoltage VARCHAR(32), LogDateTime DATETIME, MachineId VARCHAR(64), SWVersion VARCHAR(64), User VARCHAR(255));
CREATE TABLE measuredenergyautodetail (NewValue TEXT, LogDateTime DATETIME);
CREATE TABLE uidmachine (TotalPulseCount VARCHAR(32));
INSERT INTO uidmachine (TotalPulseCount) VALUES ('0');
