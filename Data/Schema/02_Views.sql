-- Views that raw SQL in src/ reads. Written in PostgreSQL; safe to run again.

-- vwOutstandingBalance: one row per client whose balance is not zero.
-- Columns: ClientGUID uuid, Outstanding numeric (invoices - payments + refunds, statuses 5 and 6 left
-- out, rounded to cents). Read with GetObjectsFromQuery(Of vwOutstandingBalance), by position.
DROP VIEW IF EXISTS vwoutstandingbalance;
CREATE VIEW vwoutstandingbalance AS
SELECT clientguid,
       round(sum(CASE gltransactiontypeid WHEN 2 THEN glamount WHEN 1 THEN -glamount WHEN 3 THEN glamount END), 2) AS outstanding
FROM generalledger
WHERE gltransactiontypeid IN (1, 2, 3) AND invoicestatus <> 5 AND invoicestatus <> 6
GROUP BY clientguid
HAVING round(sum(CASE gltransactiontypeid WHEN 2 THEN glamount WHEN 1 THEN -glamount WHEN 3 THEN glamount END), 2) <> 0;

-- vwAudit: audit rows with their changed fields, one row per field (or one row when none).
-- Columns, in the order AuditLogPresenter loads them: AuditID, UserID, AuditDate, Action,
-- AuditedRecord, RecordKey, PropertyName, OldValue, NewValue, ClientFirstLastName.
DROP VIEW IF EXISTS vwaudit;
CREATE VIEW vwaudit AS
SELECT a.auditid, a.userid, a.auditdate, a.action, a.auditedrecord, a.recordkey,
       m.propertyname, m.oldvalue, m.newvalue,
       c.firstname + ' ' + c.lastname AS clientfirstlastname
FROM audit a
LEFT JOIN modificationinfo m ON m.audit = a.auditid
LEFT JOIN client c ON c.clientguid = a.client;

-- vwPrimaryPractitioner: the primary practitioner of each client (ClientAccess.PrimaryPractitioner = 1).
-- Columns: ClientGUID uuid, UserID integer, UserName text ("First Last"). One row per client.
DROP VIEW IF EXISTS vwprimarypractitioner;
CREATE VIEW vwprimarypractitioner AS
SELECT DISTINCT ON (ca.clientguid) ca.clientguid, u.userid, u.userfirstname + ' ' + u.userlastname AS username
FROM clientaccess ca
JOIN users u ON u.userid = ca.userid
WHERE ca.primarypractitioner = 1
ORDER BY ca.clientguid, u.userid;
