-- The stored procedures src/ calls, as PostgreSQL functions returning the columns their callers read.
-- T-SQL "EXEC sp_x a, b" reaches them as "SELECT * FROM sp_x(a, b)" (SqlServerStandIn.TSql.Rewrite);
-- Session.GetObjectsFromSproc calls them with its parameters in order. Each family returns a row type
-- whose column names are quoted, so DataTables built from the reader get them in the case written.
-- Date parameters are timestamps; an end date is exclusive unless said otherwise. Safe to run again.

-- ---------------------------------------------------------------------------------------------
-- sp_AppointmentsNotInvoicedAll(), sp_AppointmentsNotInvoicedByUser(UserID), sp_AppointmentsNotInvoicedByClient(ClientGUID)
-- Appointments up to today that were kept (not cancelled, not meetings: AppointmentTypeID <> 2) and
-- are not invoiced (AppointmentInvoiced = 0 and no item of an invoice that is not deleted or voided).
-- ByUser: that practitioner's; ByClient: that client's. Read by Session.GetObjectsFromSproc into
-- AppointmentsNotInvoiced, by position: AppointmentGUID, ClientGUID, ClientFirstLastName,
-- AppointmentDate, AppointmentStartTime, PractitionerID.
DROP TYPE IF EXISTS appointmentnotinvoicedrow CASCADE;
CREATE TYPE appointmentnotinvoicedrow AS (
  "AppointmentGUID" uuid, "ClientGUID" uuid, "ClientFirstLastName" text, "AppointmentDate" timestamp,
  "AppointmentStartTime" timestamp, "PractitionerID" integer);

CREATE FUNCTION sp_appointmentsnotinvoicedfor(p_userid integer, p_clientguid uuid)
RETURNS SETOF appointmentnotinvoicedrow LANGUAGE sql STABLE AS $$
  SELECT a.appointmentguid, a.clientguid, c.firstname + ' ' + c.lastname, a.appointmentdate, a.appointmentstarttime, a.practitionerid
  FROM appointments a
  JOIN client c ON c.clientguid = a.clientguid
  WHERE a.appointmentcancelled = 0 AND a.appointmenttypeid <> 2 AND a.appointmentinvoiced = 0
    AND a.appointmentdate < current_date + 1
    AND NOT EXISTS (SELECT 1 FROM invoicesitems ii JOIN generalledger gl ON gl.glguid = ii.glguid
                    WHERE ii.invoiceitemappointmentguid = a.appointmentguid AND gl.gltransactiontypeid = 2
                      AND gl.invoicestatus <> 5 AND gl.invoicestatus <> 6)
    AND (p_userid IS NULL OR a.practitionerid = p_userid)
    AND (p_clientguid IS NULL OR a.clientguid = p_clientguid)
  ORDER BY a.appointmentdate, a.appointmentstarttime
$$;
CREATE FUNCTION sp_appointmentsnotinvoicedall()
RETURNS SETOF appointmentnotinvoicedrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_appointmentsnotinvoicedfor(NULL, NULL) $$;
CREATE FUNCTION sp_appointmentsnotinvoicedbyuser(p_userid integer)
RETURNS SETOF appointmentnotinvoicedrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_appointmentsnotinvoicedfor(p_userid, NULL) $$;
CREATE FUNCTION sp_appointmentsnotinvoicedbyclient(p_clientguid uuid)
RETURNS SETOF appointmentnotinvoicedrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_appointmentsnotinvoicedfor(NULL, p_clientguid) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_ClientTransactions(ClientGUID), sp_ClientTransactionsIncDeletedVoided(ClientGUID)
-- The client's ledger rows of every type (payments 1, invoices 2, refunds 3, credits 4, quotes 5) in
-- date order; without IncDeletedVoided, statuses 5 (deleted) and 6 (voided) are left out. Read by
-- Session.GetObjectsFromSproc into Transactions, by position: GLGUID, GLID, GLTransactionTypeID,
-- GLTransactionDateTime, GLAmount, InvoiceStatus.
DROP TYPE IF EXISTS clienttransactionrow CASCADE;
CREATE TYPE clienttransactionrow AS (
  "GLGUID" uuid, "GLID" integer, "GLTransactionTypeID" integer, "GLTransactionDateTime" timestamp,
  "GLAmount" numeric, "InvoiceStatus" integer);

CREATE FUNCTION sp_clienttransactionsfor(p_clientguid uuid, p_deletedvoided boolean)
RETURNS SETOF clienttransactionrow LANGUAGE sql STABLE AS $$
  SELECT gl.glguid, gl.glid, gl.gltransactiontypeid, gl.gltransactiondatetime, gl.glamount, gl.invoicestatus
  FROM generalledger gl
  WHERE gl.clientguid = p_clientguid AND (p_deletedvoided OR (gl.invoicestatus <> 5 AND gl.invoicestatus <> 6))
  ORDER BY gl.gltransactiondatetime, gl.glid
$$;
CREATE FUNCTION sp_clienttransactions(p_clientguid uuid)
RETURNS SETOF clienttransactionrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clienttransactionsfor(p_clientguid, false) $$;
CREATE FUNCTION sp_clienttransactionsincdeletedvoided(p_clientguid uuid)
RETURNS SETOF clienttransactionrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clienttransactionsfor(p_clientguid, true) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_BankingReportAll(StartDate, EndDate), sp_BankingReportByUser(StartDate, EndDate, UserID),
-- sp_BankingReportBankedAll(StartDate, EndDate, Banked), sp_BankingReportBankedByUser(StartDate, EndDate, Banked, UserID)
-- Payments (type 1, statuses 5 and 6 left out) dated in [StartDate, EndDate). Banked: 0 = not banked,
-- 1 = banked. ByUser: payments of that practitioner (GLPractitionerID).
-- Columns: GLGUID, GLID, GLTransactionDateTime, ClientGUID, FriendlyClientID, FirstName, LastName,
-- GLAmount, GLPaymentTypeGUID, PaymentType, GLLocationID, GLPractitionerID, GLPaymentBanked,
-- GLPaymentBankedDate, ChequeNumber, GLTransactionNotes. (BankingReportPresenter adds InvoiceID and
-- InvoicePractitionerID itself.)
DROP TYPE IF EXISTS bankingreportrow CASCADE;
CREATE TYPE bankingreportrow AS (
  "GLGUID" uuid, "GLID" integer, "GLTransactionDateTime" timestamp, "ClientGUID" uuid, "FriendlyClientID" text,
  "FirstName" text, "LastName" text, "GLAmount" numeric, "GLPaymentTypeGUID" uuid, "PaymentType" text,
  "GLLocationID" integer, "GLPractitionerID" integer, "GLPaymentBanked" integer, "GLPaymentBankedDate" timestamp,
  "ChequeNumber" text, "GLTransactionNotes" text);

CREATE FUNCTION sp_bankingreport(p_start timestamp, p_end timestamp, p_banked integer, p_userid integer)
RETURNS SETOF bankingreportrow LANGUAGE sql STABLE AS $$
  SELECT gl.glguid, gl.glid, gl.gltransactiondatetime, gl.clientguid, c.friendlyclientid, c.firstname, c.lastname,
         gl.glamount, gl.glpaymenttypeguid, pt.paymenttype, gl.gllocationid, gl.glpractitionerid,
         gl.glpaymentbanked, gl.glpaymentbankeddate, gl.chequenumber, gl.gltransactionnotes
  FROM generalledger gl
  LEFT JOIN client c ON c.clientguid = gl.clientguid
  LEFT JOIN paymenttypes pt ON pt.paymenttypeguid = gl.glpaymenttypeguid
  WHERE gl.gltransactiontypeid = 1 AND gl.invoicestatus <> 5 AND gl.invoicestatus <> 6
    AND gl.gltransactiondatetime >= p_start AND gl.gltransactiondatetime < p_end
    AND (p_banked IS NULL OR gl.glpaymentbanked = p_banked)
    AND (p_userid IS NULL OR gl.glpractitionerid = p_userid)
  ORDER BY gl.gltransactiondatetime, gl.glid
$$;
CREATE FUNCTION sp_bankingreportall(p_start timestamp, p_end timestamp)
RETURNS SETOF bankingreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_bankingreport(p_start, p_end, NULL, NULL) $$;
CREATE FUNCTION sp_bankingreportbyuser(p_start timestamp, p_end timestamp, p_userid integer)
RETURNS SETOF bankingreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_bankingreport(p_start, p_end, NULL, p_userid) $$;
CREATE FUNCTION sp_bankingreportbankedall(p_start timestamp, p_end timestamp, p_banked integer)
RETURNS SETOF bankingreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_bankingreport(p_start, p_end, p_banked, NULL) $$;
CREATE FUNCTION sp_bankingreportbankedbyuser(p_start timestamp, p_end timestamp, p_banked integer, p_userid integer)
RETURNS SETOF bankingreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_bankingreport(p_start, p_end, p_banked, p_userid) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_ClientBirthdays(StartDate, EndDate), sp_ClientBirthdaysByUser(StartDate, EndDate, UserID)
-- Clients (entry type 1, not deceased) whose birthday falls between StartDate and EndDate, both
-- included, in birthday order (an unset DateOfBirth, null or 0001-01-01, has none). ByUser: clients the user may see (ClientAccess Demographics > 0).
-- Columns: ClientGUID, FriendlyClientID, FirstName, LastName, PreferredName, DateOfBirth, Birthday
-- (the birthday in the range). (ClientBirthdaysPresenter adds ClientAge and ClientFirstLastName.)
DROP TYPE IF EXISTS clientbirthdayrow CASCADE;
CREATE TYPE clientbirthdayrow AS (
  "ClientGUID" uuid, "FriendlyClientID" text, "FirstName" text, "LastName" text, "PreferredName" text,
  "DateOfBirth" timestamp, "Birthday" date);

CREATE FUNCTION sp_clientbirthdaysfor(p_start timestamp, p_end timestamp, p_userid integer)
RETURNS SETOF clientbirthdayrow LANGUAGE sql STABLE AS $$
  SELECT x.clientguid, x.friendlyclientid, x.firstname, x.lastname, x.preferredname, x.dateofbirth, x.birthday
  FROM (SELECT c.*,
               CASE WHEN (c.dateofbirth + make_interval(years => (extract(year FROM p_start) - extract(year FROM c.dateofbirth))::integer))::date >= p_start::date
                    THEN (c.dateofbirth + make_interval(years => (extract(year FROM p_start) - extract(year FROM c.dateofbirth))::integer))::date
                    ELSE (c.dateofbirth + make_interval(years => (extract(year FROM p_start) - extract(year FROM c.dateofbirth))::integer + 1))::date
               END AS birthday
        FROM client c
        WHERE c.cliententrytypeid = 1 AND c.deceased = 0 AND c.dateofbirth > timestamp '0001-01-01'
          AND (p_userid IS NULL OR c.clientguid IN (SELECT clientguid FROM clientaccess WHERE userid = p_userid AND demographics > 0))) x
  WHERE x.birthday <= p_end::date
  ORDER BY x.birthday, x.lastname, x.firstname
$$;
CREATE FUNCTION sp_clientbirthdays(p_start timestamp, p_end timestamp)
RETURNS SETOF clientbirthdayrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clientbirthdaysfor(p_start, p_end, NULL) $$;
CREATE FUNCTION sp_clientbirthdaysbyuser(p_start timestamp, p_end timestamp, p_userid integer)
RETURNS SETOF clientbirthdayrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clientbirthdaysfor(p_start, p_end, p_userid) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_ClientSearchAll(SearchText), sp_ClientSearchByUser(SearchText, UserID)
-- Clients (entry type 1) whose name ("First Last", "Last First", preferred name), client ID or a
-- phone number (spaces ignored) contains SearchText, case-insensitive. ByUser: ClientAccess
-- Demographics > 0. Same columns as the other client searches of ClientSearchPresenterNew:
-- ClientGUID, FriendlyClientID, LastName, FirstName, PhoneNo, ReferralOrderNo, ReferralATAPSNo, EAPReferralNumber.
DROP TYPE IF EXISTS clientsearchrow CASCADE;
CREATE TYPE clientsearchrow AS (
  "ClientGUID" uuid, "FriendlyClientID" text, "LastName" text, "FirstName" text, "PhoneNo" text,
  "ReferralOrderNo" text, "ReferralATAPSNo" text, "EAPReferralNumber" text);

CREATE FUNCTION sp_clientsearchfor(p_text text, p_userid integer)
RETURNS SETOF clientsearchrow LANGUAGE sql STABLE AS $$
  SELECT c.clientguid, c.friendlyclientid, c.lastname, c.firstname,
         (SELECT max(replace(p.phoneno, ' ', '')) FROM phone p WHERE p.clientguid = c.clientguid), '', '', ''
  FROM client c
  WHERE c.cliententrytypeid = 1
    AND (coalesce(c.firstname, '') || ' ' || coalesce(c.lastname, '') ILIKE '%' || p_text || '%'
         OR coalesce(c.lastname, '') || ' ' || coalesce(c.firstname, '') ILIKE '%' || p_text || '%'
         OR c.preferredname ILIKE '%' || p_text || '%'
         OR c.friendlyclientid ILIKE '%' || p_text || '%'
         OR EXISTS (SELECT 1 FROM phone p WHERE p.clientguid = c.clientguid
                    AND replace(coalesce(p.phoneno, ''), ' ', '') ILIKE '%' || replace(p_text, ' ', '') || '%'))
    AND (p_userid IS NULL OR c.clientguid IN (SELECT clientguid FROM clientaccess WHERE userid = p_userid AND demographics > 0))
  ORDER BY c.lastname, c.firstname
$$;
CREATE FUNCTION sp_clientsearchall(p_text text)
RETURNS SETOF clientsearchrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clientsearchfor(p_text, NULL) $$;
CREATE FUNCTION sp_clientsearchbyuser(p_text text, p_userid integer)
RETURNS SETOF clientsearchrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_clientsearchfor(p_text, p_userid) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_ItemSalesReport(StartDate, EndDate, ShowDeleted), sp_ItemSalesReportByUser(StartDate, EndDate, UserID, ShowDeleted)
-- The items of invoices (type 2) dated in [StartDate, EndDate); ShowDeleted 0 leaves statuses 5 and 6
-- out. ByUser: invoices of that practitioner (GLPractitionerID).
-- Columns: GLGUID, GLID, GLTransactionDateTime, InvoiceStatus, ClientGUID, FriendlyClientID, FirstName,
-- LastName, GLPractitionerID, GLLocationID, ItemGUID, InvoiceItemCode, InvoiceItemDescription, AccountGUID,
-- InvoiceItemSellPrice, ItemDiscount, ItemGSTAmount, ItemQuantity (amounts never null). (ItemsSalesPresenter
-- adds ClientFirstLastName, ItemNettPrice, ItemTotal, InvoiceItemSellPriceTotal, ItemDiscountTotal and
-- ItemGSTAmountTotal.)
DROP TYPE IF EXISTS itemsalesrow CASCADE;
CREATE TYPE itemsalesrow AS (
  "GLGUID" uuid, "GLID" integer, "GLTransactionDateTime" timestamp, "InvoiceStatus" integer, "ClientGUID" uuid,
  "FriendlyClientID" text, "FirstName" text, "LastName" text, "GLPractitionerID" integer, "GLLocationID" integer,
  "ItemGUID" uuid, "InvoiceItemCode" text, "InvoiceItemDescription" text, "AccountGUID" uuid,
  "InvoiceItemSellPrice" numeric, "ItemDiscount" numeric, "ItemGSTAmount" numeric, "ItemQuantity" numeric);

CREATE FUNCTION sp_itemsalesreportfor(p_start timestamp, p_end timestamp, p_userid integer, p_showdeleted integer)
RETURNS SETOF itemsalesrow LANGUAGE sql STABLE AS $$
  SELECT gl.glguid, gl.glid, gl.gltransactiondatetime, gl.invoicestatus, gl.clientguid, c.friendlyclientid,
         c.firstname, c.lastname, gl.glpractitionerid, gl.gllocationid, ii.itemguid, ii.invoiceitemcode,
         ii.invoiceitemdescription, it.accountguid, coalesce(ii.invoiceitemsellprice, 0), coalesce(ii.itemdiscount, 0),
         coalesce(ii.itemgstamount, 0), coalesce(ii.itemquantity, 0)
  FROM generalledger gl
  JOIN invoicesitems ii ON ii.glguid = gl.glguid
  LEFT JOIN items it ON it.itemguid = ii.itemguid
  LEFT JOIN client c ON c.clientguid = gl.clientguid
  WHERE gl.gltransactiontypeid = 2
    AND gl.gltransactiondatetime >= p_start AND gl.gltransactiondatetime < p_end
    AND (p_showdeleted = 1 OR (gl.invoicestatus <> 5 AND gl.invoicestatus <> 6))
    AND (p_userid IS NULL OR gl.glpractitionerid = p_userid)
  ORDER BY gl.gltransactiondatetime, gl.glid, ii.itemorder
$$;
CREATE FUNCTION sp_itemsalesreport(p_start timestamp, p_end timestamp, p_showdeleted integer)
RETURNS SETOF itemsalesrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_itemsalesreportfor(p_start, p_end, NULL, p_showdeleted) $$;
CREATE FUNCTION sp_itemsalesreportbyuser(p_start timestamp, p_end timestamp, p_userid integer, p_showdeleted integer)
RETURNS SETOF itemsalesrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_itemsalesreportfor(p_start, p_end, p_userid, p_showdeleted) $$;

-- ---------------------------------------------------------------------------------------------
-- sp_ReferralsByReferralDate(StartDate, EndDate), sp_ReferralsByReferralDateByUser(StartDate, EndDate, UserID),
-- sp_ReferralsByFirstAppt(StartDate, EndDate), sp_ReferralsByFirstApptByUser(StartDate, EndDate, UserID)
-- Referrals with their referrer, reason and first appointment (the earliest uncancelled appointment
-- booked against the referral). ByReferralDate: ReferralDate in the range; ByFirstAppt: first
-- appointment in the range. Both dates are included. ByUser: the first appointment is with that
-- practitioner.
-- Columns: ReferralGUID, ClientGUID, FriendlyClientID, FirstName, LastName, ReferralDate, ReferrerGUID,
-- ReferrerName, ReferrerOrganisation, ReferralReason, FirstAppointmentDate, PractitionerID.
DROP TYPE IF EXISTS referralreportrow CASCADE;
CREATE TYPE referralreportrow AS (
  "ReferralGUID" uuid, "ClientGUID" uuid, "FriendlyClientID" text, "FirstName" text, "LastName" text,
  "ReferralDate" timestamp, "ReferrerGUID" uuid, "ReferrerName" text, "ReferrerOrganisation" text,
  "ReferralReason" text, "FirstAppointmentDate" timestamp, "PractitionerID" integer);

CREATE FUNCTION sp_referralsfor(p_start timestamp, p_end timestamp, p_userid integer, p_byfirstappt boolean)
RETURNS SETOF referralreportrow LANGUAGE sql STABLE AS $$
  SELECT x.referralguid, x.clientguid, x.friendlyclientid, x.firstname, x.lastname, x.referraldate, x.referrerguid,
         x.referrername, x.referrerorganisation, x.referralreason, x.firstappointmentdate, x.practitionerid
  FROM (SELECT r.referralguid, r.clientguid, c.friendlyclientid, c.firstname, c.lastname, r.referraldate, r.referrerguid,
               rf.referrerfirstname + ' ' + rf.referrerlastname AS referrername, rf.referrerorganisation, rr.referralreason,
               fa.appointmentdate AS firstappointmentdate, fa.practitionerid
        FROM referral r
        LEFT JOIN client c ON c.clientguid = r.clientguid
        LEFT JOIN referrers rf ON rf.referrerguid = r.referrerguid
        LEFT JOIN referralreason rr ON rr.referralreasonguid = r.referralreasonguid
        LEFT JOIN LATERAL (SELECT a.appointmentdate, a.practitionerid FROM appointments a
                           WHERE a.appointmentreferralguid = r.referralguid AND a.appointmentcancelled = 0
                           ORDER BY a.appointmentdate, a.appointmentstarttime LIMIT 1) fa ON true) x
  WHERE CASE WHEN p_byfirstappt THEN x.firstappointmentdate ELSE x.referraldate END >= p_start::date
    AND CASE WHEN p_byfirstappt THEN x.firstappointmentdate ELSE x.referraldate END < p_end::date + 1
    AND (p_userid IS NULL OR x.practitionerid = p_userid)
  ORDER BY CASE WHEN p_byfirstappt THEN x.firstappointmentdate ELSE x.referraldate END, x.lastname, x.firstname
$$;
CREATE FUNCTION sp_referralsbyreferraldate(p_start timestamp, p_end timestamp)
RETURNS SETOF referralreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_referralsfor(p_start, p_end, NULL, false) $$;
CREATE FUNCTION sp_referralsbyreferraldatebyuser(p_start timestamp, p_end timestamp, p_userid integer)
RETURNS SETOF referralreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_referralsfor(p_start, p_end, p_userid, false) $$;
CREATE FUNCTION sp_referralsbyfirstappt(p_start timestamp, p_end timestamp)
RETURNS SETOF referralreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_referralsfor(p_start, p_end, NULL, true) $$;
CREATE FUNCTION sp_referralsbyfirstapptbyuser(p_start timestamp, p_end timestamp, p_userid integer)
RETURNS SETOF referralreportrow LANGUAGE sql STABLE AS $$ SELECT * FROM sp_referralsfor(p_start, p_end, p_userid, true) $$;

-- ---------------------------------------------------------------------------------------------
-- NDISReport(StartDate, EndDate, ThirdPartyGUID)
-- One line per item of the invoices (type 2, statuses 5 and 6 left out) dated in [StartDate, EndDate)
-- and billed to the third party (any payer when ThirdPartyGUID is the empty GUID), in the columns of
-- the NDIS bulk payment request, ordered so that lines of one participant, day, support and claim
-- are next to each other. An item priced per hour (Items.IsPerHour) gives Hours ("h:mm", from the
-- appointment's times, or ItemQuantity hours without an appointment) and an empty Quantity; any other
-- item gives Quantity and empty Hours.
-- Columns: RegistrationNumber, NDISNumber, SupportsDeliveredFrom, SupportsDeliveredTo, SupportNumber,
-- ClaimReference, Quantity, Hours, UnitPrice, GSTCode, "Remove Column - PractitionerFullName",
-- ItemQuantity, AppointmentStartTime, AppointmentEndTime, Duration, Price. (NDISReportPresenter drops
-- ItemQuantity, AppointmentStartTime, AppointmentEndTime and Duration.)
DROP TYPE IF EXISTS ndisreportrow CASCADE;
CREATE TYPE ndisreportrow AS (
  "RegistrationNumber" text, "NDISNumber" text, "SupportsDeliveredFrom" text, "SupportsDeliveredTo" text,
  "SupportNumber" text, "ClaimReference" text, "Quantity" text, "Hours" text, "UnitPrice" numeric, "GSTCode" text,
  "Remove Column - PractitionerFullName" text, "ItemQuantity" numeric, "AppointmentStartTime" timestamp,
  "AppointmentEndTime" timestamp, "Duration" integer, "Price" numeric);

CREATE FUNCTION ndisreport(p_start timestamp, p_end timestamp, p_thirdparty uuid)
RETURNS SETOF ndisreportrow LANGUAGE sql STABLE AS $$
  SELECT x.registrationnumber, x.ndisnumber, x.delivered, x.delivered, x.invoiceitemcode, x.claimreference,
         CASE WHEN x.isperhour = 1 THEN '' ELSE x.itemquantity::text END,
         CASE WHEN x.isperhour = 1 THEN (x.minutes / 60)::text || ':' || lpad((x.minutes % 60)::text, 2, '0') ELSE '' END,
         x.unitprice, CASE WHEN x.itemgstamount <> 0 THEN 'P1' ELSE 'P2' END, x.practitionerfullname,
         x.itemquantity, x.appointmentstarttime, x.appointmentendtime, x.minutes, x.price
  FROM (SELECT '' AS registrationnumber, pc.ndisnumber,
               to_char(coalesce(a.appointmentdate, gl.gltransactiondatetime), 'YYYY-MM-DD') AS delivered,
               ii.invoiceitemcode, gl.glid::text AS claimreference, coalesce(it.isperhour, 0) AS isperhour,
               coalesce(ii.itemquantity, 0) AS itemquantity,
               coalesce(datediff('mi', a.appointmentstarttime, a.appointmentendtime), (coalesce(ii.itemquantity, 0) * 60)::integer) AS minutes,
               coalesce(ii.invoiceitemsellprice, 0) - coalesce(ii.itemdiscount, 0) + coalesce(ii.itemgstamount, 0) AS unitprice,
               coalesce(ii.itemgstamount, 0) AS itemgstamount,
               u.userfirstname + ' ' + u.userlastname AS practitionerfullname,
               a.appointmentstarttime, a.appointmentendtime,
               (coalesce(ii.invoiceitemsellprice, 0) - coalesce(ii.itemdiscount, 0) + coalesce(ii.itemgstamount, 0)) * coalesce(ii.itemquantity, 0) AS price,
               ii.itemorder
        FROM generalledger gl
        JOIN invoicesitems ii ON ii.glguid = gl.glguid
        LEFT JOIN items it ON it.itemguid = ii.itemguid
        LEFT JOIN appointments a ON a.appointmentguid = ii.invoiceitemappointmentguid
        LEFT JOIN client pc ON pc.clientguid = coalesce(nullif(ii.invoiceitemreferencedclientguid, '00000000-0000-0000-0000-000000000000'), gl.clientguid)
        LEFT JOIN users u ON u.userid = gl.glpractitionerid
        WHERE gl.gltransactiontypeid = 2 AND gl.invoicestatus <> 5 AND gl.invoicestatus <> 6
          AND gl.gltransactiondatetime >= p_start AND gl.gltransactiondatetime < p_end
          AND (p_thirdparty = '00000000-0000-0000-0000-000000000000' OR gl.clientguid = p_thirdparty)) x
  ORDER BY x.ndisnumber, x.delivered, x.invoiceitemcode, x.claimreference, x.itemorder
$$;
