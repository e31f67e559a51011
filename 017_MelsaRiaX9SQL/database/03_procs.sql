-- X9ImageClearing: settings, log, users, reservations, calendar, reference lists and file procedures
-- X9SQL's Db* classes call. Stand-in convention: procedure = function, parameters by name without @
-- (every one has a default, since callers send only some), OUTPUT parameters are OUT/INOUT
-- columns (@nID/@nErr: OUT nid/nerr), a scalar UDF returns its value.

-- ---------------------------------------------------------------- version and settings
CREATE FUNCTION _dbversion_getsettings(
  INOUT systemmode tinyint DEFAULT NULL, INOUT version varchar DEFAULT NULL, INOUT tracesql boolean DEFAULT NULL,
  INOUT ifauxisnullusertandonusonly boolean DEFAULT NULL, INOUT vendors text DEFAULT NULL,
  INOUT businessunits text DEFAULT NULL, INOUT feeamount numeric(19,4) DEFAULT NULL,
  INOUT websiteuserid int DEFAULT NULL, INOUT serviceuserid int DEFAULT NULL, INOUT databaseuserid int DEFAULT NULL,
  INOUT systemshortname varchar DEFAULT NULL, INOUT doingmaintenance boolean DEFAULT NULL,
  INOUT sqlmonitorpercentoftimeout int DEFAULT NULL,
  INOUT subcategoryitemstatus1 tinyint DEFAULT NULL, INOUT subcategoryitemstatus2 tinyint DEFAULT NULL,
  INOUT subcategoryitemstatus3 tinyint DEFAULT NULL, INOUT subcategoryitemstatus4 tinyint DEFAULT NULL,
  INOUT subcategoryitemstatus5 tinyint DEFAULT NULL, INOUT subcategoryitemstatus6 tinyint DEFAULT NULL,
  INOUT subcategoryitemstatus7 tinyint DEFAULT NULL, INOUT subcategoryitemstatus8 tinyint DEFAULT NULL)
 LANGUAGE plpgsql STABLE AS $$
#variable_conflict use_column
BEGIN
  SELECT v.systemmode, v.version, v.tracesql, v.ifauxisnullusertandonusonly, v.vendors, v.businessunits, v.feeamount,
         v.websiteuserid, v.serviceuserid, v.databaseuserid, v.systemshortname, v.doingmaintenance,
         v.sqlmonitorpercentoftimeout, v.subcategoryitemstatus1, v.subcategoryitemstatus2, v.subcategoryitemstatus3,
         v.subcategoryitemstatus4, v.subcategoryitemstatus5, v.subcategoryitemstatus6, v.subcategoryitemstatus7,
         v.subcategoryitemstatus8
    INTO systemmode, version, tracesql, ifauxisnullusertandonusonly, vendors, businessunits, feeamount,
         websiteuserid, serviceuserid, databaseuserid, systemshortname, doingmaintenance,
         sqlmonitorpercentoftimeout, subcategoryitemstatus1, subcategoryitemstatus2, subcategoryitemstatus3,
         subcategoryitemstatus4, subcategoryitemstatus5, subcategoryitemstatus6, subcategoryitemstatus7,
         subcategoryitemstatus8
    FROM _dbversion v WHERE v.id = 1;
END $$;

-- Settings saved from the settings pages; a value not sent keeps the stored one.
CREATE FUNCTION _dbversion_update(
  version varchar DEFAULT NULL, systemmode tinyint DEFAULT NULL, tracesql boolean DEFAULT NULL,
  ifauxisnullusertandonusonly boolean DEFAULT NULL, vendors text DEFAULT NULL, businessunits text DEFAULT NULL,
  completeitemcategoryid bigint DEFAULT NULL, completeditemstatus tinyint DEFAULT NULL,
  redeposititemcategoryid bigint DEFAULT NULL, redeposititemstatus tinyint DEFAULT NULL,
  sqlmonitorpercentoftimeout int DEFAULT NULL, feeamount numeric(19,4) DEFAULT NULL,
  subcategoryitemstatus1 tinyint DEFAULT NULL, subcategoryitemstatus2 tinyint DEFAULT NULL,
  subcategoryitemstatus3 tinyint DEFAULT NULL, subcategoryitemstatus4 tinyint DEFAULT NULL,
  subcategoryitemstatus5 tinyint DEFAULT NULL, subcategoryitemstatus6 tinyint DEFAULT NULL,
  subcategoryitemstatus7 tinyint DEFAULT NULL, systemshortname varchar DEFAULT NULL,
  doingmaintenance boolean DEFAULT NULL) RETURNS void
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _dbversion AS v SET
    version = coalesce(version, v.version), systemmode = coalesce(systemmode, v.systemmode),
    tracesql = coalesce(tracesql, v.tracesql),
    ifauxisnullusertandonusonly = coalesce(ifauxisnullusertandonusonly, v.ifauxisnullusertandonusonly),
    vendors = coalesce(vendors, v.vendors), businessunits = coalesce(businessunits, v.businessunits),
    completeitemcategoryid = coalesce(completeitemcategoryid, v.completeitemcategoryid),
    completeditemstatus = coalesce(completeditemstatus, v.completeditemstatus),
    redeposititemcategoryid = coalesce(redeposititemcategoryid, v.redeposititemcategoryid),
    redeposititemstatus = coalesce(redeposititemstatus, v.redeposititemstatus),
    sqlmonitorpercentoftimeout = coalesce(sqlmonitorpercentoftimeout, v.sqlmonitorpercentoftimeout),
    feeamount = coalesce(feeamount, v.feeamount),
    subcategoryitemstatus1 = coalesce(subcategoryitemstatus1, v.subcategoryitemstatus1),
    subcategoryitemstatus2 = coalesce(subcategoryitemstatus2, v.subcategoryitemstatus2),
    subcategoryitemstatus3 = coalesce(subcategoryitemstatus3, v.subcategoryitemstatus3),
    subcategoryitemstatus4 = coalesce(subcategoryitemstatus4, v.subcategoryitemstatus4),
    subcategoryitemstatus5 = coalesce(subcategoryitemstatus5, v.subcategoryitemstatus5),
    subcategoryitemstatus6 = coalesce(subcategoryitemstatus6, v.subcategoryitemstatus6),
    subcategoryitemstatus7 = coalesce(subcategoryitemstatus7, v.subcategoryitemstatus7),
    systemshortname = coalesce(systemshortname, v.systemshortname),
    doingmaintenance = coalesce(doingmaintenance, v.doingmaintenance), lastupdated = now()
  WHERE v.id = 1;
END $$;

CREATE FUNCTION _dbversion_update_websiteuserid(userid int DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _dbversion SET websiteuserid = $1, lastupdated = now() WHERE id = 1 RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _dbversion_update_serviceuserid(userid int DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _dbversion SET serviceuserid = $1, lastupdated = now() WHERE id = 1 RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _dbversion_update_sqlmonitorpercentoftimeout(sqlmonitorpercentoftimeout int DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _dbversion SET sqlmonitorpercentoftimeout = coalesce($1, sqlmonitorpercentoftimeout), lastupdated = now() WHERE id = 1 RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _dbversion_update_doingmaintenance(doingmaintenance boolean DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _dbversion SET doingmaintenance = coalesce($1, false), lastupdated = now() WHERE id = 1 RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _fndoingmaintenance() RETURNS boolean
 LANGUAGE sql STABLE AS $$ SELECT coalesce((SELECT doingmaintenance FROM _dbversion WHERE id = 1), false) $$;

-- ---------------------------------------------------------------- log
CREATE FUNCTION _dblog_insert(
  computer varchar DEFAULT NULL, source varchar DEFAULT NULL, userid int DEFAULT NULL, itemcategoryid int DEFAULT NULL,
  subject varchar DEFAULT NULL, message text DEFAULT NULL, benchmark varchar DEFAULT NULL, techyinfo text DEFAULT NULL,
  fileref bigint DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  audittype int DEFAULT NULL, auditbefore varchar DEFAULT NULL, auditafter varchar DEFAULT NULL,
  includeinauditcount boolean DEFAULT NULL, logtype smallint DEFAULT NULL, OUT nid int, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _dblog (computer, source, userid, itemcategoryid, subject, message, benchmark, techyinfo, fileref, itemid,
                      returnitemid, credititemid, audittype, auditbefore, auditafter, includeinauditcount, logtype)
  VALUES (computer, source, userid, itemcategoryid, subject, message, benchmark, techyinfo, fileref, itemid,
          returnitemid, credititemid, audittype, auditbefore, auditafter, coalesce(includeinauditcount, false),
          coalesce(logtype, 0))
  RETURNING logid INTO nid;
  nerr := 0;
  rows_affected := 1;
END $$;

-- ---------------------------------------------------------------- reference lists
CREATE FUNCTION _returncode_selectall() RETURNS TABLE (code varchar, description varchar, shortdescription varchar, catalystcode varchar)
 LANGUAGE sql STABLE AS $$ SELECT r.code, r.description, r.shortdescription, r.catalystcode FROM _returncodes r ORDER BY r.code $$;
CREATE FUNCTION _returncode_insert(code varchar DEFAULT NULL, description varchar DEFAULT NULL,
  shortdescription varchar DEFAULT NULL, catalystcode varchar DEFAULT NULL, OUT nid bigint, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _returncodes AS r (code, description, shortdescription, catalystcode)
  VALUES (code, description, shortdescription, catalystcode)
  ON CONFLICT ON CONSTRAINT _returncodes_pkey DO UPDATE SET description = excluded.description,
     shortdescription = excluded.shortdescription, catalystcode = excluded.catalystcode;
  nid := 0; nerr := 0;
  rows_affected := 1;
END $$;
CREATE FUNCTION _returncode_deleteall(OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _returncodes RETURNING 1) SELECT count(*)::int FROM x $$;

-- Item categories come from ItemCategories.xml: the loader hides them all, then inserts each.
CREATE FUNCTION _itemcategory_delete(OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _itemcategory RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _itemcategory_hideall(OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _itemcategory SET active = false RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _itemcategory_insert(itemcategoryid int DEFAULT NULL, fullname varchar DEFAULT NULL, shortname varchar DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (INSERT INTO _itemcategory (itemcategoryid, fullname, shortname, active, listorder)
  VALUES ($1, $2, $3, true, (SELECT count(*) FROM _itemcategory WHERE active))
  ON CONFLICT (itemcategoryid) DO UPDATE SET fullname = excluded.fullname, shortname = excluded.shortname,
     active = true, listorder = excluded.listorder RETURNING 1) SELECT count(*)::int FROM x $$;

-- A channel named in the settings that the table does not hold yet.
CREATE FUNCTION _channel_shortname_insert(shortname varchar DEFAULT NULL, OUT nid int, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  SELECT c.channelid INTO nid FROM _channel c WHERE c.shortname = shortname;
  IF nid IS NULL THEN
    SELECT coalesce(max(c.channelid), 0) + 1 INTO nid FROM _channel c;
    INSERT INTO _channel (channelid, shortname, longname, priority) VALUES (nid, shortname, shortname, nid);
  END IF;
  nerr := 0;
  rows_affected := 1;
END $$;

CREATE FUNCTION _branch_delete(OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _branch RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _branch_insert(branchid int DEFAULT NULL, fullname varchar DEFAULT NULL, shortname varchar DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (INSERT INTO _branch (branchid, fullname, shortname) VALUES ($1, $2, $3)
  ON CONFLICT (branchid) DO UPDATE SET fullname = excluded.fullname, shortname = excluded.shortname RETURNING 1) SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- business calendar
CREATE FUNCTION _businessday_selectall() RETURNS TABLE (calendarid bigint, day timestamp, isbusinessday boolean, isverified boolean)
 LANGUAGE sql STABLE AS $$ SELECT c.calendarid, c.day, c.isbusinessday, c.isverified FROM _calendar c WHERE c.isbusinessday ORDER BY c.day DESC $$; -- newest first, as X9Calendar indexes it
CREATE FUNCTION _calendar_selectalldays() RETURNS TABLE (calendarid bigint, day timestamp, isbusinessday boolean, isverified boolean)
 LANGUAGE sql STABLE AS $$ SELECT c.calendarid, c.day, c.isbusinessday, c.isverified FROM _calendar c ORDER BY c.day $$;
-- (sic: the code calls it _Caliendar_UPDATE)
CREATE FUNCTION _caliendar_update("day" timestamp DEFAULT NULL, isbusinessday boolean DEFAULT NULL,
  isverified boolean DEFAULT NULL, OUT nid int, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  INSERT INTO _calendar AS c ("day", isbusinessday, isverified)
  VALUES (date_trunc('day', $1), coalesce($2, true), coalesce($3, false))
  ON CONFLICT ("day") DO UPDATE SET isbusinessday = coalesce($2, c.isbusinessday), isverified = coalesce($3, c.isverified)
  RETURNING c.calendarid INTO nid;
  nerr := 0;
  rows_affected := 1;
END $$;

-- ---------------------------------------------------------------- users
-- A user is known by name; the first call for a name adds it.
CREATE FUNCTION _getuserid(username varchar DEFAULT NULL, OUT nid int, OUT nerr int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  SELECT u.userid INTO nid FROM _user u WHERE lower(u.username) = lower($1);
  IF nid IS NULL AND $1 IS NOT NULL THEN
    INSERT INTO _user (username) VALUES ($1) ON CONFLICT (username) DO NOTHING;
    SELECT u.userid INTO nid FROM _user u WHERE lower(u.username) = lower($1);
  END IF;
  nerr := 0;
END $$;
CREATE FUNCTION _getuserbyname(username varchar DEFAULT NULL, INOUT itemoptions text DEFAULT NULL,
  INOUT scanneraddress varchar DEFAULT NULL, INOUT scannertype tinyint DEFAULT NULL, OUT nid int, OUT nerr int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  SELECT g.nid INTO nid FROM _getuserid($1) g;
  SELECT u.itemoptions, u.scanneraddress, u.scannertype INTO itemoptions, scanneraddress, scannertype
    FROM _user u WHERE u.userid = nid;
  nerr := 0;
END $$;
CREATE FUNCTION _user_update(userid int DEFAULT NULL, username varchar DEFAULT NULL, itemoptions text DEFAULT NULL,
  scanneraddress varchar DEFAULT NULL, scannertype tinyint DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _user SET username = coalesce($2, username), itemoptions = $3, scanneraddress = $4,
         scannertype = coalesce($5, scannertype) WHERE userid = $1 RETURNING 1) SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- reservations (_InUse)
-- The row a reservation is about: the item of one kind, or a file, cash letter or bundle.
CREATE FUNCTION _inuse_match(u _inuse, itemid bigint, returnitemid bigint, credititemid bigint, fileid bigint, clid bigint, bundleid bigint)
 RETURNS boolean LANGUAGE sql IMMUTABLE AS $$
  SELECT u.itemid IS NOT DISTINCT FROM $2 AND u.returnitemid IS NOT DISTINCT FROM $3 AND u.credititemid IS NOT DISTINCT FROM $4
     AND u.fileid IS NOT DISTINCT FROM $5 AND u.clid IS NOT DISTINCT FROM $6 AND u.bundleid IS NOT DISTINCT FROM $7 $$;
CREATE FUNCTION _inuse_getreservation(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL,
  fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL)
 RETURNS TABLE (inuseid bigint, userid int, username varchar, inusedatetime timestamp)
 LANGUAGE sql STABLE AS $$
  SELECT iu.inuseid, iu.userid, u.username, iu.inusedatetime FROM _inuse iu LEFT JOIN _user u ON u.userid = iu.userid
   WHERE _inuse_match(iu, $1, $2, $3, $4, $5, $6) $$;
-- Reserving what another user holds fails on the unique index (a duplicate key error the code
-- reads); the same user reserving again renews the reservation.
CREATE FUNCTION _inuse_insert(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL,
  OUT nid int, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  UPDATE _inuse iu SET inusedatetime = now(), lastupdated = now()
   WHERE iu.userid = $1 AND _inuse_match(iu, $2, $3, $4, $5, $6, $7) RETURNING iu.inuseid INTO nid;
  IF nid IS NULL THEN
    INSERT INTO _inuse (userid, itemid, returnitemid, credititemid, fileid, clid, bundleid)
    VALUES ($1, $2, $3, $4, $5, $6, $7) RETURNING inuseid INTO nid;
  END IF;
  nerr := 0;
  rows_affected := 1;
END $$;
CREATE FUNCTION _inuse_update(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (UPDATE _inuse iu SET userid = coalesce($1, iu.userid), inusedatetime = now(), lastupdated = now()
   WHERE _inuse_match(iu, $2, $3, $4, $5, $6, $7) RETURNING 1) SELECT count(*)::int FROM x $$;
CREATE FUNCTION _inuse_delete(userid int DEFAULT NULL, itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL, fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL,
  releaseallitemsbyuser boolean DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (DELETE FROM _inuse iu WHERE (coalesce($8, false) AND iu.userid = $1)
     OR (NOT coalesce($8, false) AND _inuse_match(iu, $2, $3, $4, $5, $6, $7)) RETURNING 1) SELECT count(*)::int FROM x $$;

-- ---------------------------------------------------------------- files
CREATE FUNCTION _fngetfileref(fileid bigint DEFAULT NULL) RETURNS bigint
 LANGUAGE sql STABLE AS $$ SELECT coalesce(f.fileref, f.fileid) FROM _x937_01_file f WHERE f.fileid = $1 $$;
CREATE FUNCTION _fngetfileid(fileref bigint DEFAULT NULL) RETURNS bigint
 LANGUAGE sql STABLE AS $$ SELECT max(f.fileid) FROM _x937_01_file f WHERE coalesce(f.fileref, f.fileid) = $1 $$;
-- The file an item of any kind was loaded in.
CREATE FUNCTION _fngetfileidfromitem(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS bigint LANGUAGE sql STABLE AS $$
  SELECT c.fileid FROM _x937_20_bundle b JOIN _x937_10_cashletter c ON c.clid = b.clid
   WHERE b.bundleid = coalesce((SELECT i.bundleid FROM _x937_25_item i WHERE i.itemid = $1),
                               (SELECT r.bundleid FROM _x937_31_returnitem r WHERE r.returnitemid = $2),
                               (SELECT x.bundleid FROM _x937_61_credititem x WHERE x.credititemid = $3)) $$;
CREATE FUNCTION _fngetfilereffromitem(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS bigint LANGUAGE sql STABLE AS $$ SELECT _fngetfileref(_fngetfileidfromitem($1, $2, $3)) $$;
-- A return file holds return items (31) and no forward items.
CREATE FUNCTION _fnisreturnbundle(bundleid bigint DEFAULT NULL) RETURNS boolean
 LANGUAGE sql STABLE AS $$ SELECT EXISTS (SELECT 1 FROM _x937_31_returnitem r WHERE r.bundleid = $1) $$;
CREATE FUNCTION _fnisreturncl(clid bigint DEFAULT NULL) RETURNS boolean
 LANGUAGE sql STABLE AS $$ SELECT EXISTS (SELECT 1 FROM _x937_20_bundle b WHERE b.clid = $1 AND _fnisreturnbundle(b.bundleid)) $$;
CREATE FUNCTION _fnisreturnfile(fileid bigint DEFAULT NULL) RETURNS boolean
 LANGUAGE sql STABLE AS $$ SELECT EXISTS (SELECT 1 FROM _x937_10_cashletter c WHERE c.fileid = $1 AND _fnisreturncl(c.clid)) $$;
-- Item counts of one file, or of all files when no file is given.
CREATE FUNCTION _fnforwarditemcount(fileid bigint DEFAULT NULL) RETURNS bigint
 LANGUAGE sql STABLE AS $$
  SELECT count(*) FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
    JOIN _x937_10_cashletter c ON c.clid = b.clid WHERE $1 IS NULL OR c.fileid = $1 $$;
CREATE FUNCTION _fnreturnitemcount(fileid bigint DEFAULT NULL) RETURNS bigint
 LANGUAGE sql STABLE AS $$
  SELECT count(*) FROM _x937_31_returnitem i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
    JOIN _x937_10_cashletter c ON c.clid = b.clid WHERE $1 IS NULL OR c.fileid = $1 $$;

-- How many files with this hash (and size) are loaded: X9File refuses a file loaded before.
CREATE FUNCTION _x937_01_file_filecount(filehash varchar DEFAULT NULL, filesize bigint DEFAULT NULL, OUT filecount int)
 LANGUAGE sql STABLE AS $$
  SELECT count(*)::int FROM _x937_01_file f WHERE f.filehash = $1 AND ($2 IS NULL OR f.filesize IS NULL OR f.filesize = $2)
     AND NOT f.flagfordeletion $$;

CREATE FUNCTION _fileloadlog_insert(fileid bigint DEFAULT NULL, filename varchar DEFAULT NULL, startdttm timestamp DEFAULT NULL,
  enddttm timestamp DEFAULT NULL, overallduration int DEFAULT NULL, parseduration int DEFAULT NULL, saveduration int DEFAULT NULL,
  filerecordcount int DEFAULT NULL, recordssaved int DEFAULT NULL, itemssaved int DEFAULT NULL, numopsthisinstance int DEFAULT NULL,
  dupimagecount int DEFAULT NULL, dupitemcount int DEFAULT NULL, result varchar DEFAULT NULL, errormessage varchar DEFAULT NULL,
  recordssavedpersecond int DEFAULT NULL, itemssavedpersecond int DEFAULT NULL, OUT nnewid bigint, OUT nerr int, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _fileloadlog (fileid, filename, startdttm, enddttm, overallduration, parseduration, saveduration, filerecordcount,
    recordssaved, itemssaved, numopsthisinstance, dupimagecount, duplicatecount, result, errormessage, recordssavedpersecond,
    itemssavedpersecond)
  VALUES (fileid, filename, startdttm, enddttm, overallduration, parseduration, saveduration, filerecordcount, recordssaved,
    itemssaved, numopsthisinstance, dupimagecount, dupitemcount, result, errormessage, recordssavedpersecond, itemssavedpersecond)
  RETURNING fileloadlogid INTO nnewid;
  nerr := 0;
  rows_affected := 1;
END $$;

-- Deleting a file deletes its cash letters, bundles, items and addenda (ON DELETE CASCADE), and
-- the work rows of its items with them; the log keeps its rows.
CREATE FUNCTION _deletefile(fileid bigint DEFAULT NULL, OUT rows_affected int)
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  DELETE FROM _inuse u WHERE u.fileid = $1
     OR u.itemid IN (SELECT i.itemid FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
                      JOIN _x937_10_cashletter c ON c.clid = b.clid WHERE c.fileid = $1)
     OR u.returnitemid IN (SELECT i.returnitemid FROM _x937_31_returnitem i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
                      JOIN _x937_10_cashletter c ON c.clid = b.clid WHERE c.fileid = $1);
  DELETE FROM _x937_01_file f WHERE f.fileid = $1;
  GET DIAGNOSTICS rows_affected = ROW_COUNT;
END $$;
-- Files flagged for deletion, for the background purge.
CREATE FUNCTION _deletefile_getfilesflaggedfordeletion()
 RETURNS TABLE (fileid bigint, fileref bigint, filename varchar, itemcount int, returnitemcount int)
 LANGUAGE sql STABLE AS $$
  SELECT f.fileid, f.fileref, f.filename, _fnforwarditemcount(f.fileid)::int, _fnreturnitemcount(f.fileid)::int
    FROM _x937_01_file f WHERE f.flagfordeletion ORDER BY f.fileid $$;
-- One block of the background purge: up to @top items of files flagged for deletion, then the
-- files left empty.
CREATE FUNCTION _backgrounddeleteblock(top bigint DEFAULT 1000) RETURNS void
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  DELETE FROM _x937_25_item WHERE itemid IN (
    SELECT i.itemid FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
      JOIN _x937_10_cashletter c ON c.clid = b.clid JOIN _x937_01_file f ON f.fileid = c.fileid
     WHERE f.flagfordeletion LIMIT coalesce($1, 1000));
  DELETE FROM _x937_31_returnitem WHERE returnitemid IN (
    SELECT i.returnitemid FROM _x937_31_returnitem i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
      JOIN _x937_10_cashletter c ON c.clid = b.clid JOIN _x937_01_file f ON f.fileid = c.fileid
     WHERE f.flagfordeletion LIMIT coalesce($1, 1000));
  DELETE FROM _x937_01_file f WHERE f.flagfordeletion AND _fnforwarditemcount(f.fileid) = 0 AND _fnreturnitemcount(f.fileid) = 0;
END $$;
-- Index maintenance: PostgreSQL's ANALYZE refreshes the planner's statistics (no REINDEX needed).
CREATE FUNCTION _reindex(fileid bigint DEFAULT NULL) RETURNS void
 LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
  ANALYZE _x937_25_item; ANALYZE _x937_31_returnitem; ANALYZE _itemex;
END $$;

CREATE FUNCTION _x937_01_file_retrievebyname(filename varchar DEFAULT NULL, x937bundleid varchar DEFAULT NULL)
 RETURNS TABLE (fileid bigint, clid bigint, bundleid bigint, filename varchar)
 LANGUAGE sql STABLE AS $$
  SELECT f.fileid, c.clid, b.bundleid, f.filename FROM _x937_01_file f
    JOIN _x937_10_cashletter c ON c.fileid = f.fileid JOIN _x937_20_bundle b ON b.clid = c.clid
   WHERE f.filename = $1 AND ($2 IS NULL OR b.x937bundleid = $2) AND NOT f.flagfordeletion
   ORDER BY f.fileid DESC, b.bundleid DESC LIMIT 1 $$;
-- Today's paper-capture file (an outgoing file received today), its last cash letter and bundle.
CREATE FUNCTION _x937_01_file_todayspaperfile()
 RETURNS TABLE (fileid bigint, clid bigint, bundleid bigint, filename varchar)
 LANGUAGE sql STABLE AS $$
  SELECT f.fileid, c.clid, b.bundleid, f.filename FROM _x937_01_file f
    JOIN _x937_10_cashletter c ON c.fileid = f.fileid JOIN _x937_20_bundle b ON b.clid = c.clid
   WHERE NOT f.isincoming AND f.recddttm >= date_trunc('day', now()) AND NOT f.flagfordeletion
   ORDER BY f.fileid DESC, b.bundleid DESC LIMIT 1 $$;

-- Forward (F) and return (R) items, amounts and files received in the day and month ranges.
CREATE FUNCTION _files_getgrandfilesummary(startdate timestamp DEFAULT NULL, monthstartdate timestamp DEFAULT NULL,
  enddate timestamp DEFAULT NULL, fileid bigint DEFAULT NULL)
 RETURNS TABLE (fdailyitems int, fdailyamount numeric(19,4), fdailyfiles int, fmonthlyitems int, fmonthlyamount numeric(19,4),
  fmonthlyfiles int, rdailyitems int, rdailyamount numeric(19,4), rdailyfiles int, rmonthlyitems int,
  rmonthlyamount numeric(19,4), rmonthlyfiles int)
 LANGUAGE sql STABLE AS $$
  WITH it AS (
    SELECT f.fileid, f.recddttm, i.itemamt, false AS isreturn FROM _x937_25_item i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
      JOIN _x937_10_cashletter c ON c.clid = b.clid JOIN _x937_01_file f ON f.fileid = c.fileid WHERE NOT f.flagfordeletion
    UNION ALL
    SELECT f.fileid, f.recddttm, i.itemamt, true FROM _x937_31_returnitem i JOIN _x937_20_bundle b ON b.bundleid = i.bundleid
      JOIN _x937_10_cashletter c ON c.clid = b.clid JOIN _x937_01_file f ON f.fileid = c.fileid WHERE NOT f.flagfordeletion),
  d AS (SELECT it.*, (it.recddttm >= coalesce($1, '-infinity') AND it.recddttm <= coalesce($3, 'infinity')) AS daily,
               (it.recddttm >= coalesce($2, '-infinity') AND it.recddttm <= coalesce($3, 'infinity')) AS monthly
          FROM it WHERE $4 IS NULL OR it.fileid = $4)
  SELECT count(*) FILTER (WHERE NOT isreturn AND daily)::int, coalesce(sum(itemamt) FILTER (WHERE NOT isreturn AND daily), 0),
         count(DISTINCT fileid) FILTER (WHERE NOT isreturn AND daily)::int,
         count(*) FILTER (WHERE NOT isreturn AND monthly)::int, coalesce(sum(itemamt) FILTER (WHERE NOT isreturn AND monthly), 0),
         count(DISTINCT fileid) FILTER (WHERE NOT isreturn AND monthly)::int,
         count(*) FILTER (WHERE isreturn AND daily)::int, coalesce(sum(itemamt) FILTER (WHERE isreturn AND daily), 0),
         count(DISTINCT fileid) FILTER (WHERE isreturn AND daily)::int,
         count(*) FILTER (WHERE isreturn AND monthly)::int, coalesce(sum(itemamt) FILTER (WHERE isreturn AND monthly), 0),
         count(DISTINCT fileid) FILTER (WHERE isreturn AND monthly)::int
    FROM d $$;

-- ---------------------------------------------------------------- X9ToOracle (020)
-- Stands in for the Oracle push: the real procedure sends the files' items to an Oracle archive
-- database, which can't be had here. The request is recorded in _x9tooraclerequest (status
-- 'Recorded', Oracle not reached), where it can be read back.
CREATE FUNCTION x9tooracle(fileidlist varchar DEFAULT NULL, OUT rows_affected int)
 LANGUAGE sql AS $$
  WITH x AS (INSERT INTO _x9tooraclerequest (fileidlist, status) VALUES (coalesce($1, ''), 'Recorded') RETURNING 1) SELECT count(*)::int FROM x $$;
