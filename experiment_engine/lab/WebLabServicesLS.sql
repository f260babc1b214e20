-- The lab's database WebLabServicesLS, read and written by the experiment engine and the lab server.
-- Load into an empty database: psql -d WebLabServicesLS -v routine_url=PATH -f WebLabServicesLS.sql
-- (PATH: where FrequencyResponse.xml, the lab's experiment routine, lies).

CREATE TABLE LSSystemConfig (
    SetupID varchar(10) PRIMARY KEY,
    HP3562A_BusAddr varchar(20) NOT NULL,
    VISA_Name varchar(100) NOT NULL,
    HP3562A_present boolean NOT NULL,
    exp_eng_is_active boolean NOT NULL);
INSERT INTO LSSystemConfig VALUES ('1', '17', 'GPIB0::17::INSTR', true, false);

CREATE TABLE Labs (LabName varchar(100) PRIMARY KEY, LabURL text NOT NULL, IsDefault boolean NOT NULL);
INSERT INTO Labs VALUES ('6.302 Frequency Response', :'routine_url', true);

CREATE TABLE Classes (ClassID int PRIMARY KEY, ClassName varchar(100) NOT NULL);
CREATE TABLE Brokers (BrokerID int PRIMARY KEY, BrokerName varchar(100) NOT NULL UNIQUE);
CREATE TABLE Groups (GroupID int PRIMARY KEY, BrokerID int NOT NULL REFERENCES Brokers, GroupName varchar(100) NOT NULL);
CREATE TABLE GroupClasses (GroupID int NOT NULL REFERENCES Groups, ClassID int NOT NULL REFERENCES Classes);
CREATE TABLE BrokerClasses (BrokerID int NOT NULL REFERENCES Brokers, ClassID int NOT NULL REFERENCES Classes);
INSERT INTO Classes VALUES (1, '6.302 students'), (2, 'guests');
INSERT INTO Brokers VALUES (1, 'ServiceBroker');
INSERT INTO Groups VALUES (1, 1, 'Students');
INSERT INTO GroupClasses VALUES (1, 1);
INSERT INTO BrokerClasses VALUES (1, 2);

-- status: 1 waiting, 2 loaded (running), 3 done, 4 done with error, 5 cancelled
CREATE TABLE JobQueue (
    expID int PRIMARY KEY,
    exp text NOT NULL,
    groups varchar(100) NOT NULL,
    provider_id int NOT NULL,
    status int NOT NULL DEFAULT 1,
    submitted timestamp NOT NULL DEFAULT clock_timestamp(),
    started timestamp,
    finished timestamp,
    labConfiguration text,
    expResult text,
    errorMsg text,
    errorBit int);

CREATE FUNCTION qm_RecoverJobs() RETURNS void LANGUAGE sql AS
    $$ UPDATE JobQueue SET status = 1 WHERE status = 2 $$;

CREATE FUNCTION qm_CheckQueue() RETURNS text LANGUAGE sql AS
    $$ SELECT CASE WHEN EXISTS (SELECT 1 FROM JobQueue WHERE status = 1) THEN 'TRUE' ELSE 'FALSE' END $$;

CREATE FUNCTION qm_LoadJob() RETURNS TABLE (expID int, exp text, groups varchar, provider_id int) LANGUAGE sql AS $$
    UPDATE JobQueue q SET status = 2, started = clock_timestamp()
    WHERE q.expID = (SELECT w.expID FROM JobQueue w WHERE w.status = 1 ORDER BY w.submitted, w.expID LIMIT 1)
    RETURNING q.expID, q.exp, q.groups, q.provider_id $$;

CREATE FUNCTION qm_LogConfigAtExec(p_expID text, p_labConfiguration text) RETURNS void LANGUAGE sql AS
    $$ UPDATE JobQueue SET labConfiguration = p_labConfiguration WHERE expID = p_expID::int $$;

CREATE FUNCTION qm_FinishJob(p_expID text, p_expResult text, p_errorMsg text, p_errorBit text) RETURNS void LANGUAGE sql AS $$
    UPDATE JobQueue SET expResult = p_expResult, errorMsg = p_errorMsg, errorBit = p_errorBit::int,
        status = CASE p_errorBit WHEN '0' THEN 3 ELSE 4 END, finished = clock_timestamp()
    WHERE expID = p_expID::int $$;

CREATE FUNCTION rpm_GetDefaultLabName() RETURNS varchar LANGUAGE sql AS
    $$ SELECT LabName FROM Labs WHERE IsDefault LIMIT 1 $$;

CREATE FUNCTION rpm_GetLabURL(p_labName text) RETURNS text LANGUAGE sql AS
    $$ SELECT LabURL FROM Labs WHERE LabName = p_labName $$;

CREATE FUNCTION rpm_GetGroupID(p_brokerID int, p_groupName text) RETURNS int LANGUAGE sql AS
    $$ SELECT COALESCE((SELECT GroupID FROM Groups WHERE BrokerID = p_brokerID AND GroupName = p_groupName), 0) $$;

CREATE FUNCTION rpm_GroupIsMemberOf(p_groupID int) RETURNS TABLE (ClassID int) LANGUAGE sql AS
    $$ SELECT g.ClassID FROM GroupClasses g WHERE g.GroupID = p_groupID $$;

CREATE FUNCTION rpm_BrokerIsMemberOf(p_brokerID int) RETURNS TABLE (ClassID int) LANGUAGE sql AS
    $$ SELECT b.ClassID FROM BrokerClasses b WHERE b.BrokerID = p_brokerID $$;
