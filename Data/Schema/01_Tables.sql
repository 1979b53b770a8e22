-- Tables that raw SQL in src/ names but no persistent class maps. Run after the tables of the
-- persistent classes exist; safe to run again.

-- Alert groups and types of the maintenance lists (RelatedRecordsPresenter reads them by key).
CREATE TABLE IF NOT EXISTS alertgroup (
  alertgroupguid uuid PRIMARY KEY,
  alertgroup text,
  inactive integer NOT NULL DEFAULT 0);

CREATE TABLE IF NOT EXISTS alerttype (
  alerttypeguid uuid PRIMARY KEY,
  alertgroupguid uuid,
  alerttype text,
  inactive integer NOT NULL DEFAULT 0);

-- Resources lent to clients (RelatedRecordsPresenter: ClientGUID, ResourceDueDate by ResourceGUID).
CREATE TABLE IF NOT EXISTS clientresources (
  clientresourceguid uuid PRIMARY KEY,
  clientguid uuid,
  resourceguid uuid,
  resourceduedate timestamp);

-- Healthcare Identifiers service log and errors (HIServiceAuditReportPresenter joins Client on
-- ClientGUID and Users on Operator; both reports filter and sort on Timestamp).
CREATE TABLE IF NOT EXISTS hiserviceauditlog (
  hiserviceauditlogid serial PRIMARY KEY,
  "timestamp" timestamp NOT NULL DEFAULT localtimestamp,
  operator integer,
  clientguid uuid,
  service text,
  ihinumber text,
  result text);

CREATE TABLE IF NOT EXISTS hiserviceerrorlog (
  hiserviceerrorlogid serial PRIMARY KEY,
  "timestamp" timestamp NOT NULL DEFAULT localtimestamp,
  operator integer,
  clientguid uuid,
  service text,
  errorcode text,
  errormessage text);

-- The changed fields of an Audit row (ClientNewPresenter deletes them by Audit = Audit.AuditID;
-- vwAudit lists them).
CREATE TABLE IF NOT EXISTS modificationinfo (
  modificationinfoid serial PRIMARY KEY,
  audit integer,
  propertyname text,
  oldvalue text,
  newvalue text);
