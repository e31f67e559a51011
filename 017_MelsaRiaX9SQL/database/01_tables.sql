-- X9ImageClearing: the tables X9SQL (017/033), the X9SQL service (025) and X9ToOracle (020) read and
-- write, for the SQL Server stand-in's PostgreSQL (stubs/SqlServer). Names are plain lower-case
-- identifiers: the stand-in folds the code's [bracketed] and mixed-case names to lower case.
-- SQL Server types: bit -> boolean, tinyint -> the stand-in's tinyint domain, money -> numeric(19,4),
-- (small)datetime -> timestamp, xml -> text.

-- ---------------------------------------------------------------- reference tables
CREATE TABLE _channel (
  channelid int NOT NULL PRIMARY KEY,
  shortname varchar(8), longname varchar(20), keypattern varchar(20),
  priority int NOT NULL DEFAULT 0,
  qualiferinifile varchar(50) NOT NULL DEFAULT '',
  duplicateverification boolean NOT NULL DEFAULT false, bofdverification boolean NOT NULL DEFAULT false,
  iqaverification boolean NOT NULL DEFAULT false, amountverification boolean NOT NULL DEFAULT false,
  ingoretransitonuserrors boolean NOT NULL DEFAULT false, convertto187 boolean NOT NULL DEFAULT false,
  generatecreditrecords boolean NOT NULL DEFAULT false, convertr25credittor61 boolean NOT NULL DEFAULT false,
  r25creditroutingnums varchar(256), ignoresuspectroutingnums varchar(256),
  creditaccountnum varchar(20), creditroutingnum varchar(9),
  outputencoding smallint NOT NULL DEFAULT 0,
  endorseoutputfile boolean NOT NULL DEFAULT false, endorseroutingnum varchar(9),
  source61version int NOT NULL DEFAULT 0, source68version int NOT NULL DEFAULT 0,
  dest61version int NOT NULL DEFAULT 0, dest68version int NOT NULL DEFAULT 0);
CREATE UNIQUE INDEX ux_channel_shortname ON _channel (shortname);

CREATE TABLE _itemcategory (
  itemcategoryid int NOT NULL PRIMARY KEY,
  fullname varchar(100), shortname varchar(50),
  active boolean NOT NULL DEFAULT true, listorder int NOT NULL DEFAULT 0);

CREATE TABLE _returncodes (
  code varchar(3) NOT NULL PRIMARY KEY,
  description varchar(200), shortdescription varchar(100), catalystcode varchar(10));

CREATE TABLE _branch (
  branchid int NOT NULL PRIMARY KEY, fullname varchar(100), shortname varchar(50));

CREATE TABLE _user (
  userid serial PRIMARY KEY,
  username varchar(256) NOT NULL UNIQUE,
  scanneraddress varchar(256), scannertype tinyint, itemoptions text,
  createddttm timestamp NOT NULL DEFAULT now());

-- One row: the version and the settings _DBVersion_GetSettings hands out.
CREATE TABLE _dbversion (
  id int NOT NULL PRIMARY KEY DEFAULT 1 CHECK (id = 1),
  version varchar(50) NOT NULL,
  tracesql boolean NOT NULL DEFAULT false,
  systemmode tinyint NOT NULL DEFAULT 0,
  ifauxisnullusertandonusonly boolean NOT NULL DEFAULT false,
  vendors text, businessunits text,
  feeamount numeric(19,4) NOT NULL DEFAULT 0,
  websiteuserid int, serviceuserid int, databaseuserid int,
  systemshortname varchar(50),
  doingmaintenance boolean NOT NULL DEFAULT false,
  sqlmonitorpercentoftimeout int NOT NULL DEFAULT 80,
  subcategoryitemstatus tinyint,
  subcategoryitemstatus1 tinyint, subcategoryitemstatus2 tinyint, subcategoryitemstatus3 tinyint,
  subcategoryitemstatus4 tinyint, subcategoryitemstatus5 tinyint, subcategoryitemstatus6 tinyint,
  subcategoryitemstatus7 tinyint, subcategoryitemstatus8 tinyint,
  brokerenabled boolean NOT NULL DEFAULT false,
  completeitemcategoryid bigint, completeditemstatus tinyint,
  redeposititemcategoryid bigint, redeposititemstatus tinyint,
  lastupdated timestamp NOT NULL DEFAULT now());

-- The business calendar: every day, and whether it is a business day.
CREATE TABLE _calendar (
  calendarid bigserial PRIMARY KEY,
  day timestamp NOT NULL UNIQUE,
  isbusinessday boolean NOT NULL DEFAULT true,
  isverified boolean NOT NULL DEFAULT false);

-- ---------------------------------------------------------------- X9.37 record tables
CREATE TABLE _x937_01_file (
  fileid bigserial PRIMARY KEY,
  filename varchar(400), fileurl varchar(500), encoding varchar(25), endian varchar(50),
  recddttm timestamp NOT NULL DEFAULT now(),
  standardlevel varchar(2), testfileindicator varchar(1), destroutingnum varchar(9), originroutingnum varchar(9),
  filecreationdt timestamp, filecreationtime int, resendindicator varchar(1), destname varchar(18), originname varchar(18),
  fileidmodify varchar(1), countrycode varchar(2), userfield varchar(4), companiondocindicator varchar(1),
  filehash varchar(128), fileexists boolean, lastupdateddttm timestamp, isprocessing boolean NOT NULL DEFAULT false,
  fileexported boolean, exportfilename varchar(1024), exportdttm timestamp, imagesexported boolean, imageexportdttm timestamp,
  vendoridentifier varchar(4), isincoming boolean NOT NULL DEFAULT true,
  channelid int REFERENCES _channel (channelid),
  filereleased boolean NOT NULL DEFAULT false, filereleaseuserid int, filereleasedatetime timestamp,
  fileref bigint, filesize bigint,
  flagfordeletion boolean NOT NULL DEFAULT false, deleterequestdttm timestamp);
CREATE INDEX ix_file_fileref ON _x937_01_file (fileref);
CREATE INDEX ix_file_filehash ON _x937_01_file (filehash);

CREATE TABLE _x937_10_cashletter (
  clid bigserial PRIMARY KEY,
  fileid bigint NOT NULL REFERENCES _x937_01_file (fileid) ON DELETE CASCADE,
  collectiontypeindicator varchar(2), destroutingnum varchar(9), eceroutingnum varchar(9),
  businessdt timestamp, creationdttm timestamp, creationtime int, recordtypeindicator varchar(1),
  doctypindicator varchar(1), cashletterid varchar(8), contactname varchar(14), contactphonenum varchar(10),
  fedworktype varchar(1), returnsindicator varchar(1), userfield varchar(1), reserved varchar(1));
CREATE INDEX ix_cl_fileid ON _x937_10_cashletter (fileid);

CREATE TABLE _x937_20_bundle (
  bundleid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  collectiontypeindicator varchar(2), destroutingnum varchar(9), instroutingnum varchar(9),
  businessdt timestamp, creationdt timestamp, x937bundleid varchar(10), sequencenum varchar(4),
  cyclenum varchar(2), returnroutingnum varchar(9), userfield varchar(5), reserved varchar(12));
CREATE INDEX ix_bundle_clid ON _x937_20_bundle (clid);

-- Columns the three item tables (25 forward, 31 return, 61 credit) share: the review, routing and
-- return state that DbItem.UpdateItem sets on whichever table the item lives in.
CREATE TABLE _x937_25_item (
  itemid bigserial PRIMARY KEY,
  bundleid bigint NOT NULL REFERENCES _x937_20_bundle (bundleid) ON DELETE CASCADE,
  auxonus varchar(15), epc varchar(1), routingnum varchar(8), checkdigit varchar(1), onus varchar(20),
  itemamt numeric(19,4), sequencenum varchar(15), doctypeindicator varchar(1), returnacceptindicator varchar(1),
  micrvalidindicator varchar(1), bofdindicator varchar(1), recaddendumcount tinyint, correctionindicator varchar(1),
  archivetypeindicator varchar(1),
  onusfield1 varchar(20), onusfield2 varchar(20), onusfield3 varchar(20), onusfield4 varchar(20), onusfield5 varchar(20), onusfield6 varchar(20),
  ingestedasduplicate boolean, ismicrduplicate boolean, isimageduplicate boolean,
  ixroutingnum bigint, ixonus bigint, ixauxonus bigint, accountnum varchar(20), checknum varchar(15),
  ixaccountnum bigint, ixchecknum bigint, ixsequencenum bigint,
  frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int,
  picklistref bigint, userid int NOT NULL DEFAULT 0, itemcategoryid int, itemchannelid int, imagefileid bigint,
  itemstatus tinyint NOT NULL DEFAULT 0, ingesteditemstatus tinyint,
  originalitemcategoryid int, previousitemcategoryid int, routingrule int,
  markedforreturnreason varchar(1), markedforreturncatalystreason varchar(3), manualreturnroutingnum varchar(9),
  matchaccountnum varchar(20), returnerror tinyint, returndatetime timestamp, returnstatus tinyint, matchtype tinyint,
  isduplicate boolean, isreturnduplicate boolean, channelid int, vendoridentifier varchar(4),
  recordeddatetime timestamp NOT NULL DEFAULT now(), lastupdated timestamp);
CREATE INDEX ix_item_bundleid ON _x937_25_item (bundleid);
CREATE INDEX ix_item_micr ON _x937_25_item (ixroutingnum, ixaccountnum, ixchecknum);
CREATE INDEX ix_item_picklistref ON _x937_25_item (picklistref);

CREATE TABLE _x937_26_addenduma (
  addendaid bigserial PRIMARY KEY,
  itemid bigint NOT NULL REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  addendrecordnum tinyint, bofdroutingnum varchar(9), bofdbusinessdt timestamp, bofdseqnum varchar(15),
  bofddepaccntnum varchar(18), bofdbranch varchar(5), payeename varchar(15), truncationindicator varchar(1),
  bofdconversionindicator varchar(1), bofdcorrectionindicator varchar(1), userfield varchar(1), reserved varchar(3));
CREATE INDEX ix_26_itemid ON _x937_26_addenduma (itemid);

CREATE TABLE _x937_27_addendumb (
  addendbid bigserial PRIMARY KEY,
  itemid bigint NOT NULL REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  length int, variablerecindicator varchar(1), microfilmarchiveseqnum varchar(15), microfilearchiveseqnum varchar(15),
  imagearchiveseqnumlength int, imagearchiveseqnumindex bigint, imagearchiveseqnumhash varchar(128),
  description varchar(15), userfield varchar(4), reserved varchar(5));
CREATE INDEX ix_27_itemid ON _x937_27_addendumb (itemid);

CREATE TABLE _x937_28_addendumc (
  addendcid bigserial PRIMARY KEY,
  itemid bigint NOT NULL REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  addendrecordnum tinyint, endorsingroutingnum varchar(9), endorsingbankdt timestamp, endorsingseqnum varchar(15),
  truncationindicator varchar(1), endorsingconversionindicator varchar(1), endorsingcorrectionindicator varchar(1),
  returnreason varchar(1), userfield varchar(15), reserved varchar(25), isinternal boolean NOT NULL DEFAULT false);
CREATE INDEX ix_28_itemid ON _x937_28_addendumc (itemid);

CREATE TABLE _x937_31_returnitem (
  returnitemid bigserial PRIMARY KEY,
  bundleid bigint NOT NULL REFERENCES _x937_20_bundle (bundleid) ON DELETE CASCADE,
  routingnum varchar(8), checkdigit varchar(1), onus varchar(20), itemamt numeric(19,4), returnreason varchar(1),
  addendumcount tinyint, doctypeindicator varchar(1), forwardbundledate timestamp, sequencenum varchar(15),
  epc varchar(1), notifyindicator varchar(1), archivetypeindicator varchar(1), reserved varchar(9),
  onusfield1 varchar(20), onusfield2 varchar(20), onusfield3 varchar(20), onusfield4 varchar(20), onusfield5 varchar(20), onusfield6 varchar(20),
  imagefileid bigint, accountnum varchar(20), checknum varchar(15),
  itemstatus tinyint NOT NULL DEFAULT 0, ingesteditemstatus tinyint, vendoridentifier varchar(4), matchtype tinyint,
  frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int,
  picklistref bigint, userid int NOT NULL DEFAULT 0, itemcategoryid int, returnstatus tinyint,
  matchitemid bigint, matchreturnid bigint, matchfirstitemid bigint, returnref bigint, itemchannelid int,
  isduplicate boolean, returncatalystreason varchar(3),
  auxonus varchar(15), ixroutingnum bigint, ixonus bigint, ixauxonus bigint, ixaccountnum bigint, ixchecknum bigint,
  ismicrduplicate boolean, isimageduplicate boolean, isreturnduplicate boolean,
  originalitemcategoryid int, previousitemcategoryid int, primaryitemcategoryid int, routingrule int,
  markedforreturnreason varchar(1), markedforreturncatalystreason varchar(3), manualreturnroutingnum varchar(9),
  matchaccountnum varchar(20), returnerror tinyint, returndatetime timestamp, channelid int,
  recordeddatetime timestamp NOT NULL DEFAULT now(), lastupdated timestamp);
CREATE INDEX ix_31_bundleid ON _x937_31_returnitem (bundleid);
CREATE INDEX ix_31_returnref ON _x937_31_returnitem (returnref);

CREATE TABLE _x937_32_returnaddenduma (
  retaddendaid bigserial PRIMARY KEY,
  returnitemid bigint NOT NULL REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  retaddendarecordnum tinyint, bofdroutingnum varchar(9), bofdbusinessdate varchar(8), bofdsequencenum varchar(15),
  bofddepaccountnum varchar(18), bofddepbranch varchar(5), payeename varchar(15), truncationindicator varchar(1),
  bofdconversionindicator varchar(1), bofdcorrectionindicator varchar(1), userfield varchar(1), reserved varchar(3));
CREATE INDEX ix_32_returnitemid ON _x937_32_returnaddenduma (returnitemid);

CREATE TABLE _x937_33_returnaddendumb (
  retaddendbid bigserial PRIMARY KEY,
  returnitemid bigint NOT NULL REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  payorbankname varchar(18), auxonus varchar(15), payorsequencenum varchar(15), payorbusinessdate timestamp,
  payoraccountname varchar(22));
CREATE INDEX ix_33_returnitemid ON _x937_33_returnaddendumb (returnitemid);

CREATE TABLE _x937_34_returnaddendumc (
  retaddendcid bigserial PRIMARY KEY,
  returnitemid bigint NOT NULL REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  length int, variablerecindicator varchar(1), microfilearchiveseqnum varchar(15), imagearchiveseqnumlength int,
  imagearchiveseqnumindex bigint, imagearchiveseqnumhash varchar(128), description varchar(15),
  userfield varchar(4), reserved varchar(5));
CREATE INDEX ix_34_returnitemid ON _x937_34_returnaddendumc (returnitemid);

CREATE TABLE _x937_35_returnaddendumd (
  retaddenddid bigserial PRIMARY KEY,
  returnitemid bigint NOT NULL REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  retaddenddrecnum tinyint, endorsingroutingnum varchar(9), endorsingbankdt timestamp, endorsingseqnum varchar(15),
  truncationindicator varchar(1), endorsingconversionindicator varchar(1), endorsingcorrectionindicator varchar(1),
  returnreason varchar(1), userfield varchar(19), reserved varchar(21));
CREATE INDEX ix_35_returnitemid ON _x937_35_returnaddendumd (returnitemid);

CREATE TABLE _x937_40_accounttotal (
  accounttotalid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  destroutingnum varchar(9), lowaccount varchar(18), highaccount varchar(18), totalitemcount int,
  totalitemamt numeric(19,4), userfield varchar(4), reserved varchar(3));

CREATE TABLE _x937_41_nonhittotal (
  nonhittotalid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  destroutingnum varchar(9), nonhitindicator varchar(1), totalitemcount int, totalitemamt numeric(19,4),
  userfield varchar(12), reserved varchar(30));

CREATE TABLE _x937_61_credititem (
  credititemid bigserial PRIMARY KEY,
  bundleid bigint NOT NULL REFERENCES _x937_20_bundle (bundleid) ON DELETE CASCADE,
  clid bigint,
  recordusageindicator varchar(1), auxonus varchar(15), epc varchar(1), routingnum varchar(9), accountnum varchar(20),
  itemamt numeric(19,4), sequencenum varchar(15), doctypeindicator varchar(1), typeofaccountcode varchar(1),
  sourceofwork varchar(2), worktype varchar(1), debitcreditindicator varchar(1), reserved varchar(3),
  processcontrol varchar(6), serialnum varchar(15),
  frontimagedataindex bigint, frontimagedatalength int, rearimagedataindex bigint, rearimagedatalength int,
  picklistref bigint, userid int NOT NULL DEFAULT 0, businessuserid int, itemcategoryid int, itemchannelid int,
  itemstatus tinyint NOT NULL DEFAULT 0, ingesteditemstatus tinyint, checkdigit varchar(1), onus varchar(20),
  checknum varchar(15), ixroutingnum bigint, ixonus bigint, ixauxonus bigint, ixaccountnum bigint, ixchecknum bigint,
  ismicrduplicate boolean, isimageduplicate boolean, isduplicate boolean, isreturnduplicate boolean,
  originalitemcategoryid int, previousitemcategoryid int, routingrule int,
  markedforreturnreason varchar(1), markedforreturncatalystreason varchar(3), manualreturnroutingnum varchar(9),
  matchaccountnum varchar(20), returnerror tinyint, returndatetime timestamp, returnstatus tinyint, matchtype tinyint,
  channelid int, vendoridentifier varchar(4), recordeddatetime timestamp NOT NULL DEFAULT now(), lastupdated timestamp);
CREATE INDEX ix_61_bundleid ON _x937_61_credititem (bundleid);

-- Image view records belong to one of the three item kinds.
CREATE TABLE _x937_50_imageviewdetails (
  imgdetailid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  imageindicator int, creatorroutingnum varchar(9), imagecreatedt timestamp, formatindicator varchar(2),
  compressionindicator varchar(2), datasize int, viewsideindicator varchar(1), viewdescriptor varchar(2),
  digitalsignatureindicator varchar(1), digitalsignaturemethod varchar(2), securitykeysize int,
  protecteddatastart int, protecteddatalength int, imagerecreateindicator varchar(1), userfield varchar(8),
  reserved varchar(15));
CREATE INDEX ix_50_itemid ON _x937_50_imageviewdetails (itemid);
CREATE INDEX ix_50_returnitemid ON _x937_50_imageviewdetails (returnitemid);
CREATE INDEX ix_50_credititemid ON _x937_50_imageviewdetails (credititemid);

CREATE TABLE _x937_52_imageviewdata (
  imgdataid bigserial PRIMARY KEY,
  imgdetailid bigint NOT NULL REFERENCES _x937_50_imageviewdetails (imgdetailid) ON DELETE CASCADE,
  length int, routingnum varchar(9), bundlebusinessdt timestamp, cyclenum varchar(2), seqnum varchar(15),
  originatorname varchar(16), authenticatorname varchar(16), keyname varchar(16), clippingorigin varchar(1),
  coordinateh1 int, corrdinateh2 int, coordinatev1 int, coordinatev2 int,
  imagekeylength int, imagekeyindex bigint, imagekeyhash varchar(128),
  digitalsiglength int, digitalsigindex bigint, digitalsighash varchar(128),
  imagedatalength int, imagedataindex bigint, imagedatahash varchar(128), iximagedatahash bigint);
CREATE INDEX ix_52_imgdetailid ON _x937_52_imageviewdata (imgdetailid);
CREATE INDEX ix_52_hash ON _x937_52_imageviewdata (iximagedatahash);

CREATE TABLE _x937_54_imageviewanalysis (
  imganalysisid bigserial PRIMARY KEY,
  imgdetailid bigint NOT NULL REFERENCES _x937_50_imageviewdetails (imgdetailid) ON DELETE CASCADE,
  globalimagequality tinyint, globalimageusability tinyint, imagebankspecifictest tinyint, partialimage tinyint,
  excessiveimageskew tinyint, piggybackimage tinyint, toolighttoodark tinyint, streaksbands tinyint,
  belowminimagesize tinyint, exceedsmaximagesize tinyint,
  reserved12 tinyint, reserved13 tinyint, reserved14 tinyint, reserved15 tinyint, reserved16 tinyint, reserved17 tinyint,
  reserved18 tinyint, reserved19 tinyint, reserved20 tinyint, reserved21 tinyint, reserved22 tinyint, reserved23 tinyint,
  reserved24 tinyint, imageenabledpod tinyint, sourcedocumentbad tinyint, dateusability tinyint, payeeusability tinyint,
  carusability tinyint, larusability tinyint, signatureusability tinyint, payornameaddressusability tinyint,
  micrlineusability tinyint, memolineusability tinyint, payorbanknameaddressusability tinyint,
  payeeendorsementusability tinyint, bofdendorsementusability tinyint, transitendorsementusability tinyint,
  reserved39 tinyint, reserved40 tinyint, reserved41 tinyint, reserved42 tinyint, reserved43 tinyint, reserved44 tinyint,
  userfield varchar(20), reserved varchar(15));
CREATE INDEX ix_54_imgdetailid ON _x937_54_imageviewanalysis (imgdetailid);

-- Biller trace (68) hangs on whichever level it followed in the file.
CREATE TABLE _x937_68_billertrace (
  billertraceid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  fileid bigint REFERENCES _x937_01_file (fileid) ON DELETE CASCADE,
  clid bigint REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  bundleid bigint REFERENCES _x937_20_bundle (bundleid) ON DELETE CASCADE,
  owneridentifierindicator varchar(1), owneridentifier varchar(9), owneridentifiermodifier varchar(20),
  userrecordformattype varchar(3), formattypeversionlevel varchar(3), userdatalength int,
  earlywarningcode1 varchar(7), earlywarningcode2 varchar(7), earlywarningcode3 varchar(7),
  membertier varchar(1), memberscore varchar(5), userdata varchar(4000));

CREATE TABLE _x937_70_bundlecontrol (
  bundlecontrolid bigserial PRIMARY KEY,
  bundleid bigint NOT NULL REFERENCES _x937_20_bundle (bundleid) ON DELETE CASCADE,
  itemcount int, totalamt numeric(19,4), micrvalidtotalamt numeric(19,4), imagecount int,
  userfield varchar(20), reserved varchar(25));

CREATE TABLE _x937_75_boxsummaries (
  boxsummaryid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  destroutingnum varchar(9), boxsequencenum varchar(3), boxbundlecount int, boxnumberid int,
  boxamt numeric(19,4), reserved varchar(40));

CREATE TABLE _x937_85_routingnumsummary (
  routingnumsummaryid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  rtnumclcount int, rtnumamt numeric(19,4), rtnumitemcount int, userfield varchar(24), reserved varchar(25));

CREATE TABLE _x937_90_cashlettercontrol (
  cashlettercontrolid bigserial PRIMARY KEY,
  clid bigint NOT NULL REFERENCES _x937_10_cashletter (clid) ON DELETE CASCADE,
  bundlecount smallint, itemcount int, totalamt numeric(19,4), imagecount int, institutionname varchar(18),
  settlementdate timestamp, reserved varchar(15));

CREATE TABLE _x937_99_filecontrol (
  filecontrolid bigserial PRIMARY KEY,
  fileid bigint NOT NULL REFERENCES _x937_01_file (fileid) ON DELETE CASCADE,
  cashlettercount int, totalrecordcount int, totalitemcount int, filetotalamt numeric(19,4),
  origincontactname varchar(14), origincontactphone varchar(10), reserved varchar(16));

-- ---------------------------------------------------------------- work tables
-- Per-item working data of the review queue; one row per item of either kind.
CREATE TABLE _itemex (
  itemexid bigserial PRIMARY KEY,
  itemid bigint UNIQUE REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint UNIQUE REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint UNIQUE REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  userid int, payeename varchar(40), makername varchar(50), revieworder bigint,
  processed boolean, processuserid int, processdatetime timestamp, manuallyprocessed boolean,
  accessedbyuserid int, accesseddatetime timestamp, issplitpaymentsuspect boolean,
  ispapercapture boolean, papercapturegenletter boolean, papercapturefilename varchar(256),
  papercapturesourcegl varchar(50), carconf int, micrconf int, papercaptureuserid int,
  frontimagefilename varchar(50), rearimagefilename varchar(50), lastsplitcategoryid int,
  depositdate timestamp, checkdate timestamp, closestatus int, closeuserid int, closeddatetime timestamp,
  routingstatus int, routeddatetime timestamp, holdstatus int, holddatetime timestamp, holdreleasedatetime timestamp,
  irdprintuserid int, irdprintdatetime timestamp,
  overdrawnstatus int, lettergenstatus tinyint, lettergentype_deprecated int, lettergendatetime_deprecated timestamp,
  lastupdated timestamp NOT NULL DEFAULT now());

-- Accounts an item is split across / posted to.
CREATE TABLE _itemaccount (
  itemaccountid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  userid int, accountnum varchar(20), accounttype varchar(10), accountsubtype varchar(10), accessnumber varchar(20),
  chargedoffstatus smallint, creditamount numeric(19,4), debitamount numeric(19,4), feeamount numeric(19,4),
  duedate timestamp, manualholdfound boolean, splitclosestatus smallint, targetclosestatus smallint,
  fullname varchar(100), address1 varchar(100), address2 varchar(100), address3 varchar(100), address4 varchar(100),
  city varchar(50), stateprovince varchar(50), postalcode varchar(20), countrycode varchar(20), bankname varchar(100),
  autocomplete boolean, availablebalance numeric(19,4), closingbalance numeric(19,4), iscreditonly boolean,
  isposted boolean, itemcategoryid int, waitingitemcategoryid int, overdrawnstatus int, productcode varchar(20),
  reverseposting boolean, holddatetime timestamp, lastupdated timestamp NOT NULL DEFAULT now());
CREATE INDEX ix_itemaccount_returnitemid ON _itemaccount (returnitemid);
CREATE INDEX ix_itemaccount_itemid ON _itemaccount (itemid);

CREATE TABLE _itemmemberaccount (
  itemmemberaccountid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  accountnum varchar(20), accounttype varchar(10), accountsubtype varchar(10));

CREATE TABLE _itemadjustment (
  itemadjustmentid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  fileid bigint, itemaccountid bigint REFERENCES _itemaccount (itemaccountid) ON DELETE SET NULL,
  userid int, adjstatus tinyint, adjtype tinyint, isdebit boolean, isbatch boolean, amount numeric(19,4),
  accessnumber varchar(20), accountname varchar(100), accounttype varchar(10), memberaccount varchar(20),
  glaccount varchar(30), costcenter varchar(30), description varchar(256), itemcategoryid int,
  overdrawnstatus smallint, targetclosestatus smallint, targetitemstatus tinyint, itemadjustmentstatus tinyint,
  lastupdated timestamp NOT NULL DEFAULT now());

CREATE TABLE _itemnote (
  itemnoteid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  credititemid bigint REFERENCES _x937_61_credititem (credititemid) ON DELETE CASCADE,
  userid int, note varchar(4000), lastupdated timestamp NOT NULL DEFAULT now());

CREATE TABLE _accountnote (
  accountnoteid bigserial PRIMARY KEY,
  itemaccountid bigint NOT NULL REFERENCES _itemaccount (itemaccountid) ON DELETE CASCADE,
  userid int, note varchar(4000), postingnotestatus smallint NOT NULL DEFAULT 0, postingnotedatetime timestamp,
  lastupdated timestamp NOT NULL DEFAULT now());

CREATE TABLE _accountletter (
  accountletterid bigserial PRIMARY KEY,
  itemaccountid bigint NOT NULL REFERENCES _itemaccount (itemaccountid) ON DELETE CASCADE,
  lettertype int, letterstatus int, submitdatetime timestamp NOT NULL DEFAULT now(),
  prepdatetime timestamp, printdatetime timestamp, prepfilename varchar(512), userid int);

-- The clearing history of a return, stored by _ItemHistory_UPDATE: one row per event of the
-- same check (the forward item it matched, MatchItemID; every return of it, this one included, MatchReturnItemID).
CREATE TABLE _itemhistory (
  itemhistoryid bigserial PRIMARY KEY,
  returnitemid bigint NOT NULL REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  matchitemid bigint, matchreturnitemid bigint, sequencenum varchar(15), recordeddatetime timestamp,
  itemamount numeric(19,4), itemchannelid int, matchaccountnum varchar(20), bofdbusinessdate timestamp,
  bofdaddendcount int, matchreturnref bigint, bankrt varchar(9), lastupdated timestamp NOT NULL DEFAULT now());

-- Item reservations: who works which item (or file/cash letter/bundle) right now.
CREATE TABLE _inuse (
  inuseid bigserial PRIMARY KEY,
  itemid bigint, returnitemid bigint, credititemid bigint, fileid bigint, clid bigint, bundleid bigint,
  userid int NOT NULL, inusedatetime timestamp NOT NULL DEFAULT now(), lastupdated timestamp NOT NULL DEFAULT now());
CREATE UNIQUE INDEX ux_inuse_item ON _inuse (coalesce(itemid, 0), coalesce(returnitemid, 0), coalesce(credititemid, 0),
  coalesce(fileid, 0), coalesce(clid, 0), coalesce(bundleid, 0));

CREATE TABLE _itemsuspect (
  itemsuspectid bigserial PRIMARY KEY,
  itemid bigint REFERENCES _x937_25_item (itemid) ON DELETE CASCADE,
  returnitemid bigint REFERENCES _x937_31_returnitem (returnitemid) ON DELETE CASCADE,
  bundleid bigint, clid bigint, fileid bigint, channelid int,
  suspecttype int NOT NULL, suspectstatus int, suspectuserid int, suspectdatetime timestamp, suspectfields varchar(1000));
CREATE UNIQUE INDEX ux_itemsuspect ON _itemsuspect (coalesce(itemid, 0), coalesce(returnitemid, 0), suspecttype);

CREATE TABLE _itembenchmark (
  itembenchmarkid bigserial PRIMARY KEY,
  itemid bigint, returnitemid bigint, credititemid bigint, userid int, benchmarktype smallint,
  startdttm timestamp, enddttm timestamp);

-- Pre-calculated counts per file/cash letter/bundle (GroupBy) and per item category.
CREATE TABLE _itemsummary (
  summaryid bigserial PRIMARY KEY,
  fileid bigint NOT NULL REFERENCES _x937_01_file (fileid) ON DELETE CASCADE,
  groupby smallint NOT NULL, groupid bigint NOT NULL, groupaltid varchar(20),
  calcstatus smallint NOT NULL DEFAULT 0, calcdttm timestamp NOT NULL DEFAULT now(), isreturnfile boolean NOT NULL DEFAULT false,
  numitems int NOT NULL DEFAULT 0, numbundles int NOT NULL DEFAULT 0, numcashletters int NOT NULL DEFAULT 0, numfiles int NOT NULL DEFAULT 0,
  numitemsmarkedforreturn int, numitemsreturned int, numduplicateitemsdetected int, numduplicateitemsmarkedforreturn int,
  numduplicateitemsreturned int, totalitemamount numeric(19,4), totalreturneditemamount numeric(19,4),
  totalmarkedforreturnitemamount numeric(19,4), totalduplicateitemamount numeric(19,4),
  numitemswaitingreview int, totalwaitingreviewitemamount numeric(19,4), numitemsincomplete int,
  totalincompleteitemamount numeric(19,4), numitemscomplete int, totalcompleteitemamount numeric(19,4),
  numitemsmatchedwithseqnum int, totalmatchedwithseqnumitemamount numeric(19,4),
  numitemsmatchedwithfullmicr int, totalmatchedwithfullmicritemamount numeric(19,4),
  numitemsmatchedwithpartialmicr int, totalmatchedwithpartialmicritemamount numeric(19,4),
  numitemsmatchedwithimage int, totalmatchedwithimageitemamount numeric(19,4),
  numitemsunmatched int, totalunmatcheditemamount numeric(19,4),
  numitemsduplicatesuspectwaitingreview int, numitemsmicrsuspectwaitingreview int, numitemsamountsuspectwaitingreview int,
  numitemsiqasuspectwaitingreview int, numitemsbofdsuspectwaitingreview int,
  numitemsvendorcomplete int, totalvendorcompleteitemamount numeric(19,4), numitemsvendorincomplete int,
  totalvendorincompleteitemamount numeric(19,4), numitemsvendormatchedwithseqnum int,
  totalvendormatchedwithseqnumitemamount numeric(19,4), numitemsvendormatchedwithfullmicr int,
  totalvendormatchedwithfullmicritemamount numeric(19,4), numitemsvendormatchedwithpartialmicr int,
  totalvendormatchedwithpartialmicritemamount numeric(19,4), numitemsvendormatchedwithimage int,
  totalvendormatchedwithimageitemamount numeric(19,4), numitemsvendorunmatched int,
  totalvendorunmatcheditemamount numeric(19,4));
CREATE UNIQUE INDEX ux_itemsummary_group ON _itemsummary (groupby, groupid);

CREATE TABLE _itemcategorysummary (
  summaryid bigint NOT NULL REFERENCES _itemsummary (summaryid) ON DELETE CASCADE,
  itemcategoryid int NOT NULL,
  totalcount int NOT NULL DEFAULT 0, totalamount numeric(19,4) NOT NULL DEFAULT 0,
  subcount int NOT NULL DEFAULT 0, subamount numeric(19,4) NOT NULL DEFAULT 0,
  subcount1 int NOT NULL DEFAULT 0, subcount2 int NOT NULL DEFAULT 0, subcount3 int NOT NULL DEFAULT 0,
  subcount4 int NOT NULL DEFAULT 0, subcount5 int NOT NULL DEFAULT 0, subcount6 int NOT NULL DEFAULT 0,
  subcount7 int NOT NULL DEFAULT 0, subcount8 int NOT NULL DEFAULT 0,
  subamount1 numeric(19,4) NOT NULL DEFAULT 0, subamount2 numeric(19,4) NOT NULL DEFAULT 0, subamount3 numeric(19,4) NOT NULL DEFAULT 0,
  subamount4 numeric(19,4) NOT NULL DEFAULT 0, subamount5 numeric(19,4) NOT NULL DEFAULT 0, subamount6 numeric(19,4) NOT NULL DEFAULT 0,
  subamount7 numeric(19,4) NOT NULL DEFAULT 0, subamount8 numeric(19,4) NOT NULL DEFAULT 0,
  PRIMARY KEY (summaryid, itemcategoryid));

-- Files seen by the pre-load checks, one row a received file: its name without the folder and its file
-- reference (FileCheckListQuery finds a file's row by the reference under the name FileID).
CREATE TABLE _filechecklist (
  filechecklistid bigserial PRIMARY KEY,
  receivedfilename varchar(400) NOT NULL UNIQUE, receiveddatetime timestamp NOT NULL DEFAULT now(),
  fileref bigint, fileid bigint GENERATED ALWAYS AS (fileref) STORED,
  micriqapass int, micriqapassfilename varchar(400), micriqapassdatetime timestamp,
  tiffpass int, tiffpassfilename1 varchar(400), tiffpassfilename2 varchar(400), tiffpassdatetime timestamp,
  carpass int, carpassdatetime timestamp, routingpass int, routingpassdatetime timestamp,
  endorsepass int, endorsepassdatetime timestamp, convertto187 int, convertto187datetime timestamp,
  databaseload int, datebaseloaddatetime timestamp);

CREATE TABLE _fileloadlog (
  fileloadlogid bigserial PRIMARY KEY,
  fileid bigint, filename varchar(400), result varchar(50), errormessage varchar(4000),
  startdttm timestamp, enddttm timestamp, filerecordcount int, recordssaved int, itemssaved int,
  duplicatecount int, dupimagecount int, parseduration int, saveduration int, overallduration int,
  recordssavedpersecond int, itemssavedpersecond int, numopsthisinstance int);

CREATE TABLE _dblog (
  logid bigserial PRIMARY KEY,
  logdatetime timestamp NOT NULL DEFAULT now(),
  logtype smallint NOT NULL DEFAULT 0, audittype int, subject varchar(256), message text, techyinfo text,
  source varchar(256), computer varchar(256), userid int, itemid bigint, returnitemid bigint, credititemid bigint,
  fileref bigint, itemcategoryid int, auditbefore varchar(4000), auditafter varchar(4000), benchmark varchar(256),
  includeinauditcount boolean NOT NULL DEFAULT false);
CREATE INDEX ix_dblog_returnitemid ON _dblog (returnitemid);
CREATE INDEX ix_dblog_itemid ON _dblog (itemid);

-- The task queue: one table per EQueueType value (Export=1, FileLoad=2, Letter=3,
-- Validation=4, PreFileLoad/CAR=5, SuspectLoad=6), read first in, first out (see 04_queue.sql).
CREATE TABLE _taskqueue_export (taskid bigserial PRIMARY KEY, messagexml text NOT NULL, queueddttm timestamp NOT NULL DEFAULT now());
CREATE TABLE _taskqueue_fileload (LIKE _taskqueue_export INCLUDING ALL);
CREATE TABLE _taskqueue_letter (LIKE _taskqueue_export INCLUDING ALL);
CREATE TABLE _taskqueue_validation (LIKE _taskqueue_export INCLUDING ALL);
CREATE TABLE _taskqueue_prefileload (LIKE _taskqueue_export INCLUDING ALL);
CREATE TABLE _taskqueue_suspectload (LIKE _taskqueue_export INCLUDING ALL);

-- The Oracle push of X9ToOracle (020): the requests, kept here (see 03_procs.sql).
CREATE TABLE _x9tooraclerequest (
  requestid bigserial PRIMARY KEY,
  fileidlist varchar(4000) NOT NULL,
  requestdttm timestamp NOT NULL DEFAULT now(),
  status varchar(50) NOT NULL);

-- The quarterly usage report's work table and row numbers (DbQueries.UsageByQuarter).
CREATE SEQUENCE seqrowid;
