namespace MelsaRia.X9SQL.ICL
{
	/// <summary>
	/// Position of each entry of X937Record25's field table (m_arFields), in table order.
	/// </summary>
	public enum ELoadItemFieldOrdinal
	{
		BundleID,
		RecordType,
		AuxOnUs,
		EPC,
		RoutingNum,
		CheckDigit,
		OnUs,
		ItemAmtFromMicr,
		SeqNum,
		DocTypeIndicator,
		ReturnAccepsIndicator,
		MICRValidIndicator,
		BOFDIndicator,
		RecAddendumCount,
		CorrectionIndicator,
		ArchiveTypeIndicator,
		OnUsField1,
		OnUsField2,
		OnUsField3,
		OnUsField4,
		OnUsField5,
		OnUsField6,
		IngestedAsDuplicate,
		IsMicrDuplicate,
		IsImageDuplicate,
		IXRoutingNum,
		IXOnUs,
		IXAuxOnUs,
		AccountNum,
		CheckNum,
		IXAccountNum,
		IXCheckNum,
		FrontImageDataIndex,
		FrontImageDataLength,
		RearImageDataIndex,
		RearImageDataLength,
		PickListRef,
		UserID,
		ItemCatID,
		ItemChannelID,
		ImageFileID,
		ItemStatus,
		IngestedItemStatus
	}

	/// <summary>
	/// Position of each entry of X937Record25's misc-parameter table (m_arMiscParams).
	/// </summary>
	public enum EParamNames
	{
		ParamCheckForDuplicateItems,
		ParamIgnoreAuxIfNull,
		ParamDuplicateStartDate,
		ParamCheckForDuplicateMicr,
		ParamCheckForDuplicateSeqNums,
		Param28BankDate,
		Param28SequenceNum,
		ParamSystemMode
	}

	/// <summary>
	/// Position of each entry of X937Record27's field table (m_arFields).
	/// </summary>
	public enum ELoadFieldOrdinal
	{
		ItemID,
		RecordType,
		Length,
		VariableSizeRecordIndicator,
		MicrofileArchiveSeqNum,
		ImageArchiveSeqNumLength,
		ImageArchiveSeqNumIndex,
		ImageArchiveSeqNumHash,
		Description,
		UserField,
		Reserved
	}
}
