-- X9ImageClearing: the item procedures and functions of X9SQL's DbItem, DbItemAccount, DbItemNote,
-- DbAccountNote/Letter, DbItemAdjustment, DbItemHistory, DbItemSummary, DbItemMemberAccount,
-- DbItemBenchmark, DbFileCheckList, DbBillerTrace, X9Query, X9Suspect, the export queries and the
-- LINQ-mapped functions. An item is named by the triple @ItemID / @ReturnItemID / @CreditItemID
-- (forward 25, return 31, credit 61; one of them set). Wide result sets come through a cursor.

-- The table type of SqlParameterEx.CreateAsIntTable (IntTableType: one int column "ID").
CREATE TYPE _inttabletype AS (id int);

-- ---------------------------------------------------------------- helpers
-- The _ItemEx row of an item, made on first use.
CREATE FUNCTION _itemex_ensure(itemid bigint, returnitemid bigint, credititemid bigint) RETURNS bigint
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id bigint;
BEGIN
  IF $1 IS NULL AND $2 IS NULL AND $3 IS NULL THEN RETURN NULL; END IF;
  SELECT x.itemexid INTO id FROM _itemex x
   WHERE ($1 IS NOT NULL AND x.itemid = $1) OR ($2 IS NOT NULL AND x.returnitemid = $2) OR ($3 IS NOT NULL AND x.credititemid = $3);
  IF id IS NULL THEN
    INSERT INTO _itemex (itemid, returnitemid, credititemid) VALUES ($1, $2, $3) RETURNING itemexid INTO id;
  END IF;
  RETURN id;
END $$;

-- Runs "UPDATE <item table> SET <sets> WHERE <id> = $1" on the table of the item kind given.
CREATE FUNCTION _item_set(itemid bigint, returnitemid bigint, credititemid bigint, sets text) RETURNS int
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int;
BEGIN
  IF $1 IS NOT NULL THEN EXECUTE 'UPDATE _x937_25_item SET ' || sets || ' WHERE itemid = $1' USING $1;
  ELSIF $2 IS NOT NULL THEN EXECUTE 'UPDATE _x937_31_returnitem SET ' || sets || ' WHERE returnitemid = $1' USING $2;
  ELSIF $3 IS NOT NULL THEN EXECUTE 'UPDATE _x937_61_credititem SET ' || sets || ' WHERE credititemid = $1' USING $3;
  ELSE RETURN 0; END IF;
  GET DIAGNOSTICS n = ROW_COUNT;
  RETURN n;
END $$;

-- Every item of every kind with its bundle, cash letter and file.
CREATE VIEW _allitems AS
  SELECT i.itemid, NULL::bigint AS returnitemid, NULL::bigint AS credititemid, i.bundleid, c.clid, c.fileid,
         i.itemstatus, i.itemcategoryid, i.routingrule, i.itemamt, i.sequencenum, i.recordeddatetime, i.picklistref,
         i.itemchannelid, f.isincoming, f.fileref
    FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c.fileid
  UNION ALL
  SELECT NULL, r.returnitemid, NULL, r.bundleid, c.clid, c.fileid, r.itemstatus, r.itemcategoryid, r.routingrule, r.itemamt,
         r.sequencenum, r.recordeddatetime, r.picklistref, r.itemchannelid, f.isincoming, f.fileref
    FROM _x937_31_returnitem r JOIN _x937_20_bundle b ON b.bundleid = r.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c.fileid
  UNION ALL
  SELECT NULL, NULL, x.credititemid, x.bundleid, c.clid, c.fileid, x.itemstatus, x.itemcategoryid, x.routingrule, x.itemamt,
         x.sequencenum, x.recordeddatetime, x.picklistref, x.itemchannelid, f.isincoming, f.fileref
    FROM _x937_61_credititem x JOIN _x937_20_bundle b ON b.bundleid = x.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c.fileid;

-- ---------------------------------------------------------------- _ItemEx
CREATE FUNCTION _itemex_update(userid int DEFAULT NULL, enduserid int DEFAULT NULL, itemid bigint DEFAULT NULL,
  returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL,
  payeename varchar DEFAULT NULL, makername varchar DEFAULT NULL, revieworder bigint DEFAULT NULL,
  processed boolean DEFAULT NULL, manuallyprocessed boolean DEFAULT NULL, accessedby boolean DEFAULT NULL,
  issplitpaymentsuspect boolean DEFAULT NULL, ispapercapture boolean DEFAULT NULL, papercapturegenletter boolean DEFAULT NULL,
  papercapturefilename varchar DEFAULT NULL, papercapturesourcegl varchar DEFAULT NULL, carconf int DEFAULT NULL,
  micrconf int DEFAULT NULL, papercaptureuserid int DEFAULT NULL, frontimagefilename varchar DEFAULT NULL,
  rearimagefilename varchar DEFAULT NULL, lastsplitcategoryid int DEFAULT NULL, depositdate timestamp DEFAULT NULL,
  checkdate timestamp DEFAULT NULL, closestatus int DEFAULT NULL, routingstatus int DEFAULT NULL, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE id bigint := _itemex_ensure(itemid, returnitemid, credititemid);
BEGIN
  UPDATE _itemex x SET userid = coalesce(userid, x.userid),
    payeename = coalesce(payeename, x.payeename), makername = coalesce(makername, x.makername),
    revieworder = coalesce(revieworder, x.revieworder),
    processed = coalesce(processed, x.processed),
    processuserid = CASE WHEN processed THEN coalesce(enduserid, userid) ELSE x.processuserid END,
    processdatetime = CASE WHEN processed THEN now() ELSE x.processdatetime END,
    manuallyprocessed = coalesce(manuallyprocessed, x.manuallyprocessed),
    accessedbyuserid = CASE WHEN accessedby THEN userid ELSE x.accessedbyuserid END,
    accesseddatetime = CASE WHEN accessedby THEN now() ELSE x.accesseddatetime END,
    issplitpaymentsuspect = coalesce(issplitpaymentsuspect, x.issplitpaymentsuspect),
    ispapercapture = coalesce(ispapercapture, x.ispapercapture),
    papercapturegenletter = coalesce(papercapturegenletter, x.papercapturegenletter),
    papercapturefilename = coalesce(papercapturefilename, x.papercapturefilename),
    papercapturesourcegl = coalesce(papercapturesourcegl, x.papercapturesourcegl),
    carconf = coalesce(carconf, x.carconf), micrconf = coalesce(micrconf, x.micrconf),
    papercaptureuserid = coalesce(papercaptureuserid, x.papercaptureuserid),
    frontimagefilename = coalesce(frontimagefilename, x.frontimagefilename),
    rearimagefilename = coalesce(rearimagefilename, x.rearimagefilename),
    lastsplitcategoryid = coalesce(lastsplitcategoryid, x.lastsplitcategoryid),
    depositdate = coalesce(depositdate, x.depositdate), checkdate = coalesce(checkdate, x.checkdate),
    closestatus = coalesce(closestatus, x.closestatus),
    closeuserid = CASE WHEN closestatus > 0 THEN coalesce(enduserid, userid) ELSE x.closeuserid END,
    closeddatetime = CASE WHEN closestatus > 0 THEN now() ELSE x.closeddatetime END,
    routingstatus = coalesce(routingstatus, x.routingstatus),
    routeddatetime = CASE WHEN routingstatus IS DISTINCT FROM x.routingstatus AND routingstatus IS NOT NULL THEN now() ELSE x.routeddatetime END,
    lastupdated = now()
  WHERE x.itemexid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;

-- Puts the item at the end of the review order.
CREATE FUNCTION _itemex_update_revieworder(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id bigint := _itemex_ensure($2, $3, $4);
BEGIN
  UPDATE _itemex x SET revieworder = (SELECT coalesce(max(y.revieworder), 0) + 1 FROM _itemex y), lastupdated = now()
   WHERE x.itemexid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;
CREATE FUNCTION _itemex_update_hold(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id bigint := _itemex_ensure($2, $3, $4);
BEGIN
  UPDATE _itemex x SET holdstatus = 1, holddatetime = now(), userid = coalesce($1, x.userid), lastupdated = now() WHERE x.itemexid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;
CREATE FUNCTION _itemex_update_cancelhold(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id bigint := _itemex_ensure($2, $3, $4);
BEGIN
  UPDATE _itemex x SET holdstatus = 0, holdreleasedatetime = now(), userid = coalesce($1, x.userid), lastupdated = now() WHERE x.itemexid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;
CREATE FUNCTION _itemex_update_irdprinted(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE id bigint := _itemex_ensure($2, $3, $4);
BEGIN
  UPDATE _itemex x SET irdprintuserid = $1, irdprintdatetime = now(), lastupdated = now() WHERE x.itemexid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;
CREATE FUNCTION _itemex_delete(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _itemex x WHERE x.itemid = $1 OR x.returnitemid = $2 OR x.credititemid = $3 RETURNING 1)
  SELECT count(*)::int FROM x $$;

CREATE FUNCTION _itemex_getmajorids(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  INOUT fileid bigint DEFAULT NULL, INOUT clid bigint DEFAULT NULL, INOUT bundleid bigint DEFAULT NULL)
 LANGUAGE sql STABLE AS $$
  SELECT a.fileid, a.clid, a.bundleid FROM _allitems a
   WHERE a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3 LIMIT 1 $$;

-- The users who last worked the item, from its log rows.
CREATE FUNCTION _itemex_getlastusers(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (userid int, username varchar, logdatetime timestamp) LANGUAGE sql STABLE AS $$
  SELECT l.userid, u.username, max(l.logdatetime) FROM _dblog l JOIN _user u ON u.userid = l.userid
   WHERE l.itemid = $1 OR l.returnitemid = $2 OR l.credititemid = $3
   GROUP BY l.userid, u.username ORDER BY 3 DESC $$;

-- Returns of the file whose account notes are still waiting to be posted.
CREATE FUNCTION _itemex_getunpostednotes(fileid bigint DEFAULT NULL) RETURNS TABLE (returnitemid bigint)
 LANGUAGE sql STABLE AS $$
  SELECT DISTINCT a.returnitemid FROM _accountnote n JOIN _itemaccount a ON a.itemaccountid = n.itemaccountid
    JOIN _allitems i ON i.returnitemid = a.returnitemid
   WHERE ($1 IS NULL OR i.fileid = $1) AND n.postingnotestatus = 1 ORDER BY 1 $$;

-- Items per category still not closed a day after they came in.
CREATE FUNCTION _itemex_getoldunclosedcounts() RETURNS TABLE (itemcategoryid int, itemcount int)
 LANGUAGE sql STABLE AS $$
  SELECT a.itemcategoryid, count(*)::int FROM _allitems a
    LEFT JOIN _itemex x ON x.itemid = a.itemid OR x.returnitemid = a.returnitemid OR x.credititemid = a.credititemid
   WHERE coalesce(x.closestatus, 0) = 0 AND a.recordeddatetime < now() - interval '1 day' AND a.itemcategoryid IS NOT NULL
   GROUP BY a.itemcategoryid ORDER BY 1 $$;

CREATE FUNCTION _itemex_getitemsforfilebystatus(fileid bigint DEFAULT NULL, itemstatus int DEFAULT NULL)
 RETURNS TABLE (itemid bigint, sequencenum varchar, papercaptureuserid int) LANGUAGE sql STABLE AS $$
  SELECT i.itemid, i.sequencenum, x.papercaptureuserid FROM _allitems a JOIN _x937_25_item i ON i.itemid = a.itemid
    LEFT JOIN _itemex x ON x.itemid = i.itemid
   WHERE a.fileid = $1 AND ($2 IS NULL OR i.itemstatus = $2) ORDER BY i.itemid $$;

-- Forward items waiting in the routing category, with what routing reads of them.
CREATE FUNCTION _itemex_getroutingforwarditems(top int DEFAULT 50, routingcategoryid int DEFAULT NULL, fileid bigint DEFAULT NULL,
  itemid bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'routingforward';
BEGIN
  OPEN c FOR
  SELECT i.itemcategoryid, i.itemid, i.routingrule, i.matchtype, a26.bofddepaccntnum AS bofddepaccountnum, i.itemamt,
         i.routingnum, i.checkdigit, i.checknum, x.checkdate, i.accountnum, i.markedforreturnreason AS returnreason,
         NULL::varchar AS payorbankname, x.payeename, i.sequencenum, a26.bofdseqnum AS bofdsequencenum, ia.accessnumber,
         NULL::bigint AS refurnref, NULL::varchar AS rrn, c.businessdt AS originalcashletterdate,
         i.routingnum AS originalroutingnum, i.itemamt AS originalitemamount, i.itemchannelid,
         ch.shortname AS itemchannelshortname, i.onus, i.auxonus, i.onusfield3 AS transcode, x.depositdate,
         c.businessdt AS cashletterbusinessdate
    FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    LEFT JOIN _itemex x ON x.itemid = i.itemid LEFT JOIN _channel ch ON ch.channelid = i.itemchannelid
    LEFT JOIN LATERAL (SELECT * FROM _x937_26_addenduma z WHERE z.itemid = i.itemid ORDER BY z.addendaid LIMIT 1) a26 ON true
    LEFT JOIN LATERAL (SELECT * FROM _itemaccount z WHERE z.itemid = i.itemid ORDER BY z.itemaccountid LIMIT 1) ia ON true
   WHERE ($3 IS NULL OR c.fileid = $3) AND ($4 IS NULL OR i.itemid = $4) AND ($2 IS NULL OR i.itemcategoryid = $2)
   ORDER BY i.itemid LIMIT coalesce($1, 50);
  RETURN NEXT c;
END $$;

-- Returns waiting for routing (in the routing category or with routing status Waiting, as the loader marks them),
-- with their match and account; file -999 looks up the one item given, wherever it is.
CREATE FUNCTION _itemex_getroutingitems(top int DEFAULT 50, routingcategoryid int DEFAULT NULL, fileid bigint DEFAULT NULL,
  returnitemid bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'routingreturns';
BEGIN
  OPEN c FOR
  SELECT r.itemcategoryid, r.primaryitemcategoryid, r.returnitemid, r.routingrule, r.matchtype, r.returnstatus,
         r.matchaccountnum, r.matchfirstitemid, a32.bofddepaccountnum, r.itemamt, r.routingnum, r.checkdigit, r.checknum,
         x.checkdate, r.accountnum, r.returnreason, a33.payorbankname, a32.payeename, r.sequencenum, a32.bofdsequencenum,
         ia.accessnumber, r.returnref AS refurnref, r.returnref::varchar AS rrn, fi.businessdt AS originalcashletterdate,
         fi.routingnum AS originalroutingnum, fi.itemamt AS originalitemamount, r.itemchannelid,
         ch.shortname AS itemchannelshortname, coalesce(ia.debitamount, r.itemamt) AS currentitemamount,
         ia.accountnum AS currentaccountnum, ia.itemaccountid AS currentitemaccountid, ia.accounttype AS currentaccounttype,
         ia.accountsubtype AS currentaccountsubtype, _fnissplit(NULL, r.returnitemid, NULL) AS issplit,
         r.previousitemcategoryid, coalesce(r.isreturnduplicate, false) AS isreturnduplicate, x.depositdate,
         ia.chargedoffstatus AS currentchargedoffstatus, c.businessdt AS cashletterbusinessdate,
         coalesce(x.ispapercapture, false) AS ispapercapture, coalesce(x.papercapturegenletter, false) AS papercapturegenletter, x.papercapturesourcegl
    FROM _x937_31_returnitem r JOIN _x937_20_bundle b ON b.bundleid = r.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    LEFT JOIN _itemex x ON x.returnitemid = r.returnitemid LEFT JOIN _channel ch ON ch.channelid = r.itemchannelid
    LEFT JOIN LATERAL (SELECT * FROM _x937_32_returnaddenduma z WHERE z.returnitemid = r.returnitemid ORDER BY z.retaddendaid LIMIT 1) a32 ON true
    LEFT JOIN LATERAL (SELECT * FROM _x937_33_returnaddendumb z WHERE z.returnitemid = r.returnitemid ORDER BY z.retaddendbid LIMIT 1) a33 ON true
    LEFT JOIN LATERAL (SELECT * FROM _itemaccount z WHERE z.returnitemid = r.returnitemid ORDER BY z.itemaccountid LIMIT 1) ia ON true
    LEFT JOIN LATERAL (SELECT i.itemamt, i.routingnum, cc.businessdt FROM _x937_25_item i JOIN _x937_20_bundle bb ON bb.bundleid = i.bundleid
                        JOIN _x937_10_cashletter cc ON cc.clid = bb.clid WHERE i.itemid = r.matchitemid) fi ON true
   WHERE ($3 IS NULL OR $3 = -999 OR c.fileid = $3) AND ($4 IS NULL OR r.returnitemid = $4) AND ($3 = -999 OR $2 IS NULL OR r.itemcategoryid = $2 OR x.routingstatus = 1)
   ORDER BY r.returnitemid LIMIT coalesce($1, 50);
  RETURN NEXT c;
END $$;

CREATE FUNCTION _itemex_moveitemsinfile(fileid bigint DEFAULT NULL, fromitemcategoryid int DEFAULT NULL, toitemcategoryid int DEFAULT NULL,
  fromitemstatus int DEFAULT NULL, toitemstatus int DEFAULT NULL, toroutingrule int DEFAULT NULL, userid int DEFAULT NULL,
  reservation int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE n int;
BEGIN
  UPDATE _x937_25_item i SET previousitemcategoryid = i.itemcategoryid, itemcategoryid = $3, itemstatus = coalesce($5, i.itemstatus),
         routingrule = coalesce($6, i.routingrule), userid = coalesce($7, i.userid), lastupdated = now()
    FROM _x937_20_bundle b, _x937_10_cashletter c
   WHERE b.bundleid = i.bundleid AND c.clid = b.clid AND c.fileid = $1 AND i.itemcategoryid = $2 AND ($4 IS NULL OR i.itemstatus = $4);
  GET DIAGNOSTICS n = ROW_COUNT;
  UPDATE _x937_31_returnitem i SET previousitemcategoryid = i.itemcategoryid, itemcategoryid = $3, itemstatus = coalesce($5, i.itemstatus),
         routingrule = coalesce($6, i.routingrule), userid = coalesce($7, i.userid), lastupdated = now()
    FROM _x937_20_bundle b, _x937_10_cashletter c
   WHERE b.bundleid = i.bundleid AND c.clid = b.clid AND c.fileid = $1 AND i.itemcategoryid = $2 AND ($4 IS NULL OR i.itemstatus = $4);
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
  rows_affected := rows_affected + n;
END $$;
CREATE FUNCTION _itemex_moveitemstoexceptionsubqueue(fileid bigint DEFAULT NULL, fromitemcategoryid int DEFAULT NULL,
  toitemcategoryid int DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  SELECT _itemex_moveitemsinfile($1, $2, $3, NULL, 14) $$;

-- Unmatched returns of the file go back to the waiting category to be matched again.
CREATE FUNCTION _itemex_rematchunmacheditems(waitingitemcategoryid bigint DEFAULT NULL, fileid bigint DEFAULT NULL,
  returnref bigint DEFAULT NULL, waiting tinyint DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (UPDATE _x937_31_returnitem r SET previousitemcategoryid = r.itemcategoryid, itemcategoryid = $1, lastupdated = now()
    FROM _x937_20_bundle b, _x937_10_cashletter c
   WHERE b.bundleid = r.bundleid AND c.clid = b.clid AND ($2 IS NULL OR c.fileid = $2) AND coalesce(r.matchtype, 99) = 99
   RETURNING 1) SELECT count(*)::int FROM x $$;

CREATE FUNCTION _itemex_update_routingstatuses(fileid bigint DEFAULT NULL, fromroutingstatus tinyint DEFAULT NULL,
  toroutingstatus tinyint DEFAULT NULL, matchtype tinyint DEFAULT NULL, matchtypeequal boolean DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemex x SET routingstatus = $3, lastupdated = now()
    FROM _x937_31_returnitem r, _x937_20_bundle b, _x937_10_cashletter c
   WHERE x.returnitemid = r.returnitemid AND b.bundleid = r.bundleid AND c.clid = b.clid AND c.fileid = $1
     AND coalesce(x.routingstatus, 0) = $2
     AND ($4 IS NULL OR (coalesce($5, true) AND r.matchtype = $4) OR (NOT coalesce($5, true) AND coalesce(r.matchtype, 0) <> $4))
   RETURNING 1) SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- the review queue
-- The state of an item after a reviewer's decision.
CREATE FUNCTION _item_updatequeue(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation int DEFAULT NULL, itemcategoryid int DEFAULT NULL, routingrule int DEFAULT NULL,
  itemstatus int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  rows_affected := _item_set($2, $3, $4, format('userid = coalesce(%L::int, userid), itemcategoryid = coalesce(%L::int, itemcategoryid),
      routingrule = coalesce(%L::int, routingrule), itemstatus = coalesce(%L::int, itemstatus), lastupdated = now()', $1, $6, $7, $8));
END $$;

-- The next item of the queue the reviewer looks at (after the current one, in review order, then ID),
-- skipping items another user has reserved; item status 5 (EItemStatus.All) is any status.
CREATE FUNCTION _getnextitem(userid int DEFAULT NULL, reservation int DEFAULT NULL, curritemid bigint DEFAULT NULL,
  currreturnitemid bigint DEFAULT NULL, currcredititemid bigint DEFAULT NULL, itemstatus int DEFAULT NULL,
  duplicatesonly boolean DEFAULT NULL, fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL,
  itemcategoryid int DEFAULT NULL, lastrevieworder bigint DEFAULT NULL, startdate timestamp DEFAULT NULL,
  enddate timestamp DEFAULT NULL, isincoming boolean DEFAULT NULL, INOUT nextitemid bigint DEFAULT NULL,
  INOUT nextreturnitemid bigint DEFAULT NULL, INOUT nextcredititemid bigint DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE currid bigint := coalesce(curritemid, currreturnitemid, currcredititemid); currorder bigint;
BEGIN
  SELECT coalesce(max(x.revieworder), 0) INTO currorder FROM _itemex x
   WHERE x.itemid = curritemid OR x.returnitemid = currreturnitemid OR x.credititemid = currcredititemid;
  SELECT a.itemid, a.returnitemid, a.credititemid INTO nextitemid, nextreturnitemid, nextcredititemid
    FROM _allitems a
    LEFT JOIN _itemex x ON x.itemid = a.itemid OR x.returnitemid = a.returnitemid OR x.credititemid = a.credititemid
   WHERE (itemstatus IS NULL OR itemstatus = 5 OR a.itemstatus = itemstatus) AND (itemcategoryid IS NULL OR a.itemcategoryid = itemcategoryid)
     AND (fileid IS NULL OR a.fileid = fileid) AND (clid IS NULL OR a.clid = clid) AND (bundleid IS NULL OR a.bundleid = bundleid)
     AND (startdate IS NULL OR a.recordeddatetime >= startdate) AND (enddate IS NULL OR a.recordeddatetime <= enddate)
     AND (isincoming IS NULL OR a.isincoming = isincoming)
     AND (NOT coalesce(duplicatesonly, false) OR EXISTS (SELECT 1 FROM _x937_25_item d WHERE d.itemid = a.itemid
          AND (coalesce(d.ismicrduplicate, false) OR coalesce(d.isimageduplicate, false))))
     AND (currid IS NULL OR (coalesce(x.revieworder, 0), coalesce(a.itemid, a.returnitemid, a.credititemid)) > (currorder, currid))
     AND (lastrevieworder IS NULL OR coalesce(x.revieworder, 0) >= lastrevieworder)
     AND NOT EXISTS (SELECT 1 FROM _inuse u WHERE u.userid <> coalesce(userid, -1)
          AND (u.itemid = a.itemid OR u.returnitemid = a.returnitemid OR u.credititemid = a.credititemid))
   ORDER BY coalesce(x.revieworder, 0), coalesce(a.itemid, a.returnitemid, a.credititemid) LIMIT 1;
END $$;

-- Matches a return again (by endorsement sequence number, then MICR), as the loader's match does.
CREATE FUNCTION _x937_31_returnitem_rematch(userid int DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  unmatchedstatus int DEFAULT NULL, unmatchedcategoryid int DEFAULT NULL, matchedstatus int DEFAULT NULL,
  matchedcategoryid int DEFAULT NULL, overridebankdate35 timestamp DEFAULT NULL, overridesequencenum35 varchar DEFAULT NULL,
  overridesequencenum32 varchar DEFAULT NULL, matchroutingnum varchar DEFAULT NULL, INOUT itemcategoryid int DEFAULT NULL,
  INOUT itemstatus int DEFAULT NULL, INOUT returnstatus int DEFAULT NULL, INOUT matchtype int DEFAULT NULL,
  INOUT matchitemid bigint DEFAULT NULL, INOUT matchreturnid bigint DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE r _x937_31_returnitem; seq varchar; bankdt timestamp;
BEGIN
  SELECT * INTO r FROM _x937_31_returnitem z WHERE z.returnitemid = returnitemid;
  SELECT coalesce(overridesequencenum35, d.endorsingseqnum), coalesce(overridebankdate35, d.endorsingbankdt) INTO seq, bankdt
    FROM _x937_35_returnaddendumd d WHERE d.returnitemid = returnitemid
     AND (matchroutingnum IS NULL OR d.endorsingroutingnum = matchroutingnum) ORDER BY d.retaddenddid LIMIT 1;
  seq := coalesce(seq, overridesequencenum35); bankdt := coalesce(bankdt, overridebankdate35);
  matchitemid := NULL; matchtype := 99;
  IF seq IS NOT NULL THEN
    SELECT c.itemid INTO matchitemid FROM _x937_28_addendumc c WHERE c.endorsingseqnum = seq
       AND (bankdt IS NULL OR c.endorsingbankdt = bankdt) ORDER BY c.itemid DESC LIMIT 1;
    IF matchitemid IS NOT NULL THEN matchtype := 2; END IF;
  END IF;
  IF matchitemid IS NULL AND overridesequencenum32 IS NOT NULL THEN
    SELECT a.itemid INTO matchitemid FROM _x937_26_addenduma a WHERE a.bofdseqnum = overridesequencenum32 ORDER BY a.itemid DESC LIMIT 1;
    IF matchitemid IS NOT NULL THEN matchtype := 6; END IF;
  END IF;
  IF matchitemid IS NULL AND r.ixroutingnum IS NOT NULL THEN
    SELECT i.itemid INTO matchitemid FROM _x937_25_item i WHERE i.ixroutingnum = r.ixroutingnum
       AND i.ixaccountnum IS NOT DISTINCT FROM r.ixaccountnum AND i.ixchecknum IS NOT DISTINCT FROM r.ixchecknum
       AND i.itemamt = r.itemamt ORDER BY i.itemid DESC LIMIT 1;
    IF matchitemid IS NOT NULL THEN matchtype := 3; END IF;
  END IF;
  SELECT z.returnitemid INTO matchreturnid FROM _x937_31_returnitem z
   WHERE z.matchitemid = matchitemid AND matchitemid IS NOT NULL AND z.returnitemid <> returnitemid ORDER BY z.returnitemid LIMIT 1;
  returnstatus := CASE WHEN matchreturnid IS NULL THEN 1 ELSE 2 END;
  IF matchitemid IS NULL THEN itemstatus := unmatchedstatus; itemcategoryid := unmatchedcategoryid;
  ELSE itemstatus := matchedstatus; itemcategoryid := matchedcategoryid; END IF;
  UPDATE _x937_31_returnitem z SET matchitemid = matchitemid, matchreturnid = matchreturnid, matchtype = matchtype,
         returnstatus = returnstatus, itemstatus = coalesce(itemstatus, z.itemstatus),
         itemcategoryid = coalesce(itemcategoryid, z.itemcategoryid), userid = coalesce(userid, z.userid), lastupdated = now()
   WHERE z.returnitemid = returnitemid;
END $$;

-- Marks for return the forward item the endorsement sequence number names (a return that came in
-- as a forward item); @Err 0 when found, 1 when no item carries that sequence number.
CREATE FUNCTION _x937_25_item_autoreturn(endorsingseq varchar DEFAULT NULL, endorsingrt varchar DEFAULT NULL,
  destinationrt varchar DEFAULT NULL, userid int DEFAULT NULL, markedforreturnreason varchar DEFAULT NULL,
  markedforreturncatalystreason varchar DEFAULT NULL, checknum varchar DEFAULT NULL, ixchecknum bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL, ixaccountnum bigint DEFAULT NULL, itemcategoryid bigint DEFAULT NULL,
  complete int DEFAULT NULL, research int DEFAULT NULL, INOUT itemid bigint DEFAULT NULL,
  INOUT manualreturnroutingnum varchar DEFAULT NULL, INOUT err int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  IF itemid IS NULL OR itemid <= 0 THEN
    SELECT c.itemid INTO itemid FROM _x937_28_addendumc c
     WHERE c.endorsingseqnum = endorsingseq AND (endorsingrt IS NULL OR c.endorsingroutingnum = endorsingrt)
     ORDER BY c.itemid DESC LIMIT 1;
  END IF;
  IF itemid IS NULL THEN err := 1; RETURN; END IF;
  SELECT coalesce(manualreturnroutingnum, i.manualreturnroutingnum, a.bofdroutingnum, b.returnroutingnum, destinationrt)
    INTO manualreturnroutingnum
    FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
    LEFT JOIN LATERAL (SELECT * FROM _x937_26_addenduma z WHERE z.itemid = i.itemid ORDER BY z.addendaid LIMIT 1) a ON true
   WHERE i.itemid = itemid;
  UPDATE _x937_25_item i SET itemstatus = 1, markedforreturnreason = markedforreturnreason,
         markedforreturncatalystreason = markedforreturncatalystreason, manualreturnroutingnum = manualreturnroutingnum,
         checknum = coalesce(checknum, i.checknum), ixchecknum = coalesce(ixchecknum, i.ixchecknum),
         accountnum = coalesce(accountnum, i.accountnum), ixaccountnum = coalesce(ixaccountnum, i.ixaccountnum),
         itemcategoryid = coalesce(itemcategoryid, i.itemcategoryid), userid = coalesce(userid, i.userid), lastupdated = now()
   WHERE i.itemid = itemid;
  err := 0;
END $$;

CREATE FUNCTION _findItemByPickListRef(nfileref bigint DEFAULT NULL, npicklistref bigint DEFAULT NULL,
  INOUT nitemid bigint DEFAULT NULL, INOUT nreturnitemid bigint DEFAULT NULL, INOUT nbundleid bigint DEFAULT NULL,
  INOUT nclid bigint DEFAULT NULL, INOUT nchannelid int DEFAULT NULL, INOUT nfileid bigint DEFAULT NULL,
  INOUT nerr int DEFAULT NULL) LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
BEGIN
  SELECT a.itemid, a.returnitemid, a.bundleid, a.clid, a.itemchannelid, a.fileid
    INTO nitemid, nreturnitemid, nbundleid, nclid, nchannelid, nfileid
    FROM _allitems a WHERE a.picklistref = $2 AND ($1 IS NULL OR coalesce(a.fileref, a.fileid) = $1)
   ORDER BY a.fileid DESC LIMIT 1;
  nerr := CASE WHEN nfileid IS NULL THEN 1 ELSE 0 END;
END $$;

-- ---------------------------------------------------------------- accounts of an item
CREATE FUNCTION _itemaccount_insert(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, reservation smallint DEFAULT NULL, accountnum varchar DEFAULT NULL,
  accounttype varchar DEFAULT NULL, accountsubtype varchar DEFAULT NULL, debitamount numeric(19,4) DEFAULT NULL,
  creditamount numeric(19,4) DEFAULT NULL, feeamount numeric(19,4) DEFAULT NULL, duedate timestamp DEFAULT NULL,
  manualholdfound boolean DEFAULT NULL, splitclosestatus smallint DEFAULT NULL, targetclosestatus smallint DEFAULT NULL,
  chargedoffstatus smallint DEFAULT NULL, OUT nid bigint, OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _itemaccount (userid, itemid, returnitemid, credititemid, accountnum, accounttype, accountsubtype, debitamount,
    creditamount, feeamount, duedate, manualholdfound, splitclosestatus, targetclosestatus, chargedoffstatus)
  VALUES (userid, itemid, returnitemid, credititemid, accountnum, accounttype, accountsubtype, debitamount, creditamount,
    feeamount, duedate, manualholdfound, splitclosestatus, targetclosestatus, chargedoffstatus)
  RETURNING itemaccountid INTO nid;
  nerr := 0; rows_affected := 1;
END $$;
-- The item's accounts, the first one added being the primary one.
CREATE FUNCTION _itemaccount_select(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'itemaccounts';
BEGIN
  OPEN c FOR SELECT a.*, a.itemaccountid = min(a.itemaccountid) OVER () AS isprimary FROM _itemaccount a
   WHERE a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3 ORDER BY a.itemaccountid;
  RETURN NEXT c;
END $$;
CREATE FUNCTION _itemaccount_update(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  itemaccountid bigint DEFAULT NULL, waitingitemcategoryid int DEFAULT NULL, reverseposting boolean DEFAULT NULL,
  userid int DEFAULT NULL, accountnum varchar DEFAULT NULL, isposted boolean DEFAULT NULL, autocomplete boolean DEFAULT NULL,
  itemcategoryid int DEFAULT NULL, reservation int DEFAULT NULL, debitamount numeric(19,4) DEFAULT NULL,
  creditamount numeric(19,4) DEFAULT NULL, feeamount numeric(19,4) DEFAULT NULL, accounttype varchar DEFAULT NULL,
  accountsubtype varchar DEFAULT NULL, accessnumber varchar DEFAULT NULL, availablebalance numeric(19,4) DEFAULT NULL,
  closingbalance numeric(19,4) DEFAULT NULL, productcode varchar DEFAULT NULL, iscreditonly boolean DEFAULT NULL,
  fullname varchar DEFAULT NULL, address1 varchar DEFAULT NULL, address2 varchar DEFAULT NULL, address3 varchar DEFAULT NULL,
  address4 varchar DEFAULT NULL, city varchar DEFAULT NULL, stateprovince varchar DEFAULT NULL, postalcode varchar DEFAULT NULL,
  countrycode varchar DEFAULT NULL, bankname varchar DEFAULT NULL, duedate timestamp DEFAULT NULL,
  manualholdfound boolean DEFAULT NULL, overdrawnstatus int DEFAULT NULL, splitclosestatus smallint DEFAULT NULL,
  targetclosestatus smallint DEFAULT NULL, chargedoffstatus smallint DEFAULT NULL, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _itemaccount a SET userid = coalesce(userid, a.userid), accountnum = coalesce(accountnum, a.accountnum),
    isposted = coalesce(isposted, a.isposted), autocomplete = coalesce(autocomplete, a.autocomplete),
    itemcategoryid = coalesce(itemcategoryid, a.itemcategoryid), waitingitemcategoryid = coalesce(waitingitemcategoryid, a.waitingitemcategoryid),
    reverseposting = coalesce(reverseposting, a.reverseposting),
    debitamount = coalesce(debitamount, a.debitamount), creditamount = coalesce(creditamount, a.creditamount),
    feeamount = coalesce(feeamount, a.feeamount), accounttype = coalesce(accounttype, a.accounttype),
    accountsubtype = coalesce(accountsubtype, a.accountsubtype), accessnumber = coalesce(accessnumber, a.accessnumber),
    availablebalance = coalesce(availablebalance, a.availablebalance), closingbalance = coalesce(closingbalance, a.closingbalance),
    productcode = coalesce(productcode, a.productcode), iscreditonly = coalesce(iscreditonly, a.iscreditonly),
    fullname = coalesce(fullname, a.fullname), address1 = coalesce(address1, a.address1), address2 = coalesce(address2, a.address2),
    address3 = coalesce(address3, a.address3), address4 = coalesce(address4, a.address4), city = coalesce(city, a.city),
    stateprovince = coalesce(stateprovince, a.stateprovince), postalcode = coalesce(postalcode, a.postalcode),
    countrycode = coalesce(countrycode, a.countrycode), bankname = coalesce(bankname, a.bankname),
    duedate = coalesce(duedate, a.duedate), manualholdfound = coalesce(manualholdfound, a.manualholdfound),
    overdrawnstatus = coalesce(overdrawnstatus, a.overdrawnstatus), splitclosestatus = coalesce(splitclosestatus, a.splitclosestatus),
    targetclosestatus = coalesce(targetclosestatus, a.targetclosestatus), chargedoffstatus = coalesce(chargedoffstatus, a.chargedoffstatus),
    lastupdated = now()
  WHERE a.itemaccountid = itemaccountid;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
  IF isposted AND autocomplete THEN
    PERFORM _item_set(itemid, returnitemid, credititemid, 'itemstatus = 10, lastupdated = now()');
  END IF;
END $$;
CREATE FUNCTION _itemaccount_delete(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  userid int DEFAULT NULL, itemaccountid bigint DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _itemaccount a WHERE ($5 IS NOT NULL AND a.itemaccountid = $5)
     OR ($5 IS NULL AND (a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3)) RETURNING 1)
  SELECT count(*)::int FROM x $$;
CREATE FUNCTION _fngetitemaccountid(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL, accounttype varchar DEFAULT NULL, accountsubtype varchar DEFAULT NULL,
  chargedoffstatus smallint DEFAULT NULL) RETURNS bigint LANGUAGE sql STABLE AS $$
  SELECT min(a.itemaccountid) FROM _itemaccount a WHERE (a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3)
     AND a.accountnum = $4 AND ($5 IS NULL OR a.accounttype = $5) AND (coalesce($6, '') = '' OR a.accountsubtype = $6) $$;
-- Posted: an account of the item (the member account given, or any) is posted.
CREATE FUNCTION _fnisposted(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  memberaccount varchar DEFAULT NULL) RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT EXISTS (SELECT 1 FROM _itemaccount a WHERE (a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3)
     AND coalesce(a.isposted, false) AND ($4 IS NULL OR a.accountnum = $4)) $$;
-- Split: the item is spread over more than one account.
CREATE FUNCTION _fnissplit(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT count(*) > 1 FROM _itemaccount a WHERE a.itemid = $1 OR a.returnitemid = $2 OR a.credititemid = $3 $$;

CREATE FUNCTION _itemmemberaccount_insert(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL, accounttype varchar DEFAULT NULL, accountsubtype varchar DEFAULT NULL,
  OUT nid int, OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  INSERT INTO _itemmemberaccount (itemid, returnitemid, credititemid, accountnum, accounttype, accountsubtype)
  VALUES ($1, $2, $3, $4, $5, $6) RETURNING itemmemberaccountid INTO nid;
  nerr := 0; rows_affected := 1;
END $$;
CREATE FUNCTION _itemmemberaccount_select(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (accountnum varchar, accounttype varchar, accountsubtype varchar) LANGUAGE sql STABLE AS $$
  SELECT m.accountnum, m.accounttype, m.accountsubtype FROM _itemmemberaccount m
   WHERE m.itemid = $1 OR m.returnitemid = $2 OR m.credititemid = $3 ORDER BY m.itemmemberaccountid $$;
CREATE FUNCTION _itemmemberaccount_delete(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _itemmemberaccount m WHERE m.itemid = $1 OR m.returnitemid = $2 OR m.credititemid = $3 RETURNING 1)
  SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- notes, account notes, letters
CREATE FUNCTION _itemnote_insert(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  userid int DEFAULT NULL, reservation int DEFAULT NULL, note varchar DEFAULT NULL, OUT nid int, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  INSERT INTO _itemnote (itemid, returnitemid, credititemid, userid, note) VALUES ($1, $2, $3, $4, $6) RETURNING itemnoteid INTO nid;
  nerr := 0; rows_affected := 1;
END $$;
CREATE FUNCTION _itemnote_update(itemnoteid bigint DEFAULT NULL, userid int DEFAULT NULL, reservation int DEFAULT NULL,
  note varchar DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemnote n SET note = $4, userid = coalesce($2, n.userid), lastupdated = now() WHERE n.itemnoteid = $1 RETURNING 1)
  SELECT count(*)::int FROM x $$;
CREATE FUNCTION _itemnote_select(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (itemnoteid bigint, note varchar, lastupdated timestamp, userid int, itemid bigint, returnitemid bigint,
  credititemid bigint) LANGUAGE sql STABLE AS $$
  SELECT n.itemnoteid, n.note, n.lastupdated, n.userid, n.itemid, n.returnitemid, n.credititemid FROM _itemnote n
   WHERE n.itemid = $1 OR n.returnitemid = $2 OR n.credititemid = $3 ORDER BY n.itemnoteid $$;

CREATE FUNCTION _accountnote_select(itemaccountid bigint DEFAULT NULL)
 RETURNS TABLE (accountnoteid bigint, itemaccountid bigint, note varchar, postingnotedatetime timestamp, postingnotestatus smallint)
 LANGUAGE sql STABLE AS $$
  SELECT n.accountnoteid, n.itemaccountid, n.note, n.postingnotedatetime, n.postingnotestatus FROM _accountnote n
   WHERE n.itemaccountid = $1 ORDER BY n.accountnoteid $$;
-- Adds the note (no @AccountNoteID) or changes it; @nID is the note's ID.
CREATE FUNCTION _accountnote_update(accountnoteid bigint DEFAULT NULL, itemaccountid bigint DEFAULT NULL, note varchar DEFAULT NULL,
  postingnotestatus smallint DEFAULT NULL, reservation int DEFAULT NULL, userid int DEFAULT NULL,
  OUT nid bigint, OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF $1 IS NULL OR $1 <= 0 THEN
    INSERT INTO _accountnote (itemaccountid, note, postingnotestatus, userid,
                              postingnotedatetime)
    VALUES ($2, $3, coalesce($4, 0), $6, CASE WHEN $4 = 3 THEN now() END) RETURNING accountnoteid INTO nid;
  ELSE
    UPDATE _accountnote n SET note = coalesce($3, n.note), postingnotestatus = coalesce($4, n.postingnotestatus),
           postingnotedatetime = CASE WHEN $4 IS DISTINCT FROM n.postingnotestatus THEN now() ELSE n.postingnotedatetime END,
           lastupdated = now()
     WHERE n.accountnoteid = $1 RETURNING n.accountnoteid INTO nid;
  END IF;
  nerr := 0; rows_affected := CASE WHEN nid IS NULL THEN 0 ELSE 1 END;
END $$;
-- Notes of the file's returns whose posting failed.
CREATE FUNCTION _accountnote_getpostingnotefailures(fileid bigint DEFAULT NULL)
 RETURNS TABLE (accountnoteid bigint, returnitemid bigint, itemaccountid bigint, matchaccountnum varchar, accessnumber varchar,
  note varchar, postingnotestatus smallint, postingnotedatetime timestamp) LANGUAGE sql STABLE AS $$
  SELECT n.accountnoteid, a.returnitemid, a.itemaccountid, r.matchaccountnum, a.accessnumber, n.note, n.postingnotestatus,
         n.postingnotedatetime
    FROM _accountnote n JOIN _itemaccount a ON a.itemaccountid = n.itemaccountid
    JOIN _x937_31_returnitem r ON r.returnitemid = a.returnitemid JOIN _allitems i ON i.returnitemid = r.returnitemid
   WHERE n.postingnotestatus = 99 AND ($1 IS NULL OR i.fileid = $1) ORDER BY n.accountnoteid $$;

CREATE FUNCTION _accountletter_select(itemaccountid bigint DEFAULT NULL)
 RETURNS TABLE (accountletterid bigint, itemaccountid bigint, lettertype int, letterstatus int, submitdatetime timestamp,
  prepdatetime timestamp, printdatetime timestamp, prepfilename varchar) LANGUAGE sql STABLE AS $$
  SELECT l.accountletterid, l.itemaccountid, l.lettertype, l.letterstatus, l.submitdatetime, l.prepdatetime, l.printdatetime,
         l.prepfilename FROM _accountletter l WHERE l.itemaccountid = $1 ORDER BY l.accountletterid $$;
-- Adds the letter (no @AccountLetterID) or changes its status; @nID is the letter's ID.
CREATE FUNCTION _accountletter_update(accountletterid bigint DEFAULT NULL, itemaccountid bigint DEFAULT NULL,
  reservation int DEFAULT NULL, prepfilename varchar DEFAULT NULL, letterstatus int DEFAULT NULL, lettertype int DEFAULT NULL,
  OUT nid bigint, OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF $1 IS NULL OR $1 <= 0 THEN
    INSERT INTO _accountletter (itemaccountid, prepfilename, letterstatus, lettertype) VALUES ($2, $4, $5, $6)
    RETURNING accountletterid INTO nid;
  ELSE
    UPDATE _accountletter l SET prepfilename = coalesce($4, l.prepfilename), letterstatus = coalesce($5, l.letterstatus),
           lettertype = coalesce($6, l.lettertype),
           prepdatetime = CASE WHEN $5 = 3 AND $4 IS NOT NULL THEN now() ELSE l.prepdatetime END,
           printdatetime = CASE WHEN $5 = 3 THEN now() ELSE l.printdatetime END
     WHERE l.accountletterid = $1 RETURNING l.accountletterid INTO nid;
  END IF;
  nerr := 0; rows_affected := CASE WHEN nid IS NULL THEN 0 ELSE 1 END;
END $$;
CREATE FUNCTION _accountletter_delete(accountletterid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _accountletter l WHERE l.accountletterid = $1
     OR ($1 IS NULL AND l.itemaccountid IN (SELECT a.itemaccountid FROM _itemaccount a WHERE a.returnitemid = $2)) RETURNING 1)
  SELECT count(*)::int FROM x $$;
-- Letters of the types and statuses given (table-valued parameters; an empty list, as a redo by
-- file, by return item or of all letters sends, means any), with the account and item data the letters print.
CREATE FUNCTION _accountletter_select_byletterstatus(lettertypes _inttabletype[] DEFAULT NULL,
  letterstatuses _inttabletype[] DEFAULT NULL, startdate timestamp DEFAULT NULL, enddate timestamp DEFAULT NULL,
  fileid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'letters';
BEGIN
  OPEN c FOR
  SELECT l.*, r.returnitemid, f.fileid, f.filename, r.returnref, r.itemcategoryid, r.checknum AS checknumaschecknumber, x.holddatetime, a.debitamount, a.accounttype, a.accountsubtype,
         a.closingbalance, a.accountnum, a.accessnumber, a.fullname, a.address1, a.address2, a.address3, a.address4,
         a.city, a.stateprovince, a.postalcode, a.countrycode, a.feeamount, r.returnreason AS returnreasonchar,
         r.recordeddatetime, x.depositdate
    FROM _accountletter l JOIN _itemaccount a ON a.itemaccountid = l.itemaccountid
    JOIN _x937_31_returnitem r ON r.returnitemid = a.returnitemid
    JOIN _allitems i ON i.returnitemid = r.returnitemid JOIN _x937_01_file f ON f.fileid = i.fileid
    LEFT JOIN _itemex x ON x.returnitemid = r.returnitemid
   WHERE (coalesce(cardinality(lettertypes), 0) = 0 OR l.lettertype IN (SELECT t.id FROM unnest(lettertypes) t))
     AND (coalesce(cardinality(letterstatuses), 0) = 0 OR l.letterstatus IN (SELECT t.id FROM unnest(letterstatuses) t))
     AND (startdate IS NULL OR l.submitdatetime >= startdate) AND (enddate IS NULL OR l.submitdatetime <= enddate)
     AND (_accountletter_select_byletterstatus.fileid IS NULL OR i.fileid = _accountletter_select_byletterstatus.fileid)
     AND (_accountletter_select_byletterstatus.returnitemid IS NULL OR r.returnitemid = _accountletter_select_byletterstatus.returnitemid)
   ORDER BY l.accountletterid;
  RETURN NEXT c;
END $$;

-- ---------------------------------------------------------------- adjustments
CREATE FUNCTION _itemadjustment_insert(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, itemcategoryid int DEFAULT NULL, isdebit boolean DEFAULT NULL,
  isbatch boolean DEFAULT NULL, accountname varchar DEFAULT NULL, memberaccount varchar DEFAULT NULL,
  accounttype varchar DEFAULT NULL, amount numeric(19,4) DEFAULT NULL, glaccount varchar DEFAULT NULL,
  accessnumber varchar DEFAULT NULL, description varchar DEFAULT NULL, adjstatus tinyint DEFAULT NULL, adjtype tinyint DEFAULT NULL,
  costcenter varchar DEFAULT NULL, itemaccountid bigint DEFAULT NULL, overdrawnstatus smallint DEFAULT NULL,
  targetitemstatus tinyint DEFAULT NULL, targetclosestatus smallint DEFAULT NULL,
  OUT nid bigint, OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _itemadjustment (userid, itemid, returnitemid, credititemid, fileid, itemcategoryid, isdebit, isbatch, accountname,
    memberaccount, accounttype, amount, glaccount, accessnumber, description, adjstatus, adjtype, costcenter, itemaccountid,
    overdrawnstatus, targetitemstatus, targetclosestatus)
  VALUES (userid, itemid, returnitemid, credititemid, fileid, itemcategoryid, isdebit, isbatch, accountname, memberaccount,
    accounttype, amount, glaccount, accessnumber, description, adjstatus, adjtype, costcenter, itemaccountid, overdrawnstatus,
    targetitemstatus, targetclosestatus)
  RETURNING itemadjustmentid INTO nid;
  nerr := 0; rows_affected := 1;
END $$;
CREATE FUNCTION _itemadjustment_update(itemadjustmentid bigint DEFAULT NULL, adjstatus tinyint DEFAULT NULL, userid int DEFAULT NULL,
  OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemadjustment a SET adjstatus = $2, userid = coalesce($3, a.userid), lastupdated = now()
   WHERE a.itemadjustmentid = $1 RETURNING 1) SELECT count(*)::int FROM x $$;
-- The filter of the adjustment readers (each filter applies when given).
CREATE FUNCTION _itemadjustment_filter(a _itemadjustment, itemid bigint, returnitemid bigint, credititemid bigint, adjstatus tinyint,
  adjtype tinyint, itemadjustmentid bigint, isdebit boolean, isbatch boolean, fileid bigint) RETURNS boolean
 LANGUAGE sql IMMUTABLE AS $$
  SELECT ($2 IS NULL OR a.itemid = $2) AND ($3 IS NULL OR a.returnitemid = $3) AND ($4 IS NULL OR a.credititemid = $4)
     AND ($5 IS NULL OR a.adjstatus = $5) AND ($6 IS NULL OR a.adjtype = $6) AND ($7 IS NULL OR a.itemadjustmentid = $7)
     AND ($8 IS NULL OR a.isdebit = $8) AND ($9 IS NULL OR a.isbatch = $9) AND ($10 IS NULL OR a.fileid = $10) $$;
CREATE FUNCTION _itemadjustment_select(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  adjstatus tinyint DEFAULT NULL, adjtype tinyint DEFAULT NULL, itemadjustmentid bigint DEFAULT NULL, isdebit boolean DEFAULT NULL,
  isbatch boolean DEFAULT NULL, fileid bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'adjustments';
BEGIN
  OPEN c FOR
  SELECT a.*, ia.accountsubtype, r.routingnum, r.returnref, r.returnreason, r.itemstatus, r.returnstatus, r.sequencenum,
         r.accountnum AS checkaccountnum, r.checknum, ia.isposted, ia.availablebalance, ia.productcode, ia.bankname,
         ia.manualholdfound, coalesce(x.ispapercapture, false) AS ispapercapture, x.papercapturegenletter, x.depositdate,
         x.lastsplitcategoryid, ia.feeamount, NULL::varchar AS postingnote
    FROM _itemadjustment a LEFT JOIN _itemaccount ia ON ia.itemaccountid = a.itemaccountid
    LEFT JOIN _x937_31_returnitem r ON r.returnitemid = a.returnitemid LEFT JOIN _itemex x ON x.returnitemid = a.returnitemid
   WHERE _itemadjustment_filter(a, $1, $2, $3, $4, $5, $6, $7, $8, $9) ORDER BY a.itemadjustmentid;
  RETURN NEXT c;
END $$;
CREATE FUNCTION _itemadjustment_exists(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  adjstatus tinyint DEFAULT NULL, adjtype tinyint DEFAULT NULL, itemadjustmentid bigint DEFAULT NULL, isdebit boolean DEFAULT NULL,
  isbatch boolean DEFAULT NULL, fileid bigint DEFAULT NULL, INOUT adjexists int DEFAULT NULL) LANGUAGE sql STABLE AS $$
  SELECT count(*)::int FROM _itemadjustment a WHERE _itemadjustment_filter(a, $1, $2, $3, $4, $5, $6, $7, $8, $9) $$;
-- Member adjustments of the file that failed (status 99) are set to be tried again (1).
CREATE FUNCTION _itemadjustment_retrymemberfailures(fileid bigint DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemadjustment a SET adjstatus = 1, lastupdated = now()
   WHERE a.adjstatus = 99 AND NOT coalesce(a.isbatch, false) AND ($1 IS NULL OR a.fileid = $1) RETURNING 1)
  SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- history, benchmark, biller trace
-- Builds the stored clearing history of a return (kept until @Redo): the forward item it matched,
-- with its BOFD addendum (26), and every return of that item, this one included, with its first addendum A (32).
CREATE FUNCTION _itemhistory_update(bankrt varchar DEFAULT NULL, returnitemid bigint DEFAULT NULL, redo boolean DEFAULT NULL,
  OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF coalesce($3, false) THEN DELETE FROM _itemhistory h WHERE h.returnitemid = $2; END IF;
  rows_affected := 0;
  IF EXISTS (SELECT 1 FROM _itemhistory h WHERE h.returnitemid = $2) THEN RETURN; END IF;
  INSERT INTO _itemhistory (returnitemid, matchitemid, sequencenum, recordeddatetime, itemamount, itemchannelid, matchaccountnum,
    bofdbusinessdate, bofdaddendcount, bankrt)
  SELECT $2, i.itemid, i.sequencenum, i.recordeddatetime, i.itemamt, i.itemchannelid, a.bofddepaccntnum, a.bofdbusinessdt,
         (SELECT count(*)::int FROM _x937_26_addenduma z WHERE z.itemid = i.itemid), $1
    FROM _x937_31_returnitem r JOIN _x937_25_item i ON i.itemid = r.matchitemid
    LEFT JOIN LATERAL (SELECT * FROM _x937_26_addenduma z WHERE z.itemid = i.itemid ORDER BY z.addendaid LIMIT 1) a ON true
   WHERE r.returnitemid = $2;
  INSERT INTO _itemhistory (returnitemid, matchreturnitemid, sequencenum, recordeddatetime, itemamount, itemchannelid,
    matchaccountnum, bofdbusinessdate, bofdaddendcount, matchreturnref, bankrt)
  SELECT $2, o.returnitemid, o.sequencenum, o.recordeddatetime, o.itemamt, o.itemchannelid, coalesce(o.matchaccountnum, a.bofddepaccountnum),
         to_timestamp(nullif(trim(a.bofdbusinessdate), ''), 'YYYYMMDD')::timestamp,
         (SELECT count(*)::int FROM _x937_32_returnaddenduma z WHERE z.returnitemid = o.returnitemid), o.returnref, $1
    FROM _x937_31_returnitem r JOIN _x937_31_returnitem o ON o.matchitemid = r.matchitemid
    LEFT JOIN LATERAL (SELECT * FROM _x937_32_returnaddenduma z WHERE z.returnitemid = o.returnitemid ORDER BY z.retaddendaid LIMIT 1) a ON true
   WHERE r.returnitemid = $2;
  SELECT count(*)::int INTO rows_affected FROM _itemhistory h WHERE h.returnitemid = $2;
END $$;
-- The stored clearing history of a return, newest first, a missing match as -1 (X9Query's "none"); with @Include68 also
-- the first biller trace (68) of each row's matched item, the columns DbBillerTrace.Read reads (its ReturnItemID is the row's).
CREATE FUNCTION _itemhistory_select(returnitemid bigint DEFAULT NULL, include68 boolean DEFAULT NULL)
 RETURNS TABLE (returnitemid bigint, matchitemid bigint, matchreturnitemid bigint, sequencenum varchar, recordeddatetime timestamp,
  itemamount numeric(19,4), itemchannelid int, bofddepaccountnum varchar, bofdbusinessdate timestamp, bofdaddendcount int,
  returnref bigint, billertraceid bigint, itemid bigint, fileid bigint, bundleid bigint, clid bigint, userdata varchar,
  owneridentifier varchar, earlywarningcode1 varchar, earlywarningcode2 varchar, earlywarningcode3 varchar, membertier varchar,
  memberscore varchar) LANGUAGE sql STABLE AS $$
  SELECT h.returnitemid, coalesce(h.matchitemid, -1), coalesce(h.matchreturnitemid, -1), h.sequencenum, h.recordeddatetime, h.itemamount, h.itemchannelid,
         h.matchaccountnum, h.bofdbusinessdate, h.bofdaddendcount, h.matchreturnref, b.billertraceid, b.itemid, b.fileid,
         b.bundleid, b.clid, b.userdata, b.owneridentifier, b.earlywarningcode1, b.earlywarningcode2, b.earlywarningcode3,
         b.membertier, b.memberscore
    FROM _itemhistory h
    LEFT JOIN LATERAL (SELECT * FROM _x937_68_billertrace z WHERE coalesce($2, false)
                        AND (z.itemid = h.matchitemid OR z.returnitemid = h.matchreturnitemid) ORDER BY z.billertraceid LIMIT 1) b ON true
   WHERE h.returnitemid = $1
   ORDER BY h.recordeddatetime DESC, h.matchreturnitemid DESC NULLS LAST, h.matchitemid DESC NULLS LAST $$;

CREATE FUNCTION _itembenchmark_update(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  benchmarktype smallint DEFAULT NULL, start boolean DEFAULT NULL, "end" boolean DEFAULT NULL, clear boolean DEFAULT NULL,
  OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  IF coalesce($7, false) THEN
    DELETE FROM _itembenchmark b WHERE (b.itemid = $1 OR b.returnitemid = $2 OR b.credititemid = $3) AND b.benchmarktype = $4;
  END IF;
  IF coalesce($5, false) THEN
    INSERT INTO _itembenchmark (itemid, returnitemid, credititemid, benchmarktype, startdttm) VALUES ($1, $2, $3, $4, now());
  END IF;
  IF coalesce($6, false) THEN
    UPDATE _itembenchmark b SET enddttm = now() WHERE b.itembenchmarkid = (SELECT max(z.itembenchmarkid) FROM _itembenchmark z
      WHERE (z.itemid = $1 OR z.returnitemid = $2 OR z.credititemid = $3) AND z.benchmarktype = $4);
  END IF;
  rows_affected := 1;
END $$;

CREATE FUNCTION _x937_68_billertrace_select(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (billertraceid bigint, itemid bigint, returnitemid bigint, fileid bigint, bundleid bigint, clid bigint, userdata varchar,
  owneridentifier varchar, earlywarningcode1 varchar, earlywarningcode2 varchar, earlywarningcode3 varchar, membertier varchar,
  memberscore varchar) LANGUAGE sql STABLE AS $$
  SELECT b.billertraceid, b.itemid, b.returnitemid, b.fileid, b.bundleid, b.clid, b.userdata, b.owneridentifier,
         b.earlywarningcode1, b.earlywarningcode2, b.earlywarningcode3, b.membertier, b.memberscore
    FROM _x937_68_billertrace b WHERE b.itemid = $1 OR b.returnitemid = $2 ORDER BY b.billertraceid $$;

-- ---------------------------------------------------------------- file check list
-- The row of a received file is found by its name when one is given (the pre-load gives the bare name, the
-- validation passes the path in their work folder: the name is kept without the folder) and by @FileRef
-- otherwise (the load, the validation and suspect passes, routing); a name not seen yet makes the row.
CREATE FUNCTION _filechecklist_update(fileref bigint DEFAULT NULL, receivedfilename varchar DEFAULT NULL,
  tiffpassfilename1 varchar DEFAULT NULL, tiffpassfilename2 varchar DEFAULT NULL, micriqapassfilename varchar DEFAULT NULL,
  staleminutes int DEFAULT NULL, convertto187 int DEFAULT NULL, tiffpass int DEFAULT NULL, micriqapass int DEFAULT NULL,
  carpass int DEFAULT NULL, databaseload int DEFAULT NULL, endorsepass int DEFAULT NULL, routingpass int DEFAULT NULL,
  OUT nerr int, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
DECLARE nm varchar := nullif(regexp_replace(receivedfilename, '^.*[\\/]', ''), '');
        id bigint;
BEGIN
  SELECT f.filechecklistid INTO id FROM _filechecklist f WHERE f.receivedfilename = nm;
  IF id IS NULL THEN
    SELECT f.filechecklistid INTO id FROM _filechecklist f WHERE f.fileref = fileref ORDER BY f.filechecklistid DESC LIMIT 1;
  END IF;
  IF id IS NULL AND nm IS NOT NULL THEN
    INSERT INTO _filechecklist AS f (receivedfilename, fileref) VALUES (nm, fileref) RETURNING f.filechecklistid INTO id;
  END IF;
  UPDATE _filechecklist f SET fileref = coalesce(fileref, f.fileref),
    tiffpassfilename1 = coalesce(tiffpassfilename1, f.tiffpassfilename1), tiffpassfilename2 = coalesce(tiffpassfilename2, f.tiffpassfilename2),
    micriqapassfilename = coalesce(micriqapassfilename, f.micriqapassfilename),
    convertto187 = coalesce(convertto187, f.convertto187), convertto187datetime = CASE WHEN convertto187 IS NULL THEN f.convertto187datetime ELSE now() END,
    tiffpass = coalesce(tiffpass, f.tiffpass), tiffpassdatetime = CASE WHEN tiffpass IS NULL THEN f.tiffpassdatetime ELSE now() END,
    micriqapass = coalesce(micriqapass, f.micriqapass), micriqapassdatetime = CASE WHEN micriqapass IS NULL THEN f.micriqapassdatetime ELSE now() END,
    carpass = coalesce(carpass, f.carpass), carpassdatetime = CASE WHEN carpass IS NULL THEN f.carpassdatetime ELSE now() END,
    databaseload = coalesce(databaseload, f.databaseload), datebaseloaddatetime = CASE WHEN databaseload IS NULL THEN f.datebaseloaddatetime ELSE now() END,
    endorsepass = coalesce(endorsepass, f.endorsepass), endorsepassdatetime = CASE WHEN endorsepass IS NULL THEN f.endorsepassdatetime ELSE now() END,
    routingpass = coalesce(routingpass, f.routingpass), routingpassdatetime = CASE WHEN routingpass IS NULL THEN f.routingpassdatetime ELSE now() END
  WHERE f.filechecklistid = id;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
  nerr := 0;
END $$;
-- A file of this name was received within the last @StaleMinutes.
CREATE FUNCTION _fnalreadyinfilechecklist(receivedfilename varchar DEFAULT NULL, staleminutes int DEFAULT NULL) RETURNS boolean
 LANGUAGE sql STABLE AS $$
  SELECT EXISTS (SELECT 1 FROM _filechecklist f WHERE f.receivedfilename = $1
     AND ($2 IS NULL OR f.receiveddatetime >= now() - make_interval(mins => $2))) $$;

-- ---------------------------------------------------------------- summaries
-- Recounts the summary rows of a file (GroupBy 1 file, 2 bundle, 3 cash letter, 4 vendor: the file's
-- VendorIdentifier in GroupAltID; the code's EGroupBy), or only those of the grouping given, and the
-- per-category counts below them; the rows it writes are calculated (CalcStatus 0, ECalcStatus).
CREATE FUNCTION _itemsummary_recalcfile(fileid bigint DEFAULT NULL, groupby int DEFAULT NULL, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  DELETE FROM _itemsummary s WHERE s.fileid = $1 AND ($2 IS NULL OR s.groupby = $2);
  WITH it AS (SELECT a.*, coalesce(i.markedforreturnreason, r.markedforreturnreason) AS mfr,
                     coalesce(i.ismicrduplicate, false) OR coalesce(i.isimageduplicate, false) AS isdup,
                     coalesce(r.matchtype, i.matchtype) AS mt
                FROM _allitems a LEFT JOIN _x937_25_item i ON i.itemid = a.itemid
                LEFT JOIN _x937_31_returnitem r ON r.returnitemid = a.returnitemid WHERE a.fileid = $1),
       g AS (SELECT 1 AS groupby, it.fileid AS groupid, it.* FROM it
             UNION ALL SELECT 2, it.bundleid, it.* FROM it UNION ALL SELECT 3, it.clid, it.* FROM it
             UNION ALL SELECT 4, it.fileid, it.* FROM it)
  INSERT INTO _itemsummary (fileid, groupby, groupid, groupaltid, calcstatus, calcdttm, isreturnfile, numitems, numbundles, numcashletters,
    numfiles, numitemsmarkedforreturn, numitemsreturned, numduplicateitemsdetected, totalitemamount,
    totalmarkedforreturnitemamount, totalreturneditemamount, totalduplicateitemamount, numitemswaitingreview,
    totalwaitingreviewitemamount, numitemscomplete, totalcompleteitemamount, numitemsunmatched, totalunmatcheditemamount)
  SELECT $1, g.groupby, g.groupid, CASE WHEN g.groupby = 4 THEN (SELECT f.vendoridentifier FROM _x937_01_file f WHERE f.fileid = $1) END,
         0, now(), _fnisreturnfile($1), count(*), count(DISTINCT g.bundleid), count(DISTINCT g.clid), 1,
         count(*) FILTER (WHERE g.itemstatus = 1), count(*) FILTER (WHERE g.itemstatus = 2), count(*) FILTER (WHERE g.isdup),
         coalesce(sum(g.itemamt), 0), coalesce(sum(g.itemamt) FILTER (WHERE g.itemstatus = 1), 0),
         coalesce(sum(g.itemamt) FILTER (WHERE g.itemstatus = 2), 0), coalesce(sum(g.itemamt) FILTER (WHERE g.isdup), 0),
         count(*) FILTER (WHERE g.itemstatus = 3), coalesce(sum(g.itemamt) FILTER (WHERE g.itemstatus = 3), 0),
         count(*) FILTER (WHERE g.itemstatus = 10), coalesce(sum(g.itemamt) FILTER (WHERE g.itemstatus = 10), 0),
         count(*) FILTER (WHERE g.mt = 99), coalesce(sum(g.itemamt) FILTER (WHERE g.mt = 99), 0)
    FROM g WHERE $2 IS NULL OR g.groupby = $2 GROUP BY g.groupby, g.groupid;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
  -- subcount1..8 count the statuses of _dbversion's eight sub-category slots (the business queues' sub queues)
  INSERT INTO _itemcategorysummary (summaryid, itemcategoryid, totalcount, totalamount, subcount, subamount,
    subcount1, subamount1, subcount2, subamount2, subcount3, subamount3, subcount4, subamount4,
    subcount5, subamount5, subcount6, subamount6, subcount7, subamount7, subcount8, subamount8)
  SELECT s.summaryid, a.itemcategoryid, count(*), coalesce(sum(a.itemamt), 0), count(*) FILTER (WHERE a.itemstatus = 3),
         coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = 3), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus1), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus1), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus2), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus2), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus3), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus3), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus4), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus4), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus5), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus5), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus6), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus6), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus7), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus7), 0),
         count(*) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus8), coalesce(sum(a.itemamt) FILTER (WHERE a.itemstatus = v.subcategoryitemstatus8), 0)
    FROM _itemsummary s CROSS JOIN (SELECT * FROM _dbversion WHERE id = 1) v JOIN _allitems a ON a.fileid = s.fileid
     AND ((s.groupby = 1) OR (s.groupby = 2 AND a.bundleid = s.groupid) OR (s.groupby = 3 AND a.clid = s.groupid))
   WHERE s.fileid = $1 AND ($2 IS NULL OR s.groupby = $2) AND a.itemcategoryid IS NOT NULL GROUP BY s.summaryid, a.itemcategoryid;
END $$;
-- Marks the summaries of the files received today (or of the one file given) for recounting
-- (CalcStatus 1); each grouping's _ItemSummary_Calc then recounts them.
CREATE FUNCTION _itemsummary_recalctoday(fileid bigint DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemsummary s SET calcstatus = 1 FROM _x937_01_file z
              WHERE z.fileid = s.fileid AND (($1 IS NULL AND z.recddttm >= date_trunc('day', now())) OR z.fileid = $1) RETURNING 1)
  SELECT count(*)::int FROM x $$;
-- Recounts the summary rows of the grouping given (0 or none: all) of the files that have none yet
-- or whose rows are marked for recounting (at most @MaxPreCalcCount files, the newest first), or of the one file given;
-- the row count is the summary rows written, @PreCalcCount the files still waiting.
CREATE FUNCTION _itemsummary_calc(groupby int DEFAULT NULL, maxprecalccount int DEFAULT NULL, fileid bigint DEFAULT NULL,
  INOUT precalccount int DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE f bigint; g int := nullif($1, 0);
BEGIN
  rows_affected := 0;
  FOR f IN SELECT z.fileid FROM _x937_01_file z
            WHERE ($3 IS NULL OR z.fileid = $3) AND NOT z.flagfordeletion AND ($3 IS NOT NULL OR _itemsummary_waiting(z.fileid, g))
            ORDER BY z.recddttm DESC, z.fileid DESC LIMIT coalesce($2, 100) LOOP
    -- a file with no summary yet gets the rows of every grouping
    rows_affected := rows_affected + _itemsummary_recalcfile(f, CASE WHEN EXISTS (SELECT 1 FROM _itemsummary s WHERE s.fileid = f) THEN g END);
  END LOOP;
  SELECT count(*)::int INTO precalccount FROM _x937_01_file z WHERE NOT z.flagfordeletion AND _itemsummary_waiting(z.fileid, g);
END $$;
-- Whether a file's summary rows of a grouping (null: any) are marked for recounting, or missing
-- while the file holds items.
CREATE FUNCTION _itemsummary_waiting(fileid bigint, groupby int) RETURNS boolean LANGUAGE sql STABLE AS $$
  SELECT (NOT EXISTS (SELECT 1 FROM _itemsummary s WHERE s.fileid = $1 AND ($2 IS NULL OR s.groupby = $2))
          AND EXISTS (SELECT 1 FROM _allitems a WHERE a.fileid = $1))
      OR EXISTS (SELECT 1 FROM _itemsummary s WHERE s.fileid = $1 AND ($2 IS NULL OR s.groupby = $2) AND s.calcstatus <> 0) $$;
CREATE FUNCTION _updateitemsummary(bundleid bigint DEFAULT NULL, OUT rows_affected int) LANGUAGE sql AS $$
  SELECT _itemsummary_recalcfile((SELECT c.fileid FROM _x937_20_bundle b JOIN _x937_10_cashletter c ON c.clid = b.clid
                                   WHERE b.bundleid = $1)) $$;
-- The earliest receive time that still shows about @SuggestedTop items on a page.
CREATE FUNCTION _fnminrecordeddttm(suggestedtop int DEFAULT NULL) RETURNS timestamp LANGUAGE sql STABLE AS $$
  SELECT coalesce(min(t.recordeddatetime), date_trunc('day', now())) FROM
    (SELECT a.recordeddatetime FROM _allitems a ORDER BY a.recordeddatetime DESC LIMIT coalesce($1, 100)) t $$;

-- ---------------------------------------------------------------- images and export
-- Where the images of the items asked for are: file, position and length of front and back.
CREATE FUNCTION _x937_getitemimageandfiledetail(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL) RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'imagedetail';
BEGIN
  OPEN c FOR
  SELECT i.itemid AS id, '25'::varchar AS recordtype, i.frontimagedataindex, i.frontimagedatalength, i.rearimagedataindex,
         i.rearimagedatalength, f.fileurl, f.filename, f.fileid, c2.clid, b.bundleid
    FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid JOIN _x937_10_cashletter c2 ON c2.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c2.fileid WHERE i.itemid = $1
  UNION ALL
  SELECT r.returnitemid, '31', r.frontimagedataindex, r.frontimagedatalength, r.rearimagedataindex, r.rearimagedatalength,
         f.fileurl, f.filename, f.fileid, c2.clid, b.bundleid
    FROM _x937_31_returnitem r JOIN _x937_20_bundle b ON b.bundleid = r.bundleid JOIN _x937_10_cashletter c2 ON c2.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c2.fileid WHERE r.returnitemid = $2
  UNION ALL
  SELECT x.credititemid, '61', x.frontimagedataindex, x.frontimagedatalength, x.rearimagedataindex, x.rearimagedatalength,
         f.fileurl, f.filename, f.fileid, c2.clid, b.bundleid
    FROM _x937_61_credititem x JOIN _x937_20_bundle b ON b.bundleid = x.bundleid JOIN _x937_10_cashletter c2 ON c2.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c2.fileid WHERE x.credititemid = $3;
  RETURN NEXT c;
END $$;

-- Items for the image archive: paid forward items and returned items received in the range.
CREATE FUNCTION _export_getimagearchiveitems(startdate timestamp DEFAULT NULL, enddate timestamp DEFAULT NULL,
  fileid bigint DEFAULT NULL, forpayed boolean DEFAULT NULL, forreturned boolean DEFAULT NULL)
 RETURNS TABLE (forpayed boolean, forreturned boolean, filename varchar, cashletterbusinessdate timestamp, tracersequencenum varchar,
  checknumber varchar, accountnumber varchar, itemamount numeric(19,4), frontimagedataindex bigint, frontimagedatalength int,
  rearimagedataindex bigint, rearimagedatalength int, returncode varchar, catalystreturncode varchar, returndatetime timestamp)
 LANGUAGE sql STABLE AS $$
  SELECT i.itemstatus <> 2, i.itemstatus = 2, f.filename, c.businessdt, i.sequencenum, i.checknum, i.accountnum, i.itemamt,
         i.frontimagedataindex, i.frontimagedatalength, i.rearimagedataindex, i.rearimagedatalength,
         CASE WHEN i.itemstatus = 2 THEN i.markedforreturnreason END, CASE WHEN i.itemstatus = 2 THEN i.markedforreturncatalystreason END,
         i.returndatetime
    FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid JOIN _x937_10_cashletter c ON c.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c.fileid
   WHERE ($3 IS NULL OR f.fileid = $3) AND ($1 IS NULL OR f.recddttm >= $1) AND ($2 IS NULL OR f.recddttm <= $2)
     AND ((coalesce($4, true) AND i.itemstatus <> 2) OR (coalesce($5, true) AND i.itemstatus = 2))
   ORDER BY i.itemid $$;

-- ---------------------------------------------------------------- suspects (X9Suspect, LINQ)
CREATE FUNCTION _itemsuspect_insert(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, channelid int DEFAULT NULL, suspecttype smallint DEFAULT NULL,
  suspectstatus smallint DEFAULT NULL, userid int DEFAULT NULL, suspectfields varchar DEFAULT NULL, INOUT updated int DEFAULT NULL,
  OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  INSERT INTO _itemsuspect (itemid, returnitemid, bundleid, clid, fileid, channelid, suspecttype, suspectstatus, suspectuserid,
    suspectdatetime, suspectfields)
  VALUES ($1, $2, $3, $4, $5, $6, $7, $8, $9, now(), $10)
  ON CONFLICT (coalesce(itemid, 0), coalesce(returnitemid, 0), suspecttype) DO UPDATE SET suspectstatus = excluded.suspectstatus,
     suspectuserid = excluded.suspectuserid, suspectdatetime = now(), suspectfields = excluded.suspectfields;
  GET DIAGNOSTICS updated = ROW_COUNT;
  return_value := 0;
END $$;
CREATE FUNCTION _itemsuspect_update(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, suspecttype smallint DEFAULT NULL, suspectstatus smallint DEFAULT NULL,
  userid int DEFAULT NULL, OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  UPDATE _itemsuspect s SET suspectstatus = $7, suspectuserid = $8, suspectdatetime = now()
   WHERE s.itemid IS NOT DISTINCT FROM $1 AND s.returnitemid IS NOT DISTINCT FROM $2 AND ($6 IS NULL OR s.suspecttype = $6);
  GET DIAGNOSTICS return_value = ROW_COUNT;
END $$;

-- ---------------------------------------------------------------- LINQ-mapped and inline functions
CREATE FUNCTION _fndateonly(smalldatetime timestamp) RETURNS timestamp LANGUAGE sql IMMUTABLE AS $$ SELECT date_trunc('day', $1) $$;
-- The routing number a return goes to: the one typed in, else the BOFD's (when the item carries a
-- BOFD indicator), else the bundle's return routing number, else the institution's.
CREATE FUNCTION _fnreturnroutingnum(r20returnroutingnum varchar, r25bofdindicator varchar, r20instroutingnum varchar,
  r26bofdroutingnum varchar, manualroutingnum varchar) RETURNS varchar LANGUAGE sql IMMUTABLE AS $$
  SELECT coalesce(nullif(trim($5), ''),
                  CASE WHEN upper(coalesce($2, '')) IN ('Y', 'U') THEN nullif(trim($4), '') END,
                  nullif(trim($1), ''), nullif(trim($3), '')) $$;
-- The last ID made before today: the generators number today's IDs after it.
CREATE FUNCTION _fnlastitemidfromyesterday() RETURNS bigint LANGUAGE sql STABLE AS $$
  SELECT coalesce(max(i.itemid), 0) FROM _x937_25_item i WHERE i.recordeddatetime < date_trunc('day', now()) $$;
CREATE FUNCTION _fnlastbundleidfromyesterday() RETURNS bigint LANGUAGE sql STABLE AS $$
  SELECT coalesce(max(b.bundleid), 0) FROM _x937_20_bundle b JOIN _x937_10_cashletter c ON c.clid = b.clid
    JOIN _x937_01_file f ON f.fileid = c.fileid WHERE f.recddttm < date_trunc('day', now()) $$;
CREATE FUNCTION _fnlastclidfromyesterday() RETURNS bigint LANGUAGE sql STABLE AS $$
  SELECT coalesce(max(c.clid), 0) FROM _x937_10_cashletter c JOIN _x937_01_file f ON f.fileid = c.fileid
   WHERE f.recddttm < date_trunc('day', now()) $$;
-- An item marked for return (status 1) that can't be returned: no reason, or no return routing number.
CREATE FUNCTION _fninvalidmarkedforreturn(itemstatus int, markedforreturnreason varchar, returnroutingnum varchar) RETURNS boolean
 LANGUAGE sql IMMUTABLE AS $$
  SELECT coalesce($1, 0) = 1 AND (coalesce(trim($2), '') = '' OR length(coalesce(trim($3), '')) <> 9) $$;
-- The original forward item of a return and what its clearing history says (OriginalHistoryInfo).
CREATE FUNCTION _tfnoriginalhistorywithitemhistory(matchroutingnum varchar, returnitemid bigint)
 RETURNS TABLE (returnitemid bigint, bestdepaccountnum varchar, bestdepositdate timestamp, bestendorsingseqnum varchar, originalitemid bigint,
  originalitemamount numeric(19,4), firstreturnitemid bigint, original28endorsingseqnum varchar, this35endorsingseqnum varchar,
  thismatchdepaccountnum varchar, original26depaccountnum varchar, firstreturnmatchdepaccountnum varchar,
  firstreturn32depaccountnum varchar, thisdepositdate timestamp, firstreturnmatchdepositdate timestamp,
  original26businessdate timestamp, firstreturn32businessdate timestamp, firstreturn35businessdate timestamp)
 LANGUAGE sql STABLE AS $$
  WITH t AS (SELECT * FROM _x937_31_returnitem r WHERE r.returnitemid = $2),
       o AS (SELECT i.* FROM _x937_25_item i, t WHERE i.itemid = t.matchitemid),
       fr AS (SELECT r.* FROM _x937_31_returnitem r, t WHERE r.matchitemid = t.matchitemid ORDER BY r.returnitemid LIMIT 1),
       a26 AS (SELECT a.* FROM _x937_26_addenduma a, o WHERE a.itemid = o.itemid ORDER BY a.addendaid LIMIT 1),
       c28 AS (SELECT c.* FROM _x937_28_addendumc c, o WHERE c.itemid = o.itemid AND ($1 IS NULL OR c.endorsingroutingnum = $1)
                ORDER BY c.addendcid LIMIT 1),
       d35 AS (SELECT d.* FROM _x937_35_returnaddendumd d, t WHERE d.returnitemid = t.returnitemid ORDER BY d.retaddenddid LIMIT 1),
       f32 AS (SELECT a.* FROM _x937_32_returnaddenduma a, fr WHERE a.returnitemid = fr.returnitemid ORDER BY a.retaddendaid LIMIT 1),
       f35 AS (SELECT d.* FROM _x937_35_returnaddendumd d, fr WHERE d.returnitemid = fr.returnitemid ORDER BY d.retaddenddid LIMIT 1),
       tx AS (SELECT x.* FROM _itemex x, t WHERE x.returnitemid = t.returnitemid),
       fx AS (SELECT x.* FROM _itemex x, fr WHERE x.returnitemid = fr.returnitemid)
  SELECT $2, coalesce((SELECT matchaccountnum FROM t), (SELECT bofddepaccntnum FROM a26)),
         coalesce((SELECT depositdate FROM tx), (SELECT bofdbusinessdt FROM a26)),
         coalesce((SELECT endorsingseqnum FROM c28), (SELECT endorsingseqnum FROM d35)),
         (SELECT itemid FROM o), (SELECT itemamt FROM o), (SELECT returnitemid FROM fr),
         (SELECT endorsingseqnum FROM c28), (SELECT endorsingseqnum FROM d35), (SELECT matchaccountnum FROM t),
         (SELECT bofddepaccntnum FROM a26), (SELECT matchaccountnum FROM fr), (SELECT bofddepaccountnum FROM f32),
         (SELECT depositdate FROM tx), (SELECT depositdate FROM fx), (SELECT bofdbusinessdt FROM a26),
         to_timestamp((SELECT bofdbusinessdate FROM f32), 'YYYYMMDD')::timestamp, (SELECT endorsingbankdt FROM f35) $$;
