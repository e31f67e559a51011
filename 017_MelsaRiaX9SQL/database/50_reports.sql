-- X9ImageClearing: the tables of the other database that the report queries (033 src/Reports,
-- ReportQueries.resx) read, in their plainest form: Payor, Record, CoreData, Item, CheckMicr,
-- Credits, Correction, the views Checks and CoreDataMonetaryTotalLockVW, and dbo.FormatRT().
-- An Item row is the other database's record of the item whose return reference number
-- (_X937_31_ReturnItem.ReturnItemID) is its ItemId.

CREATE TABLE payor (
  rt varchar(9) PRIMARY KEY, bankrt varchar(9), bankname varchar(100), paymentfiledescriptionx9 varchar(100));

CREATE TABLE record (
  recid bigint PRIMARY KEY, filingid bigint, x9recordtype varchar(2), userlan varchar(50), sessionsequenceid varchar(20));

CREATE TABLE coredata (
  recid bigint PRIMARY KEY, filingid bigint, bankrt varchar(9), depositdate timestamp, settlementdate timestamp,
  onusfield varchar(20), auxonusfield varchar(15), itemrt varchar(9), payorbankrt varchar(9), payeename varchar(100),
  itemreturnreasoncode varchar(2), itemreturndate timestamp, lgcrecseqnum varchar(20), userlan varchar(50),
  sessionsequenceid varchar(20));

CREATE TABLE item (
  itemid bigint PRIMARY KEY, recid bigint, itemsequenceid varchar(20), monetaryvalueidnum varchar(20),
  itemreturndate timestamp, payorbankrt varchar(9), payeename varchar(100), itemrt varchar(9), onusfield varchar(20),
  auxonusfield varchar(15), amount numeric(19,4), accesslfw varchar(20), whichx9record varchar(2),
  originalitemrt varchar(9), originalonusfield varchar(20), originalauxonusfield varchar(15),
  adjustmentcreditamount numeric(19,4), adjustmentdebitamount numeric(19,4), itemstatuscode1 numeric(19,4) DEFAULT 0);

CREATE TABLE checkmicr (
  recid bigint PRIMARY KEY, amountfield varchar(10), whichx9record varchar(2), x9recordtype varchar(2),
  ececreditdebitcode varchar(2), addendumdatagroup varchar(20));

CREATE TABLE credits (
  itemid bigint PRIMARY KEY, creditbalanceadjustedamount numeric(19,4), creditcashadjredepositbalanceamt numeric(19,4),
  transactionadjustedamount numeric(19,4), transactionadjustedcrbalamt numeric(19,4), my1adjustedamount numeric(19,4),
  my2adjustedamount numeric(19,4));

CREATE TABLE correction (
  correctionid bigserial PRIMARY KEY, itemid bigint, invalidcorrectionreason varchar(100),
  validcorrectionreason varchar(100), originateddatetime timestamp NOT NULL DEFAULT now());

CREATE VIEW checks AS
  SELECT i.itemid, i.recid, r.sessionsequenceid, i.itemsequenceid, i.payorbankrt, i.itemrt, i.payeename, i.onusfield,
         i.auxonusfield, m.amountfield, i.onusfield AS accoauntonustx, d.depositdate, i.amount, i.itemstatuscode1
    FROM item i LEFT JOIN record r ON r.recid = i.recid LEFT JOIN coredata d ON d.recid = i.recid
    LEFT JOIN checkmicr m ON m.recid = i.recid;

CREATE VIEW coredatamonetarytotallockvw AS
  SELECT i.recid, i.monetaryvalueidnum, i.amount AS mtllatestmonetaryvaluetotal FROM item i;

-- dbo.FormatRT(rt): the routing number as the reports print it.
CREATE FUNCTION formatrt(rt text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT trim($1) $$;
