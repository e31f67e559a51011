-- X9ImageClearing: the rows a fresh install needs to start: the settings row, the users the
-- database, web site and service log under, the item categories and return reasons of the
-- settings files (config/ItemCategories.xml, config/ReturnReasonCodes.xml), one channel for files
-- no channel pattern claims, and a calendar of business days (Monday to Friday).

INSERT INTO _user (userid, username) VALUES (1, 'X9SQL Database'), (2, 'X9SQL Website'), (3, 'X9SQL Service');
ALTER SEQUENCE _user_userid_seq RESTART WITH 4;

INSERT INTO _dbversion (id, version, tracesql, systemmode, ifauxisnullusertandonusonly, feeamount, databaseuserid,
  websiteuserid, serviceuserid, systemshortname, doingmaintenance, sqlmonitorpercentoftimeout)
VALUES (1, '1.0.0.0', false, 1, false, 0, 1, 2, 3, 'X9SQL', false, 80);

INSERT INTO _itemcategory (itemcategoryid, fullname, shortname, active, listorder) VALUES
  (1, 'Complete', 'CMP', true, 0), (2, 'Unmatched', 'UNM', true, 1), (3, 'Matched Only', 'MTO', true, 2),
  (4, 'Waiting', 'WAIT', true, 3), (5, 'Redeposit', 'RDP', true, 4), (6, 'Research', 'RES', true, 5),
  (7, 'Loan Collection', 'LCR', true, 6);

INSERT INTO _returncodes (code, description, shortdescription, catalystcode) VALUES
  ('A', 'Insufficient Funds', 'NSF', NULL), ('B', 'Uncollected Funds Hold', 'Uncollected', NULL),
  ('C', 'Stop Payment', 'Stop Payment', NULL), ('D', 'Closed Account', 'Closed', NULL),
  ('E', 'Unable to Locate Account', 'UTLA', NULL), ('F', 'Frozen/Blocked Account', 'Frozen', NULL),
  ('G', 'Stale Dated', 'Stale Dated', NULL), ('H', 'Post Dated', 'Post Dated', NULL),
  ('I', 'Endorsement Missing', 'Endorsement', NULL), ('J', 'Endorsement Irregular', 'Endorsement', NULL),
  ('K', 'Signature(s) Missing', 'Signature', NULL), ('L', 'Signature(s) Irregular', 'Signature', NULL),
  ('M', 'Non-Cash Item', 'Non-Cash', NULL), ('N', 'Altered/Fictitious Item', 'Altered', NULL),
  ('O', 'Unable to Process', 'Unable', NULL), ('P', 'Item Exceeds Dollar Limit', 'Exceeds Limit', NULL),
  ('Q', 'Not Authorized', 'Not Authorized', NULL);

-- The default channel names the validation pass's X9Qualifier settings (025_X9SQL/data/Ini/IQA.QPR in the service's IniDir).
INSERT INTO _channel (channelid, shortname, longname, keypattern, priority, qualiferinifile)
VALUES (1, 'DEFAULT', 'Default channel', '*', 0, 'IQA.QPR');

INSERT INTO _calendar ("day", isbusinessday, isverified)
SELECT d, extract(isodow FROM d) < 6, false
  FROM generate_series(timestamp '2020-01-01', timestamp '2035-12-31', interval '1 day') AS g(d);
