-- ElroRia database: the stored procedures and the two functions that ElroRia.Data calls, as PostgreSQL functions
-- in the SQL Server stand-in's convention (stubs/SqlServer): procedure spX(@A, @B OUTPUT) is function spx(a, INOUT b),
-- parameters named as in the code without '@' and defaulting to NULL; a result set is the function's rows; rows plus
-- OUTPUT parameters (spLogGet) come through an OUT refcursor; a procedure's RETURN value is OUT return_value; the row
-- count a caller reads from ExecuteNonQuery is OUT rows_affected (the rows the procedure changed); a scalar
-- function's value is its result; a table-valued parameter of type T is an array of the composite type T.
-- Written from the parameters and result columns the repositories use.
SET search_path = dbo, public;

CREATE FUNCTION spItemSearch(sectionList BigIntegerTableType[] DEFAULT NULL, IdLow bigint DEFAULT NULL, IdHigh bigint DEFAULT NULL, SeqLow bigint DEFAULT NULL, SeqHigh bigint DEFAULT NULL, RTLow varchar DEFAULT NULL, RTHigh varchar DEFAULT NULL, CheckNumberLow varchar DEFAULT NULL, CheckNumberHigh varchar DEFAULT NULL, AmountLow numeric DEFAULT NULL, AmountHigh numeric DEFAULT NULL, AmountConfLow int DEFAULT NULL, AmountConfHigh int DEFAULT NULL, MicrConfLow int DEFAULT NULL, MicrConfHigh int DEFAULT NULL, ItemStatus int DEFAULT NULL, CashEquivalentType int DEFAULT NULL, IsForeign boolean DEFAULT NULL, IsSendBack boolean DEFAULT NULL, TransactionIdLow bigint DEFAULT NULL, TransactionIdHigh bigint DEFAULT NULL, BatchIdLow bigint DEFAULT NULL, BatchIdHigh bigint DEFAULT NULL, TransactionNameLow varchar DEFAULT NULL, TransactionNameHigh varchar DEFAULT NULL, BatchNameLow varchar DEFAULT NULL, BatchNameHigh varchar DEFAULT NULL, BatchCreateDateLow timestamp DEFAULT NULL, BatchCreateDateHigh timestamp DEFAULT NULL, BatchApprovedDateLow timestamp DEFAULT NULL, BatchApprovedDateHigh timestamp DEFAULT NULL, AccountLow varchar DEFAULT NULL, AccountHigh varchar DEFAULT NULL, DepositAccountLow varchar DEFAULT NULL, DepositAccountHigh varchar DEFAULT NULL, PolicyAccountLow varchar DEFAULT NULL, PolicyAccountHigh varchar DEFAULT NULL, SuspenseAccountLow varchar DEFAULT NULL, SuspenseAccountHigh varchar DEFAULT NULL, ReviewedByUserId int DEFAULT NULL, LastAccessUserId int DEFAULT NULL, IsItemReserved boolean DEFAULT NULL, BatchStatus int DEFAULT NULL, debug boolean DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem v WHERE (coalesce(cardinality($1), 0) = 0 OR v.SectionId IN (SELECT Id FROM unnest($1)))
 AND ($2 IS NULL OR v.Id >= $2) AND ($3 IS NULL OR v.Id <= $3)
 AND ($4 IS NULL OR v.Sequence >= $4) AND ($5 IS NULL OR v.Sequence <= $5)
 AND ($6 IS NULL OR v.RoutingNumber >= $6) AND ($7 IS NULL OR v.RoutingNumber <= $7)
 AND ($8 IS NULL OR v.CheckNumber >= $8) AND ($9 IS NULL OR v.CheckNumber <= $9)
 AND ($10 IS NULL OR v.Amount >= $10) AND ($11 IS NULL OR v.Amount <= $11)
 AND ($12 IS NULL OR v.CARConf >= $12) AND ($13 IS NULL OR v.CARConf <= $13)
 AND ($14 IS NULL OR v.AmpLibMicrLineConf >= $14) AND ($15 IS NULL OR v.AmpLibMicrLineConf <= $15)
 AND ($20 IS NULL OR v.TransactionId >= $20) AND ($21 IS NULL OR v.TransactionId <= $21)
 AND ($22 IS NULL OR v.BatchId >= $22) AND ($23 IS NULL OR v.BatchId <= $23)
 AND ($24 IS NULL OR v.TransactionName >= $24) AND ($25 IS NULL OR v.TransactionName <= $25)
 AND ($26 IS NULL OR v.BatchName >= $26) AND ($27 IS NULL OR v.BatchName <= $27)
 AND ($28 IS NULL OR v.BatchCreateDate >= $28) AND ($29 IS NULL OR v.BatchCreateDate <= $29)
 AND ($30 IS NULL OR v.BatchApprovedDate >= $30) AND ($31 IS NULL OR v.BatchApprovedDate <= $31)
 AND ($32 IS NULL OR v.Account >= $32) AND ($33 IS NULL OR v.Account <= $33)
 AND ($34 IS NULL OR v.DepositAccount >= $34) AND ($35 IS NULL OR v.DepositAccount <= $35)
 AND ($36 IS NULL OR v.PolicyAccount >= $36) AND ($37 IS NULL OR v.PolicyAccount <= $37)
 AND ($38 IS NULL AND $39 IS NULL OR EXISTS (SELECT 1 FROM ItemAccounting a WHERE a.ItemId = v.Id AND ($38 IS NULL OR a.SuspenseAccount >= $38) AND ($39 IS NULL OR a.SuspenseAccount <= $39)))
 AND ($16 IS NULL OR v.ItemStatus = $16) AND ($17 IS NULL OR coalesce(v.CashEquivalentType, 0) = $17)
 AND ($18 IS NULL OR coalesce(v.IsForeign, false) = $18) AND ($19 IS NULL OR coalesce(v.IsSendBack, false) = $19)
 AND ($40 IS NULL OR v.ReviewUserId = $40) AND ($41 IS NULL OR v.LastAccessUserId = $41)
 AND ($42 IS NULL OR (v.InUseUserId IS NOT NULL) = $42) AND ($43 IS NULL OR v.BatchStatus = $43)
 ORDER BY v.Sequence, v.Id
$$;

CREATE FUNCTION spAliasGet(Id int DEFAULT NULL) RETURNS SETOF Alias LANGUAGE sql AS $$
SELECT * FROM Alias WHERE $1 IS NULL OR Id = $1 ORDER BY Id
$$;

CREATE FUNCTION spAliasAddOrUpdate(INOUT Id int DEFAULT NULL, AliasName varchar DEFAULT NULL, AliasType int DEFAULT NULL, IsEnabled boolean DEFAULT NULL, ShowOnBatchScreen boolean DEFAULT NULL, EnableEditOnBatchScreen boolean DEFAULT NULL, ShowOnDetailSceen boolean DEFAULT NULL, EnableEditOnDetailSceen boolean DEFAULT NULL, ShowOnItemList boolean DEFAULT NULL, IncludeInReports boolean DEFAULT NULL, IncludeInCSV boolean DEFAULT NULL, ValidationRegex varchar DEFAULT NULL, InputOnCaptureScreen boolean DEFAULT NULL, InputFromFileName boolean DEFAULT NULL, FileNameRegex varchar DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Alias SET AliasName = $2, AliasType = $3, IsEnabled = $4, ShowOnBatchScreen = $5, EnableEditOnBatchScreen = $6, ShowOnDetailSceen = $7, EnableEditOnDetailSceen = $8, ShowOnItemList = $9, IncludeInReports = $10, IncludeInCSV = $11, ValidationRegex = $12, InputOnCaptureScreen = $13, InputFromFileName = $14, FileNameRegex = $15 WHERE Alias.Id = $1;
 IF NOT FOUND THEN INSERT INTO Alias (AliasName, AliasType, IsEnabled, ShowOnBatchScreen, EnableEditOnBatchScreen, ShowOnDetailSceen, EnableEditOnDetailSceen, ShowOnItemList, IncludeInReports, IncludeInCSV, ValidationRegex, InputOnCaptureScreen, InputFromFileName, FileNameRegex) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15) RETURNING Alias.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spBatchGetById(Id bigint DEFAULT NULL) RETURNS SETOF vBatch LANGUAGE sql AS $$
SELECT * FROM vBatch WHERE Id = $1
$$;

CREATE FUNCTION spBatchGetByFile(FileId bigint DEFAULT NULL) RETURNS SETOF vBatch LANGUAGE sql AS $$
SELECT * FROM vBatch WHERE Id IN (SELECT BatchId FROM Item WHERE FileId = $1) ORDER BY Id
$$;

CREATE FUNCTION spBatchGetByName(Name varchar DEFAULT NULL) RETURNS SETOF vBatch LANGUAGE sql AS $$
SELECT * FROM vBatch WHERE Name = $1
$$;

CREATE FUNCTION spBatchAddOrUpdate(INOUT Id bigint DEFAULT NULL, Name varchar DEFAULT NULL, CreatedByUserId int DEFAULT NULL, SectionId bigint DEFAULT NULL, DateCreated timestamp DEFAULT NULL, ItemCount int DEFAULT NULL, InReviewCount int DEFAULT NULL, IncludeCount int DEFAULT NULL, ExcludeCount int DEFAULT NULL, CompleteCount int DEFAULT NULL, CapturedCount int DEFAULT NULL, ItemAmount numeric DEFAULT NULL, InReviewAmount numeric DEFAULT NULL, IncludeAmount numeric DEFAULT NULL, ExcludeAmount numeric DEFAULT NULL, CompleteAmount numeric DEFAULT NULL, CheckItemAmount numeric DEFAULT NULL, CheckItemCount int DEFAULT NULL, NonCheckItemCount int DEFAULT NULL, NonCheckItemAmount numeric DEFAULT NULL, CouponCount int DEFAULT NULL, CouponAmount numeric DEFAULT NULL, CalculationStatus int DEFAULT NULL, DateCalculated timestamp DEFAULT NULL, IsRemittance boolean DEFAULT NULL, ApprovedDate timestamp DEFAULT NULL, ApprovedByUserId int DEFAULT NULL, CheckItemInReviewCount int DEFAULT NULL, CheckItemIncludeCount int DEFAULT NULL, CheckItemExcludeCount int DEFAULT NULL, CheckItemCompleteCount int DEFAULT NULL, MicrExceptionInReviewCount int DEFAULT NULL, AmountExceptionInReviewCount int DEFAULT NULL, ImageExceptionInReviewCount int DEFAULT NULL, DuplicateExceptionInReviewCount int DEFAULT NULL, AccountExceptionInReviewCount int DEFAULT NULL, TransactionCount int DEFAULT NULL, BatchType int DEFAULT NULL, CheckTypeId int DEFAULT NULL, Company varchar DEFAULT NULL, DeskCode varchar DEFAULT NULL, ReservedByUserId int DEFAULT NULL, Status int DEFAULT NULL, LastUserId int DEFAULT NULL, ControlItemAmount numeric DEFAULT NULL, ControlItemCount int DEFAULT NULL, CurrencyCheckItemCount1 int DEFAULT NULL, CurrencyCheckItemCountNot1 int DEFAULT NULL, CurrencyCheckItemCount2 int DEFAULT NULL, CurrencyCheckItemCount3 int DEFAULT NULL, CurrencyCheckItemAmount1 numeric DEFAULT NULL, CurrencyCheckItemAmountNot1 numeric DEFAULT NULL, CurrencyCheckItemAmount2 numeric DEFAULT NULL, CurrencyCheckItemAmount3 numeric DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Batch SET Name = $2, CreatedByUserId = $3, SectionId = $4, DateCreated = $5, ItemCount = $6, InReviewCount = $7, IncludeCount = $8, ExcludeCount = $9, CompleteCount = $10, CapturedCount = $11, ItemAmount = $12, InReviewAmount = $13, IncludeAmount = $14, ExcludeAmount = $15, CompleteAmount = $16, CheckItemAmount = $17, CheckItemCount = $18, NonCheckItemCount = $19, NonCheckItemAmount = $20, CouponCount = $21, CouponAmount = $22, CalculationStatus = $23, DateCalculated = $24, IsRemittance = $25, ApprovedDate = $26, ApprovedByUserId = $27, CheckItemInReviewCount = $28, CheckItemIncludeCount = $29, CheckItemExcludeCount = $30, CheckItemCompleteCount = $31, MicrExceptionInReviewCount = $32, AmountExceptionInReviewCount = $33, ImageExceptionInReviewCount = $34, DuplicateExceptionInReviewCount = $35, AccountExceptionInReviewCount = $36, TransactionCount = $37, BatchType = $38, CheckTypeId = $39, Company = $40, DeskCode = $41, ReservedByUserId = $42, Status = $43, LastUserId = $44, ControlItemAmount = $45, ControlItemCount = $46, CurrencyCheckItemCount1 = $47, CurrencyCheckItemCountNot1 = $48, CurrencyCheckItemCount2 = $49, CurrencyCheckItemCount3 = $50, CurrencyCheckItemAmount1 = $51, CurrencyCheckItemAmountNot1 = $52, CurrencyCheckItemAmount2 = $53, CurrencyCheckItemAmount3 = $54 WHERE Batch.Id = $1;
 IF NOT FOUND THEN INSERT INTO Batch (Name, CreatedByUserId, SectionId, DateCreated, ItemCount, InReviewCount, IncludeCount, ExcludeCount, CompleteCount, CapturedCount, ItemAmount, InReviewAmount, IncludeAmount, ExcludeAmount, CompleteAmount, CheckItemAmount, CheckItemCount, NonCheckItemCount, NonCheckItemAmount, CouponCount, CouponAmount, CalculationStatus, DateCalculated, IsRemittance, ApprovedDate, ApprovedByUserId, CheckItemInReviewCount, CheckItemIncludeCount, CheckItemExcludeCount, CheckItemCompleteCount, MicrExceptionInReviewCount, AmountExceptionInReviewCount, ImageExceptionInReviewCount, DuplicateExceptionInReviewCount, AccountExceptionInReviewCount, TransactionCount, BatchType, CheckTypeId, Company, DeskCode, ReservedByUserId, Status, LastUserId, ControlItemAmount, ControlItemCount, CurrencyCheckItemCount1, CurrencyCheckItemCountNot1, CurrencyCheckItemCount2, CurrencyCheckItemCount3, CurrencyCheckItemAmount1, CurrencyCheckItemAmountNot1, CurrencyCheckItemAmount2, CurrencyCheckItemAmount3) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41, $42, $43, $44, $45, $46, $47, $48, $49, $50, $51, $52, $53, $54) RETURNING Batch.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spBatchDelete(BatchList BigIntegerTableType[] DEFAULT NULL, userId int DEFAULT NULL, INOUT batchesDeleted int DEFAULT NULL, INOUT itemsDeleted int DEFAULT NULL, INOUT transactionsDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM InUse WHERE ItemId IN (SELECT i.Id FROM Item i WHERE i.BatchId IN (SELECT x.Id FROM unnest($1) x));
 DELETE FROM ItemAccounting WHERE ItemId IN (SELECT i.Id FROM Item i WHERE i.BatchId IN (SELECT x.Id FROM unnest($1) x));
 DELETE FROM Item WHERE BatchId IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS itemsDeleted = ROW_COUNT;
 DELETE FROM Transaction WHERE BatchId IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS transactionsDeleted = ROW_COUNT;
 DELETE FROM Batch WHERE Batch.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS batchesDeleted = ROW_COUNT;
END
$$;

CREATE FUNCTION spBatchCalc(BatchId bigint DEFAULT NULL, Force boolean DEFAULT NULL, batchesToCalc int DEFAULT NULL, minutesStale int DEFAULT NULL, INOUT errorNumber int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 errorNumber := 0;
 UPDATE Batch b SET ItemCount = c.ItemCount, ItemAmount = c.ItemAmount, InReviewCount = c.InReviewCount, InReviewAmount = c.InReviewAmount, IncludeCount = c.IncludeCount, IncludeAmount = c.IncludeAmount,
  ExcludeCount = c.ExcludeCount, ExcludeAmount = c.ExcludeAmount, CompleteCount = c.CompleteCount, CompleteAmount = c.CompleteAmount, CapturedCount = c.CapturedCount,
  CheckItemCount = c.CheckItemCount, CheckItemAmount = c.CheckItemAmount, NonCheckItemCount = c.NonCheckItemCount, NonCheckItemAmount = c.NonCheckItemAmount, CouponCount = c.CouponCount, CouponAmount = c.CouponAmount,
  CheckItemInReviewCount = c.CheckItemInReviewCount, CheckItemIncludeCount = c.CheckItemIncludeCount, CheckItemExcludeCount = c.CheckItemExcludeCount, CheckItemCompleteCount = c.CheckItemCompleteCount,
  MicrExceptionInReviewCount = c.MicrEx, AmountExceptionInReviewCount = c.AmountEx, ImageExceptionInReviewCount = c.ImageEx, DuplicateExceptionInReviewCount = c.DupEx, AccountExceptionInReviewCount = c.AcctEx,
  TransactionCount = (SELECT count(*) FROM Transaction t WHERE t.BatchId = b.Id), CalculationStatus = 1, DateCalculated = now()
 FROM (SELECT bb.Id, count(i.Id) AS ItemCount, coalesce(sum(i.Amount), 0) AS ItemAmount,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2) AS InReviewCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemStatus = 2), 0) AS InReviewAmount,
  count(i.Id) FILTER (WHERE i.ItemStatus = 3) AS IncludeCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemStatus = 3), 0) AS IncludeAmount,
  count(i.Id) FILTER (WHERE i.ItemStatus = 4) AS ExcludeCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemStatus = 4), 0) AS ExcludeAmount,
  count(i.Id) FILTER (WHERE i.ItemStatus = 5) AS CompleteCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemStatus = 5), 0) AS CompleteAmount, count(i.Id) FILTER (WHERE i.ItemStatus = 1) AS CapturedCount,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0) AS CheckItemCount, coalesce(sum(i.Amount) FILTER (WHERE coalesce(i.ItemType, 0) = 0), 0) AS CheckItemAmount,
  count(i.Id) FILTER (WHERE i.ItemType IN (2, 3)) AS NonCheckItemCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemType IN (2, 3)), 0) AS NonCheckItemAmount,
  count(i.Id) FILTER (WHERE i.ItemType = 1) AS CouponCount, coalesce(sum(i.Amount) FILTER (WHERE i.ItemType = 1), 0) AS CouponAmount,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 2) AS CheckItemInReviewCount, count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 3) AS CheckItemIncludeCount,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 4) AS CheckItemExcludeCount, count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 5) AS CheckItemCompleteCount,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.MicrFocus, 0) <> 0) AS MicrEx, count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.AmountFocus, 0) <> 0) AS AmountEx,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ImageFocus, 0) <> 0) AS ImageEx, count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ErrorFocus, 0) & 3 <> 0) AS DupEx,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ErrorFocus, 0) & 64 <> 0) AS AcctEx
  FROM Batch bb LEFT JOIN Item i ON i.BatchId = bb.Id
  WHERE ($1 IS NOT NULL AND bb.Id = $1) OR ($1 IS NULL AND (coalesce($2, false) OR coalesce(bb.CalculationStatus, 0) <> 1 OR bb.DateCalculated < now() - make_interval(mins => coalesce($4, 0))))
  GROUP BY bb.Id ORDER BY bb.Id LIMIT coalesce($3, 10)) c
 WHERE b.Id = c.Id;
END
$$;

CREATE FUNCTION spBatchGetOpen(StartDateCreated timestamp DEFAULT NULL, EndDateCreated timestamp DEFAULT NULL, OpenOnly boolean DEFAULT NULL, UserId int DEFAULT NULL) RETURNS SETOF vBatch LANGUAGE sql AS $$
SELECT * FROM vBatch WHERE ($1 IS NULL OR DateCreated >= $1) AND ($2 IS NULL OR DateCreated <= $2) AND (NOT coalesce($3, false) OR coalesce(Status, 0) < 3) AND ($4 IS NULL OR CreatedByUserId = $4) ORDER BY Id
$$;

CREATE FUNCTION spBatchGetByCriteria(batchStatusList IntegerTableType[] DEFAULT NULL, batchTypeList IntegerTableType[] DEFAULT NULL, sectionList BigIntegerTableType[] DEFAULT NULL, IgnoreListsWithNoItems boolean DEFAULT NULL, StartDateCreated timestamp DEFAULT NULL, EndDateCreated timestamp DEFAULT NULL, StartDateApproved timestamp DEFAULT NULL, EndDateApproved timestamp DEFAULT NULL, CalculationStatus int DEFAULT NULL) RETURNS SETOF vBatch LANGUAGE sql AS $$
SELECT * FROM vBatch b WHERE (coalesce(cardinality($1), 0) = 0 OR coalesce(b.Status, 0) IN (SELECT Id FROM unnest($1)))
 AND (coalesce(cardinality($2), 0) = 0 OR coalesce(b.BatchType, 0) IN (SELECT Id FROM unnest($2)))
 AND (coalesce(cardinality($3), 0) = 0 OR b.SectionId IN (SELECT Id FROM unnest($3)))
 AND (NOT coalesce($4, false) OR coalesce(b.ItemCount, 0) > 0)
 AND ($5 IS NULL OR b.DateCreated >= $5) AND ($6 IS NULL OR b.DateCreated <= $6)
 AND ($7 IS NULL OR b.ApprovedDate >= $7) AND ($8 IS NULL OR b.ApprovedDate <= $8)
 AND ($9 IS NULL OR b.CalculationStatus = $9) ORDER BY b.Id
$$;

CREATE FUNCTION spBatchReopen(Id bigint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Batch SET Status = 1, ApprovedDate = NULL, ApprovedByUserId = NULL WHERE Batch.Id = $1;
END
$$;

CREATE TYPE spBatchGetLastReviewUserId_Result AS (LastReviewUserId int);
CREATE FUNCTION spBatchGetLastReviewUserId(BatchId bigint DEFAULT NULL) RETURNS SETOF spBatchGetLastReviewUserId_Result LANGUAGE sql AS $$
SELECT ReviewUserId FROM Item WHERE BatchId = $1 AND ReviewUserId IS NOT NULL ORDER BY ReviewDateTime DESC NULLS LAST, Id DESC LIMIT 1
$$;

CREATE FUNCTION spBatchCountTransactions(BatchId bigint DEFAULT NULL, INOUT Count int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT count(*)::int INTO Count FROM Transaction WHERE BatchId = $1;
END
$$;

CREATE TYPE spBatchGetStatusByItemId_Result AS (Status int);
CREATE FUNCTION spBatchGetStatusByItemId(itemId bigint DEFAULT NULL) RETURNS SETOF spBatchGetStatusByItemId_Result LANGUAGE sql AS $$
SELECT b.Status FROM Batch b JOIN Item i ON i.BatchId = b.Id WHERE i.Id = $1
$$;

CREATE FUNCTION spCashLetterFormatGet(Id int DEFAULT NULL, Name varchar DEFAULT NULL, IclFormatType int DEFAULT NULL) RETURNS SETOF CashLetterFormat LANGUAGE sql AS $$
SELECT * FROM CashLetterFormat WHERE ($1 IS NULL OR Id = $1) AND ($2 IS NULL OR Name = $2) AND ($3 IS NULL OR IclFormatType = $3) ORDER BY Id
$$;

-- Updates the format of the Id given or, when no format has that Id (the standard ICL format import saves
-- without one), the format of that name; adds it when neither is found.
CREATE FUNCTION spCashLetterFormatAddOrUpdate(INOUT Id int DEFAULT NULL, Name varchar DEFAULT NULL, DestinationRT varchar DEFAULT NULL, DestinationName varchar DEFAULT NULL, OriginRT varchar DEFAULT NULL, OriginName varchar DEFAULT NULL, DestinationFormat int DEFAULT NULL, DeleteRecords varchar DEFAULT NULL, IsEnabled boolean DEFAULT NULL, IsEnabledCreditRecord boolean DEFAULT NULL, CreditAccountOnUs varchar DEFAULT NULL, CreditRT varchar DEFAULT NULL, CreditAccountName varchar DEFAULT NULL, CreditSequenceNumber varchar DEFAULT NULL, CreditMICRSerial varchar DEFAULT NULL, CreditFrontImage varchar DEFAULT NULL, CreditBackImage varchar DEFAULT NULL, UpdateCreditImage boolean DEFAULT NULL, IncludeMICRCodeline boolean DEFAULT NULL, IncludeCreditItem boolean DEFAULT NULL, IncludeCreditAmount boolean DEFAULT NULL, IncludeCreditImage boolean DEFAULT NULL, IncludeRecord26 boolean DEFAULT NULL, IncludeRecord28 boolean DEFAULT NULL, IsCanadian boolean DEFAULT NULL, InstitutionRT varchar DEFAULT NULL, PayeeName varchar DEFAULT NULL, PayeeAccountNumber varchar DEFAULT NULL, Branch varchar DEFAULT NULL, Bank varchar DEFAULT NULL, RemittanceCouponRoutingNumber varchar DEFAULT NULL, BaseOutputName varchar DEFAULT NULL, IclExtension varchar DEFAULT NULL, IclFolder varchar DEFAULT NULL, ShortName varchar DEFAULT NULL, BundleLimit int DEFAULT NULL, AddNonCheck boolean DEFAULT NULL, AutoConvertIcl boolean DEFAULT NULL, CreateICLTestFile boolean DEFAULT NULL, IncludePayeeEndorsement boolean DEFAULT NULL, IclFormatType int DEFAULT NULL, CreateEOF boolean DEFAULT NULL, CreateBlankIcl boolean DEFAULT NULL, CreateIclIfNoItems boolean DEFAULT NULL, ByDepositAccount boolean DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE CashLetterFormat SET Name = $2, DestinationRT = $3, DestinationName = $4, OriginRT = $5, OriginName = $6, DestinationFormat = $7, DeleteRecords = $8, IsEnabled = $9, IsEnabledCreditRecord = $10, CreditAccountOnUs = $11, CreditRT = $12, CreditAccountName = $13, CreditSequenceNumber = $14, CreditMICRSerial = $15, CreditFrontImage = $16, CreditBackImage = $17, UpdateCreditImage = $18, IncludeMICRCodeline = $19, IncludeCreditItem = $20, IncludeCreditAmount = $21, IncludeCreditImage = $22, IncludeRecord26 = $23, IncludeRecord28 = $24, IsCanadian = $25, InstitutionRT = $26, PayeeName = $27, PayeeAccountNumber = $28, Branch = $29, Bank = $30, RemittanceCouponRoutingNumber = $31, BaseOutputName = $32, IclExtension = $33, IclFolder = $34, ShortName = $35, BundleLimit = $36, AddNonCheck = $37, AutoConvertIcl = $38, CreateICLTestFile = $39, IncludePayeeEndorsement = $40, IclFormatType = $41, CreateEOF = $42, CreateBlankIcl = $43, CreateIclIfNoItems = $44, ByDepositAccount = $45 WHERE CashLetterFormat.Id = $1
  OR (CashLetterFormat.Name = $2 AND NOT EXISTS (SELECT 1 FROM CashLetterFormat c WHERE c.Id = $1)) RETURNING CashLetterFormat.Id INTO Id;
 IF NOT FOUND THEN INSERT INTO CashLetterFormat (Name, DestinationRT, DestinationName, OriginRT, OriginName, DestinationFormat, DeleteRecords, IsEnabled, IsEnabledCreditRecord, CreditAccountOnUs, CreditRT, CreditAccountName, CreditSequenceNumber, CreditMICRSerial, CreditFrontImage, CreditBackImage, UpdateCreditImage, IncludeMICRCodeline, IncludeCreditItem, IncludeCreditAmount, IncludeCreditImage, IncludeRecord26, IncludeRecord28, IsCanadian, InstitutionRT, PayeeName, PayeeAccountNumber, Branch, Bank, RemittanceCouponRoutingNumber, BaseOutputName, IclExtension, IclFolder, ShortName, BundleLimit, AddNonCheck, AutoConvertIcl, CreateICLTestFile, IncludePayeeEndorsement, IclFormatType, CreateEOF, CreateBlankIcl, CreateIclIfNoItems, ByDepositAccount) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40, $41, $42, $43, $44, $45) RETURNING CashLetterFormat.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spCashLetterFormatDelete(Id int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM CashLetterFormat WHERE CashLetterFormat.Id = $1;
END
$$;

CREATE TYPE spCashLetterFormatGetForExport_Result AS (Id int, Name varchar, DestinationRT varchar, DestinationName varchar, OriginRT varchar, OriginName varchar, DestinationFormat int, DeleteRecords varchar, IsEnabled boolean, IsEnabledCreditRecord boolean, CreditAccountOnUs varchar, CreditRT varchar, CreditAccountName varchar, CreditSequenceNumber varchar, CreditMICRSerial varchar, CreditFrontImage varchar, CreditBackImage varchar, UpdateCreditImage boolean, IncludeMICRCodeline boolean, IncludeCreditItem boolean, IncludeCreditAmount boolean, IncludeCreditImage boolean, IncludeRecord26 boolean, IncludeRecord28 boolean, IsCanadian boolean, InstitutionRT varchar, PayeeName varchar, PayeeAccountNumber varchar, Branch varchar, Bank varchar, RemittanceCouponRoutingNumber varchar, BaseOutputName varchar, IclExtension varchar, BundleLimit int, AddNonCheck boolean, AutoConvertIcl boolean, CreateIclTestFile boolean, IncludePayeeEndorsement boolean, IclFormatType int, CreateEof boolean, CreateBlankIcl boolean, CreateIclIfNoItems boolean, ByDepositAccount boolean, IclFolder varchar, ShortName varchar, RecordNumber int, Field int, CashLetter int, Bundle int, Item int, Value varchar, SetAll boolean, AfterConversion boolean, ItemTableFieldName varchar, Required boolean, SizeMaximum int, JustifyRight boolean);
CREATE FUNCTION spCashLetterFormatGetForExport(idList IntegerTableType[] DEFAULT NULL) RETURNS SETOF spCashLetterFormatGetForExport_Result LANGUAGE sql AS $$
SELECT f.Id, f.Name, f.DestinationRT, f.DestinationName, f.OriginRT, f.OriginName, f.DestinationFormat, f.DeleteRecords, f.IsEnabled, f.IsEnabledCreditRecord, f.CreditAccountOnUs, f.CreditRT, f.CreditAccountName, f.CreditSequenceNumber, f.CreditMICRSerial, f.CreditFrontImage, f.CreditBackImage, f.UpdateCreditImage, f.IncludeMICRCodeline, f.IncludeCreditItem, f.IncludeCreditAmount, f.IncludeCreditImage, f.IncludeRecord26, f.IncludeRecord28, coalesce(f.IsCanadian, false), f.InstitutionRT, f.PayeeName, f.PayeeAccountNumber, f.Branch, f.Bank, f.RemittanceCouponRoutingNumber, f.BaseOutputName, f.IclExtension, coalesce(f.BundleLimit, 0), coalesce(f.AddNonCheck, false), coalesce(f.AutoConvertIcl, false), coalesce(f.CreateIclTestFile, false), coalesce(f.IncludePayeeEndorsement, false), f.IclFormatType, coalesce(f.CreateEof, false), coalesce(f.CreateBlankIcl, false), coalesce(f.CreateIclIfNoItems, false), coalesce(f.ByDepositAccount, false), f.IclFolder, f.ShortName,
 coalesce(r.RecordNumber, 0), coalesce(r.Field, 0), r.CashLetter, r.Bundle, r.Item, r.Value, coalesce(r.SetAll, false), coalesce(r.AfterConversion, false), coalesce(r.ItemTableFieldName, ''), coalesce(r.Required, false), r.SizeMaximum, r.JustifyRight
 FROM CashLetterFormat f LEFT JOIN CashLetterRecordField r ON r.CashLetterFormatId = f.Id
 WHERE f.Id IN (SELECT Id FROM unnest($1)) ORDER BY f.Id, r.Id
$$;

CREATE FUNCTION spCashLetterRecordFieldGet(CashLetterFormatId int DEFAULT NULL) RETURNS SETOF CashLetterRecordField LANGUAGE sql AS $$
SELECT * FROM CashLetterRecordField WHERE CashLetterFormatId = $1 ORDER BY RecordNumber, Field, Id
$$;

CREATE FUNCTION spCashLetterRecordFieldAddOrUpdate(INOUT Id int DEFAULT NULL, CashLetterFormatId int DEFAULT NULL, RecordNumber int DEFAULT NULL, Field int DEFAULT NULL, CashLetter int DEFAULT NULL, Bundle int DEFAULT NULL, Item int DEFAULT NULL, Value varchar DEFAULT NULL, SetAll boolean DEFAULT NULL, AfterConversion boolean DEFAULT NULL, ItemTableFieldName varchar DEFAULT NULL, Required boolean DEFAULT NULL, SizeMaximum int DEFAULT NULL, JustifyRight boolean DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE CashLetterRecordField SET CashLetterFormatId = $2, RecordNumber = $3, Field = $4, CashLetter = $5, Bundle = $6, Item = $7, Value = $8, SetAll = $9, AfterConversion = $10, ItemTableFieldName = $11, Required = $12, SizeMaximum = $13, JustifyRight = $14 WHERE CashLetterRecordField.Id = $1;
 IF NOT FOUND THEN INSERT INTO CashLetterRecordField (CashLetterFormatId, RecordNumber, Field, CashLetter, Bundle, Item, Value, SetAll, AfterConversion, ItemTableFieldName, Required, SizeMaximum, JustifyRight) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14) RETURNING CashLetterRecordField.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spCashLetterRecordFieldDelete(Id int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM CashLetterRecordField WHERE CashLetterRecordField.Id = $1;
END
$$;

CREATE FUNCTION spCashLetterRecordFieldClone(CashLetterFormatIdFrom int DEFAULT NULL, CashLetterFormatIdTo int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO CashLetterRecordField (CashLetterFormatId, RecordNumber, Field, CashLetter, Bundle, Item, Value, SetAll, AfterConversion, ItemTableFieldName, Required, SizeMaximum, JustifyRight)
 SELECT $2, RecordNumber, Field, CashLetter, Bundle, Item, Value, SetAll, AfterConversion, ItemTableFieldName, Required, SizeMaximum, JustifyRight FROM CashLetterRecordField WHERE CashLetterFormatId = $1 ORDER BY Id;
END
$$;

CREATE FUNCTION spCashLetterRecordFieldGetRequired(CashLetterFormatId int DEFAULT NULL) RETURNS SETOF CashLetterRecordField LANGUAGE sql AS $$
SELECT * FROM CashLetterRecordField WHERE CashLetterFormatId = $1 AND Required ORDER BY RecordNumber, Field, Id
$$;

CREATE FUNCTION spCheckTypesGet(Id int DEFAULT NULL, Name varchar DEFAULT NULL) RETURNS SETOF CheckTypes LANGUAGE sql AS $$
SELECT * FROM CheckTypes WHERE ($1 IS NULL OR Id = $1) AND ($2 IS NULL OR Name = $2) ORDER BY Id
$$;

CREATE FUNCTION spCheckTypesAddOrUpdate(INOUT Id int DEFAULT NULL, Name varchar DEFAULT NULL, SuspenseAccount varchar DEFAULT NULL, DepositAccount varchar DEFAULT NULL, Description varchar DEFAULT NULL, Inactive boolean DEFAULT NULL, ProfitCenter varchar DEFAULT NULL, GeneralLedgerAccount varchar DEFAULT NULL, IsAgent boolean DEFAULT NULL, Company varchar DEFAULT NULL, ExportType varchar DEFAULT NULL, IclFormatType int DEFAULT NULL, DeskCode varchar DEFAULT NULL, CustomString1 varchar DEFAULT NULL, CustomString2 varchar DEFAULT NULL, CustomString3 varchar DEFAULT NULL, CustomString4 varchar DEFAULT NULL, CustomAmount1 numeric DEFAULT NULL, CustomAmount2 numeric DEFAULT NULL, CustomBool1 boolean DEFAULT NULL, CustomBool2 boolean DEFAULT NULL, CustomInteger1 bigint DEFAULT NULL, CustomInteger2 bigint DEFAULT NULL, CustomDateTime1 timestamp DEFAULT NULL, CustomDateTime2 timestamp DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE CheckTypes SET Name = $2, SuspenseAccount = $3, DepositAccount = $4, Description = $5, Inactive = $6, ProfitCenter = $7, GeneralLedgerAccount = $8, IsAgent = $9, Company = $10, ExportType = $11, IclFormatType = $12, DeskCode = $13, CustomString1 = $14, CustomString2 = $15, CustomString3 = $16, CustomString4 = $17, CustomAmount1 = $18, CustomAmount2 = $19, CustomBool1 = $20, CustomBool2 = $21, CustomInteger1 = $22, CustomInteger2 = $23, CustomDateTime1 = $24, CustomDateTime2 = $25 WHERE CheckTypes.Id = $1;
 IF NOT FOUND THEN INSERT INTO CheckTypes (Name, SuspenseAccount, DepositAccount, Description, Inactive, ProfitCenter, GeneralLedgerAccount, IsAgent, Company, ExportType, IclFormatType, DeskCode, CustomString1, CustomString2, CustomString3, CustomString4, CustomAmount1, CustomAmount2, CustomBool1, CustomBool2, CustomInteger1, CustomInteger2, CustomDateTime1, CustomDateTime2) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25) RETURNING CheckTypes.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spCustomerAddOrUpdate(INOUT Id bigint DEFAULT NULL, CustomerIdentifier varchar DEFAULT NULL, LastName varchar DEFAULT NULL, FirstName varchar DEFAULT NULL, ThirtyDayLimit numeric DEFAULT NULL, DailyLimit numeric DEFAULT NULL, CheckLimit numeric DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Customer SET CustomerIdentifier = $2, LastName = $3, FirstName = $4, ThirtyDayLimit = $5, DailyLimit = $6, CheckLimit = $7 WHERE Customer.Id = $1;
 IF NOT FOUND THEN INSERT INTO Customer (CustomerIdentifier, LastName, FirstName, ThirtyDayLimit, DailyLimit, CheckLimit) VALUES ($2, $3, $4, $5, $6, $7) RETURNING Customer.Id INTO Id; END IF;
END
$$;

CREATE TYPE spCustomerGetByIdAndCalc_Result AS (Id bigint, CustomerIdentifier varchar, LastName varchar, FirstName varchar, ThirtyDayLimit numeric, DailyLimit numeric, CheckLimit numeric, StartTodayDateTime timestamp, StartThirtyDayDateTime timestamp, TodayTallyAmount numeric, TodayTallyCount int, ThirtyDayTallyAmount numeric, ThirtyDayTallyCount int, CustomTallyAmount numeric, CustomTallyCount int);
CREATE FUNCTION spCustomerGetByIdAndCalc(Id bigint DEFAULT NULL, CustomerIdentifier varchar DEFAULT NULL, CalcDay boolean DEFAULT NULL, Calc30Days boolean DEFAULT NULL, CalcCustom boolean DEFAULT NULL, EndTodayDateTime timestamp DEFAULT NULL, CustomStartDateTime timestamp DEFAULT NULL, CustomEndDateTime timestamp DEFAULT NULL) RETURNS SETOF spCustomerGetByIdAndCalc_Result LANGUAGE sql AS $$
WITH c AS (SELECT * FROM Customer WHERE ($1 IS NOT NULL AND Id = $1) OR ($1 IS NULL AND CustomerIdentifier = $2)),
 e AS (SELECT coalesce($6, now()::timestamp) AS EndToday),
 t AS (SELECT i.Amount, i.DateAdded, da.CustomerId FROM Item i JOIN DepositAccount da ON da.Id = i.DepositAccountId WHERE coalesce(i.ItemStatus, 0) <> 4)
 SELECT c.Id, c.CustomerIdentifier, c.LastName, c.FirstName, c.ThirtyDayLimit, c.DailyLimit, c.CheckLimit,
  date_trunc('day', e.EndToday), date_trunc('day', e.EndToday) - interval '30 days',
  CASE WHEN $3 THEN (SELECT coalesce(sum(Amount), 0) FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= date_trunc('day', e.EndToday) AND t.DateAdded <= e.EndToday) END,
  CASE WHEN $3 THEN (SELECT count(*)::int FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= date_trunc('day', e.EndToday) AND t.DateAdded <= e.EndToday) END,
  CASE WHEN $4 THEN (SELECT coalesce(sum(Amount), 0) FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= date_trunc('day', e.EndToday) - interval '30 days' AND t.DateAdded <= e.EndToday) END,
  CASE WHEN $4 THEN (SELECT count(*)::int FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= date_trunc('day', e.EndToday) - interval '30 days' AND t.DateAdded <= e.EndToday) END,
  CASE WHEN $5 THEN (SELECT coalesce(sum(Amount), 0) FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= $7 AND t.DateAdded <= $8) END,
  CASE WHEN $5 THEN (SELECT count(*)::int FROM t WHERE t.CustomerId = c.Id AND t.DateAdded >= $7 AND t.DateAdded <= $8) END
 FROM c, e
$$;

CREATE FUNCTION spReIndex() RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 ANALYZE;
END
$$;

CREATE TYPE spDepositAccountGetByName_Result AS (Id bigint, Account varchar, CustomerId bigint, IclFormatType int, CustomerTableId bigint, CustomerIdentifier varchar, LastName varchar, FirstName varchar, ThirtyDayLimit numeric, DailyLimit numeric, CheckLimit numeric);
CREATE FUNCTION spDepositAccountGetByName(Name varchar DEFAULT NULL, IncludeCustomer boolean DEFAULT NULL) RETURNS SETOF spDepositAccountGetByName_Result LANGUAGE sql AS $$
SELECT d.Id, d.Account, d.CustomerId, d.IclFormatType, c.Id, c.CustomerIdentifier, c.LastName, c.FirstName, c.ThirtyDayLimit, c.DailyLimit, c.CheckLimit
FROM DepositAccount d LEFT JOIN Customer c ON $2 AND c.Id = d.CustomerId WHERE d.Account = $1
$$;

CREATE FUNCTION spDepositAccountAddOrUpdate(INOUT Id bigint DEFAULT NULL, CustomerId bigint DEFAULT NULL, Account varchar DEFAULT NULL, IclFormatType int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE DepositAccount SET CustomerId = $2, Account = $3, IclFormatType = $4 WHERE DepositAccount.Id = $1;
 IF NOT FOUND THEN INSERT INTO DepositAccount (CustomerId, Account, IclFormatType) VALUES ($2, $3, $4) RETURNING DepositAccount.Id INTO Id; END IF;
END
$$;

CREATE TYPE spDepositAccountAddIfNotExist_Result AS (Id bigint, Account varchar, CustomerId bigint, IclFormatType int);
CREATE FUNCTION spDepositAccountAddIfNotExist(accountList VarcharTableType[] DEFAULT NULL) RETURNS SETOF spDepositAccountAddIfNotExist_Result LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO DepositAccount (Account) SELECT DISTINCT a.Value FROM unnest($1) a WHERE a.Value IS NOT NULL AND a.Value <> '' ON CONFLICT (Account) DO NOTHING;
 RETURN QUERY SELECT d.Id, d.Account, d.CustomerId, d.IclFormatType FROM DepositAccount d WHERE d.Account IN (SELECT a.Value FROM unnest($1) a);
END
$$;

CREATE FUNCTION spDepositAccountUpdateFromCheckTypes() RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO DepositAccount (Account, IclFormatType) SELECT DISTINCT ON (c.DepositAccount) c.DepositAccount, c.IclFormatType FROM CheckTypes c WHERE coalesce(c.DepositAccount, '') <> '' ORDER BY c.DepositAccount, c.Id
 ON CONFLICT (Account) DO UPDATE SET IclFormatType = EXCLUDED.IclFormatType;
END
$$;

CREATE TYPE spDepositAccountGet_Result AS (Id bigint, Account varchar, CustomerId bigint, IclFormatType int);
CREATE FUNCTION spDepositAccountGet(Id bigint DEFAULT NULL) RETURNS SETOF spDepositAccountGet_Result LANGUAGE sql AS $$
SELECT d.Id, d.Account, d.CustomerId, d.IclFormatType FROM DepositAccount d WHERE d.Id = $1
$$;

CREATE FUNCTION spEndorsementZoneLineGet(EndorsementZoneId int DEFAULT NULL) RETURNS SETOF EndorsementZoneLine LANGUAGE sql AS $$
SELECT * FROM EndorsementZoneLine WHERE EndorsementZoneId = $1 ORDER BY LineNumber
$$;

CREATE FUNCTION spEndorsementZoneLineAddOrUpdate(EndorsementZoneId int DEFAULT NULL, LineNumber smallint DEFAULT NULL, LineText varchar DEFAULT NULL, FontSize smallint DEFAULT NULL, IsBold boolean DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO EndorsementZoneLine VALUES ($1, $2, $3, $4, $5) ON CONFLICT (EndorsementZoneId, LineNumber) DO UPDATE SET LineText = EXCLUDED.LineText, FontSize = EXCLUDED.FontSize, IsBold = EXCLUDED.IsBold;
END
$$;

CREATE FUNCTION spEndorsementZoneLineDelete(EndorsementZoneId int DEFAULT NULL, Linenumber smallint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM EndorsementZoneLine WHERE EndorsementZoneId = $1 AND LineNumber = $2;
END
$$;

CREATE TYPE spEndorsementZoneGet_Result AS (Id int, CashLetterFormatId int, ViewName varchar, ZoneName varchar, X numeric, Y numeric, Width numeric, Height numeric, Font varchar, FontSize smallint, Justification varchar, Orientation varchar, IsBold boolean, CashLetterFormatName varchar);
CREATE FUNCTION spEndorsementZoneGet(Id int DEFAULT NULL, CashLetterFormatId int DEFAULT NULL) RETURNS SETOF spEndorsementZoneGet_Result LANGUAGE sql AS $$
SELECT z.Id, z.CashLetterFormatId, z.ViewName, z.ZoneName, z.X, z.Y, z.Width, z.Height, z.Font, z.FontSize, z.Justification, z.Orientation, z.IsBold, f.Name FROM EndorsementZone z LEFT JOIN CashLetterFormat f ON f.Id = z.CashLetterFormatId WHERE ($1 IS NULL OR z.Id = $1) AND ($2 IS NULL OR z.CashLetterFormatId = $2) ORDER BY z.Id
$$;

CREATE FUNCTION spEndorsementZoneAddOrUpdate(INOUT Id int DEFAULT NULL, CashLetterFormatId int DEFAULT NULL, ViewName varchar DEFAULT NULL, ZoneName varchar DEFAULT NULL, X numeric DEFAULT NULL, Y numeric DEFAULT NULL, Width numeric DEFAULT NULL, Height numeric DEFAULT NULL, Font varchar DEFAULT NULL, FontSize smallint DEFAULT NULL, Justification varchar DEFAULT NULL, Orientation varchar DEFAULT NULL, IsBold boolean DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE EndorsementZone SET CashLetterFormatId = $2, ViewName = $3, ZoneName = $4, X = $5, Y = $6, Width = $7, Height = $8, Font = $9, FontSize = $10, Justification = $11, Orientation = $12, IsBold = $13 WHERE EndorsementZone.Id = $1;
 IF NOT FOUND THEN INSERT INTO EndorsementZone (CashLetterFormatId, ViewName, ZoneName, X, Y, Width, Height, Font, FontSize, Justification, Orientation, IsBold) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13) RETURNING EndorsementZone.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spEndorsementZoneDelete(Id int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM EndorsementZone WHERE EndorsementZone.Id = $1;
END
$$;

CREATE FUNCTION spExportNameGet(id int DEFAULT NULL) RETURNS SETOF ExportName LANGUAGE sql AS $$
SELECT * FROM ExportName WHERE $1 IS NULL OR Id = $1 ORDER BY Id
$$;

CREATE FUNCTION spExportNameAddOrUpdate(INOUT Id int DEFAULT NULL, Type varchar DEFAULT NULL, Name varchar DEFAULT NULL, Inactive boolean DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ExportName SET Type = $2, Name = $3, Inactive = $4 WHERE ExportName.Id = $1;
 IF NOT FOUND THEN INSERT INTO ExportName (Type, Name, Inactive) VALUES ($2, $3, $4) RETURNING ExportName.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spExportTypeGet(type varchar DEFAULT NULL) RETURNS SETOF ExportType LANGUAGE sql AS $$
SELECT * FROM ExportType WHERE $1 IS NULL OR Type = $1 ORDER BY Type
$$;

CREATE FUNCTION spExportTypeAddOrUpdate(Type varchar DEFAULT NULL, Inactive boolean DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO ExportType (Type, Inactive) VALUES ($1, $2) ON CONFLICT (Type) DO UPDATE SET Inactive = EXCLUDED.Inactive;
END
$$;

CREATE FUNCTION spFileGet(Id bigint DEFAULT NULL) RETURNS SETOF File LANGUAGE sql AS $$
SELECT * FROM File WHERE Id = $1
$$;

CREATE FUNCTION spFileGetLast(createdByUserId int DEFAULT NULL) RETURNS SETOF File LANGUAGE sql AS $$
SELECT * FROM File WHERE $1 IS NULL OR CreatedByUserId = $1 ORDER BY Id DESC LIMIT 1
$$;

CREATE FUNCTION spFilesGetByUser(createdByUserId int DEFAULT NULL) RETURNS SETOF File LANGUAGE sql AS $$
SELECT * FROM File WHERE $1 IS NULL OR CreatedByUserId = $1 ORDER BY Id DESC
$$;

CREATE TYPE spFilesGetCalculated_Result AS (Id bigint, Name varchar, DateCreated timestamp, CreatedByUserId int, CheckItemCount int, ItemAmount numeric, MicrExceptionInReviewCount int, AmountExceptionInReviewCount int, ImageExceptionInReviewCount int, DuplicateExceptionInReviewCount int, AccountExceptionInReviewCount int, CapturedCount int, CheckItemInReviewCount int, CheckItemIncludeCount int, CheckItemExcludeCount int, CompleteCount int);
CREATE FUNCTION spFilesGetCalculated(StartDate timestamp DEFAULT NULL, EndDate timestamp DEFAULT NULL) RETURNS SETOF spFilesGetCalculated_Result LANGUAGE sql AS $$
SELECT f.Id, f.Name, f.DateCreated, f.CreatedByUserId,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0)::int, coalesce(sum(i.Amount), 0),
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.MicrFocus, 0) <> 0)::int, count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.AmountFocus, 0) <> 0)::int,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ImageFocus, 0) <> 0)::int, count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ErrorFocus, 0) & 3 <> 0)::int,
  count(i.Id) FILTER (WHERE i.ItemStatus = 2 AND coalesce(i.ErrorFocus, 0) & 64 <> 0)::int, count(i.Id) FILTER (WHERE i.ItemStatus = 1)::int,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 2)::int, count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 3)::int,
  count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0 AND i.ItemStatus = 4)::int, count(i.Id) FILTER (WHERE i.ItemStatus = 5)::int
 FROM File f LEFT JOIN Item i ON i.FileId = f.Id
 WHERE ($1 IS NULL OR f.DateCreated >= $1) AND ($2 IS NULL OR f.DateCreated <= $2)
 GROUP BY f.Id ORDER BY f.Id
$$;

CREATE FUNCTION spFileAddOrUpdate(INOUT Id bigint DEFAULT NULL, Name varchar DEFAULT NULL, DateCreated timestamp DEFAULT NULL, CreatedByUserId int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE File SET Name = $2, DateCreated = $3, CreatedByUserId = $4 WHERE File.Id = $1;
 IF NOT FOUND THEN INSERT INTO File (Name, DateCreated, CreatedByUserId) VALUES ($2, $3, $4) RETURNING File.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spFileDelete(Id bigint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET FileId = NULL WHERE FileId = $1; DELETE FROM File WHERE File.Id = $1;
END
$$;

CREATE FUNCTION spPurgeFiles(PurgeDate timestamp DEFAULT NULL, CreatedByUserId int DEFAULT NULL, IncludeItemsWithoutFile boolean DEFAULT NULL, INOUT TotalFilesPurged int DEFAULT NULL, INOUT TotalBatchesPurged int DEFAULT NULL, INOUT TotalItemsPurged int DEFAULT NULL, INOUT TotalTransactionsPurged int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 CREATE TEMP TABLE IF NOT EXISTS purge_items (Id bigint) ON COMMIT DROP; DELETE FROM purge_items;
 INSERT INTO purge_items SELECT i.Id FROM Item i LEFT JOIN File f ON f.Id = i.FileId
  WHERE (f.Id IS NOT NULL AND f.DateCreated < $1 AND ($2 IS NULL OR f.CreatedByUserId = $2))
     OR (f.Id IS NULL AND coalesce($3, false) AND i.DateAdded < $1);
 DELETE FROM InUse WHERE ItemId IN (SELECT Id FROM purge_items); DELETE FROM ItemAccounting WHERE ItemId IN (SELECT Id FROM purge_items);
 DELETE FROM Item WHERE Item.Id IN (SELECT Id FROM purge_items); GET DIAGNOSTICS TotalItemsPurged = ROW_COUNT;
 DELETE FROM Transaction t WHERE NOT EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id) AND NOT EXISTS (SELECT 1 FROM Item i WHERE i.BatchId = t.BatchId); GET DIAGNOSTICS TotalTransactionsPurged = ROW_COUNT;
 DELETE FROM Batch b WHERE b.DateCreated < $1 AND NOT EXISTS (SELECT 1 FROM Item i WHERE i.BatchId = b.Id) AND NOT EXISTS (SELECT 1 FROM Transaction t WHERE t.BatchId = b.Id); GET DIAGNOSTICS TotalBatchesPurged = ROW_COUNT;
 DELETE FROM File f WHERE f.DateCreated < $1 AND ($2 IS NULL OR f.CreatedByUserId = $2); GET DIAGNOSTICS TotalFilesPurged = ROW_COUNT;
END
$$;

CREATE TYPE spInUseGetReservation_Result AS (DateInUse timestamp, Name varchar, UserId int);
CREATE FUNCTION spInUseGetReservation(ItemId bigint DEFAULT NULL) RETURNS SETOF spInUseGetReservation_Result LANGUAGE sql AS $$
SELECT r.DateInUse, u.Name, r.UserId FROM InUse r LEFT JOIN Users u ON u.Id = r.UserId WHERE r.ItemId = $1
$$;

CREATE FUNCTION spInUseAdd(UserId int DEFAULT NULL, ItemId bigint DEFAULT NULL, INOUT Id bigint DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO InUse (UserId, ItemId, DateInUse) VALUES ($1, $2, now()) RETURNING InUse.Id INTO Id; GET DIAGNOSTICS rows_affected = ROW_COUNT;
END
$$;

CREATE FUNCTION spInUseAddForBatch(UserId int DEFAULT NULL, BatchId bigint DEFAULT NULL, INOUT inserted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO InUse (UserId, ItemId, DateInUse) SELECT $1, i.Id, now() FROM Item i WHERE i.BatchId = $2 ON CONFLICT (ItemId) DO NOTHING;
 GET DIAGNOSTICS inserted = ROW_COUNT;
END
$$;

CREATE FUNCTION spInUseAddForTransaction(UserId int DEFAULT NULL, TransactionId bigint DEFAULT NULL, INOUT inserted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO InUse (UserId, ItemId, DateInUse) SELECT $1, i.Id, now() FROM Item i WHERE i.TransactionId = $2 ON CONFLICT (ItemId) DO NOTHING;
 GET DIAGNOSTICS inserted = ROW_COUNT;
END
$$;

CREATE FUNCTION spInUseDelete(UserID int DEFAULT NULL, ItemID bigint DEFAULT NULL, ReleaseType int DEFAULT NULL, BatchId bigint DEFAULT NULL, TransactionId bigint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM InUse r USING Item i WHERE i.Id = r.ItemId AND CASE coalesce($3, 0)
  WHEN 0 THEN r.ItemId = $2 AND r.UserId = $1 WHEN 1 THEN r.ItemId = $2 WHEN 2 THEN r.UserId = $1 WHEN 3 THEN true
  WHEN 4 THEN i.BatchId = $4 AND ($1 IS NULL OR r.UserId = $1) ELSE i.TransactionId = $5 AND ($1 IS NULL OR r.UserId = $1) END;
END
$$;

CREATE TYPE spInUseIsIdle_Result AS (DateInUse timestamp, ItemId bigint, Name varchar, UserId int);
CREATE FUNCTION spInUseIsIdle(OldDateTime timestamp DEFAULT NULL) RETURNS SETOF spInUseIsIdle_Result LANGUAGE sql AS $$
SELECT r.DateInUse, r.ItemId, u.Name, r.UserId FROM InUse r LEFT JOIN Users u ON u.Id = r.UserId WHERE r.DateInUse < $1 ORDER BY r.Id
$$;

CREATE FUNCTION spInUseDeleteStale(OldDateTime timestamp DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM InUse WHERE DateInUse < $1; GET DIAGNOSTICS rows_affected = ROW_COUNT;
END
$$;

CREATE FUNCTION spInstanceGet(Id int DEFAULT NULL) RETURNS SETOF Instance LANGUAGE sql AS $$
SELECT * FROM Instance WHERE Id = $1
$$;

CREATE FUNCTION spInstanceGetByName(Name varchar DEFAULT NULL) RETURNS SETOF Instance LANGUAGE sql AS $$
SELECT * FROM Instance WHERE Name = $1
$$;

CREATE FUNCTION spInstanceAddOrUpdate(INOUT Id int DEFAULT NULL, Name varchar DEFAULT NULL, ImageFolder varchar DEFAULT NULL, OutputFolder varchar DEFAULT NULL, UseExternProcess boolean DEFAULT NULL, ViewerLocation varchar DEFAULT NULL, ViewerOption int DEFAULT NULL, ImageInputType int DEFAULT NULL, FrontTextString varchar DEFAULT NULL, RearTextString varchar DEFAULT NULL, RecoOptionString varchar DEFAULT NULL, RecognitionMode int DEFAULT NULL, ImageExt varchar DEFAULT NULL, GenerateViews boolean DEFAULT NULL, GenerateGrayViews boolean DEFAULT NULL, CaptureAmounts boolean DEFAULT NULL, ScannerAddress varchar DEFAULT NULL, ScannerTimeout int DEFAULT NULL, ImageInputSource int DEFAULT NULL, CouponsMode boolean DEFAULT NULL, MatchPays boolean DEFAULT NULL, GeneratePostingFile boolean DEFAULT NULL, CarConfidenceThreshold int DEFAULT NULL, MicrConfidenceThreshold int DEFAULT NULL, MergeConvertOutputFolder varchar DEFAULT NULL, CompanionDocument varchar DEFAULT NULL, ExternalProcess varchar DEFAULT NULL, ProcessArguments varchar DEFAULT NULL, IncludeCar boolean DEFAULT NULL, IncludeCheckDate boolean DEFAULT NULL, IncludeImageQuality boolean DEFAULT NULL, IncludeLar boolean DEFAULT NULL, IncludeMicr boolean DEFAULT NULL, IncludePayee boolean DEFAULT NULL, IncludePayor boolean DEFAULT NULL, IncludeSerial boolean DEFAULT NULL, IncludeSignatureExists boolean DEFAULT NULL, MicrCorrect boolean DEFAULT NULL, TransactionDefinedBy int DEFAULT NULL, MarkAccountExceptions boolean DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Instance SET Name = $2, ImageFolder = $3, OutputFolder = $4, UseExternProcess = $5, ViewerLocation = $6, ViewerOption = $7, ImageInputType = $8, FrontTextString = $9, RearTextString = $10, RecoOptionString = $11, RecognitionMode = $12, ImageExt = $13, GenerateViews = $14, GenerateGrayViews = $15, CaptureAmounts = $16, ScannerAddress = $17, ScannerTimeout = $18, ImageInputSource = $19, CouponsMode = $20, MatchPays = $21, GeneratePostingFile = $22, CarConfidenceThreshold = $23, MicrConfidenceThreshold = $24, MergeConvertOutputFolder = $25, CompanionDocument = $26, ExternalProcess = $27, ProcessArguments = $28, IncludeCar = $29, IncludeCheckDate = $30, IncludeImageQuality = $31, IncludeLar = $32, IncludeMicr = $33, IncludePayee = $34, IncludePayor = $35, IncludeSerial = $36, IncludeSignatureExists = $37, MicrCorrect = $38, TransactionDefinedBy = $39, MarkAccountExceptions = $40 WHERE Instance.Id = $1;
 IF NOT FOUND THEN INSERT INTO Instance (Name, ImageFolder, OutputFolder, UseExternProcess, ViewerLocation, ViewerOption, ImageInputType, FrontTextString, RearTextString, RecoOptionString, RecognitionMode, ImageExt, GenerateViews, GenerateGrayViews, CaptureAmounts, ScannerAddress, ScannerTimeout, ImageInputSource, CouponsMode, MatchPays, GeneratePostingFile, CarConfidenceThreshold, MicrConfidenceThreshold, MergeConvertOutputFolder, CompanionDocument, ExternalProcess, ProcessArguments, IncludeCar, IncludeCheckDate, IncludeImageQuality, IncludeLar, IncludeMicr, IncludePayee, IncludePayor, IncludeSerial, IncludeSignatureExists, MicrCorrect, TransactionDefinedBy, MarkAccountExceptions) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29, $30, $31, $32, $33, $34, $35, $36, $37, $38, $39, $40) RETURNING Instance.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spInstanceDelete(Id int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM Instance WHERE Instance.Id = $1;
END
$$;

CREATE FUNCTION spItemAccountingGetById(Id bigint DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE Id = $1
$$;

CREATE FUNCTION spItemAccountingGetByItemId(ItemId bigint DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE ItemId = $1 ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingAddOrUpdate(INOUT Id bigint DEFAULT NULL, ItemId bigint DEFAULT NULL, CheckTypeId int DEFAULT NULL, PolicyAccount varchar DEFAULT NULL, SuspenseAccount varchar DEFAULT NULL, Company varchar DEFAULT NULL, DeskCode varchar DEFAULT NULL, PolicyHolderName varchar DEFAULT NULL, Amount numeric DEFAULT NULL, ProfitCenter varchar DEFAULT NULL, PostAccounting boolean DEFAULT NULL, PostAccountingDate timestamp DEFAULT NULL, PostPremium boolean DEFAULT NULL, PostPremiumDate timestamp DEFAULT NULL, LoanPaymentAmount numeric DEFAULT NULL, exportNameId int DEFAULT NULL, exportDate timestamp DEFAULT NULL, CustomString1 varchar DEFAULT NULL, CustomString2 varchar DEFAULT NULL, CustomString3 varchar DEFAULT NULL, CustomString4 varchar DEFAULT NULL, CustomAmount1 numeric DEFAULT NULL, CustomAmount2 numeric DEFAULT NULL, CustomBool1 boolean DEFAULT NULL, CustomBool2 boolean DEFAULT NULL, CustomInteger1 bigint DEFAULT NULL, CustomInteger2 bigint DEFAULT NULL, CustomDateTime1 timestamp DEFAULT NULL, CustomDateTime2 timestamp DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ItemAccounting SET ItemId = $2, CheckTypeId = $3, PolicyAccount = $4, SuspenseAccount = $5, Company = $6, DeskCode = $7, PolicyHolderName = $8, Amount = $9, ProfitCenter = $10, PostAccounting = $11, PostAccountingDate = $12, PostPremium = $13, PostPremiumDate = $14, LoanPaymentAmount = $15, exportNameId = $16, exportDate = $17, CustomString1 = $18, CustomString2 = $19, CustomString3 = $20, CustomString4 = $21, CustomAmount1 = $22, CustomAmount2 = $23, CustomBool1 = $24, CustomBool2 = $25, CustomInteger1 = $26, CustomInteger2 = $27, CustomDateTime1 = $28, CustomDateTime2 = $29 WHERE ItemAccounting.Id = $1;
 IF NOT FOUND THEN INSERT INTO ItemAccounting (ItemId, CheckTypeId, PolicyAccount, SuspenseAccount, Company, DeskCode, PolicyHolderName, Amount, ProfitCenter, PostAccounting, PostAccountingDate, PostPremium, PostPremiumDate, LoanPaymentAmount, exportNameId, exportDate, CustomString1, CustomString2, CustomString3, CustomString4, CustomAmount1, CustomAmount2, CustomBool1, CustomBool2, CustomInteger1, CustomInteger2, CustomDateTime1, CustomDateTime2) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15, $16, $17, $18, $19, $20, $21, $22, $23, $24, $25, $26, $27, $28, $29) RETURNING ItemAccounting.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spItemAccountingMarkPostingDate(itemAccountingIdList BigIntegerTableType[] DEFAULT NULL, isPremiumPosting boolean DEFAULT NULL, INOUT itemsUpdated int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ItemAccounting SET PostPremiumDate = CASE WHEN $2 THEN now() ELSE PostPremiumDate END, PostAccountingDate = CASE WHEN $2 THEN PostAccountingDate ELSE now() END
 WHERE ItemAccounting.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS itemsUpdated = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemAccountingMarkExportDate(itemAccountingIdList BigIntegerTableType[] DEFAULT NULL, INOUT itemsUpdated int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ItemAccounting SET ExportDate = now() WHERE ItemAccounting.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS itemsUpdated = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemAccountingGetCashEquivalents(batchApprovedDate timestamp DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE coalesce(CashEquivalentType, 0) <> 0 AND BatchApprovedDate::date = $1::date ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingGetByTransaction(transactionIdList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE TransactionId IN (SELECT Id FROM unnest($1)) ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingGetTransactionExports(batchApprovedDate timestamp DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE TransactionId IS NOT NULL AND BatchApprovedDate::date = $1::date ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingGetTransactionExportsByBatch(batchId bigint DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE TransactionId IS NOT NULL AND BatchId = $1 ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingGetTransactionExportsByItem(itemId bigint DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE TransactionId IS NOT NULL AND ItemId = $1 ORDER BY Id
$$;

CREATE TYPE spItemAccountingGetPolicyAccountsConcatByItem_Result AS (ItemId bigint, PolicyAccount varchar);
CREATE FUNCTION spItemAccountingGetPolicyAccountsConcatByItem(itemIdList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF spItemAccountingGetPolicyAccountsConcatByItem_Result LANGUAGE sql AS $$
SELECT ItemId, string_agg(PolicyAccount, ',' ORDER BY Id)::varchar FROM ItemAccounting WHERE ItemId IN (SELECT Id FROM unnest($1)) GROUP BY ItemId
$$;

CREATE FUNCTION spItemAccountingDelete(Id bigint DEFAULT NULL, itemId bigint DEFAULT NULL, userId int DEFAULT NULL, INOUT itemsDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM ItemAccounting WHERE ($1 IS NOT NULL AND ItemAccounting.Id = $1) OR ($1 IS NULL AND ItemAccounting.ItemId = $2); GET DIAGNOSTICS itemsDeleted = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemAccountingExport(batchApprovedDate timestamp DEFAULT NULL, isPremiumPosting boolean DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE BatchApprovedDate::date <= $1::date AND CASE WHEN $2 THEN coalesce(PostPremium, false) AND PostPremiumDate IS NULL ELSE coalesce(PostAccounting, false) AND PostAccountingDate IS NULL END ORDER BY Id
$$;

CREATE FUNCTION spItemAccountingRegenerateExport(postAccountingDate timestamp DEFAULT NULL, isPremiumPosting boolean DEFAULT NULL) RETURNS SETOF vItemAccounting LANGUAGE sql AS $$
SELECT * FROM vItemAccounting WHERE CASE WHEN $2 THEN PostPremiumDate::date = $1::date ELSE PostAccountingDate::date = $1::date END ORDER BY Id
$$;

CREATE TYPE spItemNotesGet_Result AS (UserName varchar, Id bigint, ItemId bigint, LastUpdated timestamp, Notes varchar, UserId int);
CREATE FUNCTION spItemNotesGet(itemId bigint DEFAULT NULL) RETURNS SETOF spItemNotesGet_Result LANGUAGE sql AS $$
SELECT u.Name, n.Id, n.ItemId, n.LastUpdated, n.Notes, n.UserId FROM ItemNotes n LEFT JOIN Users u ON u.Id = n.UserId WHERE n.ItemId = $1 ORDER BY n.Id
$$;

CREATE FUNCTION spItemNotesAddOrUpdate(INOUT Id bigint DEFAULT NULL, ItemId bigint DEFAULT NULL, LastUpdated timestamp DEFAULT NULL, Notes varchar DEFAULT NULL, UserId int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ItemNotes SET ItemId = $2, LastUpdated = $3, Notes = $4, UserId = $5 WHERE ItemNotes.Id = $1;
 IF NOT FOUND THEN INSERT INTO ItemNotes (ItemId, LastUpdated, Notes, UserId) VALUES ($2, $3, $4, $5) RETURNING ItemNotes.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spItemNotesDelete(Id bigint DEFAULT NULL, itemId bigint DEFAULT NULL, userId int DEFAULT NULL, INOUT notesDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM ItemNotes WHERE ($1 IS NOT NULL AND ItemNotes.Id = $1) OR ($1 IS NULL AND ItemNotes.ItemId = $2); GET DIAGNOSTICS notesDeleted = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemGet(Id bigint DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem WHERE Id = $1
$$;

CREATE FUNCTION spItemGetList(itemIdList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem WHERE Id IN (SELECT Id FROM unnest($1)) ORDER BY Sequence, Id
$$;

CREATE FUNCTION fnItemLookupId(ItemIdentifier varchar DEFAULT NULL) RETURNS bigint LANGUAGE sql AS $$
SELECT Id FROM Item WHERE ItemIdentifier = $1 ORDER BY Id LIMIT 1
$$;

CREATE FUNCTION spItemGetByStatusAndBatch(Currency int DEFAULT NULL, ICLFormatType int DEFAULT NULL, itemStatusList IntegerTableType[] DEFAULT NULL, batchIdList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem v WHERE v.BatchId IN (SELECT Id FROM unnest($4)) AND (coalesce(cardinality($3), 0) = 0 OR coalesce(v.ItemStatus, 0) IN (SELECT Id FROM unnest($3))) AND ($1 IS NULL OR coalesce(v.Currency, 0) = $1) AND ($2 IS NULL OR EXISTS (SELECT 1 FROM DepositAccount d WHERE d.Id = v.DepositAccountId AND d.IclFormatType = $2)) ORDER BY v.Sequence, v.Id
$$;

CREATE FUNCTION spItemGetByStatusAndDate(StartDate timestamp DEFAULT NULL, EndDate timestamp DEFAULT NULL, Currency int DEFAULT NULL, ICLFormatType int DEFAULT NULL, itemStatusList IntegerTableType[] DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem v WHERE ($1 IS NULL OR v.DateAdded >= $1) AND ($2 IS NULL OR v.DateAdded <= $2) AND (coalesce(cardinality($5), 0) = 0 OR coalesce(v.ItemStatus, 0) IN (SELECT Id FROM unnest($5))) AND ($3 IS NULL OR coalesce(v.Currency, 0) = $3) AND ($4 IS NULL OR EXISTS (SELECT 1 FROM DepositAccount d WHERE d.Id = v.DepositAccountId AND d.IclFormatType = $4)) ORDER BY v.Sequence, v.Id
$$;

CREATE TYPE spItemGetStaleList_Result AS (Id bigint, Sequence bigint);
CREATE FUNCTION spItemGetStaleList(Top int DEFAULT NULL, ThresholdSecs int DEFAULT NULL, ItemStatus int DEFAULT NULL) RETURNS SETOF spItemGetStaleList_Result LANGUAGE sql AS $$
SELECT Id, Sequence FROM Item WHERE ItemStatus = $3 AND DateAdded < now() - make_interval(secs => coalesce($2, 0)) ORDER BY Id LIMIT coalesce($1, 100)
$$;

CREATE FUNCTION spItemGetForReview(BatchId bigint DEFAULT NULL, FileId bigint DEFAULT NULL, TransactionId bigint DEFAULT NULL, ItemStatus int DEFAULT NULL, ItemType int DEFAULT NULL, Currency int DEFAULT NULL, ExcludeRejects boolean DEFAULT NULL, FocusOnImage boolean DEFAULT NULL, FocusOnMicr boolean DEFAULT NULL, FocusOnAmount boolean DEFAULT NULL, FocusOnError boolean DEFAULT NULL, SequenceTo bigint DEFAULT NULL, SequenceFrom bigint DEFAULT NULL, OrderBy int DEFAULT NULL, "asc" boolean DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem v WHERE ($1 IS NULL OR v.BatchId = $1) AND ($2 IS NULL OR v.FileId = $2) AND ($3 IS NULL OR v.TransactionId = $3)
 AND ($4 IS NULL OR v.ItemStatus = $4) AND ($5 IS NULL OR v.ItemType = $5) AND ($6 IS NULL OR coalesce(v.Currency, 0) = $6) AND (NOT coalesce($7, false) OR coalesce(v.ItemStatus, 0) <> 4) AND ($13 IS NULL OR v.Sequence >= $13) AND ($12 IS NULL OR v.Sequence <= $12)
 AND (NOT coalesce($8, false) OR coalesce(v.ImageFocus, 0) <> 0) AND (NOT coalesce($9, false) OR coalesce(v.MicrFocus, 0) <> 0)
 AND (NOT coalesce($10, false) OR coalesce(v.AmountFocus, 0) <> 0) AND (NOT coalesce($11, false) OR coalesce(v.ErrorFocus, 0) <> 0)
 ORDER BY CASE WHEN coalesce($15, true) THEN CASE coalesce($14, 0) WHEN 1 THEN v.Amount WHEN 2 THEN v.CARConf WHEN 3 THEN v.Sequence ELSE v.Sequence END END ASC,
  CASE WHEN NOT coalesce($15, true) THEN CASE coalesce($14, 0) WHEN 1 THEN v.Amount WHEN 2 THEN v.CARConf ELSE v.Sequence END END DESC, v.Id
$$;

CREATE FUNCTION spItemGetForReviewWeb(BatchId bigint DEFAULT NULL, FileId bigint DEFAULT NULL, TransactionId bigint DEFAULT NULL, ItemStatus int DEFAULT NULL, ItemType int DEFAULT NULL, Currency int DEFAULT NULL, FocusOnImage boolean DEFAULT NULL, FocusOnMicr boolean DEFAULT NULL, FocusOnAmount boolean DEFAULT NULL, FocusOnError boolean DEFAULT NULL, OrderBy int DEFAULT NULL, "asc" boolean DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem v WHERE ($1 IS NULL OR v.BatchId = $1) AND ($2 IS NULL OR v.FileId = $2) AND ($3 IS NULL OR v.TransactionId = $3)
 AND ($4 IS NULL OR v.ItemStatus = $4) AND ($5 IS NULL OR v.ItemType = $5) AND ($6 IS NULL OR coalesce(v.Currency, 0) = $6) 
 AND (NOT coalesce($7, false) OR coalesce(v.ImageFocus, 0) <> 0) AND (NOT coalesce($8, false) OR coalesce(v.MicrFocus, 0) <> 0)
 AND (NOT coalesce($9, false) OR coalesce(v.AmountFocus, 0) <> 0) AND (NOT coalesce($10, false) OR coalesce(v.ErrorFocus, 0) <> 0)
 ORDER BY CASE WHEN coalesce($12, true) THEN CASE coalesce($11, 0) WHEN 1 THEN v.Amount WHEN 2 THEN v.CARConf WHEN 3 THEN v.Sequence ELSE v.Sequence END END ASC,
  CASE WHEN NOT coalesce($12, true) THEN CASE coalesce($11, 0) WHEN 1 THEN v.Amount WHEN 2 THEN v.CARConf ELSE v.Sequence END END DESC, v.Id
$$;

CREATE FUNCTION spItemGetByTransactionWeb(TransactionId bigint DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem WHERE TransactionId = $1 ORDER BY Sequence, Id
$$;

CREATE FUNCTION spItemDelete(itemIdList BigIntegerTableType[] DEFAULT NULL, userId int DEFAULT NULL, INOUT itemsDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM InUse WHERE ItemId IN (SELECT x.Id FROM unnest($1) x);
 DELETE FROM ItemAccounting WHERE ItemId IN (SELECT x.Id FROM unnest($1) x);
 DELETE FROM Item WHERE Item.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS itemsDeleted = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemUpdateStatusByFile(FileId bigint DEFAULT NULL, ItemStatus int DEFAULT NULL, INOUT RecordCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ItemStatus = $2 WHERE FileId = $1; GET DIAGNOSTICS RecordCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemDayCount(Day timestamp DEFAULT NULL, INOUT Count int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT count(*)::int INTO Count FROM Item WHERE DateAdded::date = $1::date;
END
$$;

CREATE FUNCTION spItemGetMaxId(StartDate timestamp DEFAULT NULL, INOUT ItemId bigint DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT max(Item.Id) INTO ItemId FROM Item WHERE $1 IS NULL OR DateAdded >= $1;
END
$$;

CREATE FUNCTION spItemUpdateStatus(itemIdList BigIntegerTableType[] DEFAULT NULL, ItemStatus int DEFAULT NULL, ItemStatusReason int DEFAULT NULL, INOUT RecordCount int DEFAULT NULL, FileId bigint DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ItemStatus = $2, ItemStatusReason = coalesce($3, ItemStatusReason), FileId = coalesce($5, FileId)
 WHERE Item.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS RecordCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemUpdateStatusByIdentifier(ItemIdentifier varchar DEFAULT NULL, ItemStatus int DEFAULT NULL, INOUT RecordCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ItemStatus = $2 WHERE ItemIdentifier = $1; GET DIAGNOSTICS RecordCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemUpdateStatusByBatch(toItemStatus int DEFAULT NULL, ItemStatusReason int DEFAULT NULL, excludeItemStatus int DEFAULT NULL, batchId bigint DEFAULT NULL, INOUT RecordCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ItemStatus = $1, ItemStatusReason = coalesce($2, ItemStatusReason)
 WHERE BatchId = $4 AND coalesce(ItemStatus, 0) IS DISTINCT FROM $3; GET DIAGNOSTICS RecordCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemUpdateStatusAndFocus(itemIdList BigIntegerTableType[] DEFAULT NULL, ItemStatus int DEFAULT NULL, ImageFocus int DEFAULT NULL, MicrFocus int DEFAULT NULL, AmountFocus int DEFAULT NULL, ErrorFocus int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ItemStatus = coalesce($2, ItemStatus), ImageFocus = coalesce($3, ImageFocus), MicrFocus = coalesce($4, MicrFocus),
 AmountFocus = coalesce($5, AmountFocus), ErrorFocus = coalesce($6, ErrorFocus) WHERE Item.Id IN (SELECT x.Id FROM unnest($1) x);
END
$$;

CREATE TYPE spItemCounts_Result AS (BatchId bigint, BatchName varchar, ItemCount int);
CREATE FUNCTION spItemCounts(imageFocus int DEFAULT NULL, micrFocus int DEFAULT NULL, amountFocus int DEFAULT NULL, errorFocus int DEFAULT NULL, itemStatus int DEFAULT NULL) RETURNS SETOF spItemCounts_Result LANGUAGE sql AS $$
SELECT i.BatchId, b.Name, count(*)::int FROM Item i JOIN Batch b ON b.Id = i.BatchId WHERE ($5 IS NULL OR i.ItemStatus = $5) AND ($1 IS NULL OR coalesce(i.ImageFocus, 0) & $1 <> 0 OR $1 = 0) AND ($2 IS NULL OR coalesce(i.MicrFocus, 0) & $2 <> 0 OR $2 = 0) AND ($3 IS NULL OR coalesce(i.AmountFocus, 0) & $3 <> 0 OR $3 = 0) AND ($4 IS NULL OR coalesce(i.ErrorFocus, 0) & $4 <> 0 OR $4 = 0) GROUP BY i.BatchId, b.Name ORDER BY i.BatchId
$$;

CREATE TYPE spItemGetImageInfoByBatch_Result AS (ItemId bigint, BatchId bigint, TransactionId bigint, FrontImagePath varchar, FrontImageIndex int, RearImagePath varchar, RearImageIndex int, ItemType int, ItemStatus int, InputFrontImagePath varchar, InputRearImagePath varchar, BatchName varchar, ApprovedDate timestamp, TransactionName varchar, FrontImageExtractPath varchar, RearImageExtractPath varchar, SectionId bigint, ItemStatusReason int);
CREATE FUNCTION spItemGetImageInfoByBatch(batchApprovedDate timestamp DEFAULT NULL) RETURNS SETOF spItemGetImageInfoByBatch_Result LANGUAGE sql AS $$
SELECT i.Id, i.BatchId, i.TransactionId, i.FrontImagePath, i.FrontImageIndex, i.RearImagePath, i.RearImageIndex, i.ItemType, i.ItemStatus, i.InputFrontImagePath, i.InputRearImagePath, b.Name, b.ApprovedDate, t.Name, i.FrontImageExtractPath, i.RearImageExtractPath, i.SectionId, i.ItemStatusReason FROM Item i JOIN Batch b ON b.Id = i.BatchId LEFT JOIN Transaction t ON t.Id = i.TransactionId WHERE b.ApprovedDate::date = $1::date ORDER BY i.BatchId, i.Sequence, i.Id
$$;

CREATE FUNCTION spItemGetByTransaction(transactionId bigint DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem WHERE TransactionId = $1 ORDER BY Sequence, Id
$$;

CREATE FUNCTION spItemResetOriginalTransactionIds(BatchId bigint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET TransactionId = NULL WHERE BatchId = $1;
END
$$;

CREATE FUNCTION spItemCountByBatch(BatchId bigint DEFAULT NULL, INOUT Count int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT count(*)::int INTO Count FROM Item WHERE BatchId = $1;
END
$$;

CREATE FUNCTION spItemGetContext(Id bigint DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT * FROM vItem WHERE Id = $1
$$;

CREATE TYPE spItemAdd_Result AS (Id bigint);
CREATE FUNCTION spItemAdd(itemList ItemTableType[] DEFAULT NULL) RETURNS SETOF spItemAdd_Result LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 RETURN QUERY WITH n AS (SELECT * FROM unnest($1) WITH ORDINALITY AS x(Id, BatchId, SectionId, ItemDate, ItemDateConf, DateAdded, Sequence, FrontImagePath, FrontImageIndex, RearImagePath, RearImageIndex, MicrLine, ScannerMicrLine, AmpLibMicrLineConf, AmpLibMicrOk, AmpLibImagesOk, AmpLibImagesTooDark, AmpLibImagesTooLight, AmpLibImagesNotSize, AmpLibImageRearMissing, AmpLibImageFrontMissing, Amount, RoutingNumber, Account, CheckNumber, AuxOnUs, OnUs, Epc, ItemType, ItemStatus, ItemStatusReason, ReviewDateTime, Branch, VerifyMicrLine, VerifyMicrLineConf, CAR, CARConf, LAR, LARConf, Serial, SerialConf, SignatureExists, SignatureExistsConf, PayeeName, PayeeNameConf, PayorName, PayorNameConf, ReviewUserId, LastAccessUserId, ImageFocus, MicrFocus, AmountFocus, ErrorFocus, DuplicateId, PayeeAccount, CouponItemId, InputFrontImagePath, InputRearImagePath, DepositAccountId, CustomReference, ItemIdentifier, TransactionId, CashEquivalentType, IsForeign, IsSendBack, FrontImageExtractPath, RearImageExtractPath, FileId, Currency, Transcode, CustomString1, CustomString2, CustomString3, CustomString4, CustomAmount1, CustomAmount2, CustomBool1, CustomBool2, CustomInteger1, CustomInteger2, CustomDateTime1, CustomDateTime2, ord)),
 ins AS (INSERT INTO Item (BatchId, SectionId, ItemDate, ItemDateConf, DateAdded, Sequence, FrontImagePath, FrontImageIndex, RearImagePath, RearImageIndex, MicrLine, ScannerMicrLine, AmpLibMicrLineConf, AmpLibMicrOk, AmpLibImagesOk, AmpLibImagesTooDark, AmpLibImagesTooLight, AmpLibImagesNotSize, AmpLibImageRearMissing, AmpLibImageFrontMissing, Amount, RoutingNumber, Account, CheckNumber, AuxOnUs, OnUs, Epc, ItemType, ItemStatus, ItemStatusReason, ReviewDateTime, Branch, VerifyMicrLine, VerifyMicrLineConf, CAR, CARConf, LAR, LARConf, Serial, SerialConf, SignatureExists, SignatureExistsConf, PayeeName, PayeeNameConf, PayorName, PayorNameConf, ReviewUserId, LastAccessUserId, ImageFocus, MicrFocus, AmountFocus, ErrorFocus, DuplicateId, PayeeAccount, CouponItemId, InputFrontImagePath, InputRearImagePath, DepositAccountId, CustomReference, ItemIdentifier, TransactionId, CashEquivalentType, IsForeign, IsSendBack, FrontImageExtractPath, RearImageExtractPath, FileId, Currency, Transcode, CustomString1, CustomString2, CustomString3, CustomString4, CustomAmount1, CustomAmount2, CustomBool1, CustomBool2, CustomInteger1, CustomInteger2, CustomDateTime1, CustomDateTime2) SELECT n.BatchId, n.SectionId, n.ItemDate, n.ItemDateConf, n.DateAdded, n.Sequence, n.FrontImagePath, n.FrontImageIndex, n.RearImagePath, n.RearImageIndex, n.MicrLine, n.ScannerMicrLine, n.AmpLibMicrLineConf, n.AmpLibMicrOk, n.AmpLibImagesOk, n.AmpLibImagesTooDark, n.AmpLibImagesTooLight, n.AmpLibImagesNotSize, n.AmpLibImageRearMissing, n.AmpLibImageFrontMissing, n.Amount, n.RoutingNumber, n.Account, n.CheckNumber, n.AuxOnUs, n.OnUs, n.Epc, n.ItemType, n.ItemStatus, n.ItemStatusReason, n.ReviewDateTime, n.Branch, n.VerifyMicrLine, n.VerifyMicrLineConf, n.CAR, n.CARConf, n.LAR, n.LARConf, n.Serial, n.SerialConf, n.SignatureExists, n.SignatureExistsConf, n.PayeeName, n.PayeeNameConf, n.PayorName, n.PayorNameConf, n.ReviewUserId, n.LastAccessUserId, n.ImageFocus, n.MicrFocus, n.AmountFocus, n.ErrorFocus, n.DuplicateId, n.PayeeAccount, n.CouponItemId, n.InputFrontImagePath, n.InputRearImagePath, n.DepositAccountId, n.CustomReference, n.ItemIdentifier, n.TransactionId, n.CashEquivalentType, n.IsForeign, n.IsSendBack, n.FrontImageExtractPath, n.RearImageExtractPath, n.FileId, n.Currency, n.Transcode, n.CustomString1, n.CustomString2, n.CustomString3, n.CustomString4, n.CustomAmount1, n.CustomAmount2, n.CustomBool1, n.CustomBool2, n.CustomInteger1, n.CustomInteger2, n.CustomDateTime1, n.CustomDateTime2 FROM n ORDER BY n.ord RETURNING Item.Id)
 SELECT ins.Id FROM ins ORDER BY ins.Id;
END
$$;

CREATE FUNCTION spItemUpdate(itemList ItemTableType[] DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET BatchId = n.BatchId, SectionId = n.SectionId, ItemDate = n.ItemDate, ItemDateConf = n.ItemDateConf, DateAdded = n.DateAdded, Sequence = n.Sequence, FrontImagePath = n.FrontImagePath, FrontImageIndex = n.FrontImageIndex, RearImagePath = n.RearImagePath, RearImageIndex = n.RearImageIndex, MicrLine = n.MicrLine, ScannerMicrLine = n.ScannerMicrLine, AmpLibMicrLineConf = n.AmpLibMicrLineConf, AmpLibMicrOk = n.AmpLibMicrOk, AmpLibImagesOk = n.AmpLibImagesOk, AmpLibImagesTooDark = n.AmpLibImagesTooDark, AmpLibImagesTooLight = n.AmpLibImagesTooLight, AmpLibImagesNotSize = n.AmpLibImagesNotSize, AmpLibImageRearMissing = n.AmpLibImageRearMissing, AmpLibImageFrontMissing = n.AmpLibImageFrontMissing, Amount = n.Amount, RoutingNumber = n.RoutingNumber, Account = n.Account, CheckNumber = n.CheckNumber, AuxOnUs = n.AuxOnUs, OnUs = n.OnUs, Epc = n.Epc, ItemType = n.ItemType, ItemStatus = n.ItemStatus, ItemStatusReason = n.ItemStatusReason, ReviewDateTime = n.ReviewDateTime, Branch = n.Branch, VerifyMicrLine = n.VerifyMicrLine, VerifyMicrLineConf = n.VerifyMicrLineConf, CAR = n.CAR, CARConf = n.CARConf, LAR = n.LAR, LARConf = n.LARConf, Serial = n.Serial, SerialConf = n.SerialConf, SignatureExists = n.SignatureExists, SignatureExistsConf = n.SignatureExistsConf, PayeeName = n.PayeeName, PayeeNameConf = n.PayeeNameConf, PayorName = n.PayorName, PayorNameConf = n.PayorNameConf, ReviewUserId = n.ReviewUserId, LastAccessUserId = n.LastAccessUserId, ImageFocus = n.ImageFocus, MicrFocus = n.MicrFocus, AmountFocus = n.AmountFocus, ErrorFocus = n.ErrorFocus, DuplicateId = n.DuplicateId, PayeeAccount = n.PayeeAccount, CouponItemId = n.CouponItemId, InputFrontImagePath = n.InputFrontImagePath, InputRearImagePath = n.InputRearImagePath, DepositAccountId = n.DepositAccountId, CustomReference = n.CustomReference, ItemIdentifier = n.ItemIdentifier, TransactionId = n.TransactionId, CashEquivalentType = n.CashEquivalentType, IsForeign = n.IsForeign, IsSendBack = n.IsSendBack, FrontImageExtractPath = n.FrontImageExtractPath, RearImageExtractPath = n.RearImageExtractPath, FileId = n.FileId, Currency = n.Currency, Transcode = n.Transcode, CustomString1 = n.CustomString1, CustomString2 = n.CustomString2, CustomString3 = n.CustomString3, CustomString4 = n.CustomString4, CustomAmount1 = n.CustomAmount1, CustomAmount2 = n.CustomAmount2, CustomBool1 = n.CustomBool1, CustomBool2 = n.CustomBool2, CustomInteger1 = n.CustomInteger1, CustomInteger2 = n.CustomInteger2, CustomDateTime1 = n.CustomDateTime1, CustomDateTime2 = n.CustomDateTime2 FROM unnest($1) n WHERE Item.Id = n.Id;
 GET DIAGNOSTICS rows_affected = ROW_COUNT;
END
$$;

CREATE TYPE spItemGetDuplicates_Result AS (duplicateItemId bigint, itemId bigint);
CREATE FUNCTION spItemGetDuplicates(itemList ItemTableType[] DEFAULT NULL) RETURNS SETOF spItemGetDuplicates_Result LANGUAGE sql AS $$
SELECT d.Id, n.Id FROM unnest($1) n JOIN Item d ON d.Id <> coalesce(n.Id, 0) AND d.RoutingNumber = n.RoutingNumber AND d.Account = n.Account AND d.CheckNumber = n.CheckNumber AND d.Amount = n.Amount AND coalesce(d.ItemStatus, 0) <> 4 ORDER BY n.Id, d.Id
$$;

CREATE FUNCTION spItemGetByCheckNumberAndAmount(itemList ItemTableType[] DEFAULT NULL, useAmount boolean DEFAULT NULL) RETURNS SETOF vItem LANGUAGE sql AS $$
SELECT DISTINCT v.* FROM vItem v JOIN unnest($1) n ON v.CheckNumber = n.CheckNumber AND (NOT coalesce($2, false) OR v.Amount = n.Amount) AND v.Id <> coalesce(n.Id, 0)
$$;

CREATE FUNCTION spItemUpdateUsers(itemIdList BigIntegerTableType[] DEFAULT NULL, reviewUserId int DEFAULT NULL, lastAccessUserId int DEFAULT NULL, reviewDateTime timestamp DEFAULT NULL, INOUT RecordCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET ReviewUserId = coalesce($2, ReviewUserId), LastAccessUserId = coalesce($3, LastAccessUserId), ReviewDateTime = coalesce($4, ReviewDateTime)
 WHERE Item.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS RecordCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spItemGetStatus(Id bigint DEFAULT NULL, INOUT itemStatus int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT Item.ItemStatus INTO itemStatus FROM Item WHERE Item.Id = $1;
END
$$;

CREATE FUNCTION spLogAdd(UserId int DEFAULT NULL, ItemId bigint DEFAULT NULL, BatchId bigint DEFAULT NULL, FileId bigint DEFAULT NULL, LogType int DEFAULT NULL, Subject varchar DEFAULT NULL, Message varchar DEFAULT NULL, AuditType int DEFAULT NULL, AuditBefore varchar DEFAULT NULL, AuditAfter varchar DEFAULT NULL, IncludeInAuditCount boolean DEFAULT NULL, Computer varchar DEFAULT NULL, Source varchar DEFAULT NULL, Benchmark varchar DEFAULT NULL, TechyInfo varchar DEFAULT NULL, INOUT Id bigint DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 INSERT INTO Log (LogDateTime, UserId, ItemId, BatchId, FileId, LogType, Subject, Message, AuditType, AuditBefore, AuditAfter, IncludeInAuditCount, Computer, Source, Benchmark, TechyInfo)
 VALUES (now(), $1, $2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $15) RETURNING Log.Id INTO Id;
END
$$;

CREATE FUNCTION spLogDelete(OldDate timestamp DEFAULT NULL, OUT rows_affected int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM Log WHERE LogDateTime < $1; GET DIAGNOSTICS rows_affected = ROW_COUNT;
END
$$;

CREATE FUNCTION spLogCountForIsIdle(Seconds int DEFAULT NULL, INOUT LogCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 SELECT count(*)::int INTO LogCount FROM Log WHERE LogDateTime > now() - make_interval(secs => $1) AND AuditType >= 100;
END
$$;

CREATE FUNCTION spLogGet(StartRow int DEFAULT NULL, PageSize int DEFAULT NULL, StartDate timestamp DEFAULT NULL, EndDate timestamp DEFAULT NULL, Sequence bigint DEFAULT NULL, BatchName varchar DEFAULT NULL, MessagePiece varchar DEFAULT NULL, INOUT RowCount int DEFAULT NULL, LogTypeList IntegerTableType[] DEFAULT NULL, AuditTypeList IntegerTableType[] DEFAULT NULL, OUT rows refcursor) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 OPEN rows FOR WITH m AS (SELECT l.*, b.Name AS BatchName, u.Name AS UserName, i.Sequence FROM Log l LEFT JOIN Batch b ON b.Id = l.BatchId LEFT JOIN Users u ON u.Id = l.UserId LEFT JOIN Item i ON i.Id = l.ItemId
  WHERE ($3 IS NULL OR l.LogDateTime >= $3) AND ($4 IS NULL OR l.LogDateTime <= $4) AND ($5 IS NULL OR i.Sequence = $5)
   AND (coalesce($6, '') = '' OR b.Name = $6) AND (coalesce($7, '') = '' OR l.Message ILIKE '%' || $7 || '%')
   AND (coalesce(cardinality($9), 0) = 0 OR l.LogType IN (SELECT Id FROM unnest($9)))
   AND (coalesce(cardinality($10), 0) = 0 OR l.AuditType IN (SELECT Id FROM unnest($10)))),
 n AS (SELECT m.*, row_number() OVER (ORDER BY m.LogDateTime DESC, m.Id DESC) AS RowNumber, count(*) OVER ()::int AS Total FROM m)
 SELECT Message, Subject, LogDateTime, LogType, AuditType, BatchId, ItemId, FileId, Benchmark, TechyInfo, Computer, Source, AuditBefore, AuditAfter, BatchName, UserName, RowNumber, Sequence
 FROM n WHERE RowNumber >= coalesce($1, 1) AND (coalesce($2, 0) <= 0 OR RowNumber < coalesce($1, 1) + $2) ORDER BY RowNumber;
 SELECT count(*)::int INTO RowCount FROM Log l LEFT JOIN Batch b ON b.Id = l.BatchId LEFT JOIN Item i ON i.Id = l.ItemId
  WHERE ($3 IS NULL OR l.LogDateTime >= $3) AND ($4 IS NULL OR l.LogDateTime <= $4) AND ($5 IS NULL OR i.Sequence = $5)
   AND (coalesce($6, '') = '' OR b.Name = $6) AND (coalesce($7, '') = '' OR l.Message ILIKE '%' || $7 || '%')
   AND (coalesce(cardinality($9), 0) = 0 OR l.LogType IN (SELECT Id FROM unnest($9)))
   AND (coalesce(cardinality($10), 0) = 0 OR l.AuditType IN (SELECT Id FROM unnest($10)));
END
$$;

CREATE FUNCTION spSectionGet(Id int DEFAULT NULL, Code varchar DEFAULT NULL, IsEnabled boolean DEFAULT NULL) RETURNS SETOF Section LANGUAGE sql AS $$
SELECT * FROM Section WHERE ($1 IS NULL OR Id = $1) AND ($2 IS NULL OR Code = $2) AND ($3 IS NULL OR IsEnabled = $3) ORDER BY Id
$$;

CREATE FUNCTION spSectionAddOrUpdate(INOUT Id int DEFAULT NULL, Code varchar DEFAULT NULL, Name varchar DEFAULT NULL, IsPrivate boolean DEFAULT NULL, IsDefault boolean DEFAULT NULL, IsEnabled boolean DEFAULT NULL, UserGroup varchar DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Section SET Code = $2, Name = $3, IsPrivate = $4, IsDefault = $5, IsEnabled = $6, UserGroup = $7 WHERE Section.Id = $1;
 IF NOT FOUND THEN INSERT INTO Section (Code, Name, IsPrivate, IsDefault, IsEnabled, UserGroup) VALUES ($2, $3, $4, $5, $6, $7) RETURNING Section.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spServerStateGet() RETURNS SETOF ServerState LANGUAGE sql AS $$
SELECT * FROM ServerState LIMIT 1
$$;

CREATE FUNCTION spServerStateUpdate(ActiveServer varchar DEFAULT NULL, IsBusy boolean DEFAULT NULL, Servers varchar DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE ServerState SET ActiveServer = $1, Heartbeat = now(), IsBusy = $2, Servers = $3;
 IF NOT FOUND THEN INSERT INTO ServerState VALUES ($1, now(), $2, $3); END IF;
END
$$;

CREATE FUNCTION spSystemSettingsGet(Id int DEFAULT NULL) RETURNS SETOF SystemSettings LANGUAGE sql AS $$
SELECT * FROM SystemSettings WHERE $1 IS NULL OR Id = $1 ORDER BY Id
$$;

CREATE FUNCTION spSystemSettingsAddOrUpdate(INOUT Id int DEFAULT NULL, Name varchar DEFAULT NULL, Type int DEFAULT NULL, Value varchar DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE SystemSettings SET Name = $2, Type = $3, Value = $4 WHERE SystemSettings.Id = $1;
 IF NOT FOUND THEN INSERT INTO SystemSettings (Name, Type, Value) VALUES ($2, $3, $4) RETURNING SystemSettings.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spSystemSettingsDelete(Id bigint DEFAULT NULL, INOUT deletedCount int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM SystemSettings WHERE SystemSettings.Id = $1; GET DIAGNOSTICS deletedCount = ROW_COUNT;
END
$$;

CREATE FUNCTION spTaskSend(useServiceBroker boolean DEFAULT NULL, nQueue int DEFAULT NULL, MessageXML xml DEFAULT NULL, OUT return_value int) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 IF $1 THEN return_value := 1; RETURN; END IF;
 INSERT INTO TaskQueue (Queue, MessageXML) VALUES ($2, $3); return_value := 0;
END
$$;

CREATE FUNCTION spTaskReceive(nQueue int DEFAULT NULL, useServiceBroker boolean DEFAULT NULL, INOUT MessageXML xml DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 MessageXML := NULL;
 DELETE FROM TaskQueue WHERE Id = (SELECT q.Id FROM TaskQueue q WHERE q.Queue = $1 ORDER BY q.Id LIMIT 1 FOR UPDATE SKIP LOCKED) RETURNING TaskQueue.MessageXML INTO MessageXML;
END
$$;

CREATE FUNCTION fnIsServiceBrokerEnabled() RETURNS boolean LANGUAGE sql AS $$
SELECT false
$$;

CREATE TYPE spTransactionNotesGet_Result AS (UserName varchar, Id bigint, TransactionId bigint, LastUpdated timestamp, Notes varchar, UserId int);
CREATE FUNCTION spTransactionNotesGet(TransactionId bigint DEFAULT NULL) RETURNS SETOF spTransactionNotesGet_Result LANGUAGE sql AS $$
SELECT u.Name, n.Id, n.TransactionId, n.LastUpdated, n.Notes, n.UserId FROM TransactionNotes n LEFT JOIN Users u ON u.Id = n.UserId WHERE n.TransactionId = $1 ORDER BY n.Id
$$;

CREATE FUNCTION spTransactionNotesAddOrUpdate(INOUT Id bigint DEFAULT NULL, TransactionId bigint DEFAULT NULL, LastUpdated timestamp DEFAULT NULL, Notes varchar DEFAULT NULL, Userid int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE TransactionNotes SET TransactionId = $2, LastUpdated = $3, Notes = $4, Userid = $5 WHERE TransactionNotes.Id = $1;
 IF NOT FOUND THEN INSERT INTO TransactionNotes (TransactionId, LastUpdated, Notes, Userid) VALUES ($2, $3, $4, $5) RETURNING TransactionNotes.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spTransactionNotesDelete(Id bigint DEFAULT NULL, TransactionId bigint DEFAULT NULL, UserId int DEFAULT NULL, INOUT notesDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM TransactionNotes WHERE ($1 IS NOT NULL AND TransactionNotes.Id = $1) OR ($1 IS NULL AND TransactionNotes.TransactionId = $2); GET DIAGNOSTICS notesDeleted = ROW_COUNT;
END
$$;

CREATE FUNCTION spTransactionGetById(idList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF Transaction LANGUAGE sql AS $$
SELECT * FROM Transaction WHERE Id IN (SELECT Id FROM unnest($1)) ORDER BY SortOrder, Id
$$;

CREATE TYPE spTransactionGetByCriteria_Result AS (Name varchar, Id bigint, BatchId bigint, SectionId bigint, Filename varchar, Status int, SortOrder int, CheckItemAmount numeric, CheckItemCount int, ItemCount int, NotesPreview varchar, TotalRows int);
CREATE FUNCTION spTransactionGetByCriteria(BatchId bigint DEFAULT NULL, TransactionName varchar DEFAULT NULL, Status int DEFAULT NULL, StartRow int DEFAULT NULL, MaxRows int DEFAULT NULL) RETURNS SETOF spTransactionGetByCriteria_Result LANGUAGE sql AS $$
WITH t AS (SELECT t.*, count(*) OVER ()::int AS TotalRows, row_number() OVER (ORDER BY t.SortOrder, t.Id) AS rn FROM Transaction t
  WHERE ($1 IS NULL OR t.BatchId = $1) AND (coalesce($2, '') = '' OR t.Name ILIKE '%' || $2 || '%') AND ($3 IS NULL OR coalesce(t.Status, 0) & $3 <> 0 OR $3 = coalesce(t.Status, 0)))
 SELECT t.Name, t.Id, t.BatchId, t.SectionId, t.Filename, t.Status, t.SortOrder,
  (SELECT coalesce(sum(i.Amount), 0) FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.ItemType, 0) = 0),
  (SELECT count(*)::int FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.ItemType, 0) = 0),
  (SELECT count(*)::int FROM Item i WHERE i.TransactionId = t.Id),
  (SELECT left(n.Notes, 50)::varchar FROM TransactionNotes n WHERE n.TransactionId = t.Id ORDER BY n.Id DESC LIMIT 1), t.TotalRows
 FROM t WHERE t.rn >= coalesce($4, 1) AND (coalesce($5, 0) <= 0 OR t.rn < coalesce($4, 1) + $5) ORDER BY t.rn
$$;

CREATE FUNCTION spTransactionGetByBatch(batchIdList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF Transaction LANGUAGE sql AS $$
SELECT * FROM Transaction WHERE BatchId IN (SELECT Id FROM unnest($1)) ORDER BY BatchId, SortOrder, Id
$$;

CREATE FUNCTION spTransactionGetByFilename(filename varchar DEFAULT NULL) RETURNS SETOF Transaction LANGUAGE sql AS $$
SELECT * FROM Transaction WHERE Filename = $1 ORDER BY Id
$$;

CREATE FUNCTION spTransactionAddOrUpdate(INOUT Id bigint DEFAULT NULL, BatchId bigint DEFAULT NULL, SectionId bigint DEFAULT NULL, Name varchar DEFAULT NULL, Filename varchar DEFAULT NULL, Status int DEFAULT NULL, INOUT SortOrder int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Transaction SET BatchId = $2, SectionId = $3, Name = $4, Filename = $5, Status = $6, SortOrder = coalesce($7, Transaction.SortOrder) WHERE Transaction.Id = $1 RETURNING Transaction.SortOrder INTO SortOrder;
 IF NOT FOUND THEN
  INSERT INTO Transaction (BatchId, SectionId, Name, Filename, Status, SortOrder)
  VALUES ($2, $3, $4, $5, $6, coalesce($7, (SELECT coalesce(max(t.SortOrder), 0) + 1 FROM Transaction t WHERE t.BatchId IS NOT DISTINCT FROM $2)))
  RETURNING Transaction.Id, Transaction.SortOrder INTO Id, SortOrder;
 END IF;
END
$$;

CREATE FUNCTION spTransactionDelete(transactionList BigIntegerTableType[] DEFAULT NULL, auditType int DEFAULT NULL, userId int DEFAULT NULL, INOUT transactionsDeleted int DEFAULT NULL, INOUT itemsDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Item SET TransactionId = NULL WHERE TransactionId IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS itemsDeleted = ROW_COUNT;
 DELETE FROM Transaction WHERE Transaction.Id IN (SELECT x.Id FROM unnest($1) x); GET DIAGNOSTICS transactionsDeleted = ROW_COUNT;
END
$$;

CREATE TYPE spTransactionCalc_Result AS (Id bigint, ItemCount int, ItemAmount numeric, CheckItemCount int, CheckItemAmount numeric, CouponCount int, CouponAmount numeric, NonCheckCount int, EnvelopeCount int);
CREATE FUNCTION spTransactionCalc(idList BigIntegerTableType[] DEFAULT NULL) RETURNS SETOF spTransactionCalc_Result LANGUAGE sql AS $$
SELECT t.Id, count(i.Id)::int, coalesce(sum(i.Amount), 0), count(i.Id) FILTER (WHERE coalesce(i.ItemType, 0) = 0)::int, coalesce(sum(i.Amount) FILTER (WHERE coalesce(i.ItemType, 0) = 0), 0),
  count(i.Id) FILTER (WHERE i.ItemType = 1)::int, coalesce(sum(i.Amount) FILTER (WHERE i.ItemType = 1), 0), count(i.Id) FILTER (WHERE i.ItemType = 2)::int, count(i.Id) FILTER (WHERE i.ItemType = 3)::int
 FROM Transaction t LEFT JOIN Item i ON i.TransactionId = t.Id WHERE t.Id IN (SELECT Id FROM unnest($1)) GROUP BY t.Id ORDER BY t.Id
$$;

CREATE FUNCTION spTransactionUpdateStatusByBatch(batchId bigint DEFAULT NULL, status int DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Transaction SET Status = $2 WHERE BatchId = $1;
END
$$;

CREATE FUNCTION spTransactionCalcStatus(transactionId bigint DEFAULT NULL) RETURNS void LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Transaction t SET Status = (CASE WHEN NOT EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.ItemType, 0) = 0) THEN 1 ELSE 0 END)
  | (CASE WHEN EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.ImageFocus, 0) > 0) THEN 2 ELSE 0 END)
  | (CASE WHEN EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.MicrFocus, 0) > 0) THEN 4 ELSE 0 END)
  | (CASE WHEN EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.AmountFocus, 0) > 0) THEN 8 ELSE 0 END)
  | (CASE WHEN EXISTS (SELECT 1 FROM Item i WHERE i.TransactionId = t.Id AND coalesce(i.ErrorFocus, 0) > 0) THEN 16 ELSE 0 END)
 WHERE t.Id = $1;
END
$$;

CREATE FUNCTION spUserGetByName(name varchar DEFAULT NULL, updateLoginDate boolean DEFAULT NULL) RETURNS SETOF Users LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 IF $2 THEN UPDATE Users SET DateLastLogin = now() WHERE lower(Name) = lower($1); END IF;
 RETURN QUERY SELECT * FROM Users WHERE lower(Users.Name) = lower($1);
END
$$;

CREATE FUNCTION spUserGetById(Id int DEFAULT NULL, updateLoginDate boolean DEFAULT NULL) RETURNS SETOF Users LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 IF $2 THEN UPDATE Users SET DateLastLogin = now() WHERE Users.Id = $1; END IF;
 RETURN QUERY SELECT * FROM Users WHERE Users.Id = $1;
END
$$;

CREATE FUNCTION spUserAddOrUpdate(INOUT Id int DEFAULT NULL, Name varchar DEFAULT NULL, InstanceId int DEFAULT NULL, DateCreated timestamp DEFAULT NULL, DateLastLogin timestamp DEFAULT NULL, ScannerAddress varchar DEFAULT NULL, AllowAccess boolean DEFAULT NULL, IsStandard boolean DEFAULT NULL, IsSupervisor boolean DEFAULT NULL, IsAdmin boolean DEFAULT NULL, IsReadOnly boolean DEFAULT NULL, IsBatchApprover boolean DEFAULT NULL, BrowseBatchFilters varchar DEFAULT NULL, AdditionalGroups varchar DEFAULT NULL, ForceNullSectionId boolean DEFAULT NULL, SectionId bigint DEFAULT NULL, CashLetterFormatId int DEFAULT NULL, SectionAccess int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 UPDATE Users SET Name = $2, InstanceId = $3, DateCreated = $4, DateLastLogin = $5, ScannerAddress = $6, AllowAccess = $7, IsStandard = $8, IsSupervisor = $9, IsAdmin = $10, IsReadOnly = $11, IsBatchApprover = $12, BrowseBatchFilters = $13, AdditionalGroups = $14, SectionId = CASE WHEN $15 THEN NULL ELSE $16 END, CashLetterFormatId = $17, SectionAccess = $18 WHERE Users.Id = $1;
 IF NOT FOUND THEN INSERT INTO Users (Name, InstanceId, DateCreated, DateLastLogin, ScannerAddress, AllowAccess, IsStandard, IsSupervisor, IsAdmin, IsReadOnly, IsBatchApprover, BrowseBatchFilters, AdditionalGroups, SectionId, CashLetterFormatId, SectionAccess) VALUES ($2, $3, $4, $5, $6, $7, $8, $9, $10, $11, $12, $13, $14, $16, $17, $18) RETURNING Users.Id INTO Id; END IF;
END
$$;

CREATE FUNCTION spUserGet() RETURNS SETOF Users LANGUAGE sql AS $$
SELECT * FROM Users ORDER BY Id
$$;

CREATE FUNCTION spUserDelete(Id bigint DEFAULT NULL, userId int DEFAULT NULL, INOUT usersDeleted int DEFAULT NULL) LANGUAGE plpgsql AS $$
#variable_conflict use_column
BEGIN
 DELETE FROM Users WHERE Users.Id = $1; GET DIAGNOSTICS usersDeleted = ROW_COUNT;
END
$$;
