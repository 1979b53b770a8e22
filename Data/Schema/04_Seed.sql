-- Rows the code expects to exist. Each is inserted only when missing, so this can run again.

-- InvoiceStatus: GeneralLedger.InvoiceStatus values. The transaction reports join on ID and leave out
-- the names 'Deleted' and 'Voided'; balances leave out 5 and 6 (InvoiceStatus.Unpaid 1, Partial 2,
-- Paid/Finalised 3, Deleted 5; InvoiceStatusType.QuoteIssued 4, VoidedInvoice 5, VoidedByUser 6).
INSERT INTO invoicestatus (id, status, enabled)
SELECT v.id, v.status, 1
FROM (VALUES (1, 'Unpaid'), (2, 'Partial'), (3, 'Paid'), (4, 'Quote'), (5, 'Deleted'), (6, 'Voided')) AS v (id, status)
WHERE NOT EXISTS (SELECT 1 FROM invoicestatus s WHERE s.id = v.id);

-- ContactTypes: the fixed IDs the code uses (1 phone call, 2 e-mail, 3 SMS, 4 letter/document,
-- 6 SMS confirmation).
INSERT INTO contacttypes (contacttypeid, contacttype)
SELECT v.id, v.name
FROM (VALUES (1, 'Phone Call'), (2, 'Email'), (3, 'SMS'), (4, 'Letter'), (6, 'SMS Confirmation')) AS v (id, name)
WHERE NOT EXISTS (SELECT 1 FROM contacttypes c WHERE c.contacttypeid = v.id);

-- PaymentTypes: the HealthPoint (health fund claim) payment type that InvoicePresenter and
-- PaymentPresenter name by its key.
INSERT INTO paymenttypes (paymenttypeguid, paymenttype, enabled, refundable)
SELECT uuid '11111111-1111-1111-1111-111111111112', 'HealthPoint', 1, 0
WHERE NOT EXISTS (SELECT 1 FROM paymenttypes WHERE paymenttypeguid = '11111111-1111-1111-1111-111111111112');

-- TemplateVariables: the tokens MessageTransformer replaces in reminder messages; for [Location],
-- [LocationPhone] and [LocationReturnEmail], DatabaseField names the Locations member read.
INSERT INTO templatevariables (templatevariableguid, templatevariable, databasefield)
SELECT gen_random_uuid(), v.token, v.field
FROM (VALUES ('[ClientFullName]', 'ClientFirstLastName'), ('[ClientFirstName]', 'FirstName'),
             ('[Date]', 'AppointmentDate'), ('[DayOfWeek]', 'AppointmentDate'), ('[Time]', 'AppointmentStartTime'),
             ('[Location]', 'Location'), ('[LocationPhone]', 'LocationPhone'), ('[LocationReturnEmail]', 'LocationEmail'),
             ('[LocationAddress]', 'LocationAddressLine1'), ('[LocationSuburb]', 'Suburb'),
             ('[UserFullName]', 'UserFirstLastName'), ('[PractitionerFullName]', 'UserFirstLastName')) AS v (token, field)
WHERE NOT EXISTS (SELECT 1 FROM templatevariables t WHERE t.templatevariable = v.token);
