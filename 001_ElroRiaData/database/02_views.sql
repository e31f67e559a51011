-- ElroRia database: the shared select lists the procedures return (column names as the mappers read them).
SET search_path = dbo, public;

-- One item row with everything ItemRepository's mapper may read.
CREATE VIEW vItem AS
SELECT i.*, t.Name AS TransactionName, da.Account AS DepositAccount, c.CustomerIdentifier,
       ct.Name AS CheckTypeName, iu.UserId AS InUseUserId, iuu.Name AS InUseUserName, ru.Name AS ReviewUserName,
       lu.Name AS LastAccessUserName, d.Sequence AS DuplicateSequence, b.Name AS BatchName, b.DateCreated AS BatchCreateDate,
       b.ApprovedDate AS BatchApprovedDate, bau.Name AS BatchApprovedUser, b.Status AS BatchStatus, s.Code AS SectionCode,
       f.Name AS Filename, f.DateCreated AS FileDateCreated,
       (SELECT string_agg(a.PolicyAccount, ',') FROM ItemAccounting a WHERE a.ItemId = i.Id) AS PolicyAccount
FROM Item i
LEFT JOIN Transaction t ON t.Id = i.TransactionId
LEFT JOIN DepositAccount da ON da.Id = i.DepositAccountId
LEFT JOIN Customer c ON c.Id = da.CustomerId
LEFT JOIN LATERAL (SELECT x.CheckTypeId FROM ItemAccounting x WHERE x.ItemId = i.Id ORDER BY x.Id LIMIT 1) ia ON true
LEFT JOIN CheckTypes ct ON ct.Id = ia.CheckTypeId
LEFT JOIN InUse iu ON iu.ItemId = i.Id
LEFT JOIN Users iuu ON iuu.Id = iu.UserId
LEFT JOIN Users ru ON ru.Id = i.ReviewUserId
LEFT JOIN Users lu ON lu.Id = i.LastAccessUserId
LEFT JOIN Item d ON d.Id = i.DuplicateId
LEFT JOIN Batch b ON b.Id = i.BatchId
LEFT JOIN Users bau ON bau.Id = b.ApprovedByUserId
LEFT JOIN Section s ON s.Id = i.SectionId
LEFT JOIN File f ON f.Id = i.FileId;

CREATE VIEW vBatch AS
SELECT b.*, cu.Name AS CreatedByUserName, au.Name AS ApprovedByUserName, ru.Name AS ReservedByUserName, lu.Name AS LastUserName
FROM Batch b
LEFT JOIN Users cu ON cu.Id = b.CreatedByUserId
LEFT JOIN Users au ON au.Id = b.ApprovedByUserId
LEFT JOIN Users ru ON ru.Id = b.ReservedByUserId
LEFT JOIN Users lu ON lu.Id = b.LastUserId;

CREATE VIEW vItemAccounting AS
SELECT a.*, b.Name, i.ReviewUserId, i.CashEquivalentType, i.IsForeign, i.TransactionId, ct.Name AS CheckTypeName,
       ct.GeneralLedgerAccount, ct.IsAgent, b.ApprovedDate AS BatchApprovedDate, i.BatchId
FROM ItemAccounting a
JOIN Item i ON i.Id = a.ItemId
LEFT JOIN Batch b ON b.Id = i.BatchId
LEFT JOIN CheckTypes ct ON ct.Id = a.CheckTypeId;
