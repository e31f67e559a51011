-- X9ImageClearing: the per-record procedures. BaseRecord.Save calls <table>_INSERT (every '@' field
-- of the record class, then its misc parameters, then OUTPUT @nNewID and @nErr) or <table>_UPDATE
-- (@<TableID> first); X9File and ItemHelper read a record back through <table>_Retrieve_ByFK, whose
-- columns are the row ID and then one column per field of the record class, in the class's order.
-- Convention of the SQL Server stand-in: a procedure is a function, parameters by name without @,
-- OUTPUT parameters are OUT columns.

CREATE FUNCTION _x937_01_file_insert(
  filename varchar DEFAULT NULL,
  fileurl varchar DEFAULT NULL,
  encoding varchar DEFAULT NULL,
  endian varchar DEFAULT NULL,
  standardlevel varchar DEFAULT NULL,
  testfileindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  originroutingnum varchar DEFAULT NULL,
  filecreationdt timestamp DEFAULT NULL,
  filecreationtime int DEFAULT NULL,
  resendindicator varchar DEFAULT NULL,
  destname varchar DEFAULT NULL,
  originname varchar DEFAULT NULL,
  fileidmodify varchar DEFAULT NULL,
  countrycode varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  companiondocindicator varchar DEFAULT NULL,
  filehash varchar DEFAULT NULL,
  vendoridentifier varchar DEFAULT NULL,
  isincoming boolean DEFAULT NULL,
  channelid int DEFAULT NULL,
  filereleased boolean DEFAULT NULL,
  filereleaseuserid int DEFAULT NULL,
  filereleasedatetime timestamp DEFAULT NULL,
  fileref bigint DEFAULT NULL,
  filesize bigint DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_01_file (filename, fileurl, encoding, endian, standardlevel, testfileindicator, destroutingnum, originroutingnum, filecreationdt, filecreationtime, resendindicator, destname, originname, fileidmodify, countrycode, userfield, companiondocindicator, filehash, vendoridentifier, isincoming, channelid, filereleased, filereleaseuserid, filereleasedatetime, fileref, filesize)
  VALUES (filename, fileurl, encoding, endian, standardlevel, testfileindicator, destroutingnum, originroutingnum, filecreationdt, filecreationtime, resendindicator, destname, originname, fileidmodify, countrycode, userfield, companiondocindicator, filehash, vendoridentifier, coalesce(isincoming, true), channelid, coalesce(filereleased, false), filereleaseuserid, filereleasedatetime, fileref, filesize) RETURNING fileid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_01_file_update(
  fileid bigint,
  filename varchar DEFAULT NULL,
  fileurl varchar DEFAULT NULL,
  encoding varchar DEFAULT NULL,
  endian varchar DEFAULT NULL,
  standardlevel varchar DEFAULT NULL,
  testfileindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  originroutingnum varchar DEFAULT NULL,
  filecreationdt timestamp DEFAULT NULL,
  filecreationtime int DEFAULT NULL,
  resendindicator varchar DEFAULT NULL,
  destname varchar DEFAULT NULL,
  originname varchar DEFAULT NULL,
  fileidmodify varchar DEFAULT NULL,
  countrycode varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  companiondocindicator varchar DEFAULT NULL,
  filehash varchar DEFAULT NULL,
  vendoridentifier varchar DEFAULT NULL,
  isincoming boolean DEFAULT NULL,
  channelid int DEFAULT NULL,
  filereleased boolean DEFAULT NULL,
  filereleaseuserid int DEFAULT NULL,
  filereleasedatetime timestamp DEFAULT NULL,
  fileref bigint DEFAULT NULL,
  filesize bigint DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_01_file AS r SET filename = filename, fileurl = fileurl, encoding = encoding, endian = endian, standardlevel = standardlevel, testfileindicator = testfileindicator, destroutingnum = destroutingnum, originroutingnum = originroutingnum, filecreationdt = filecreationdt, filecreationtime = filecreationtime, resendindicator = resendindicator, destname = destname, originname = originname, fileidmodify = fileidmodify, countrycode = countrycode, userfield = userfield, companiondocindicator = companiondocindicator, filehash = filehash, vendoridentifier = vendoridentifier, isincoming = coalesce(isincoming, r.isincoming), channelid = channelid, filereleased = coalesce(filereleased, r.filereleased), filereleaseuserid = filereleaseuserid, filereleasedatetime = filereleasedatetime, fileref = fileref, filesize = filesize
   WHERE r.fileid = _x937_01_file_update.fileid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_10_cashletter_insert(
  fileid bigint DEFAULT NULL,
  collectiontypeindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  eceroutingnum varchar DEFAULT NULL,
  businessdt timestamp DEFAULT NULL,
  creationdttm timestamp DEFAULT NULL,
  creationtime int DEFAULT NULL,
  recordtypeindicator varchar DEFAULT NULL,
  doctypindicator varchar DEFAULT NULL,
  cashletterid varchar DEFAULT NULL,
  contactname varchar DEFAULT NULL,
  contactphonenum varchar DEFAULT NULL,
  fedworktype varchar DEFAULT NULL,
  returnsindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_10_cashletter (fileid, collectiontypeindicator, destroutingnum, eceroutingnum, businessdt, creationdttm, creationtime, recordtypeindicator, doctypindicator, cashletterid, contactname, contactphonenum, fedworktype, returnsindicator, userfield, reserved)
  VALUES (fileid, collectiontypeindicator, destroutingnum, eceroutingnum, businessdt, creationdttm, creationtime, recordtypeindicator, doctypindicator, cashletterid, contactname, contactphonenum, fedworktype, returnsindicator, userfield, reserved) RETURNING clid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_10_cashletter_update(
  clid bigint,
  fileid bigint DEFAULT NULL,
  collectiontypeindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  eceroutingnum varchar DEFAULT NULL,
  businessdt timestamp DEFAULT NULL,
  creationdttm timestamp DEFAULT NULL,
  creationtime int DEFAULT NULL,
  recordtypeindicator varchar DEFAULT NULL,
  doctypindicator varchar DEFAULT NULL,
  cashletterid varchar DEFAULT NULL,
  contactname varchar DEFAULT NULL,
  contactphonenum varchar DEFAULT NULL,
  fedworktype varchar DEFAULT NULL,
  returnsindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_10_cashletter AS r SET fileid = fileid, collectiontypeindicator = collectiontypeindicator, destroutingnum = destroutingnum, eceroutingnum = eceroutingnum, businessdt = businessdt, creationdttm = creationdttm, creationtime = creationtime, recordtypeindicator = recordtypeindicator, doctypindicator = doctypindicator, cashletterid = cashletterid, contactname = contactname, contactphonenum = contactphonenum, fedworktype = fedworktype, returnsindicator = returnsindicator, userfield = userfield, reserved = reserved
   WHERE r.clid = _x937_10_cashletter_update.clid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_20_bundle_insert(
  clid bigint DEFAULT NULL,
  collectiontypeindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  instroutingnum varchar DEFAULT NULL,
  businessdt timestamp DEFAULT NULL,
  creationdt timestamp DEFAULT NULL,
  x937bundleid varchar DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  cyclenum varchar DEFAULT NULL,
  returnroutingnum varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_20_bundle (clid, collectiontypeindicator, destroutingnum, instroutingnum, businessdt, creationdt, x937bundleid, sequencenum, cyclenum, returnroutingnum, userfield, reserved)
  VALUES (clid, collectiontypeindicator, destroutingnum, instroutingnum, businessdt, creationdt, x937bundleid, sequencenum, cyclenum, returnroutingnum, userfield, reserved) RETURNING bundleid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_20_bundle_update(
  bundleid bigint,
  clid bigint DEFAULT NULL,
  collectiontypeindicator varchar DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  instroutingnum varchar DEFAULT NULL,
  businessdt timestamp DEFAULT NULL,
  creationdt timestamp DEFAULT NULL,
  x937bundleid varchar DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  cyclenum varchar DEFAULT NULL,
  returnroutingnum varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_20_bundle AS r SET clid = clid, collectiontypeindicator = collectiontypeindicator, destroutingnum = destroutingnum, instroutingnum = instroutingnum, businessdt = businessdt, creationdt = creationdt, x937bundleid = x937bundleid, sequencenum = sequencenum, cyclenum = cyclenum, returnroutingnum = returnroutingnum, userfield = userfield, reserved = reserved
   WHERE r.bundleid = _x937_20_bundle_update.bundleid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_25_item_insert(
  bundleid bigint DEFAULT NULL,
  auxonus varchar DEFAULT NULL,
  epc varchar DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  checkdigit varchar DEFAULT NULL,
  onus varchar DEFAULT NULL,
  itemamt numeric(19,4) DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  doctypeindicator varchar DEFAULT NULL,
  returnacceptindicator varchar DEFAULT NULL,
  micrvalidindicator varchar DEFAULT NULL,
  bofdindicator varchar DEFAULT NULL,
  recaddendumcount tinyint DEFAULT NULL,
  correctionindicator varchar DEFAULT NULL,
  archivetypeindicator varchar DEFAULT NULL,
  onusfield1 varchar DEFAULT NULL,
  onusfield2 varchar DEFAULT NULL,
  onusfield3 varchar DEFAULT NULL,
  onusfield4 varchar DEFAULT NULL,
  onusfield5 varchar DEFAULT NULL,
  onusfield6 varchar DEFAULT NULL,
  isimageduplicate boolean DEFAULT NULL,
  ixroutingnum bigint DEFAULT NULL,
  ixonus bigint DEFAULT NULL,
  ixauxonus bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL,
  checknum varchar DEFAULT NULL,
  ixaccountnum bigint DEFAULT NULL,
  ixchecknum bigint DEFAULT NULL,
  frontimagedataindex bigint DEFAULT NULL,
  frontimagedatalength int DEFAULT NULL,
  rearimagedataindex bigint DEFAULT NULL,
  rearimagedatalength int DEFAULT NULL,
  picklistref bigint DEFAULT NULL,
  userid int DEFAULT NULL,
  itemcategoryid int DEFAULT NULL,
  itemchannelid int DEFAULT NULL,
  imagefileid bigint DEFAULT NULL,
  itemstatus tinyint DEFAULT NULL,
  ingesteditemstatus tinyint DEFAULT NULL,
  checkforduplicateitems boolean DEFAULT NULL,
  ignoreauxifnull boolean DEFAULT NULL,
  duplicatestartdate timestamp DEFAULT NULL,
  checkforduplicatemicr boolean DEFAULT NULL,
  checkforduplicateseqnums boolean DEFAULT NULL,
  bankdate28 timestamp DEFAULT NULL,
  sequencenum28 varchar DEFAULT NULL,
  systemmode tinyint DEFAULT NULL,
  INOUT ingestedasduplicate boolean DEFAULT NULL,
  INOUT ismicrduplicate boolean DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  -- Duplicate detection: the same MICR (routing, account, check number and amount; the
  -- auxiliary on-us too unless it is empty and @IgnoreAuxIfNull) already loaded since
  -- @DuplicateStartDate, or the same endorsement (28) sequence number on that bank date.
  ismicrduplicate := false;
  IF coalesce(checkforduplicatemicr, false) OR coalesce(checkforduplicateitems, false) THEN
    ismicrduplicate := EXISTS (SELECT 1 FROM _x937_25_item i
      WHERE i.ixroutingnum IS NOT DISTINCT FROM ixroutingnum AND i.ixaccountnum IS NOT DISTINCT FROM ixaccountnum
        AND i.ixchecknum IS NOT DISTINCT FROM ixchecknum AND i.itemamt = itemamt
        AND (i.ixauxonus IS NOT DISTINCT FROM ixauxonus OR (coalesce(ignoreauxifnull, false) AND ixauxonus IS NULL))
        AND (duplicatestartdate IS NULL OR i.recordeddatetime >= duplicatestartdate));
  END IF;
  IF NOT ismicrduplicate AND coalesce(checkforduplicateseqnums, false) AND sequencenum28 IS NOT NULL THEN
    ismicrduplicate := EXISTS (SELECT 1 FROM _x937_28_addendumc c WHERE c.endorsingseqnum = sequencenum28
        AND (bankdate28 IS NULL OR c.endorsingbankdt = bankdate28));
  END IF;
  ingestedasduplicate := ismicrduplicate AND coalesce(checkforduplicateitems, false);
  INSERT INTO _x937_25_item (bundleid, auxonus, epc, routingnum, checkdigit, onus, itemamt, sequencenum, doctypeindicator, returnacceptindicator, micrvalidindicator, bofdindicator, recaddendumcount, correctionindicator, archivetypeindicator, onusfield1, onusfield2, onusfield3, onusfield4, onusfield5, onusfield6, ingestedasduplicate, ismicrduplicate, isimageduplicate, ixroutingnum, ixonus, ixauxonus, accountnum, checknum, ixaccountnum, ixchecknum, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, userid, itemcategoryid, itemchannelid, imagefileid, itemstatus, ingesteditemstatus)
  VALUES (bundleid, auxonus, epc, routingnum, checkdigit, onus, itemamt, sequencenum, doctypeindicator, returnacceptindicator, micrvalidindicator, bofdindicator, recaddendumcount, correctionindicator, archivetypeindicator, onusfield1, onusfield2, onusfield3, onusfield4, onusfield5, onusfield6, ingestedasduplicate, ismicrduplicate, isimageduplicate, ixroutingnum, ixonus, ixauxonus, accountnum, checknum, ixaccountnum, ixchecknum, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, coalesce(userid, 0), itemcategoryid, itemchannelid, imagefileid, coalesce(itemstatus, 0), ingesteditemstatus) RETURNING itemid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_25_item_update(
  itemid bigint,
  bundleid bigint DEFAULT NULL,
  auxonus varchar DEFAULT NULL,
  epc varchar DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  checkdigit varchar DEFAULT NULL,
  onus varchar DEFAULT NULL,
  itemamt numeric(19,4) DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  doctypeindicator varchar DEFAULT NULL,
  returnacceptindicator varchar DEFAULT NULL,
  micrvalidindicator varchar DEFAULT NULL,
  bofdindicator varchar DEFAULT NULL,
  recaddendumcount tinyint DEFAULT NULL,
  correctionindicator varchar DEFAULT NULL,
  archivetypeindicator varchar DEFAULT NULL,
  onusfield1 varchar DEFAULT NULL,
  onusfield2 varchar DEFAULT NULL,
  onusfield3 varchar DEFAULT NULL,
  onusfield4 varchar DEFAULT NULL,
  onusfield5 varchar DEFAULT NULL,
  onusfield6 varchar DEFAULT NULL,
  ingestedasduplicate boolean DEFAULT NULL,
  ismicrduplicate boolean DEFAULT NULL,
  isimageduplicate boolean DEFAULT NULL,
  ixroutingnum bigint DEFAULT NULL,
  ixonus bigint DEFAULT NULL,
  ixauxonus bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL,
  checknum varchar DEFAULT NULL,
  ixaccountnum bigint DEFAULT NULL,
  ixchecknum bigint DEFAULT NULL,
  frontimagedataindex bigint DEFAULT NULL,
  frontimagedatalength int DEFAULT NULL,
  rearimagedataindex bigint DEFAULT NULL,
  rearimagedatalength int DEFAULT NULL,
  picklistref bigint DEFAULT NULL,
  userid int DEFAULT NULL,
  itemcategoryid int DEFAULT NULL,
  itemchannelid int DEFAULT NULL,
  imagefileid bigint DEFAULT NULL,
  itemstatus tinyint DEFAULT NULL,
  ingesteditemstatus tinyint DEFAULT NULL,
  checkforduplicateitems boolean DEFAULT NULL,
  ignoreauxifnull boolean DEFAULT NULL,
  duplicatestartdate timestamp DEFAULT NULL,
  checkforduplicatemicr boolean DEFAULT NULL,
  checkforduplicateseqnums boolean DEFAULT NULL,
  bankdate28 timestamp DEFAULT NULL,
  sequencenum28 varchar DEFAULT NULL,
  systemmode tinyint DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_25_item AS r SET bundleid = bundleid, auxonus = auxonus, epc = epc, routingnum = routingnum, checkdigit = checkdigit, onus = onus, itemamt = itemamt, sequencenum = sequencenum, doctypeindicator = doctypeindicator, returnacceptindicator = returnacceptindicator, micrvalidindicator = micrvalidindicator, bofdindicator = bofdindicator, recaddendumcount = recaddendumcount, correctionindicator = correctionindicator, archivetypeindicator = archivetypeindicator, onusfield1 = onusfield1, onusfield2 = onusfield2, onusfield3 = onusfield3, onusfield4 = onusfield4, onusfield5 = onusfield5, onusfield6 = onusfield6, ingestedasduplicate = ingestedasduplicate, ismicrduplicate = ismicrduplicate, isimageduplicate = isimageduplicate, ixroutingnum = ixroutingnum, ixonus = ixonus, ixauxonus = ixauxonus, accountnum = accountnum, checknum = checknum, ixaccountnum = ixaccountnum, ixchecknum = ixchecknum, frontimagedataindex = frontimagedataindex, frontimagedatalength = frontimagedatalength, rearimagedataindex = rearimagedataindex, rearimagedatalength = rearimagedatalength, picklistref = picklistref, userid = coalesce(userid, r.userid), itemcategoryid = itemcategoryid, itemchannelid = itemchannelid, imagefileid = imagefileid, itemstatus = coalesce(itemstatus, r.itemstatus), ingesteditemstatus = ingesteditemstatus
   WHERE r.itemid = _x937_25_item_update.itemid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_26_addenduma_insert(
  itemid bigint DEFAULT NULL,
  addendrecordnum tinyint DEFAULT NULL,
  bofdroutingnum varchar DEFAULT NULL,
  bofdbusinessdt timestamp DEFAULT NULL,
  bofdseqnum varchar DEFAULT NULL,
  bofddepaccntnum varchar DEFAULT NULL,
  bofdbranch varchar DEFAULT NULL,
  payeename varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  bofdconversionindicator varchar DEFAULT NULL,
  bofdcorrectionindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_26_addenduma (itemid, addendrecordnum, bofdroutingnum, bofdbusinessdt, bofdseqnum, bofddepaccntnum, bofdbranch, payeename, truncationindicator, bofdconversionindicator, bofdcorrectionindicator, userfield, reserved)
  VALUES (itemid, addendrecordnum, bofdroutingnum, bofdbusinessdt, bofdseqnum, bofddepaccntnum, bofdbranch, payeename, truncationindicator, bofdconversionindicator, bofdcorrectionindicator, userfield, reserved) RETURNING addendaid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_26_addenduma_update(
  addendaid bigint,
  itemid bigint DEFAULT NULL,
  addendrecordnum tinyint DEFAULT NULL,
  bofdroutingnum varchar DEFAULT NULL,
  bofdbusinessdt timestamp DEFAULT NULL,
  bofdseqnum varchar DEFAULT NULL,
  bofddepaccntnum varchar DEFAULT NULL,
  bofdbranch varchar DEFAULT NULL,
  payeename varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  bofdconversionindicator varchar DEFAULT NULL,
  bofdcorrectionindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_26_addenduma AS r SET itemid = itemid, addendrecordnum = addendrecordnum, bofdroutingnum = bofdroutingnum, bofdbusinessdt = bofdbusinessdt, bofdseqnum = bofdseqnum, bofddepaccntnum = bofddepaccntnum, bofdbranch = bofdbranch, payeename = payeename, truncationindicator = truncationindicator, bofdconversionindicator = bofdconversionindicator, bofdcorrectionindicator = bofdcorrectionindicator, userfield = userfield, reserved = reserved
   WHERE r.addendaid = _x937_26_addenduma_update.addendaid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_27_addendumb_insert(
  itemid bigint DEFAULT NULL,
  length int DEFAULT NULL,
  variablerecindicator varchar DEFAULT NULL,
  microfilearchiveseqnum varchar DEFAULT NULL,
  imagearchiveseqnumlength int DEFAULT NULL,
  imagearchiveseqnumindex bigint DEFAULT NULL,
  imagearchiveseqnumhash varchar DEFAULT NULL,
  description varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_27_addendumb (itemid, length, variablerecindicator, microfilearchiveseqnum, imagearchiveseqnumlength, imagearchiveseqnumindex, imagearchiveseqnumhash, description, userfield, reserved)
  VALUES (itemid, length, variablerecindicator, microfilearchiveseqnum, imagearchiveseqnumlength, imagearchiveseqnumindex, imagearchiveseqnumhash, description, userfield, reserved) RETURNING addendbid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_27_addendumb_update(
  addendbid bigint,
  itemid bigint DEFAULT NULL,
  length int DEFAULT NULL,
  variablerecindicator varchar DEFAULT NULL,
  microfilearchiveseqnum varchar DEFAULT NULL,
  imagearchiveseqnumlength int DEFAULT NULL,
  imagearchiveseqnumindex bigint DEFAULT NULL,
  imagearchiveseqnumhash varchar DEFAULT NULL,
  description varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_27_addendumb AS r SET itemid = itemid, length = length, variablerecindicator = variablerecindicator, microfilearchiveseqnum = microfilearchiveseqnum, imagearchiveseqnumlength = imagearchiveseqnumlength, imagearchiveseqnumindex = imagearchiveseqnumindex, imagearchiveseqnumhash = imagearchiveseqnumhash, description = description, userfield = userfield, reserved = reserved
   WHERE r.addendbid = _x937_27_addendumb_update.addendbid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_28_addendumc_insert(
  itemid bigint DEFAULT NULL,
  addendrecordnum tinyint DEFAULT NULL,
  endorsingroutingnum varchar DEFAULT NULL,
  endorsingbankdt timestamp DEFAULT NULL,
  endorsingseqnum varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  endorsingconversionindicator varchar DEFAULT NULL,
  endorsingcorrectionindicator varchar DEFAULT NULL,
  returnreason varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  isinternal boolean DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_28_addendumc (itemid, addendrecordnum, endorsingroutingnum, endorsingbankdt, endorsingseqnum, truncationindicator, endorsingconversionindicator, endorsingcorrectionindicator, returnreason, userfield, isinternal, reserved)
  VALUES (itemid, addendrecordnum, endorsingroutingnum, endorsingbankdt, endorsingseqnum, truncationindicator, endorsingconversionindicator, endorsingcorrectionindicator, returnreason, userfield, coalesce(isinternal, false), reserved) RETURNING addendcid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_28_addendumc_update(
  addendcid bigint,
  itemid bigint DEFAULT NULL,
  addendrecordnum tinyint DEFAULT NULL,
  endorsingroutingnum varchar DEFAULT NULL,
  endorsingbankdt timestamp DEFAULT NULL,
  endorsingseqnum varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  endorsingconversionindicator varchar DEFAULT NULL,
  endorsingcorrectionindicator varchar DEFAULT NULL,
  returnreason varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  isinternal boolean DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_28_addendumc AS r SET itemid = itemid, addendrecordnum = addendrecordnum, endorsingroutingnum = endorsingroutingnum, endorsingbankdt = endorsingbankdt, endorsingseqnum = endorsingseqnum, truncationindicator = truncationindicator, endorsingconversionindicator = endorsingconversionindicator, endorsingcorrectionindicator = endorsingcorrectionindicator, returnreason = returnreason, userfield = userfield, isinternal = coalesce(isinternal, r.isinternal), reserved = reserved
   WHERE r.addendcid = _x937_28_addendumc_update.addendcid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_31_returnitem_insert(
  bundleid bigint DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  checkdigit varchar DEFAULT NULL,
  onus varchar DEFAULT NULL,
  itemamt numeric(19,4) DEFAULT NULL,
  returnreason varchar DEFAULT NULL,
  addendumcount tinyint DEFAULT NULL,
  doctypeindicator varchar DEFAULT NULL,
  forwardbundledate timestamp DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  epc varchar DEFAULT NULL,
  notifyindicator varchar DEFAULT NULL,
  archivetypeindicator varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  onusfield1 varchar DEFAULT NULL,
  onusfield2 varchar DEFAULT NULL,
  onusfield3 varchar DEFAULT NULL,
  onusfield4 varchar DEFAULT NULL,
  onusfield5 varchar DEFAULT NULL,
  onusfield6 varchar DEFAULT NULL,
  imagefileid bigint DEFAULT NULL,
  accountnum varchar DEFAULT NULL,
  checknum varchar DEFAULT NULL,
  vendoridentifier varchar DEFAULT NULL,
  frontimagedataindex bigint DEFAULT NULL,
  frontimagedatalength int DEFAULT NULL,
  rearimagedataindex bigint DEFAULT NULL,
  rearimagedatalength int DEFAULT NULL,
  picklistref bigint DEFAULT NULL,
  userid int DEFAULT NULL,
  returnstatus tinyint DEFAULT NULL,
  returnref bigint DEFAULT NULL,
  itemchannelid int DEFAULT NULL,
  returncatalystreason varchar DEFAULT NULL,
  matchwithitems boolean DEFAULT NULL,
  ixroutingnum31 bigint DEFAULT NULL,
  ixaccountnum31 bigint DEFAULT NULL,
  ixchecknum31 bigint DEFAULT NULL,
  bankdate35 timestamp DEFAULT NULL,
  sequencenum35 varchar DEFAULT NULL,
  routingnum35 varchar DEFAULT NULL,
  imagedatahash52 varchar DEFAULT NULL,
  iximagedatahash52 bigint DEFAULT NULL,
  bankdate32 timestamp DEFAULT NULL,
  sequencenum32 varchar DEFAULT NULL,
  routingnum32 varchar DEFAULT NULL,
  firstbankdate32 timestamp DEFAULT NULL,
  firstsequencenum32 varchar DEFAULT NULL,
  firstbankdate35 timestamp DEFAULT NULL,
  firstsequencenum35 varchar DEFAULT NULL,
  unmatchedstatus smallint DEFAULT NULL,
  unmatchedcategoryid int DEFAULT NULL,
  matchedstatus smallint DEFAULT NULL,
  matchedcategoryid int DEFAULT NULL,
  checkforduplicateitems boolean DEFAULT NULL,
  checkforduplicatemicr boolean DEFAULT NULL,
  checkforduplicateseqnums boolean DEFAULT NULL,
  INOUT itemstatus tinyint DEFAULT NULL,
  INOUT ingesteditemstatus tinyint DEFAULT NULL,
  INOUT matchtype tinyint DEFAULT NULL,
  INOUT itemcategoryid int DEFAULT NULL,
  INOUT matchitemid bigint DEFAULT NULL,
  INOUT matchreturnid bigint DEFAULT NULL,
  INOUT isduplicate boolean DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  -- Match the return with the forward item it returns: by the return's endorsement sequence
  -- number (35) against the forward item's (28), then by full MICR; the matched and unmatched
  -- status and category come from the loader.
  matchitemid := NULL; matchreturnid := NULL; matchtype := 99;
  IF coalesce(matchwithitems, false) THEN
    IF sequencenum35 IS NOT NULL THEN
      SELECT c.itemid INTO matchitemid FROM _x937_28_addendumc c
       WHERE c.endorsingseqnum = sequencenum35 AND (bankdate35 IS NULL OR c.endorsingbankdt = bankdate35)
       ORDER BY c.itemid DESC LIMIT 1;
      IF matchitemid IS NOT NULL THEN matchtype := 2; END IF;
    END IF;
    IF matchitemid IS NULL AND ixroutingnum31 IS NOT NULL THEN
      SELECT i.itemid INTO matchitemid FROM _x937_25_item i
       WHERE i.ixroutingnum = ixroutingnum31 AND i.ixaccountnum IS NOT DISTINCT FROM ixaccountnum31
         AND i.ixchecknum IS NOT DISTINCT FROM ixchecknum31 AND i.itemamt = itemamt
       ORDER BY i.itemid DESC LIMIT 1;
      IF matchitemid IS NOT NULL THEN matchtype := 3; END IF;
    END IF;
  END IF;
  SELECT r.returnitemid INTO matchreturnid FROM _x937_31_returnitem r
   WHERE r.matchitemid = matchitemid AND matchitemid IS NOT NULL ORDER BY r.returnitemid LIMIT 1;
  isduplicate := coalesce(checkforduplicateitems, false) AND EXISTS (SELECT 1 FROM _x937_31_returnitem r
     WHERE r.routingnum IS NOT DISTINCT FROM routingnum AND r.onus IS NOT DISTINCT FROM onus AND r.itemamt = itemamt
       AND r.sequencenum IS NOT DISTINCT FROM sequencenum);
  IF matchitemid IS NULL THEN
    itemstatus := coalesce(unmatchedstatus, itemstatus); itemcategoryid := coalesce(unmatchedcategoryid, itemcategoryid);
  ELSE
    itemstatus := coalesce(matchedstatus, itemstatus); itemcategoryid := coalesce(matchedcategoryid, itemcategoryid);
  END IF;
  ingesteditemstatus := itemstatus;
  INSERT INTO _x937_31_returnitem (bundleid, routingnum, checkdigit, onus, itemamt, returnreason, addendumcount, doctypeindicator, forwardbundledate, sequencenum, epc, notifyindicator, archivetypeindicator, reserved, onusfield1, onusfield2, onusfield3, onusfield4, onusfield5, onusfield6, imagefileid, accountnum, checknum, itemstatus, ingesteditemstatus, vendoridentifier, matchtype, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, userid, itemcategoryid, returnstatus, matchitemid, matchreturnid, returnref, itemchannelid, isduplicate, returncatalystreason)
  VALUES (bundleid, routingnum, checkdigit, onus, itemamt, returnreason, addendumcount, doctypeindicator, forwardbundledate, sequencenum, epc, notifyindicator, archivetypeindicator, reserved, onusfield1, onusfield2, onusfield3, onusfield4, onusfield5, onusfield6, imagefileid, accountnum, checknum, coalesce(itemstatus, 0), ingesteditemstatus, vendoridentifier, matchtype, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, coalesce(userid, 0), itemcategoryid, returnstatus, matchitemid, matchreturnid, returnref, itemchannelid, isduplicate, returncatalystreason) RETURNING returnitemid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_32_returnaddenduma_insert(
  returnitemid bigint DEFAULT NULL,
  retaddendarecordnum tinyint DEFAULT NULL,
  bofdroutingnum varchar DEFAULT NULL,
  bofdbusinessdate varchar DEFAULT NULL,
  bofdsequencenum varchar DEFAULT NULL,
  bofddepaccountnum varchar DEFAULT NULL,
  bofddepbranch varchar DEFAULT NULL,
  payeename varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  bofdconversionindicator varchar DEFAULT NULL,
  bofdcorrectionindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_32_returnaddenduma (returnitemid, retaddendarecordnum, bofdroutingnum, bofdbusinessdate, bofdsequencenum, bofddepaccountnum, bofddepbranch, payeename, truncationindicator, bofdconversionindicator, bofdcorrectionindicator, userfield, reserved)
  VALUES (returnitemid, retaddendarecordnum, bofdroutingnum, bofdbusinessdate, bofdsequencenum, bofddepaccountnum, bofddepbranch, payeename, truncationindicator, bofdconversionindicator, bofdcorrectionindicator, userfield, reserved) RETURNING retaddendaid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_33_returnaddendumb_insert(
  returnitemid bigint DEFAULT NULL,
  payorbankname varchar DEFAULT NULL,
  auxonus varchar DEFAULT NULL,
  payorsequencenum varchar DEFAULT NULL,
  payorbusinessdate timestamp DEFAULT NULL,
  payoraccountname varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_33_returnaddendumb (returnitemid, payorbankname, auxonus, payorsequencenum, payorbusinessdate, payoraccountname)
  VALUES (returnitemid, payorbankname, auxonus, payorsequencenum, payorbusinessdate, payoraccountname) RETURNING retaddendbid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_34_returnaddendumc_insert(
  returnitemid bigint DEFAULT NULL,
  length int DEFAULT NULL,
  variablerecindicator varchar DEFAULT NULL,
  microfilearchiveseqnum varchar DEFAULT NULL,
  imagearchiveseqnumlength int DEFAULT NULL,
  imagearchiveseqnumindex bigint DEFAULT NULL,
  imagearchiveseqnumhash varchar DEFAULT NULL,
  description varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_34_returnaddendumc (returnitemid, length, variablerecindicator, microfilearchiveseqnum, imagearchiveseqnumlength, imagearchiveseqnumindex, imagearchiveseqnumhash, description, userfield, reserved)
  VALUES (returnitemid, length, variablerecindicator, microfilearchiveseqnum, imagearchiveseqnumlength, imagearchiveseqnumindex, imagearchiveseqnumhash, description, userfield, reserved) RETURNING retaddendcid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_35_returnaddendumd_insert(
  returnitemid bigint DEFAULT NULL,
  retaddenddrecnum tinyint DEFAULT NULL,
  endorsingroutingnum varchar DEFAULT NULL,
  endorsingbankdt timestamp DEFAULT NULL,
  endorsingseqnum varchar DEFAULT NULL,
  truncationindicator varchar DEFAULT NULL,
  endorsingconversionindicator varchar DEFAULT NULL,
  endorsingcorrectionindicator varchar DEFAULT NULL,
  returnreason varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_35_returnaddendumd (returnitemid, retaddenddrecnum, endorsingroutingnum, endorsingbankdt, endorsingseqnum, truncationindicator, endorsingconversionindicator, endorsingcorrectionindicator, returnreason, userfield, reserved)
  VALUES (returnitemid, retaddenddrecnum, endorsingroutingnum, endorsingbankdt, endorsingseqnum, truncationindicator, endorsingconversionindicator, endorsingcorrectionindicator, returnreason, userfield, reserved) RETURNING retaddenddid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_40_accounttotal_insert(
  clid bigint DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  lowaccount varchar DEFAULT NULL,
  highaccount varchar DEFAULT NULL,
  totalitemcount int DEFAULT NULL,
  totalitemamt numeric(19,4) DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_40_accounttotal (clid, destroutingnum, lowaccount, highaccount, totalitemcount, totalitemamt, userfield, reserved)
  VALUES (clid, destroutingnum, lowaccount, highaccount, totalitemcount, totalitemamt, userfield, reserved) RETURNING accounttotalid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_41_nonhittotal_insert(
  clid bigint DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  nonhitindicator varchar DEFAULT NULL,
  totalitemcount int DEFAULT NULL,
  totalitemamt numeric(19,4) DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_41_nonhittotal (clid, destroutingnum, nonhitindicator, totalitemcount, totalitemamt, userfield, reserved)
  VALUES (clid, destroutingnum, nonhitindicator, totalitemcount, totalitemamt, userfield, reserved) RETURNING nonhittotalid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_50_imageviewdetails_insert(
  itemid bigint DEFAULT NULL,
  returnitemid bigint DEFAULT NULL,
  credititemid bigint DEFAULT NULL,
  imageindicator int DEFAULT NULL,
  creatorroutingnum varchar DEFAULT NULL,
  imagecreatedt timestamp DEFAULT NULL,
  formatindicator varchar DEFAULT NULL,
  compressionindicator varchar DEFAULT NULL,
  datasize int DEFAULT NULL,
  viewsideindicator varchar DEFAULT NULL,
  viewdescriptor varchar DEFAULT NULL,
  digitalsignatureindicator varchar DEFAULT NULL,
  digitalsignaturemethod varchar DEFAULT NULL,
  securitykeysize int DEFAULT NULL,
  protecteddatastart int DEFAULT NULL,
  protecteddatalength int DEFAULT NULL,
  imagerecreateindicator varchar DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_50_imageviewdetails (itemid, returnitemid, credititemid, imageindicator, creatorroutingnum, imagecreatedt, formatindicator, compressionindicator, datasize, viewsideindicator, viewdescriptor, digitalsignatureindicator, digitalsignaturemethod, securitykeysize, protecteddatastart, protecteddatalength, imagerecreateindicator, userfield, reserved)
  VALUES (itemid, returnitemid, credititemid, imageindicator, creatorroutingnum, imagecreatedt, formatindicator, compressionindicator, datasize, viewsideindicator, viewdescriptor, digitalsignatureindicator, digitalsignaturemethod, securitykeysize, protecteddatastart, protecteddatalength, imagerecreateindicator, userfield, reserved) RETURNING imgdetailid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_52_imageviewdata_insert(
  imgdetailid bigint DEFAULT NULL,
  length int DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  bundlebusinessdt timestamp DEFAULT NULL,
  cyclenum varchar DEFAULT NULL,
  seqnum varchar DEFAULT NULL,
  originatorname varchar DEFAULT NULL,
  authenticatorname varchar DEFAULT NULL,
  keyname varchar DEFAULT NULL,
  clippingorigin varchar DEFAULT NULL,
  coordinateh1 int DEFAULT NULL,
  corrdinateh2 int DEFAULT NULL,
  coordinatev1 int DEFAULT NULL,
  coordinatev2 int DEFAULT NULL,
  imagekeylength int DEFAULT NULL,
  imagekeyindex bigint DEFAULT NULL,
  imagekeyhash varchar DEFAULT NULL,
  digitalsiglength int DEFAULT NULL,
  digitalsigindex bigint DEFAULT NULL,
  digitalsighash varchar DEFAULT NULL,
  imagedatalength int DEFAULT NULL,
  imagedataindex bigint DEFAULT NULL,
  imagedatahash varchar DEFAULT NULL,
  iximagedatahash bigint DEFAULT NULL,
  checkfordup boolean DEFAULT NULL,
  duplicatestartdate timestamp DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_52_imageviewdata (imgdetailid, length, routingnum, bundlebusinessdt, cyclenum, seqnum, originatorname, authenticatorname, keyname, clippingorigin, coordinateh1, corrdinateh2, coordinatev1, coordinatev2, imagekeylength, imagekeyindex, imagekeyhash, digitalsiglength, digitalsigindex, digitalsighash, imagedatalength, imagedataindex, imagedatahash, iximagedatahash)
  VALUES (imgdetailid, length, routingnum, bundlebusinessdt, cyclenum, seqnum, originatorname, authenticatorname, keyname, clippingorigin, coordinateh1, corrdinateh2, coordinatev1, coordinatev2, imagekeylength, imagekeyindex, imagekeyhash, digitalsiglength, digitalsigindex, digitalsighash, imagedatalength, imagedataindex, imagedatahash, iximagedatahash) RETURNING imgdataid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_54_imageviewanalysis_insert(
  imgdetailid bigint DEFAULT NULL,
  globalimagequality tinyint DEFAULT NULL,
  globalimageusability tinyint DEFAULT NULL,
  imagebankspecifictest tinyint DEFAULT NULL,
  partialimage tinyint DEFAULT NULL,
  excessiveimageskew tinyint DEFAULT NULL,
  piggybackimage tinyint DEFAULT NULL,
  toolighttoodark tinyint DEFAULT NULL,
  streaksbands tinyint DEFAULT NULL,
  belowminimagesize tinyint DEFAULT NULL,
  exceedsmaximagesize tinyint DEFAULT NULL,
  reserved12 tinyint DEFAULT NULL,
  reserved13 tinyint DEFAULT NULL,
  reserved14 tinyint DEFAULT NULL,
  reserved15 tinyint DEFAULT NULL,
  reserved16 tinyint DEFAULT NULL,
  reserved17 tinyint DEFAULT NULL,
  reserved18 tinyint DEFAULT NULL,
  reserved19 tinyint DEFAULT NULL,
  reserved20 tinyint DEFAULT NULL,
  reserved21 tinyint DEFAULT NULL,
  reserved22 tinyint DEFAULT NULL,
  reserved23 tinyint DEFAULT NULL,
  reserved24 tinyint DEFAULT NULL,
  imageenabledpod tinyint DEFAULT NULL,
  sourcedocumentbad tinyint DEFAULT NULL,
  dateusability tinyint DEFAULT NULL,
  payeeusability tinyint DEFAULT NULL,
  carusability tinyint DEFAULT NULL,
  larusability tinyint DEFAULT NULL,
  signatureusability tinyint DEFAULT NULL,
  payornameaddressusability tinyint DEFAULT NULL,
  micrlineusability tinyint DEFAULT NULL,
  memolineusability tinyint DEFAULT NULL,
  payorbanknameaddressusability tinyint DEFAULT NULL,
  payeeendorsementusability tinyint DEFAULT NULL,
  bofdendorsementusability tinyint DEFAULT NULL,
  transitendorsementusability tinyint DEFAULT NULL,
  reserved39 tinyint DEFAULT NULL,
  reserved40 tinyint DEFAULT NULL,
  reserved41 tinyint DEFAULT NULL,
  reserved42 tinyint DEFAULT NULL,
  reserved43 tinyint DEFAULT NULL,
  reserved44 tinyint DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_54_imageviewanalysis (imgdetailid, globalimagequality, globalimageusability, imagebankspecifictest, partialimage, excessiveimageskew, piggybackimage, toolighttoodark, streaksbands, belowminimagesize, exceedsmaximagesize, reserved12, reserved13, reserved14, reserved15, reserved16, reserved17, reserved18, reserved19, reserved20, reserved21, reserved22, reserved23, reserved24, imageenabledpod, sourcedocumentbad, dateusability, payeeusability, carusability, larusability, signatureusability, payornameaddressusability, micrlineusability, memolineusability, payorbanknameaddressusability, payeeendorsementusability, bofdendorsementusability, transitendorsementusability, reserved39, reserved40, reserved41, reserved42, reserved43, reserved44, userfield, reserved)
  VALUES (imgdetailid, globalimagequality, globalimageusability, imagebankspecifictest, partialimage, excessiveimageskew, piggybackimage, toolighttoodark, streaksbands, belowminimagesize, exceedsmaximagesize, reserved12, reserved13, reserved14, reserved15, reserved16, reserved17, reserved18, reserved19, reserved20, reserved21, reserved22, reserved23, reserved24, imageenabledpod, sourcedocumentbad, dateusability, payeeusability, carusability, larusability, signatureusability, payornameaddressusability, micrlineusability, memolineusability, payorbanknameaddressusability, payeeendorsementusability, bofdendorsementusability, transitendorsementusability, reserved39, reserved40, reserved41, reserved42, reserved43, reserved44, userfield, reserved) RETURNING imganalysisid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_61_credititem_insert(
  bundleid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL,
  recordusageindicator varchar DEFAULT NULL,
  auxonus varchar DEFAULT NULL,
  epc varchar DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  accountnum varchar DEFAULT NULL,
  itemamt numeric(19,4) DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  doctypeindicator varchar DEFAULT NULL,
  typeofaccountcode varchar DEFAULT NULL,
  sourceofwork varchar DEFAULT NULL,
  worktype varchar DEFAULT NULL,
  debitcreditindicator varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  frontimagedataindex bigint DEFAULT NULL,
  frontimagedatalength int DEFAULT NULL,
  rearimagedataindex bigint DEFAULT NULL,
  rearimagedatalength int DEFAULT NULL,
  picklistref bigint DEFAULT NULL,
  userid int DEFAULT NULL,
  businessuserid int DEFAULT NULL,
  itemcategoryid int DEFAULT NULL,
  itemchannelid int DEFAULT NULL,
  processcontrol varchar DEFAULT NULL,
  serialnum varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_61_credititem (bundleid, clid, recordusageindicator, auxonus, epc, routingnum, accountnum, itemamt, sequencenum, doctypeindicator, typeofaccountcode, sourceofwork, worktype, debitcreditindicator, reserved, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, userid, businessuserid, itemcategoryid, itemchannelid)
  VALUES (bundleid, clid, recordusageindicator, auxonus, epc, routingnum, accountnum, itemamt, sequencenum, doctypeindicator, typeofaccountcode, sourceofwork, worktype, debitcreditindicator, reserved, frontimagedataindex, frontimagedatalength, rearimagedataindex, rearimagedatalength, picklistref, coalesce(userid, 0), businessuserid, itemcategoryid, itemchannelid) RETURNING credititemid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_61_credititem_update(
  credititemid bigint,
  bundleid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL,
  recordusageindicator varchar DEFAULT NULL,
  auxonus varchar DEFAULT NULL,
  epc varchar DEFAULT NULL,
  routingnum varchar DEFAULT NULL,
  accountnum varchar DEFAULT NULL,
  itemamt numeric(19,4) DEFAULT NULL,
  sequencenum varchar DEFAULT NULL,
  doctypeindicator varchar DEFAULT NULL,
  typeofaccountcode varchar DEFAULT NULL,
  sourceofwork varchar DEFAULT NULL,
  worktype varchar DEFAULT NULL,
  debitcreditindicator varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  frontimagedataindex bigint DEFAULT NULL,
  frontimagedatalength int DEFAULT NULL,
  rearimagedataindex bigint DEFAULT NULL,
  rearimagedatalength int DEFAULT NULL,
  picklistref bigint DEFAULT NULL,
  userid int DEFAULT NULL,
  businessuserid int DEFAULT NULL,
  itemcategoryid int DEFAULT NULL,
  itemchannelid int DEFAULT NULL,
  processcontrol varchar DEFAULT NULL,
  serialnum varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_61_credititem AS r SET bundleid = bundleid, clid = clid, recordusageindicator = recordusageindicator, auxonus = auxonus, epc = epc, routingnum = routingnum, accountnum = accountnum, itemamt = itemamt, sequencenum = sequencenum, doctypeindicator = doctypeindicator, typeofaccountcode = typeofaccountcode, sourceofwork = sourceofwork, worktype = worktype, debitcreditindicator = debitcreditindicator, reserved = reserved, frontimagedataindex = frontimagedataindex, frontimagedatalength = frontimagedatalength, rearimagedataindex = rearimagedataindex, rearimagedatalength = rearimagedatalength, picklistref = picklistref, userid = coalesce(userid, r.userid), businessuserid = businessuserid, itemcategoryid = itemcategoryid, itemchannelid = itemchannelid
   WHERE r.credititemid = _x937_61_credititem_update.credititemid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_68_billertrace_insert(
  itemid bigint DEFAULT NULL,
  returnitemid bigint DEFAULT NULL,
  fileid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL,
  bundleid bigint DEFAULT NULL,
  owneridentifierindicator varchar DEFAULT NULL,
  owneridentifier varchar DEFAULT NULL,
  owneridentifiermodifier varchar DEFAULT NULL,
  userrecordformattype varchar DEFAULT NULL,
  formattypeversionlevel varchar DEFAULT NULL,
  userdatalength int DEFAULT NULL,
  earlywarningcode1 varchar DEFAULT NULL,
  earlywarningcode2 varchar DEFAULT NULL,
  earlywarningcode3 varchar DEFAULT NULL,
  membertier varchar DEFAULT NULL,
  memberscore varchar DEFAULT NULL,
  userdata varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_68_billertrace (itemid, returnitemid, fileid, clid, bundleid, owneridentifierindicator, owneridentifier, owneridentifiermodifier, userrecordformattype, formattypeversionlevel, userdatalength, earlywarningcode1, earlywarningcode2, earlywarningcode3, membertier, memberscore)
  VALUES (itemid, returnitemid, fileid, clid, bundleid, owneridentifierindicator, owneridentifier, owneridentifiermodifier, userrecordformattype, formattypeversionlevel, userdatalength, earlywarningcode1, earlywarningcode2, earlywarningcode3, membertier, memberscore) RETURNING billertraceid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_68_billertrace_update(
  billertraceid bigint,
  itemid bigint DEFAULT NULL,
  returnitemid bigint DEFAULT NULL,
  fileid bigint DEFAULT NULL,
  clid bigint DEFAULT NULL,
  bundleid bigint DEFAULT NULL,
  owneridentifierindicator varchar DEFAULT NULL,
  owneridentifier varchar DEFAULT NULL,
  owneridentifiermodifier varchar DEFAULT NULL,
  userrecordformattype varchar DEFAULT NULL,
  formattypeversionlevel varchar DEFAULT NULL,
  userdatalength int DEFAULT NULL,
  earlywarningcode1 varchar DEFAULT NULL,
  earlywarningcode2 varchar DEFAULT NULL,
  earlywarningcode3 varchar DEFAULT NULL,
  membertier varchar DEFAULT NULL,
  memberscore varchar DEFAULT NULL,
  userdata varchar DEFAULT NULL,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  UPDATE _x937_68_billertrace AS r SET itemid = itemid, returnitemid = returnitemid, fileid = fileid, clid = clid, bundleid = bundleid, owneridentifierindicator = owneridentifierindicator, owneridentifier = owneridentifier, owneridentifiermodifier = owneridentifiermodifier, userrecordformattype = userrecordformattype, formattypeversionlevel = formattypeversionlevel, userdatalength = userdatalength, earlywarningcode1 = earlywarningcode1, earlywarningcode2 = earlywarningcode2, earlywarningcode3 = earlywarningcode3, membertier = membertier, memberscore = memberscore
   WHERE r.billertraceid = _x937_68_billertrace_update.billertraceid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_70_bundlecontrol_insert(
  bundleid bigint DEFAULT NULL,
  itemcount int DEFAULT NULL,
  totalamt numeric(19,4) DEFAULT NULL,
  micrvalidtotalamt numeric(19,4) DEFAULT NULL,
  imagecount int DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_70_bundlecontrol (bundleid, itemcount, totalamt, micrvalidtotalamt, imagecount, userfield, reserved)
  VALUES (bundleid, itemcount, totalamt, micrvalidtotalamt, imagecount, userfield, reserved) RETURNING bundlecontrolid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_75_boxsummaries_insert(
  clid bigint DEFAULT NULL,
  destroutingnum varchar DEFAULT NULL,
  boxsequencenum varchar DEFAULT NULL,
  boxbundlecount int DEFAULT NULL,
  boxnumberid int DEFAULT NULL,
  boxamt numeric(19,4) DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_75_boxsummaries (clid, destroutingnum, boxsequencenum, boxbundlecount, boxnumberid, boxamt, reserved)
  VALUES (clid, destroutingnum, boxsequencenum, boxbundlecount, boxnumberid, boxamt, reserved) RETURNING boxsummaryid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_85_routingnumsummary_insert(
  clid bigint DEFAULT NULL,
  rtnumclcount int DEFAULT NULL,
  rtnumamt numeric(19,4) DEFAULT NULL,
  rtnumitemcount int DEFAULT NULL,
  userfield varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_85_routingnumsummary (clid, rtnumclcount, rtnumamt, rtnumitemcount, userfield, reserved)
  VALUES (clid, rtnumclcount, rtnumamt, rtnumitemcount, userfield, reserved) RETURNING routingnumsummaryid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_90_cashlettercontrol_insert(
  clid bigint DEFAULT NULL,
  bundlecount smallint DEFAULT NULL,
  itemcount int DEFAULT NULL,
  totalamt numeric(19,4) DEFAULT NULL,
  imagecount int DEFAULT NULL,
  institutionname varchar DEFAULT NULL,
  settlementdate timestamp DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_90_cashlettercontrol (clid, bundlecount, itemcount, totalamt, imagecount, institutionname, settlementdate, reserved)
  VALUES (clid, bundlecount, itemcount, totalamt, imagecount, institutionname, settlementdate, reserved) RETURNING cashlettercontrolid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_99_filecontrol_insert(
  fileid bigint DEFAULT NULL,
  cashlettercount int DEFAULT NULL,
  totalrecordcount int DEFAULT NULL,
  totalitemcount int DEFAULT NULL,
  filetotalamt numeric(19,4) DEFAULT NULL,
  origincontactname varchar DEFAULT NULL,
  origincontactphone varchar DEFAULT NULL,
  reserved varchar DEFAULT NULL,
  OUT nnewid bigint,
  OUT nerr int) LANGUAGE plpgsql AS $$
#variable_conflict use_variable
BEGIN
  INSERT INTO _x937_99_filecontrol (fileid, cashlettercount, totalrecordcount, totalitemcount, filetotalamt, origincontactname, origincontactphone, reserved)
  VALUES (fileid, cashlettercount, totalrecordcount, totalitemcount, filetotalamt, origincontactname, origincontactphone, reserved) RETURNING filecontrolid INTO nnewid;
  nerr := 0;
END $$;

CREATE FUNCTION _x937_01_file_retrieve_byfk(fileid bigint)
 RETURNS TABLE (fileid bigint, filename varchar, fileurl varchar, encoding varchar, endian varchar, recddttm timestamp, recordtype varchar, standardlevel varchar, testfileindicator varchar, destroutingnum varchar, originroutingnum varchar, filecreationdt timestamp, filecreationtime int, resendindicator varchar, destname varchar, originname varchar, fileidmodify varchar, countrycode varchar, userfield varchar, companiondocindicator varchar, filehash varchar, vendoridentifier varchar, isincoming boolean, channelid int, filereleased boolean, filereleaseuserid int, filereleasedatetime timestamp, fileref bigint, filesize bigint)
 LANGUAGE sql STABLE AS $$
  SELECT r.fileid, r.filename, r.fileurl, r.encoding, r.endian, r.recddttm, '01'::varchar, r.standardlevel, r.testfileindicator, r.destroutingnum, r.originroutingnum, r.filecreationdt, r.filecreationtime, r.resendindicator, r.destname, r.originname, r.fileidmodify, r.countrycode, r.userfield, r.companiondocindicator, r.filehash, r.vendoridentifier, r.isincoming, r.channelid, r.filereleased, r.filereleaseuserid, r.filereleasedatetime, r.fileref, r.filesize
  FROM _x937_01_file r WHERE r.fileid = $1 ORDER BY r.fileid $$;

CREATE FUNCTION _x937_10_cashletter_retrieve_byfk(fileid bigint, clid bigint DEFAULT NULL)
 RETURNS TABLE (clid bigint, fileid bigint, recordtype varchar, collectiontypeindicator varchar, destroutingnum varchar, eceroutingnum varchar, businessdt timestamp, creationdttm timestamp, creationtime int, recordtypeindicator varchar, doctypindicator varchar, cashletterid varchar, contactname varchar, contactphonenum varchar, fedworktype varchar, returnsindicator varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.clid, r.fileid, '10'::varchar, r.collectiontypeindicator, r.destroutingnum, r.eceroutingnum, r.businessdt, r.creationdttm, r.creationtime, r.recordtypeindicator, r.doctypindicator, r.cashletterid, r.contactname, r.contactphonenum, r.fedworktype, r.returnsindicator, r.userfield, r.reserved
  FROM _x937_10_cashletter r WHERE r.fileid = $1 AND ($2 IS NULL OR r.clid = $2) ORDER BY r.clid $$;

CREATE FUNCTION _x937_20_bundle_retrieve_byfk(clid bigint, bundleid bigint DEFAULT NULL)
 RETURNS TABLE (bundleid bigint, clid bigint, recordtype varchar, collectiontypeindicator varchar, destroutingnum varchar, instroutingnum varchar, businessdt timestamp, creationdt timestamp, x937bundleid varchar, sequencenum varchar, cyclenum varchar, returnroutingnum varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.bundleid, r.clid, '20'::varchar, r.collectiontypeindicator, r.destroutingnum, r.instroutingnum, r.businessdt, r.creationdt, r.x937bundleid, r.sequencenum, r.cyclenum, r.returnroutingnum, r.userfield, r.reserved
  FROM _x937_20_bundle r WHERE r.clid = $1 AND ($2 IS NULL OR r.bundleid = $2) ORDER BY r.bundleid $$;

CREATE FUNCTION _x937_25_item_retrieve(bundleid bigint DEFAULT NULL, removeduplicates boolean DEFAULT false, itemid bigint DEFAULT NULL)
 RETURNS TABLE (itemid bigint, bundleid bigint, recordtype varchar, auxonus varchar, epc varchar, routingnum varchar, checkdigit varchar, onus varchar, itemamt numeric(19,4), sequencenum varchar, doctypeindicator varchar, returnacceptindicator varchar, micrvalidindicator varchar, bofdindicator varchar, recaddendumcount tinyint, correctionindicator varchar, archivetypeindicator varchar, onusfield1 varchar, onusfield2 varchar, onusfield3 varchar, onusfield4 varchar, onusfield5 varchar, onusfield6 varchar, ingestedasduplicate boolean, ismicrduplicate boolean, isimageduplicate boolean, ixroutingnum bigint, ixonus bigint, ixauxonus bigint, accountnum varchar, checknum varchar, ixaccountnum bigint, ixchecknum bigint, frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int, picklistref bigint, userid int, itemcategoryid int, itemchannelid int, imagefileid bigint, itemstatus tinyint, ingesteditemstatus tinyint)
 LANGUAGE sql STABLE AS $$
  SELECT r.itemid, r.bundleid, '25'::varchar, r.auxonus, r.epc, r.routingnum, r.checkdigit, r.onus, r.itemamt, r.sequencenum, r.doctypeindicator, r.returnacceptindicator, r.micrvalidindicator, r.bofdindicator, r.recaddendumcount, r.correctionindicator, r.archivetypeindicator, r.onusfield1, r.onusfield2, r.onusfield3, r.onusfield4, r.onusfield5, r.onusfield6, r.ingestedasduplicate, r.ismicrduplicate, r.isimageduplicate, r.ixroutingnum, r.ixonus, r.ixauxonus, r.accountnum, r.checknum, r.ixaccountnum, r.ixchecknum, r.frontimagedataindex, r.frontimagedatalength, r.rearimagedataindex, r.rearimagedatalength, r.picklistref, r.userid, r.itemcategoryid, r.itemchannelid, r.imagefileid, r.itemstatus, r.ingesteditemstatus
  FROM _x937_25_item r WHERE (($3 IS NOT NULL AND r.itemid = $3) OR ($3 IS NULL AND r.bundleid = $1 AND NOT (coalesce($2, false) AND coalesce(r.ingestedasduplicate, false)))) ORDER BY r.itemid $$;

CREATE FUNCTION _x937_26_addenduma_retrieve_byfk(itemid bigint)
 RETURNS TABLE (addendaid bigint, itemid bigint, recordtype varchar, addendrecordnum tinyint, bofdroutingnum varchar, bofdbusinessdt timestamp, bofdseqnum varchar, bofddepaccntnum varchar, bofdbranch varchar, payeename varchar, truncationindicator varchar, bofdconversionindicator varchar, bofdcorrectionindicator varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.addendaid, r.itemid, '26'::varchar, r.addendrecordnum, r.bofdroutingnum, r.bofdbusinessdt, r.bofdseqnum, r.bofddepaccntnum, r.bofdbranch, r.payeename, r.truncationindicator, r.bofdconversionindicator, r.bofdcorrectionindicator, r.userfield, r.reserved
  FROM _x937_26_addenduma r WHERE r.itemid = $1 ORDER BY r.addendaid $$;

CREATE FUNCTION _x937_27_addendumb_retrieve_byfk(itemid bigint)
 RETURNS TABLE (addendbid bigint, itemid bigint, recordtype varchar, length int, variablerecindicator varchar, microfilearchiveseqnum varchar, imagearchiveseqnumlength int, imagearchiveseqnumindex bigint, imagearchiveseqnumhash varchar, description varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.addendbid, r.itemid, '27'::varchar, r.length, r.variablerecindicator, r.microfilearchiveseqnum, r.imagearchiveseqnumlength, r.imagearchiveseqnumindex, r.imagearchiveseqnumhash, r.description, r.userfield, r.reserved
  FROM _x937_27_addendumb r WHERE r.itemid = $1 ORDER BY r.addendbid $$;

CREATE FUNCTION _x937_28_addendumc_retrieve_byfk(itemid bigint, includeinternalrecords boolean DEFAULT true)
 RETURNS TABLE (addendcid bigint, itemid bigint, recordtype varchar, addendrecordnum tinyint, endorsingroutingnum varchar, endorsingbankdt timestamp, endorsingseqnum varchar, truncationindicator varchar, endorsingconversionindicator varchar, endorsingcorrectionindicator varchar, returnreason varchar, userfield varchar, isinternal boolean, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.addendcid, r.itemid, '28'::varchar, r.addendrecordnum, r.endorsingroutingnum, r.endorsingbankdt, r.endorsingseqnum, r.truncationindicator, r.endorsingconversionindicator, r.endorsingcorrectionindicator, r.returnreason, r.userfield, r.isinternal, r.reserved
  FROM _x937_28_addendumc r WHERE r.itemid = $1 AND (coalesce($2, true) OR NOT r.isinternal) ORDER BY r.addendcid $$;

CREATE FUNCTION _x937_31_returnitem_retrieve_byfk(bundleid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL)
 RETURNS TABLE (returnitemid bigint, bundleid bigint, recordtype varchar, routingnum varchar, checkdigit varchar, onus varchar, itemamt numeric(19,4), returnreason varchar, addendumcount tinyint, doctypeindicator varchar, forwardbundledate timestamp, sequencenum varchar, epc varchar, notifyindicator varchar, archivetypeindicator varchar, reserved varchar, onusfield1 varchar, onusfield2 varchar, onusfield3 varchar, onusfield4 varchar, onusfield5 varchar, onusfield6 varchar, imagefileid bigint, accountnum varchar, checknum varchar, itemstatus tinyint, ingesteditemstatus tinyint, vendoridentifier varchar, matchtype tinyint, frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int, picklistref bigint, userid int, itemcategoryid int, returnstatus tinyint, matchitemid bigint, matchreturnid bigint, returnref bigint, itemchannelid int, isduplicate boolean, returncatalystreason varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.returnitemid, r.bundleid, '31'::varchar, r.routingnum, r.checkdigit, r.onus, r.itemamt, r.returnreason, r.addendumcount, r.doctypeindicator, r.forwardbundledate, r.sequencenum, r.epc, r.notifyindicator, r.archivetypeindicator, r.reserved, r.onusfield1, r.onusfield2, r.onusfield3, r.onusfield4, r.onusfield5, r.onusfield6, r.imagefileid, r.accountnum, r.checknum, r.itemstatus, r.ingesteditemstatus, r.vendoridentifier, r.matchtype, r.frontimagedataindex, r.frontimagedatalength, r.rearimagedataindex, r.rearimagedatalength, r.picklistref, r.userid, r.itemcategoryid, r.returnstatus, r.matchitemid, r.matchreturnid, r.returnref, r.itemchannelid, r.isduplicate, r.returncatalystreason
  FROM _x937_31_returnitem r WHERE (($2 IS NOT NULL AND r.returnitemid = $2) OR ($2 IS NULL AND r.bundleid = $1)) ORDER BY r.returnitemid $$;

CREATE FUNCTION _x937_32_returnaddenduma_retrieve_byfk(returnitemid bigint)
 RETURNS TABLE (retaddendaid bigint, returnitemid bigint, recordtype varchar, retaddendarecordnum tinyint, bofdroutingnum varchar, bofdbusinessdate varchar, bofdsequencenum varchar, bofddepaccountnum varchar, bofddepbranch varchar, payeename varchar, truncationindicator varchar, bofdconversionindicator varchar, bofdcorrectionindicator varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.retaddendaid, r.returnitemid, '32'::varchar, r.retaddendarecordnum, r.bofdroutingnum, r.bofdbusinessdate, r.bofdsequencenum, r.bofddepaccountnum, r.bofddepbranch, r.payeename, r.truncationindicator, r.bofdconversionindicator, r.bofdcorrectionindicator, r.userfield, r.reserved
  FROM _x937_32_returnaddenduma r WHERE r.returnitemid = $1 ORDER BY r.retaddendaid $$;

CREATE FUNCTION _x937_33_returnaddendumb_retrieve_byfk(returnitemid bigint)
 RETURNS TABLE (retaddendbid bigint, returnitemid bigint, recordtype varchar, payorbankname varchar, auxonus varchar, payorsequencenum varchar, payorbusinessdate timestamp, payoraccountname varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.retaddendbid, r.returnitemid, '33'::varchar, r.payorbankname, r.auxonus, r.payorsequencenum, r.payorbusinessdate, r.payoraccountname
  FROM _x937_33_returnaddendumb r WHERE r.returnitemid = $1 ORDER BY r.retaddendbid $$;

CREATE FUNCTION _x937_34_returnaddendumc_retrieve_byfk(returnitemid bigint)
 RETURNS TABLE (retaddendcid bigint, returnitemid bigint, recordtype varchar, length int, variablerecindicator varchar, microfilearchiveseqnum varchar, imagearchiveseqnumlength int, imagearchiveseqnumindex bigint, imagearchiveseqnumhash varchar, description varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.retaddendcid, r.returnitemid, '34'::varchar, r.length, r.variablerecindicator, r.microfilearchiveseqnum, r.imagearchiveseqnumlength, r.imagearchiveseqnumindex, r.imagearchiveseqnumhash, r.description, r.userfield, r.reserved
  FROM _x937_34_returnaddendumc r WHERE r.returnitemid = $1 ORDER BY r.retaddendcid $$;

CREATE FUNCTION _x937_35_returnaddendumd_retrieve_byfk(returnitemid bigint)
 RETURNS TABLE (retaddenddid bigint, returnitemid bigint, recordtype varchar, retaddenddrecnum tinyint, endorsingroutingnum varchar, endorsingbankdt timestamp, endorsingseqnum varchar, truncationindicator varchar, endorsingconversionindicator varchar, endorsingcorrectionindicator varchar, returnreason varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.retaddenddid, r.returnitemid, '35'::varchar, r.retaddenddrecnum, r.endorsingroutingnum, r.endorsingbankdt, r.endorsingseqnum, r.truncationindicator, r.endorsingconversionindicator, r.endorsingcorrectionindicator, r.returnreason, r.userfield, r.reserved
  FROM _x937_35_returnaddendumd r WHERE r.returnitemid = $1 ORDER BY r.retaddenddid $$;

CREATE FUNCTION _x937_50_imageviewdetails_retrieve_byfk(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (imgdetailid bigint, itemid bigint, returnitemid bigint, credititemid bigint, recordtype varchar, imageindicator int, creatorroutingnum varchar, imagecreatedt timestamp, formatindicator varchar, compressionindicator varchar, datasize int, viewsideindicator varchar, viewdescriptor varchar, digitalsignatureindicator varchar, digitalsignaturemethod varchar, securitykeysize int, protecteddatastart int, protecteddatalength int, imagerecreateindicator varchar, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.imgdetailid, r.itemid, r.returnitemid, r.credititemid, '50'::varchar, r.imageindicator, r.creatorroutingnum, r.imagecreatedt, r.formatindicator, r.compressionindicator, r.datasize, r.viewsideindicator, r.viewdescriptor, r.digitalsignatureindicator, r.digitalsignaturemethod, r.securitykeysize, r.protecteddatastart, r.protecteddatalength, r.imagerecreateindicator, r.userfield, r.reserved
  FROM _x937_50_imageviewdetails r WHERE (r.itemid = $1 OR r.returnitemid = $2 OR r.credititemid = $3) ORDER BY r.imgdetailid $$;

CREATE FUNCTION _x937_52_imageviewdata_retrieve_byfk(imgdetailid bigint)
 RETURNS TABLE (imgdataid bigint, imgdetailid bigint, recordtype varchar, length int, routingnum varchar, bundlebusinessdt timestamp, cyclenum varchar, seqnum varchar, originatorname varchar, authenticatorname varchar, keyname varchar, clippingorigin varchar, coordinateh1 int, corrdinateh2 int, coordinatev1 int, coordinatev2 int, imagekeylength int, imagekeyindex bigint, imagekeyhash varchar, digitalsiglength int, digitalsigindex bigint, digitalsighash varchar, imagedatalength int, imagedataindex bigint, imagedatahash varchar, iximagedatahash bigint)
 LANGUAGE sql STABLE AS $$
  SELECT r.imgdataid, r.imgdetailid, '52'::varchar, r.length, r.routingnum, r.bundlebusinessdt, r.cyclenum, r.seqnum, r.originatorname, r.authenticatorname, r.keyname, r.clippingorigin, r.coordinateh1, r.corrdinateh2, r.coordinatev1, r.coordinatev2, r.imagekeylength, r.imagekeyindex, r.imagekeyhash, r.digitalsiglength, r.digitalsigindex, r.digitalsighash, r.imagedatalength, r.imagedataindex, r.imagedatahash, r.iximagedatahash
  FROM _x937_52_imageviewdata r WHERE r.imgdetailid = $1 ORDER BY r.imgdataid $$;

CREATE FUNCTION _x937_54_imageviewanalysis_retrieve_byfk(imgdetailid bigint)
 RETURNS TABLE (imganalysisid bigint, imgdetailid bigint, recordtype varchar, globalimagequality tinyint, globalimageusability tinyint, imagebankspecifictest tinyint, partialimage tinyint, excessiveimageskew tinyint, piggybackimage tinyint, toolighttoodark tinyint, streaksbands tinyint, belowminimagesize tinyint, exceedsmaximagesize tinyint, reserved12 tinyint, reserved13 tinyint, reserved14 tinyint, reserved15 tinyint, reserved16 tinyint, reserved17 tinyint, reserved18 tinyint, reserved19 tinyint, reserved20 tinyint, reserved21 tinyint, reserved22 tinyint, reserved23 tinyint, reserved24 tinyint, imageenabledpod tinyint, sourcedocumentbad tinyint, dateusability tinyint, payeeusability tinyint, carusability tinyint, larusability tinyint, signatureusability tinyint, payornameaddressusability tinyint, micrlineusability tinyint, memolineusability tinyint, payorbanknameaddressusability tinyint, payeeendorsementusability tinyint, bofdendorsementusability tinyint, transitendorsementusability tinyint, reserved39 tinyint, reserved40 tinyint, reserved41 tinyint, reserved42 tinyint, reserved43 tinyint, reserved44 tinyint, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.imganalysisid, r.imgdetailid, '54'::varchar, r.globalimagequality, r.globalimageusability, r.imagebankspecifictest, r.partialimage, r.excessiveimageskew, r.piggybackimage, r.toolighttoodark, r.streaksbands, r.belowminimagesize, r.exceedsmaximagesize, r.reserved12, r.reserved13, r.reserved14, r.reserved15, r.reserved16, r.reserved17, r.reserved18, r.reserved19, r.reserved20, r.reserved21, r.reserved22, r.reserved23, r.reserved24, r.imageenabledpod, r.sourcedocumentbad, r.dateusability, r.payeeusability, r.carusability, r.larusability, r.signatureusability, r.payornameaddressusability, r.micrlineusability, r.memolineusability, r.payorbanknameaddressusability, r.payeeendorsementusability, r.bofdendorsementusability, r.transitendorsementusability, r.reserved39, r.reserved40, r.reserved41, r.reserved42, r.reserved43, r.reserved44, r.userfield, r.reserved
  FROM _x937_54_imageviewanalysis r WHERE r.imgdetailid = $1 ORDER BY r.imganalysisid $$;

CREATE FUNCTION _x937_61_credititem_retrieve_byfk(bundleid bigint DEFAULT NULL, credititemid bigint DEFAULT NULL)
 RETURNS TABLE (credititemid bigint, bundleid bigint, clid bigint, recordtype varchar, recordusageindicator varchar, auxonus varchar, epc varchar, routingnum varchar, accountnum varchar, itemamt numeric(19,4), sequencenum varchar, doctypeindicator varchar, typeofaccountcode varchar, sourceofwork varchar, worktype varchar, debitcreditindicator varchar, reserved varchar, frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int, picklistref bigint, userid int, businessuserid int, itemcategoryid int, itemchannelid int)
 LANGUAGE sql STABLE AS $$
  SELECT r.credititemid, r.bundleid, r.clid, '61'::varchar, r.recordusageindicator, r.auxonus, r.epc, r.routingnum, r.accountnum, r.itemamt, r.sequencenum, r.doctypeindicator, r.typeofaccountcode, r.sourceofwork, r.worktype, r.debitcreditindicator, r.reserved, r.frontimagedataindex, r.frontimagedatalength, r.rearimagedataindex, r.rearimagedatalength, r.picklistref, r.userid, r.businessuserid, r.itemcategoryid, r.itemchannelid
  FROM _x937_61_credititem r WHERE (($2 IS NOT NULL AND r.credititemid = $2) OR ($2 IS NULL AND r.bundleid = $1)) ORDER BY r.credititemid $$;

CREATE FUNCTION _x937_70_bundlecontrol_retrieve_byfk(bundleid bigint)
 RETURNS TABLE (bundlecontrolid bigint, bundleid bigint, recordtype varchar, itemcount int, totalamt numeric(19,4), micrvalidtotalamt numeric(19,4), imagecount int, userfield varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.bundlecontrolid, r.bundleid, '70'::varchar, r.itemcount, r.totalamt, r.micrvalidtotalamt, r.imagecount, r.userfield, r.reserved
  FROM _x937_70_bundlecontrol r WHERE r.bundleid = $1 ORDER BY r.bundlecontrolid $$;

CREATE FUNCTION _x937_90_cashlettercontrol_retrieve_byfk(clid bigint)
 RETURNS TABLE (cashlettercontrolid bigint, clid bigint, recordtype varchar, bundlecount smallint, itemcount int, totalamt numeric(19,4), imagecount int, institutionname varchar, settlementdate timestamp, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.cashlettercontrolid, r.clid, '90'::varchar, r.bundlecount, r.itemcount, r.totalamt, r.imagecount, r.institutionname, r.settlementdate, r.reserved
  FROM _x937_90_cashlettercontrol r WHERE r.clid = $1 ORDER BY r.cashlettercontrolid $$;

CREATE FUNCTION _x937_99_filecontrol_retrieve_byfk(fileid bigint)
 RETURNS TABLE (filecontrolid bigint, fileid bigint, recordtype varchar, cashlettercount int, totalrecordcount int, totalitemcount int, filetotalamt numeric(19,4), origincontactname varchar, origincontactphone varchar, reserved varchar)
 LANGUAGE sql STABLE AS $$
  SELECT r.filecontrolid, r.fileid, '99'::varchar, r.cashlettercount, r.totalrecordcount, r.totalitemcount, r.filetotalamt, r.origincontactname, r.origincontactphone, r.reserved
  FROM _x937_99_filecontrol r WHERE r.fileid = $1 ORDER BY r.filecontrolid $$;

-- DbItem.UpdateAuxOnUs: the auxiliary on-us of a return's addendum B.
CREATE FUNCTION _x937_33_returnaddendumb_update(returnitemid bigint, auxonus varchar DEFAULT NULL) RETURNS void
 LANGUAGE sql AS $$ UPDATE _x937_33_returnaddendumb SET auxonus = $2 WHERE returnitemid = $1 $$;

-- Biller trace records (68) of one level (the ID given; the levels below it empty). The layout
-- follows X937Record68.Format68: 17 fields in system mode ReturnDeposits_Routing_InReturns_
-- OutForwards (4), 12 otherwise; two layouts, so the rows come through a cursor.
CREATE FUNCTION _x937_68_billertrace_retrieve_byfk(itemid bigint DEFAULT NULL, returnitemid bigint DEFAULT NULL,
  fileid bigint DEFAULT NULL, clid bigint DEFAULT NULL, bundleid bigint DEFAULT NULL, format68 int DEFAULT NULL)
 RETURNS SETOF refcursor LANGUAGE plpgsql AS $$
#variable_conflict use_column
DECLARE c refcursor := 'billertrace'; wide boolean;
BEGIN
  SELECT v.systemmode = 4 INTO wide FROM _dbversion v;
  OPEN c FOR EXECUTE 'SELECT b.billertraceid, b.itemid, b.returnitemid, b.fileid, b.clid, b.bundleid, ''68''::varchar AS recordtype,
      b.owneridentifierindicator, b.owneridentifier, b.owneridentifiermodifier, b.userrecordformattype,
      b.formattypeversionlevel, b.userdatalength'
    || CASE WHEN coalesce(wide, false) THEN ', b.earlywarningcode1, b.earlywarningcode2, b.earlywarningcode3, b.membertier, b.memberscore' ELSE '' END
    || ' FROM _x937_68_billertrace b WHERE '
    || CASE WHEN $1 IS NOT NULL THEN 'b.itemid = $1'
            WHEN $2 IS NOT NULL THEN 'b.returnitemid = $2'
            WHEN $5 IS NOT NULL THEN 'b.bundleid = $5 AND b.itemid IS NULL AND b.returnitemid IS NULL'
            WHEN $4 IS NOT NULL THEN 'b.clid = $4 AND b.bundleid IS NULL AND b.itemid IS NULL AND b.returnitemid IS NULL'
            ELSE 'b.fileid = $3 AND b.clid IS NULL AND b.bundleid IS NULL AND b.itemid IS NULL AND b.returnitemid IS NULL' END
    || ' ORDER BY b.billertraceid' USING itemid, returnitemid, fileid, clid, bundleid;
  RETURN NEXT c;
END $$;
