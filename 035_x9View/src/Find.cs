using System;
using System.Windows.Forms;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace x9View
{
	/// <summary>
	/// Runs find and replace over the records and fields of an ImageFile through a modeless
	/// FindDlg. The search position is kept in m_record, m_field and m_new. GetDlgSettings copies
	/// the dialog's settings into _findOptions before every search.
	/// </summary>
	public class Find
	{
		public delegate void FoundEventHandler(object sender, FoundEventArgs e);
		public delegate void BegFindEventHandler(object sender, EventArgs e);
		public delegate void EndFindEventHandler(object sender, EventArgs e);

		private ImageFile m_file;
		/// <summary>
		/// While true, DoSearch tests the field at the current position itself instead of skipping
		/// it as the last match. It is set on every position change and cleared by the first hit.
		/// </summary>
		private bool m_new;
		private int m_record;
		/// <summary>
		/// This is the field index within the current record. Searches never test below m_minField,
		/// so field 0 is never searched.
		/// </summary>
		private int m_field;

		private const int m_minRecord = 0;
		private const int m_minField = 1;

		public event FoundEventHandler Found;
		private void OnFound(FindOp op, int rec, int fld)
		{
			if (null != Found)
				Found(this, new FoundEventArgs(op, rec, fld));
		}

		public event BegFindEventHandler BegFind;
		private void OnBegFind()
		{
			if (null != BegFind)
				BegFind(this, new EventArgs());
		}

		public event EndFindEventHandler EndFind;
		private void OnEndFind()
		{
			if (null != EndFind)
				EndFind(this, new EventArgs());
		}

		private FindDlg m_dlg;
		/// <summary>
		/// The record list holds only the saved record type until ShowDlg replaces it with the
		/// types found in the file.
		/// </summary>
		public Find()
		{
			m_dlg = new FindDlg();
			m_dlg.Execute += m_dlg_Execute;
			m_dlg.RecordTypeChanged += m_dlg_RecordTypeChanged;
			m_dlg.DialogClosed += m_dlg_DialogClosed;

			// Set user preferences on dialog
            _findOptions = new FindOptions();
            _findOptions.Read();
            m_dlg.MatchCase = _findOptions.MatchCase;
            m_dlg.UseRegexp = _findOptions.UseRegExp;
			m_dlg.MatchWhole = _findOptions.MatchWhole;
			m_dlg.SearchUp = _findOptions.SearchUp;
			m_dlg.ReplaceWith_History = _findOptions.RecentReplaces;
			m_dlg.FindWhat_History = _findOptions.RecentFinds;
			List<string> li = new List<string>();
			if (null != _findOptions.RecordType)
			{	
                li.Add(_findOptions.RecordType);
				m_dlg.Records = li;
			}
			m_dlg.RecordType = _findOptions.RecordType;
			m_dlg.FieldType = _findOptions.FieldType;

			m_record = m_minRecord;
			m_field = m_minField;
			m_new = true;
		}

        /// <summary>
        /// The saved options are written when the garbage collector finalizes this object.
        /// </summary>
        ~Find()
		{  // Destructor
			// Save preferences
            _findOptions.Write();
		}

		public ImageFile File
		{
			set
			{
				// Assigning null keeps the old position. A non-null file restarts the search at
				// record 0, field 1.
				if (null != (m_file = value))
				{
					m_record = m_minRecord;
					m_field = m_minField;
					m_new = true;
				}
			}
		}

		public int Record
		{
			set
			{
				// The value is one-based and is stored zero-based: Record = 5 sets m_record to 4.
				// The Field setter works the same way.
				m_record = value - 1;
				m_new = true;
			}
		}

		public int Field
		{
			set
			{
				m_field = value - 1;
				m_new = true;
			}
		}

		public void Close()
		{
			GetDlgSettings();
		}

		public void ShowDlg( bool bReplace )
		{
			// A file with at least one record must be loaded first.
			if (null == m_file || 0 == m_file.RecordCount)
				throw new ArgumentException();
			List<string> li = m_file.AvailableRecordTypes;
			m_dlg.Records = li;
            if (!li.Contains(_findOptions.RecordType))
            {   // Old type recovered from last time is not in this file
                // Set back to "Any"
                _findOptions.RecordType = "Any";
                _findOptions.FieldType = "Any";
            }
            m_dlg.RecordType = _findOptions.RecordType;	// same as last time
            m_dlg.FieldType = _findOptions.FieldType;	// ditto

			m_dlg.DoReplace = bReplace;

			m_dlg.Show();
		}

		/// <summary>
		/// Copies the dialog state into _findOptions and the find/replace text. It runs before each
		/// search and in Close, so the options the finalizer writes match the dialog.
		/// </summary>
		private void GetDlgSettings()
		{
			_findOptions.RecentFinds = m_dlg.FindWhat_History;
			_findOptions.RecentReplaces = m_dlg.ReplaceWith_History;
			m_findWhat = m_dlg.FindWhat;
			m_replaceWith = m_dlg.ReplaceWith;
			_findOptions.MatchCase = m_dlg.MatchCase;
			_findOptions.UseRegExp = m_dlg.UseRegexp;
			_findOptions.MatchWhole = m_dlg.MatchWhole;
			_findOptions.SearchUp = m_dlg.SearchUp;
			_findOptions.RecordType = m_dlg.RecordType;
			_findOptions.FieldType = m_dlg.FieldType;
		}

		public void HideDlg()
		{
			m_dlg.Hide();
		}

		/// <summary>
		/// Moves one record in the given direction, stopping at the first or last record. It
		/// returns false when it cannot move, and DoSearch treats that as the edge of the document.
		/// </summary>
		private bool BumpRecord(bool searchUp)
		{
			int saveRecord = m_record;
			if (searchUp)
			{
				if (m_record > 0)
					--m_record;
			}
			else
			{
				if (m_record < m_file.RecordCount - 1)
					++m_record;
			}
			return m_record != saveRecord;
		}

		private void m_dlg_Execute(object sender, FindDlg.ExecuteEventArgs e)
		{
			GetDlgSettings();
			switch(e.m_op)
			{
				case FindOp.Find:
					DoSearch(_findOptions.SearchUp, null, false);
					break;
				case FindOp.FindPrev:
					DoSearch(true, null, false);
					break;
				case FindOp.FindNext:
					DoSearch(false, null, false);
					break;
				case FindOp.Replace:
					DoSearch(_findOptions.SearchUp, m_replaceWith, false);
					break;
				case FindOp.ReplaceAll:
					// Replace All restarts from the last field of the last record when searching
					// up. Searching down, it restarts at record 0, field 0, which DoSearch then
					// raises to field 1.
					if (_findOptions.SearchUp)
					{
						m_record = m_file.RecordCount - 1;
						BaseRecord rec = m_file.GetRecord(m_record);
						m_field = rec.FieldCount - 1;
					}
					else
					{
						m_record = 0;
						m_field = 0;
					}
					m_new = true;
					DoSearch(_findOptions.SearchUp, m_replaceWith, true);
					break;
			}
		}

		private void DoSearch(bool searchUp, string replaceWith, bool doAll)
		{
			OnBegFind();

			if (m_file.RecordCount != 0)
			{
				BaseRecord rec;
				// A field_idx of 0 means any field. Otherwise the field is the name's list
				// position plus one: IndexOf 2 gives field_idx 4, and field 3 is tested. A
				// FieldType not in the list leaves 0.
				int field_idx = 0;

				if (_findOptions.RecordType != "Any")
				{
					List<string> fieldNames = m_file.GetRecordFieldNames(_findOptions.RecordType);
					if (fieldNames.Contains(_findOptions.FieldType))
						field_idx = fieldNames.IndexOf(_findOptions.FieldType) + 1 + 1;
				}

				FieldData f;

				// These hold the start position or the last match. The field at that position is
				// skipped unless m_new is set, and the position returns to it when the search runs
				// off the document.
				int sRecord = m_record, sField = m_field;

				bool bOK = true;

				rec = m_file.GetRecord(m_record);

				Regex r = null;
				// Empty find text leaves r null, so only BegFind and EndFind are raised.
				if (m_findWhat.Length > 0)
				{
					RegexOptions options = RegexOptions.Compiled | RegexOptions.Singleline;
					string sSearchString = m_findWhat;
					// In literal mode each character in g_escChars gets a backslash, so "a.b"
					// becomes "a\.b".
					if (!_findOptions.UseRegExp)
					{
						string s = "";
						foreach(char ch in sSearchString)
						{
							if (g_escChars.IndexOf(ch) >= 0)
								s += "\\";
							s += ch.ToString();
						}
						sSearchString = s;
					}
					if (_findOptions.MatchWhole)
						sSearchString = "^(?:" + sSearchString + ")$";
					if (!_findOptions.MatchCase)
						options |= RegexOptions.IgnoreCase;
					try
					{
						r = new Regex(sSearchString, options);
					}
					catch(Exception ex)
					{
                        // The dialog drops its topmost state so the message box shows above it. A
                        // bad pattern leaves r null and skips the search.
                        m_dlg.SetNoTopMost();
						MessageBoxEx.Show(ex.Message,"Invalid Regular Expression");
                        m_dlg.SetTopMost();
						r = null;
					}
				}

				if (null != r)
				{
					if (m_field < m_minField)
						m_field = m_minField;
					int nOccurrences = 0;
					while (bOK)
					{
						if (_findOptions.RecordType == "Any" || _findOptions.RecordType == rec.Name )
						{
							// For a chosen field, a record is tested only while m_field has not
							// passed that field in the search direction. m_field is then set to
							// that field.
							if (field_idx == 0 || (!searchUp && m_field <= field_idx - 1) || (searchUp && m_field >= field_idx - 1) )
							{
								if (field_idx > 0)
									m_field = field_idx - 1;

								if (m_new || sRecord != m_record || sField != m_field)
								{
									f = rec[m_field];
									string sFieldText = f.Text;
									if (null != sFieldText)
									{
										bool bFoundIt = true;
										string sOld = sFieldText;
										if (null != r)
										{
											// A whole-field match or a plain find only tests the
											// field, and a replacement replaces the entire text.
											// Otherwise every match is substituted in place.
											if (_findOptions.MatchWhole || null == replaceWith)
											{
												bFoundIt = r.IsMatch(sFieldText);
												if (bFoundIt)
												{
													if (null != replaceWith)
														sFieldText = replaceWith;
												}
											}
											else
											{
												Match m = r.Match(sFieldText);
												bFoundIt = m.Success;
												for (int offset = 0; m.Success; m = m.NextMatch())
												{
													// offset tracks the length change made so far. For
													// "aXbX", finding "X" and replacing with "YY" gives
													// "aYYbX" and then "aYYbYY". The result is truncated
													// to the old length, 4, giving "aYYb".
													sFieldText = sFieldText.Substring(0, m.Index + offset) + replaceWith + sFieldText.Substring(m.Index + offset + m.Length);
													offset += replaceWith.Length - m.Length;
												}
											}
											if (sFieldText != sOld)
											{
												// Keep record length unchanged since it take so much effort to adjust it
												if (sFieldText.Length > sOld.Length)
													sFieldText = sFieldText.Substring(0, sOld.Length);
												f.Text = sFieldText;
											}
										}
										// A single Find or Replace raises Found and stops at the
										// first hit. Replace All keeps counting until the edge of
										// the document.
										if (bFoundIt)
										{
											++nOccurrences;
											if (!doAll)
												OnFound(null != replaceWith ? FindOp.Replace : FindOp.Find,
													rec.Index, m_field + 1);
											sRecord = m_record;
											sField = m_field;
											m_new = false;
											if (!doAll)
												break;
										}
									}
								}
							}
						}

						// With a chosen field the search moves record by record. Otherwise it
						// steps field by field and wraps into the previous record's last field or
						// the next record's field 1.
						if (field_idx > 0)
						{
							if (!BumpRecord(searchUp))
							{
								bOK = false;
								break;
							}
							rec = m_file.GetRecord(m_record);
							m_field = field_idx - 1;
						}
						else if (searchUp)
						{
							if (--m_field < m_minField)
							{
								if (!BumpRecord(searchUp))
								{
									bOK = false;
									break;
								}
								rec = m_file.GetRecord(m_record);
								m_field = rec.FieldCount - 1;
							}
						}
						else
						{
							if (++m_field == rec.FieldCount)
							{
								if(!BumpRecord(searchUp))
								{
									bOK = false;
									break;
								}
								rec = m_file.GetRecord(m_record);
								m_field = m_minField;
							}
						}

					}

					// After reaching the edge, the position returns to the last match or the
					// start, so the next search continues from there.
					if (!bOK)
					{
						m_record = sRecord;
						m_field = sField;
					}

					if (nOccurrences > 0)
					{
						// Report all done
						if (doAll)
						{
							// Replace All reports m_record + 1 and m_field + 1, both one-based.
							OnFound(FindOp.Find, m_record + 1, m_field + 1);
                            m_dlg.SetNoTopMost();
                            MessageBoxEx.Show(nOccurrences.ToString() + " occurrence(s) replaced.",
								"Find/Replace", MessageBoxButtons.OK);
                            m_dlg.SetTopMost();
                        }
					}
					else
					{
                        m_dlg.SetNoTopMost();
                        // When nothing is found, the message names the top or the end of the
                        // document to match the search direction.
                        if (searchUp)
							MessageBoxEx.Show("The top of the document has been reached.",
								"Find/Replace", MessageBoxButtons.OK);
						else
							MessageBoxEx.Show("The end of the document has been reached.",
								"Find/Replace", MessageBoxButtons.OK);
                        m_dlg.SetTopMost();
                    }
                }
			}

			OnEndFind();
		}

		private FindOptions _findOptions;
		private string m_findWhat;
		private string m_replaceWith;

		private const string g_escChars = "[\\^$.|?*+()";

		private void m_dlg_DialogClosed(object sender, EventArgs e)
		{
			if (null != m_dlg)
				m_dlg.Hide();
		}

		/// <summary>
		/// Gives the dialog the field names of the chosen record type. The list is left unchanged
		/// when no file is loaded.
		/// </summary>
		private void m_dlg_RecordTypeChanged(object sender, FindDlg.RecordTypeChangedEventArgs e)
		{
			if (null != m_file)
				e.fields = m_file.GetRecordFieldNames(e.recType);
		}

		/// <summary>
		/// Searches downward whatever SearchUp is set to. FindPrev always searches upward.
		/// </summary>
		public void FindNext()
		{
			GetDlgSettings();
			DoSearch(false, null, false);
		}

		public void FindPrev()
		{
			GetDlgSettings();
			DoSearch(true, null, false);
		}

		/// <summary>
		/// Carries the operation, the record value and the one-based field number of a hit.
		/// </summary>
		public class FoundEventArgs
		{
			public int m_rec;
			public int m_fld;
			public FindOp m_op;
			public FoundEventArgs(FindOp op, int rec, int fld)
			{
				m_rec = rec;
				m_fld = fld;
				m_op = op;
			}
		}
	}
}
